/*
 * Builds the single bar item that closes page header/footer editing, through one virtual factory
 * that subclasses can override to supply their own item.
 */
using System.Collections.Generic;
using DevExpress.XtraBars;
using DevExpress.XtraRichEdit.Commands;
using DevExpress.Utils.Commands;

namespace DevExpress.XtraRichEdit.UI {
	#region RichEditHeaderFooterToolsDesignCloseItemBuilder
	public class RichEditHeaderFooterToolsDesignCloseItemBuilder : DevExpress.XtraBars.Commands.CommandBasedBarItemBuilder {
		public override void PopulateItems(List<BarItem> items) {
			items.Add(CreateClosePageHeaderFooterItem());
		}
		protected virtual BarItem CreateClosePageHeaderFooterItem() {
			return new ClosePageHeaderFooterItem();
		}
	}
	#endregion
}
