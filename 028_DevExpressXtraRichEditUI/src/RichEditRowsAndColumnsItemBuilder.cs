/*
 * Builds the rows-and-columns bar items by appending insert-row-above and then insert-row-below
 * items to the caller's list. Each comes from an overridable factory.
 */
using System.Collections.Generic;
using DevExpress.XtraBars;
using DevExpress.XtraRichEdit.Commands;
using DevExpress.Utils.Commands;

namespace DevExpress.XtraRichEdit.UI {
	#region RichEditRowsAndColumnsItemBuilder
	public class RichEditRowsAndColumnsItemBuilder : DevExpress.XtraBars.Commands.CommandBasedBarItemBuilder {
		/// <summary>
		/// The list order comes from these calls, so above precedes below even though the below
		/// factory is declared first.
		/// </summary>
		public override void PopulateItems(List<BarItem> items) {
			items.Add(CreateInsertTableRowAboveItem());
			items.Add(CreateInsertTableRowBelowItem());
		}
		protected virtual BarItem CreateInsertTableRowBelowItem() {
			return new InsertTableRowBelowItem();
		}
		protected virtual BarItem CreateInsertTableRowAboveItem() {
			return new InsertTableRowAboveItem();
		}
	}
	#endregion
}
