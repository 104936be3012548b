/*
 * Builds the links bar items by appending an insert-bookmark item and then an insert-hyperlink
 * item to the caller's list. Each comes from an overridable factory.
 */
using System.Collections.Generic;
using DevExpress.XtraBars;
using DevExpress.XtraRichEdit.Commands;
using DevExpress.Utils.Commands;

namespace DevExpress.XtraRichEdit.UI {
	#region RichEditLinksItemBuilder
	public class RichEditLinksItemBuilder : DevExpress.XtraBars.Commands.CommandBasedBarItemBuilder {
		public override void PopulateItems(List<BarItem> items) {
			items.Add(CreateInsertBookmarkItem());
			items.Add(CreateInsertHyperlinkItem());
		}
		protected virtual BarItem CreateInsertBookmarkItem() {
			return new InsertBookmarkItem();
		}
		protected virtual BarItem CreateInsertHyperlinkItem() {
			return new InsertHyperlinkItem();
		}
	}
	#endregion
}
