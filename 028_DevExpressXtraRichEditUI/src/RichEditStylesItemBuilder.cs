/*
 * Builds the styles bar items, which here is a single change-style item made by a virtual factory
 * that subclasses can override.
 */
using System.Collections.Generic;
using DevExpress.XtraBars;
using DevExpress.XtraRichEdit.Commands;
using DevExpress.Utils.Commands;

namespace DevExpress.XtraRichEdit.UI {
	#region RichEditStylesItemBuilder
	public class RichEditStylesItemBuilder : DevExpress.XtraBars.Commands.CommandBasedBarItemBuilder {
		public override void PopulateItems(List<BarItem> items) {
			items.Add(CreateChangeStyleItem());
		}
		protected virtual BarItem CreateChangeStyleItem() {
			return new ChangeStyleItem();
		}
	}
	#endregion
}
