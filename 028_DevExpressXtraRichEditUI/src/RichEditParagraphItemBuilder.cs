/*
 * Builds the paragraph bar items, covering alignment toggles, a line-spacing item with its own
 * sub-items, list toggles, indent steps, a whitespace toggle and the paragraph form. PopulateItems
 * puts twelve items in the caller's list. Eight more spacing items are attached only under the
 * line-spacing item and never enter the list themselves. Every item comes from a virtual factory
 * that makes a fresh instance.
 */
using System.Collections.Generic;
using DevExpress.XtraBars;
using DevExpress.XtraRichEdit.Commands;
using DevExpress.Utils.Commands;

namespace DevExpress.XtraRichEdit.UI {
	#region RichEditParagraphItemBuilder
	public class RichEditParagraphItemBuilder : DevExpress.XtraBars.Commands.CommandBasedBarItemBuilder {
		public override void PopulateItems(List<BarItem> items) {
			items.Add(CreateToggleParagraphAlignmentLeftItem());
			items.Add(CreateToggleParagraphAlignmentCenterItem());
			items.Add(CreateToggleParagraphAlignmentRightItem());
			items.Add(CreateToggleParagraphAlignmentJustifyItem());
			// This factory returns ChangeParagraphLineSpacingItem rather than BarItem, because the
			// item must be viewed as an IBarSubItem below. An override therefore has to return
			// that type or a subclass of it.
			ChangeParagraphLineSpacingItem item = CreateChangeParagraphLineSpacingItem();
			// The item enters the list before its sub-items are attached. Its place in the list
			// stays fifth, after the four alignment toggles.
			items.Add(item);
			// If an override returned null, this reference would also be null and the first
			// AddBarItem call would throw.
			DevExpress.XtraBars.Commands.IBarSubItem subItem = item;
			// These eight calls fill the sub-item in order: single, one-and-a-half and double
			// spacing, the line-spacing form, then adding and removing space before and after the
			// paragraph. None of them are added to items.
			subItem.AddBarItem(CreateSetSingleParagraphSpacingItem());
			subItem.AddBarItem(CreateSetSesquialteralParagraphSpacingItem());
			subItem.AddBarItem(CreateSetDoubleParagraphSpacingItem());
			subItem.AddBarItem(CreateShowLineSpacingFormsItem());
			subItem.AddBarItem(CreateAddSpacingBeforeParagraphItem());
			subItem.AddBarItem(CreateRemoveSpacingBeforeParagraphItem());
			subItem.AddBarItem(CreateAddSpacingAfterParagraphItem());
			subItem.AddBarItem(CreateRemoveSpacingAfterParagraphItem());
			// The remaining seven items go into the main list after the line-spacing item. That
			// gives 4 + 1 + 7 = 12 list entries.
			items.Add(CreateToggleNumberingListItem());
			items.Add(CreateToggleBulletedListItem());
			items.Add(CreateToggleMultiLevelListItem());
			items.Add(CreateDecreaseIndentItem());
			items.Add(CreateIncreaseIndentItem());
			items.Add(CreateToggleShowWhitespaceItem());
			items.Add(CreateShowParagraphFormItem());
		}
		protected virtual BarItem CreateToggleParagraphAlignmentLeftItem() {
			return new ToggleParagraphAlignmentLeftItem();
		}
		protected virtual BarItem CreateToggleParagraphAlignmentCenterItem() {
			return new ToggleParagraphAlignmentCenterItem();
		}
		protected virtual BarItem CreateToggleParagraphAlignmentRightItem() {
			return new ToggleParagraphAlignmentRightItem();
		}
		protected virtual BarItem CreateToggleParagraphAlignmentJustifyItem() {
			return new ToggleParagraphAlignmentJustifyItem();
		}
		protected virtual ChangeParagraphLineSpacingItem CreateChangeParagraphLineSpacingItem() {
			return new ChangeParagraphLineSpacingItem();
		}
		protected virtual BarItem CreateSetSingleParagraphSpacingItem() {
			return new SetSingleParagraphSpacingItem();
		}
		protected virtual BarItem CreateSetSesquialteralParagraphSpacingItem() {
			return new SetSesquialteralParagraphSpacingItem();
		}
		protected virtual BarItem CreateSetDoubleParagraphSpacingItem() {
			return new SetDoubleParagraphSpacingItem();
		}
		/// <summary>
		/// The method name ends in Forms but the item type is ShowLineSpacingFormItem. Overriding
		/// must use this method name as written.
		/// </summary>
		protected virtual BarItem CreateShowLineSpacingFormsItem() {
			return new ShowLineSpacingFormItem();
		}
		protected virtual BarItem CreateAddSpacingBeforeParagraphItem() {
			return new AddSpacingBeforeParagraphItem();
		}
		protected virtual BarItem CreateRemoveSpacingBeforeParagraphItem() {
			return new RemoveSpacingBeforeParagraphItem();
		}
		protected virtual BarItem CreateAddSpacingAfterParagraphItem() {
			return new AddSpacingAfterParagraphItem();
		}
		protected virtual BarItem CreateRemoveSpacingAfterParagraphItem() {
			return new RemoveSpacingAfterParagraphItem();
		}
		protected virtual BarItem CreateToggleNumberingListItem() {
			return new ToggleNumberingListItem();
		}
		protected virtual BarItem CreateToggleBulletedListItem() {
			return new ToggleBulletedListItem();
		}
		protected virtual BarItem CreateToggleMultiLevelListItem() {
			return new ToggleMultiLevelListItem();
		}
		protected virtual BarItem CreateDecreaseIndentItem() {
			return new DecreaseIndentItem();
		}
		protected virtual BarItem CreateIncreaseIndentItem() {
			return new IncreaseIndentItem();
		}
		/// <summary>
		/// The whitespace toggle has its own factory and sits in the main list, not under the
		/// line-spacing item.
		/// </summary>
		protected virtual BarItem CreateToggleShowWhitespaceItem() {
			return new ToggleShowWhitespaceItem();
		}
		protected virtual BarItem CreateShowParagraphFormItem() {
			return new ShowParagraphFormItem();
		}
	}
	#endregion
}
