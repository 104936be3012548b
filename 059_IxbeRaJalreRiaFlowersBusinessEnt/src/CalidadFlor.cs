/*
 * Carries one flower-grade row of SI_FLOR_CALIDAD for data-contract serialization, with each
 * property tied to a column by its DatabaseColumn attribute.
 */
using System;
using System.Runtime.Serialization;
using GalviNor.Core.Data;

namespace IxbeRa.JalreRia.Flowers.BusinessEntities
{
	/// <summary>
	/// The key is the comma-separated pair SERIAL_FLOR and COD_GRADO, so one flower serial may
	/// appear once per grade code and both values are needed to identify a row.
	/// </summary>
	[DatabaseTable(Name="SI_FLOR_CALIDAD",
		PrimaryKey="SERIAL_FLOR,COD_GRADO")]
	[DataContract]
	public class CalidadFlor
	{
		[DataMember][DatabaseColumn(ColumnName = "FECHA_ACTUALIZACION", AllowNullValue = false)]
		public DateTime FECHA_ACTUALIZACION { get; set; }
		/// <summary>
		/// This is typed object here but string in VariedadFlor, so callers must cast it before
		/// comparing values across the two types.
		/// </summary>
		[DataMember][DatabaseColumn(ColumnName = "IND_ACT_REGISTRO", AllowNullValue = false)]
		public object IND_ACT_REGISTRO { get; set; }
		[DataMember][DatabaseColumn(ColumnName = "SERIAL_FLOR", AllowNullValue = false)]
		public string SERIAL_FLOR { get; set; }
		[DataMember][DatabaseColumn(ColumnName = "COD_FLOR", AllowNullValue = false)]
		public string COD_FLOR { get; set; }
		[DataMember][DatabaseColumn(ColumnName = "COD_GRADO", AllowNullValue = false)]
		public string COD_GRADO { get; set; }
		[DataMember][DatabaseColumn(ColumnName = "NOMBRE_COMERCIAL", AllowNullValue = false)]
		public string NOMBRE_COMERCIAL { get; set; }
		[DataMember][DatabaseColumn(ColumnName = "DUNIDAD_COSTEO", AllowNullValue = true)]
		public string DUNIDAD_COSTEO { get; set; }
		[DataMember][DatabaseColumn(ColumnName = "NEMONICO", AllowNullValue = true)]
		public string NEMONICO { get; set; }
		[DataMember][DatabaseColumn(ColumnName = "COD_BARRAS", AllowNullValue = true)]
		public string COD_BARRAS { get; set; }
		[DataMember][DatabaseColumn(ColumnName = "ORDEN_GRADO", AllowNullValue = true)]
		public int? ORDEN_GRADO { get; set; }
	}
}
