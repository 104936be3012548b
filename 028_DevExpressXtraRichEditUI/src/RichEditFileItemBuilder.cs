/*
 * Builds the file bar items: PopulateItems appends nine items to the caller's list, covering new,
 * open, save, save-as, quick print, print, print preview, undo and redo. Each comes from an
 * overridable virtual factory that makes a fresh instance.
 */
using DevExpress.XtraBars;
using DevExpress.XtraRichEdit.Commands;
using DevExpress.Utils.Commands;
using System.Collections.Generic;

namespace DevExpress.XtraRichEdit.UI {
	#region RichEditFileItemBuilder
	public class RichEditFileItemBuilder : DevExpress.XtraBars.Commands.CommandBasedBarItemBuilder {
		/// <summary>
		/// List order follows these calls, not the order of the factories below. That is why quick
		/// print comes before print, and undo and redo come last.
		/// </summary>
		public override void PopulateItems(System.Collections.Generic.List<DevExpress.XtraBars.BarItem> items) {
			items.Add(CreateFileNewItem());
			items.Add(CreateFileOpenItem());
			items.Add(CreateFileSaveItem());
			items.Add(CreateFileSaveAsItem());
			items.Add(CreateQuickPrintItem());
			items.Add(CreatePrintItem());
			items.Add(CreatePrintPreviewItem());
			items.Add(CreateUndoItem());
			items.Add(CreateRedoItem());
		}
		protected virtual BarItem CreateFileNewItem() {
			return new FileNewItem();
		}
		protected virtual BarItem CreateFileOpenItem() {
			return new FileOpenItem();
		}
		protected virtual BarItem CreateFileSaveItem() {
			return new FileSaveItem();
		}
		protected virtual BarItem CreateFileSaveAsItem() {
			return new FileSaveAsItem();
		}
		/// <summary>
		/// The print and quick-print factories are independent, so overriding one leaves the other
		/// item unchanged.
		/// </summary>
		protected virtual BarItem CreatePrintItem() {
			return new PrintItem();
		}
		protected virtual BarItem CreateQuickPrintItem() {
			return new QuickPrintItem();
		}
		protected virtual BarItem CreatePrintPreviewItem() {
			return new PrintPreviewItem();
		}
		protected virtual BarItem CreateUndoItem() {
			return new UndoItem();
		}
		protected virtual BarItem CreateRedoItem() {
			return new RedoItem();
		}
	}
	#endregion
}
