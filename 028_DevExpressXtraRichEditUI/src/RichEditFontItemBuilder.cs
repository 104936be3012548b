/*
 * Builds the font bar items: PopulateItems appends sixteen items to the caller's list, covering
 * font name, size, colors, style toggles, size steps, clear formatting and the font form. Each
 * item comes from a virtual factory that makes a fresh instance on every call. Calling
 * PopulateItems twice therefore yields two separate sets of items.
 */
using System.Collections.Generic;
using DevExpress.XtraBars;
using DevExpress.XtraRichEdit.Commands;
using DevExpress.Utils.Commands;

namespace DevExpress.XtraRichEdit.UI {
	#region RichEditFontItemBuilder
	public class RichEditFontItemBuilder : DevExpress.XtraBars.Commands.CommandBasedBarItemBuilder {
		/// <summary>
		/// The order of these calls is the order of the items in the list. The name and size
		/// pickers come first, and the item for the font form comes last.
		/// </summary>
		public override void PopulateItems(List<BarItem> items) {
			items.Add(CreateChangeFontNameItem());
			items.Add(CreateChangeFontSizeItem());
			items.Add(CreateChangeFontColorItem());
			items.Add(CreateChangeFontBackColorItem());
			items.Add(CreateToggleFontBoldItem());
			items.Add(CreateToggleFontItalicItem());
			items.Add(CreateToggleFontUnderlineItem());
			items.Add(CreateToggleFontDoubleUnderlineItem());
			items.Add(CreateToggleFontStrikeoutItem());
			items.Add(CreateToggleFontDoubleStrikeoutItem());
			items.Add(CreateToggleFontSuperscriptItem());
			items.Add(CreateToggleFontSubscriptItem());
			items.Add(CreateFontSizeIncreaseItem());
			items.Add(CreateFontSizeDecreaseItem());
			items.Add(CreateClearFormattingItem());
			items.Add(CreateShowFontFormItem());
		}
		protected virtual BarItem CreateChangeFontNameItem() {
			return new ChangeFontNameItem();
		}
		protected virtual BarItem CreateChangeFontSizeItem() {
			return new ChangeFontSizeItem();
		}
		protected virtual BarItem CreateChangeFontColorItem() {
			return new ChangeFontColorItem();
		}
		protected virtual BarItem CreateChangeFontBackColorItem() {
			return new ChangeFontBackColorItem();
		}
		/// <summary>
		/// The toggle factories include paired entries such as underline and double underline, and
		/// strikeout and double strikeout. Each of these items is made and added on its own.
		/// </summary>
		protected virtual BarItem CreateToggleFontBoldItem() {
			return new ToggleFontBoldItem();
		}
		protected virtual BarItem CreateToggleFontItalicItem() {
			return new ToggleFontItalicItem();
		}
		protected virtual BarItem CreateToggleFontUnderlineItem() {
			return new ToggleFontUnderlineItem();
		}
		protected virtual BarItem CreateToggleFontDoubleUnderlineItem() {
			return new ToggleFontDoubleUnderlineItem();
		}
		protected virtual BarItem CreateToggleFontStrikeoutItem() {
			return new ToggleFontStrikeoutItem();
		}
		protected virtual BarItem CreateToggleFontDoubleStrikeoutItem() {
			return new ToggleFontDoubleStrikeoutItem();
		}
		protected virtual BarItem CreateToggleFontSuperscriptItem() {
			return new ToggleFontSuperscriptItem();
		}
		protected virtual BarItem CreateToggleFontSubscriptItem() {
			return new ToggleFontSubscriptItem();
		}
		protected virtual BarItem CreateFontSizeIncreaseItem() {
			return new FontSizeIncreaseItem();
		}
		protected virtual BarItem CreateFontSizeDecreaseItem() {
			return new FontSizeDecreaseItem();
		}
		/// <summary>
		/// Any factory can be overridden to return a custom BarItem subclass, and PopulateItems
		/// adds the result without checking it.
		/// </summary>
		protected virtual BarItem CreateClearFormattingItem() {
			return new ClearFormattingItem();
		}
		protected virtual BarItem CreateShowFontFormItem() {
			return new ShowFontFormItem();
		}
	}
	#endregion
}
