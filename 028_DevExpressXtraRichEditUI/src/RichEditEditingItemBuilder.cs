/*
 * Builds the editing bar items by appending a find item and then a replace item to the caller's
 * list. Each comes from a virtual factory that subclasses can override.
 */
using System.Collections.Generic;
using DevExpress.XtraBars;
using DevExpress.XtraRichEdit.Commands;
using DevExpress.Utils.Commands;

namespace DevExpress.XtraRichEdit.UI {
	#region RichEditEditingItemBuilder
	public class RichEditEditingItemBuilder : DevExpress.XtraBars.Commands.CommandBasedBarItemBuilder {
		public override void PopulateItems(List<BarItem> items) {
			items.Add(CreateFindItem());
			items.Add(CreateReplaceItem());
		}
		protected virtual BarItem CreateFindItem() {
			return new FindItem();
		}
		protected virtual BarItem CreateReplaceItem() {
			return new ReplaceItem();
		}
	}
	#endregion
}
