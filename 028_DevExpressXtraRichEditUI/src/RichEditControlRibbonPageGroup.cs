/*
 * Provides ribbon page groups bound to a rich edit control. The abstract base keeps the control
 * reference, hooks the control's BeforeDispose event while attached, and builds the group's
 * command from the control and a CommandId. Setting RichEditControl detaches from the old control,
 * stores the new one, attaches to it and then calls UpdateCaptionButtonVisibility. Disposing the
 * attached control clears the reference through that same setter. Each concrete group adds a
 * localized default caption, and only the font and paragraph groups name a command, so
 * CreateCommand yields null for all the others.
 */
using System;
using System.Text;
using DevExpress.XtraRichEdit.Localization;
using DevExpress.Utils.Commands;
using DevExpress.XtraRichEdit.Commands;
using DevExpress.Utils.Design;
using DevExpress.XtraBars;
using DevExpress.XtraBars.Ribbon;
using DevExpress.Utils;
using DevExpress.LookAndFeel;
using System.Windows.Forms;
using DevExpress.XtraBars.Commands.Ribbon;

namespace DevExpress.XtraRichEdit.UI {
	#region RichEditControlRibbonPageGroupBase
	/// <summary>
	/// RichEditControl must be set before CreateCommand can return anything. Until then, and after
	/// the attached control is disposed, the group has no command.
	/// </summary>
	public abstract class RichEditControlRibbonPageGroupBase : CommandBasedRibbonPageGroup, IRichEditControlCommandRibbonPageGroup {
		/// <summary>
		/// Backing field of RichEditControl. Only the setter writes it, which keeps the
		/// BeforeDispose subscription in step with the stored control.
		/// </summary>
		RichEditControl richEditControl;
		/// <summary>
		/// Parameterless constructors of derived groups reach this one implicitly. It forwards to
		/// the text constructor, so both paths end in base(text).
		/// </summary>
		public RichEditControlRibbonPageGroupBase()
			: this(String.Empty) {
		}
		public RichEditControlRibbonPageGroupBase(string text)
			: base(text) {
		}
		/// <summary>
		/// None is the value that makes CreateCommand return null. Derived groups override this
		/// property to tie the group to one control command.
		/// </summary>
		public virtual RichEditCommandId CommandId { get { return RichEditCommandId.None; } }
		/// <summary>
		/// The setter calls this after the field already holds the new control, so the handler goes
		/// onto the new one. Overrides that add handlers need matching removals in
		/// UnsubscribeControlEvents, because the setter pairs the two calls.
		/// </summary>
		protected internal virtual void SubscribeControlEvents() {
			RichEditControl.BeforeDispose += new EventHandler(OnBeforeDisposeControl);
		}
		/// <summary>
		/// This runs before the field is replaced, so RichEditControl still returns the old control
		/// here. Removing a new EventHandler for the same method and target detaches the one that
		/// SubscribeControlEvents added.
		/// </summary>
		protected internal virtual void UnsubscribeControlEvents() {
			RichEditControl.BeforeDispose -= new EventHandler(OnBeforeDisposeControl);
		}
		/// <summary>
		/// Assigning through the property rather than the field also removes this handler and calls
		/// UpdateCaptionButtonVisibility. The group then holds no reference to the disposed
		/// control.
		/// </summary>
		protected internal virtual void OnBeforeDisposeControl(object sender, EventArgs e) {
			this.RichEditControl = null;
		}
		/// <summary>
		/// Returns null when no control is attached or CommandId is None. Otherwise the attached
		/// control creates the command for that id.
		/// </summary>
		protected override DevExpress.Utils.Commands.Command CreateCommand() {
			if (RichEditControl == null || CommandId == RichEditCommandId.None)
				return null;
			return RichEditControl.CreateCommand(CommandId);
		}
		public RichEditControl RichEditControl {
			get { return richEditControl; }
			set {
				// Reassigning the current control returns early, so the handler is never added
				// twice. For example, setting control A twice leaves a single BeforeDispose
				// subscription.
				if (Object.ReferenceEquals(richEditControl, value))
					return;
				// This must run before the assignment, since UnsubscribeControlEvents reads the
				// property to find the old control.
				if (richEditControl != null)
					UnsubscribeControlEvents();
				richEditControl = value;
				// Assigning null clears the group without subscribing. Switching from A to B
				// removes the handler from A and adds it to B.
				if (richEditControl != null)
					SubscribeControlEvents();
				// Runs on every real change, including a change to null, but not on the early
				// return above.
				UpdateCaptionButtonVisibility();
			}
		}
	}
	#endregion
	#region FontRibbonPageGroup
	/// <summary>
	/// One of only two groups here that names a command, so once a control is attached its
	/// CreateCommand returns a real command.
	/// </summary>
	public class FontRibbonPageGroup : RichEditControlRibbonPageGroupBase {
		public FontRibbonPageGroup() {
		}
		public FontRibbonPageGroup(string text)
			: base(text) {
		}
		#region DefaultText
		/// <summary>
		/// The localizer is queried on each read rather than cached, so the text follows whatever
		/// localization is active at that moment.
		/// </summary>
		public override string DefaultText { get { return RichEditExtensionsLocalizer.GetString(RichEditExtensionsStringId.Caption_GroupFont); } }
		#endregion
		/// <summary>
		/// With a control attached, CreateCommand passes ShowFontForm to
		/// RichEditControl.CreateCommand.
		/// </summary>
		public override RichEditCommandId CommandId { get { return RichEditCommandId.ShowFontForm; } }
	}
	#endregion
	#region ParagraphRibbonPageGroup
	public class ParagraphRibbonPageGroup : RichEditControlRibbonPageGroupBase {
		public ParagraphRibbonPageGroup() {
		}
		public ParagraphRibbonPageGroup(string text)
			: base(text) {
		}
		#region DefaultText
		public override string DefaultText { get { return RichEditExtensionsLocalizer.GetString(RichEditExtensionsStringId.Caption_GroupParagraph); } }
		#endregion
		/// <summary>
		/// Follows the same pattern as the font group, with ShowParagraphForm as the command id.
		/// </summary>
		public override RichEditCommandId CommandId { get { return RichEditCommandId.ShowParagraphForm; } }
	}
	#endregion
	#region ClipboardRibbonPageGroup
	/// <summary>
	/// Keeps the base CommandId of None, so CreateCommand returns null even when a control is
	/// attached. The same holds for every group from here to the end of the file.
	/// </summary>
	public class ClipboardRibbonPageGroup : RichEditControlRibbonPageGroupBase {
		public ClipboardRibbonPageGroup() {
		}
		public ClipboardRibbonPageGroup(string text)
			: base(text) {
		}
		#region DefaultText
		public override string DefaultText { get { return RichEditExtensionsLocalizer.GetString(RichEditExtensionsStringId.Caption_GroupClipboard); } }
		#endregion
	}
	#endregion
	#region CommonRibbonPageGroup
	public class CommonRibbonPageGroup : RichEditControlRibbonPageGroupBase {
		public CommonRibbonPageGroup() {
		}
		public CommonRibbonPageGroup(string text)
			: base(text) {
		}
		#region DefaultText
		public override string DefaultText { get { return RichEditExtensionsLocalizer.GetString(RichEditExtensionsStringId.Caption_GroupCommon); } }
		#endregion
	}
	#endregion
	#region EditingRibbonPageGroup
	public class EditingRibbonPageGroup : RichEditControlRibbonPageGroupBase {
		public EditingRibbonPageGroup() {
		}
		public EditingRibbonPageGroup(string text)
			: base(text) {
		}
		#region DefaultText
		public override string DefaultText { get { return RichEditExtensionsLocalizer.GetString(RichEditExtensionsStringId.Caption_GroupEditing); } }
		#endregion
	}
	#endregion
	#region StylesRibbonPageGroup
	public class StylesRibbonPageGroup : RichEditControlRibbonPageGroupBase {
		public StylesRibbonPageGroup() {
		}
		public StylesRibbonPageGroup(string text)
			: base(text) {
		}
		#region DefaultText
		public override string DefaultText { get { return RichEditExtensionsLocalizer.GetString(RichEditExtensionsStringId.Caption_GroupStyles); } }
		#endregion
	}
	#endregion
	#region ZoomRibbonPageGroup
	public class ZoomRibbonPageGroup : RichEditControlRibbonPageGroupBase {
		public ZoomRibbonPageGroup() {
		}
		public ZoomRibbonPageGroup(string text)
			: base(text) {
		}
		#region DefaultText
		public override string DefaultText { get { return RichEditExtensionsLocalizer.GetString(RichEditExtensionsStringId.Caption_GroupZoom); } }
		#endregion
	}
	#endregion
	#region IllustrationsRibbonPageGroup
	public class IllustrationsRibbonPageGroup : RichEditControlRibbonPageGroupBase {
		public IllustrationsRibbonPageGroup() {
		}
		public IllustrationsRibbonPageGroup(string text)
			: base(text) {
		}
		#region DefaultText
		public override string DefaultText { get { return RichEditExtensionsLocalizer.GetString(RichEditExtensionsStringId.Caption_GroupIllustrations); } }
		#endregion
	}
	#endregion
	#region TablesRibbonPageGroup
	public class TablesRibbonPageGroup : RichEditControlRibbonPageGroupBase {
		public TablesRibbonPageGroup() {
		}
		public TablesRibbonPageGroup(string text)
			: base(text) {
		}
		#region DefaultText
		public override string DefaultText { get { return RichEditExtensionsLocalizer.GetString(RichEditExtensionsStringId.Caption_GroupTables); } }
		#endregion
	}
	#endregion
	#region RowsAndColumnsRibbonPageGroup
	public class RowsAndColumnsRibbonPageGroup : RichEditControlRibbonPageGroupBase {
		public RowsAndColumnsRibbonPageGroup() {
		}
		public RowsAndColumnsRibbonPageGroup(string text)
			: base(text) {
		}
		#region DefaultText
		public override string DefaultText { get { return RichEditExtensionsLocalizer.GetString(RichEditExtensionsStringId.Caption_GroupRowsAndColumns); } }
		#endregion
	}
	#endregion
	#region SymbolsRibbonPageGroup
	public class SymbolsRibbonPageGroup : RichEditControlRibbonPageGroupBase {
		public SymbolsRibbonPageGroup() {
		}
		public SymbolsRibbonPageGroup(string text)
			: base(text) {
		}
		#region DefaultText
		public override string DefaultText { get { return RichEditExtensionsLocalizer.GetString(RichEditExtensionsStringId.Caption_GroupSymbols); } }
		#endregion
	}
	#endregion
	#region LinksRibbonPageGroup
	public class LinksRibbonPageGroup : RichEditControlRibbonPageGroupBase {
		public LinksRibbonPageGroup() {
		}
		public LinksRibbonPageGroup(string text)
			: base(text) {
		}
		#region DefaultText
		public override string DefaultText { get { return RichEditExtensionsLocalizer.GetString(RichEditExtensionsStringId.Caption_GroupLinks); } }
		#endregion
	}
	#endregion
	#region MailMergeRibbonPageGroup
	public class MailMergeRibbonPageGroup : RichEditControlRibbonPageGroupBase {
		public MailMergeRibbonPageGroup() {
		}
		public MailMergeRibbonPageGroup(string text)
			: base(text) {
		}
		#region DefaultText
		public override string DefaultText { get { return RichEditExtensionsLocalizer.GetString(RichEditExtensionsStringId.Caption_GroupMailMerge); } }
		#endregion
	}
	#endregion
	#region PagesRibbonPageGroup
	public class PagesRibbonPageGroup : RichEditControlRibbonPageGroupBase {
		public PagesRibbonPageGroup() {
		}
		public PagesRibbonPageGroup(string text)
			: base(text) {
		}
		#region DefaultText
		public override string DefaultText { get { return RichEditExtensionsLocalizer.GetString(RichEditExtensionsStringId.Caption_GroupPages); } }
		#endregion
	}
	#endregion
	#region HeaderFooterRibbonPageGroup
	public class HeaderFooterRibbonPageGroup : RichEditControlRibbonPageGroupBase {
		public HeaderFooterRibbonPageGroup() {
		}
		public HeaderFooterRibbonPageGroup(string text)
			: base(text) {
		}
		#region DefaultText
		public override string DefaultText { get { return RichEditExtensionsLocalizer.GetString(RichEditExtensionsStringId.Caption_GroupHeaderFooter); } }
		#endregion
	}
	#endregion
	#region HeaderFooterToolsDesignCloseRibbonPageGroup
	/// <summary>
	/// The three header/footer tools design groups differ from one another only in the localizer
	/// string id behind DefaultText.
	/// </summary>
	public class HeaderFooterToolsDesignCloseRibbonPageGroup : RichEditControlRibbonPageGroupBase {
		public HeaderFooterToolsDesignCloseRibbonPageGroup() {
		}
		public HeaderFooterToolsDesignCloseRibbonPageGroup(string text)
			: base(text) {
		}
		#region DefaultText
		public override string DefaultText { get { return RichEditExtensionsLocalizer.GetString(RichEditExtensionsStringId.Caption_GroupHeaderFooterToolsDesignClose); } }
		#endregion
	}
	#endregion
	#region HeaderFooterToolsDesignNavigationRibbonPageGroup
	public class HeaderFooterToolsDesignNavigationRibbonPageGroup : RichEditControlRibbonPageGroupBase {
		public HeaderFooterToolsDesignNavigationRibbonPageGroup() {
		}
		public HeaderFooterToolsDesignNavigationRibbonPageGroup(string text)
			: base(text) {
		}
		#region DefaultText
		public override string DefaultText { get { return RichEditExtensionsLocalizer.GetString(RichEditExtensionsStringId.Caption_GroupHeaderFooterToolsDesignNavigation); } }
		#endregion
	}
	#endregion
	#region HeaderFooterToolsDesignOptionsRibbonPageGroup
	public class HeaderFooterToolsDesignOptionsRibbonPageGroup : RichEditControlRibbonPageGroupBase {
		public HeaderFooterToolsDesignOptionsRibbonPageGroup() {
		}
		public HeaderFooterToolsDesignOptionsRibbonPageGroup(string text)
			: base(text) {
		}
		#region DefaultText
		public override string DefaultText { get { return RichEditExtensionsLocalizer.GetString(RichEditExtensionsStringId.Caption_GroupHeaderFooterToolsDesignOptions); } }
		#endregion
	}
	#endregion
	#region PageSetupRibbonPageGroup
	public class PageSetupRibbonPageGroup : RichEditControlRibbonPageGroupBase {
		public PageSetupRibbonPageGroup() {
		}
		public PageSetupRibbonPageGroup(string text)
			: base(text) {
		}
		#region DefaultText
		public override string DefaultText { get { return RichEditExtensionsLocalizer.GetString(RichEditExtensionsStringId.Caption_GroupPageSetup); } }
		#endregion
	}
	#endregion
	#region DocumentViewsRibbonPageGroup
	/// <summary>
	/// Has the same shape as the groups above: two constructors that forward to the base, and a
	/// DefaultText read from the localizer.
	/// </summary>
	public class DocumentViewsRibbonPageGroup : RichEditControlRibbonPageGroupBase {
		public DocumentViewsRibbonPageGroup() {
		}
		public DocumentViewsRibbonPageGroup(string text)
			: base(text) {
		}
		#region DefaultText
		public override string DefaultText { get { return RichEditExtensionsLocalizer.GetString(RichEditExtensionsStringId.Caption_GroupDocumentViews); } }
		#endregion
	}
	#endregion
}
