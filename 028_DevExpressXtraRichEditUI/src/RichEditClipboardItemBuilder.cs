/*
 * Builds the clipboard bar items: PopulateItems appends a cut, a copy and a paste item, in that
 * order, to the caller's list. Each item comes from its own virtual factory.
 */
using System.Collections.Generic;
using DevExpress.XtraBars;
using DevExpress.XtraRichEdit.Commands;
using DevExpress.Utils.Commands;

namespace DevExpress.XtraRichEdit.UI {
	#region RichEditClipboardItemBuilder
	public class RichEditClipboardItemBuilder : DevExpress.XtraBars.Commands.CommandBasedBarItemBuilder {
		public override void PopulateItems(List<BarItem> items) {
			items.Add(CreateCutItem());
			items.Add(CreateCopyItem());
			items.Add(CreatePasteItem());
		}
		/// <summary>
		/// A subclass can override any factory to supply a custom item, and PopulateItems adds
		/// whatever it returns.
		/// </summary>
		protected virtual BarItem CreateCutItem() {
			return new CutItem();
		}
		protected virtual BarItem CreateCopyItem() {
			return new CopyItem();
		}
		protected virtual BarItem CreatePasteItem() {
			return new PasteItem();
		}
	}
	#endregion
}
