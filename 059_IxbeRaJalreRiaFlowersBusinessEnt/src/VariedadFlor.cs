/*
 * Holds one variety row as a serializable entity: a core of required codes, names, price and
 * vegetative period, followed by optional grouping, cost, analysis and investment columns. It
 * shares column names with the other entities: COD_COLOR with ColorFlor and ColorMasUno with
 * AllocationsDiaTotal.
 */
using System;
using System.Runtime.Serialization;
using GalviNor.Core.Data;

namespace IxbeRa.JalreRia.Flowers.BusinessEntities
{
	/// <summary>
	/// Rows map to SI_VARIEDAD and are identified by SERIAL_VARIEDAD alone, so updates and
	/// deletes through this type match on that column only.
	/// </summary>
	[DatabaseTable(Name="SI_VARIEDAD",
		PrimaryKey="SERIAL_VARIEDAD")]
	[DataContract]
	public class VariedadFlor
	{
		/// <summary>
		/// This ties the variety to a flower through the same column CalidadFlor keys on, but it is
		/// not part of this type's key.
		/// </summary>
		[DataMember][DatabaseColumn(ColumnName = "SERIAL_FLOR", AllowNullValue = false)]
		public string SERIAL_FLOR { get; set; }
		[DataMember][DatabaseColumn(ColumnName = "SERIAL_VARIEDAD", AllowNullValue = false)]
		public string SERIAL_VARIEDAD { get; set; }
		/// <summary>
		/// This is a string here, whereas CalidadFlor and ColorFlor type the same column as object.
		/// </summary>
		[DataMember][DatabaseColumn(ColumnName = "IND_ACT_REGISTRO", AllowNullValue = false)]
		public string IND_ACT_REGISTRO { get; set; }
		/// <summary>
		/// This is a non-nullable DateTime, so an instance built in code holds DateTime.MinValue
		/// until it is set.
		/// </summary>
		[DataMember][DatabaseColumn(ColumnName = "FECHA_ACTUALIZACION", AllowNullValue = false)]
		public DateTime FECHA_ACTUALIZACION { get; set; }
		[DataMember][DatabaseColumn(ColumnName = "COD_VARIEDAD", AllowNullValue = false)]
		public string COD_VARIEDAD { get; set; }
		[DataMember][DatabaseColumn(ColumnName = "GRUPO_VARIEDAD", AllowNullValue = false)]
		public string GRUPO_VARIEDAD { get; set; }
		[DataMember][DatabaseColumn(ColumnName = "NOMBRE", AllowNullValue = false)]
		public string NOMBRE { get; set; }
		[DataMember][DatabaseColumn(ColumnName = "COD_MERCADEO", AllowNullValue = true)]
		public string COD_MERCADEO { get; set; }
		/// <summary>
		/// PRECIO_REPRESENTATIVO and PERIODO_VEGETATIVO are non-nullable decimals, so a new
		/// instance holds 0 in each, which cannot be told apart from a stored zero.
		/// </summary>
		[DataMember][DatabaseColumn(ColumnName = "PRECIO_REPRESENTATIVO", AllowNullValue = false)]
		public decimal PRECIO_REPRESENTATIVO { get; set; }
		[DataMember][DatabaseColumn(ColumnName = "PERIODO_VEGETATIVO", AllowNullValue = false)]
		public decimal PERIODO_VEGETATIVO { get; set; }
		[DataMember][DatabaseColumn(ColumnName = "COD_COLOR", AllowNullValue = false)]
		public string COD_COLOR { get; set; }
		[DataMember][DatabaseColumn(ColumnName = "COD_GRUPO", AllowNullValue = false)]
		public string COD_GRUPO { get; set; }
		[DataMember][DatabaseColumn(ColumnName = "COD_AGRUPA_DOS", AllowNullValue = true)]
		public string COD_AGRUPA_DOS { get; set; }
		[DataMember][DatabaseColumn(ColumnName = "COD_AGRUPA_TRES", AllowNullValue = true)]
		public string COD_AGRUPA_TRES { get; set; }
		[DataMember][DatabaseColumn(ColumnName = "NUMERO_GRUPO_COLOR", AllowNullValue = true)]
		public string NUMERO_GRUPO_COLOR { get; set; }
		[DataMember][DatabaseColumn(ColumnName = "CODIGO_COSTOS", AllowNullValue = true)]
		public string CODIGO_COSTOS { get; set; }
		[DataMember][DatabaseColumn(ColumnName = "TIPO_CODIGO", AllowNullValue = true)]
		public string TIPO_CODIGO { get; set; }
		[DataMember][DatabaseColumn(ColumnName = "IND_SOLIDO", AllowNullValue = true)]
		public string IND_SOLIDO { get; set; }
		/// <summary>
		/// These are nullable decimals, unlike the two above, so null marks a missing value and
		/// stays distinct from 0. The same holds for the reinvestment and investment amounts that
		/// follow.
		/// </summary>
		[DataMember][DatabaseColumn(ColumnName = "ORDEN_CONSULTA", AllowNullValue = true)]
		public decimal? ORDEN_CONSULTA { get; set; }
		[DataMember][DatabaseColumn(ColumnName = "VALOR_REINVERSION_MC", AllowNullValue = true)]
		public decimal? VALOR_REINVERSION_MC { get; set; }
		[DataMember][DatabaseColumn(ColumnName = "VALOR_INVERSION_MC", AllowNullValue = true)]
		public decimal? VALOR_INVERSION_MC { get; set; }
		/// <summary>
		/// Three parallel group and subgroup pairs follow. The first pair has no suffix and the
		/// others end in _02 and _03, and all of them are optional strings.
		/// </summary>
		[DataMember][DatabaseColumn(ColumnName = "GRUPO_ANALISIS", AllowNullValue = true)]
		public string GRUPO_ANALISIS { get; set; }
		[DataMember][DatabaseColumn(ColumnName = "SUBGRUPO_ANALISIS", AllowNullValue = true)]
		public string SUBGRUPO_ANALISIS { get; set; }
		[DataMember][DatabaseColumn(ColumnName = "GRUPO_ANALISIS_02", AllowNullValue = true)]
		public string GRUPO_ANALISIS_02 { get; set; }
		[DataMember][DatabaseColumn(ColumnName = "SUBGRUPO_ANALISIS_02", AllowNullValue = true)]
		public string SUBGRUPO_ANALISIS_02 { get; set; }
		[DataMember][DatabaseColumn(ColumnName = "GRUPO_ANALISIS_03", AllowNullValue = true)]
		public string GRUPO_ANALISIS_03 { get; set; }
		[DataMember][DatabaseColumn(ColumnName = "SUBGRUPO_ANALISIS_03", AllowNullValue = true)]
		public string SUBGRUPO_ANALISIS_03 { get; set; }
		[DataMember][DatabaseColumn(ColumnName = "COD_VARIEDAD_TECNICO", AllowNullValue = true)]
		public string COD_VARIEDAD_TECNICO { get; set; }
		[DataMember][DatabaseColumn(ColumnName = "COLOR_VARIEDAD_TECNICO", AllowNullValue = true)]
		public string COLOR_VARIEDAD_TECNICO { get; set; }
		[DataMember][DatabaseColumn(ColumnName = "VARIEDAD_SILLOG", AllowNullValue = true)]
		public string VARIEDAD_SILLOG { get; set; }
		/// <summary>
		/// The property name Color_Mas_1 differs from its ColorMasUno column. The attribute binds
		/// it to that column, but a DataMember without a Name serializes it as Color_Mas_1, while
		/// AllocationsDiaTotal names its member for the same column ColorMasUno.
		/// </summary>
		[DataMember][DatabaseColumn(ColumnName = "ColorMasUno", AllowNullValue = true)]
		public string Color_Mas_1 { get; set; }
		[DataMember][DatabaseColumn(ColumnName = "VALOR_REINVERSION_DIFERIDA_MC", AllowNullValue = true)]
		public decimal? VALOR_REINVERSION_DIFERIDA_MC { get; set; }
	}
}
