/*
 * Builds the header and footer bar items by appending four items to the caller's list: edit
 * header, edit footer, insert page number and insert page count. Each comes from an overridable
 * virtual factory.
 */
using System.Collections.Generic;
using DevExpress.XtraBars;
using DevExpress.XtraRichEdit.Commands;
using DevExpress.Utils.Commands;

namespace DevExpress.XtraRichEdit.UI {
	#region RichEditHeaderFooterItemBuilder
	public class RichEditHeaderFooterItemBuilder : DevExpress.XtraBars.Commands.CommandBasedBarItemBuilder {
		/// <summary>
		/// The list keeps this call order, so the two editing items come before the two insertion
		/// items.
		/// </summary>
		public override void PopulateItems(List<BarItem> items) {
			items.Add(CreateEditPageHeaderItem());
			items.Add(CreateEditPageFooterItem());
			items.Add(CreateInsertPageNumberItem());
			items.Add(CreateInsertPageCountItem());
		}
		protected virtual BarItem CreateEditPageHeaderItem() {
			return new EditPageHeaderItem();
		}
		protected virtual BarItem CreateEditPageFooterItem() {
			return new EditPageFooterItem();
		}
		protected virtual BarItem CreateInsertPageNumberItem() {
			return new InsertPageNumberItem();
		}
		protected virtual BarItem CreateInsertPageCountItem() {
			return new InsertPageCountItem();
		}
	}
	#endregion
}
