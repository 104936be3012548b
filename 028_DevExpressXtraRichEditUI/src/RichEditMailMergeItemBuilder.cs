/*
 * Builds the mail-merge bar items by appending four items to the caller's list, each from an
 * overridable virtual factory that makes a fresh instance.
 */
using System.Collections.Generic;
using DevExpress.XtraBars;
using DevExpress.XtraRichEdit.Commands;
using DevExpress.Utils.Commands;

namespace DevExpress.XtraRichEdit.UI {
	#region RichEditMailMergeItemBuilder
	public class RichEditMailMergeItemBuilder : DevExpress.XtraBars.Commands.CommandBasedBarItemBuilder {
		/// <summary>
		/// The order is insert merge field, show field codes, show field results, then toggle
		/// merged-data view.
		/// </summary>
		public override void PopulateItems(List<BarItem> items) {
			items.Add(CreateInsertMergeFieldItem());
			items.Add(CreateShowAllFieldCodesItem());
			items.Add(CreateShowAllFieldResultsItem());
			items.Add(CreateToggleViewMergedDataItem());
		}
		protected virtual BarItem CreateInsertMergeFieldItem() {
			return new InsertMergeFieldItem();
		}
		protected virtual BarItem CreateShowAllFieldCodesItem() {
			return new ShowAllFieldCodesItem();
		}
		protected virtual BarItem CreateShowAllFieldResultsItem() {
			return new ShowAllFieldResultsItem();
		}
		protected virtual BarItem CreateToggleViewMergedDataItem() {
			return new ToggleViewMergedDataItem();
		}
	}
	#endregion
}
