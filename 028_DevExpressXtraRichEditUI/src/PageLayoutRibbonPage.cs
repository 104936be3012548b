/*
 * Supplies a rich-edit ribbon page whose default caption is looked up in the extensions localizer
 * on each read, with constructors for no caption or a given one.
 */
using System.Text;
using DevExpress.XtraRichEdit.Localization;

namespace DevExpress.XtraRichEdit.UI {
	#region PageLayoutRibbonPage
	public class PageLayoutRibbonPage : RichEditRibbonPage {
		public PageLayoutRibbonPage() {
		}
		public PageLayoutRibbonPage(string text)
			: base(text) {
		}
		#region DefaultText
		public override string DefaultText { get { return RichEditExtensionsLocalizer.GetString(RichEditExtensionsStringId.Caption_PagePageLayout); } }
		#endregion
	}
	#endregion
}
