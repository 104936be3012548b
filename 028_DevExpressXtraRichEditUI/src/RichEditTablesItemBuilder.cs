/*
 * Builds the tables bar items, which here is a single insert-table item made by a virtual factory
 * that subclasses can override.
 */
using System.Collections.Generic;
using DevExpress.XtraBars;
using DevExpress.XtraRichEdit.Commands;
using DevExpress.Utils.Commands;

namespace DevExpress.XtraRichEdit.UI {
	#region RichEditTablesItemBuilder
	public class RichEditTablesItemBuilder : DevExpress.XtraBars.Commands.CommandBasedBarItemBuilder {
		public override void PopulateItems(List<BarItem> items) {
			items.Add(CreateInsertTableItem());
		}
		protected virtual BarItem CreateInsertTableItem() {
			return new InsertTableItem();
		}
	}
	#endregion
}
