/*
 * Builds the illustrations bar items, which here is just an insert-picture item made by a virtual
 * factory that can be overridden.
 */
using System.Collections.Generic;
using DevExpress.XtraBars;
using DevExpress.XtraRichEdit.Commands;
using DevExpress.Utils.Commands;

namespace DevExpress.XtraRichEdit.UI {
	#region RichEditIllustrationsItemBuilder
	public class RichEditIllustrationsItemBuilder : DevExpress.XtraBars.Commands.CommandBasedBarItemBuilder {
		public override void PopulateItems(List<BarItem> items) {
			items.Add(CreateInsertPictureItem());
		}
		protected virtual BarItem CreateInsertPictureItem() {
			return new InsertPictureItem();
		}
	}
	#endregion
}
