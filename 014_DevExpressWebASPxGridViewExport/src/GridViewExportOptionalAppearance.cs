/*
 * Gives an exported grid appearance a three-state Enabled switch, stored in view state, and
 * carries that switch along whenever styles are copied or merged.
 */
namespace DevExpress.Web.ASPxGridView.Export {
	using System.ComponentModel;
	using System.Drawing.Imaging;

	using DevExpress.Data;
	using DevExpress.Data.Utils;
	using DevExpress.XtraPrinting;
	using DevExpress.Utils.Text.Internal;

	using DevExpress.Web.ASPxClasses;
	using DevExpress.Web.ASPxClasses.Internal;
	using DevExpress.Web.ASPxClasses.Export;
	using DevExpress.Web.ASPxEditors;
	using DevExpress.Web.ASPxEditors.Export;
	using System.Web;
	using System.Web.UI;
	using System.Web.UI.WebControls;
	using DevExpress.XtraPrinting.Export.Web;


	public class GridViewExportOptionalAppearance: GridViewExportAppearance {
		[
		Description("Gets or sets a value that specifies whether the grid's alternating row cells should have a specific appearance within an exported report."),
		DefaultValue(DefaultBoolean.Default), 
		NotifyParentProperty(true),
		]
		public DefaultBoolean Enabled {
			// Reads back DefaultBoolean.Default when nothing has been stored under the "Enabled"
			// key.
			get { return (DefaultBoolean)ViewStateUtils.GetEnumProperty(ViewState, "Enabled", DefaultBoolean.Default); }
			set { ViewStateUtils.SetEnumProperty(ViewState, "Enabled", DefaultBoolean.Default, value); }
		}
		public override void CopyFrom(Style style) {
			base.CopyFrom(style);
			GridViewExportOptionalAppearance appearance = style as GridViewExportOptionalAppearance;
			// A plain Style or a non-optional appearance only contributes the base properties, so
			// Enabled keeps its current value.
			if(appearance == null) return;
			Enabled = appearance.Enabled;
		}
		public override void MergeWith(Style style) {
			base.MergeWith(style);
			GridViewExportOptionalAppearance appearance = style as GridViewExportOptionalAppearance;
			if(appearance == null) return;
			// An explicit True or False here wins the merge; only Default takes the other
			// appearance's value, which may itself be Default.
			if(Enabled == DefaultBoolean.Default) 
				Enabled = appearance.Enabled;
		}
	}
}
