/*
 * Builds the zoom bar items by appending a zoom-out item and then a zoom-in item to the caller's
 * list. Each comes from an overridable factory.
 */
using System.Collections.Generic;
using DevExpress.XtraBars;
using DevExpress.XtraRichEdit.Commands;
using DevExpress.Utils.Commands;

namespace DevExpress.XtraRichEdit.UI {
	#region RichEditZoomItemBuilder
	public class RichEditZoomItemBuilder : DevExpress.XtraBars.Commands.CommandBasedBarItemBuilder {
		/// <summary>
		/// The list order comes from these calls, so zoom-out is first even though the zoom-in
		/// factory is declared first.
		/// </summary>
		public override void PopulateItems(List<BarItem> items) {
			items.Add(CreateZoomOutItem());
			items.Add(CreateZoomInItem());
		}
		protected virtual BarItem CreateZoomInItem() {
			return new ZoomInItem();
		}
		protected virtual BarItem CreateZoomOutItem() {
			return new ZoomOutItem();
		}
	}
	#endregion
}
