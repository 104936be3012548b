/*
 * Builds the pages bar items, which here is a single insert-page-break item made by a virtual
 * factory that subclasses can override.
 */
using System.Collections.Generic;
using DevExpress.XtraBars;
using DevExpress.XtraRichEdit.Commands;
using DevExpress.Utils.Commands;

namespace DevExpress.XtraRichEdit.UI {
	#region RichEditPagesItemBuilder
	public class RichEditPagesItemBuilder : DevExpress.XtraBars.Commands.CommandBasedBarItemBuilder {
		public override void PopulateItems(List<BarItem> items) {
			items.Add(CreateInsertPageBreakItem());
		}
		protected virtual BarItem CreateInsertPageBreakItem() {
			return new InsertPageBreakItem();
		}
	}
	#endregion
}
