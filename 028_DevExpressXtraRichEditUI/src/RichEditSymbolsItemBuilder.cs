/*
 * Builds the symbols bar items, which here is one insert-symbol item returned by the overridable
 * CreateInsertSymbolsItem factory.
 */
using System.Collections.Generic;
using DevExpress.XtraBars;
using DevExpress.XtraRichEdit.Commands;
using DevExpress.Utils.Commands;

namespace DevExpress.XtraRichEdit.UI {
	#region RichEditSymbolsItemBuilder
	public class RichEditSymbolsItemBuilder : DevExpress.XtraBars.Commands.CommandBasedBarItemBuilder {
		public override void PopulateItems(List<BarItem> items) {
			items.Add(CreateInsertSymbolsItem());
		}
		protected virtual BarItem CreateInsertSymbolsItem() {
			return new InsertSymbolItem();
		}
	}
	#endregion
}
