/*
 * Carries one row of the AllocationsDiaTotal source for data-contract serialization, with each
 * property tied to a column by its DatabaseColumn attribute; unlike the other entities here, its
 * table attribute names no primary key.
 */
using System;
using GalviNor.Core.Data;
using System.Runtime.Serialization;

namespace IxbeRa.JalreRia.Flowers.BusinessEntities
{
	[DataContract]
	[DatabaseTable(Name = "AllocationsDiaTotal")]
	public class AllocationsDiaTotal
	{
		[DataMember][DatabaseColumn(ColumnName = "Flor", AllowNullValue = true)]
		public string Flor { get; set; }
		[DataMember][DatabaseColumn(ColumnName = "ColorMasUno", AllowNullValue = true)]
		public string ColorMasUno { get; set; }
		[DataMember][DatabaseColumn(ColumnName = "Color", AllowNullValue = true)]
		public string Color { get; set; }
		/// <summary>
		/// Semana and Week map two separate columns whose names differ only in case, and only Week
		/// is a plain int declared non-nullable.
		/// </summary>
		[DataMember][DatabaseColumn(ColumnName = "semana", AllowNullValue = true)]
		public int? Semana { get; set; }
		[DataMember][DatabaseColumn(ColumnName = "week", AllowNullValue = false)]
		public int Week { get; set; }
		[DataMember][DatabaseColumn(ColumnName = "Comercia", AllowNullValue = true)]
		public string Comercia { get; set; }
		[DataMember][DatabaseColumn(ColumnName = "DiaPronost", AllowNullValue = true)]
		public DateTime? DiaPronost { get; set; }
		[DataMember][DatabaseColumn(ColumnName = "CuotaTallos", AllowNullValue = true)]
		public double? CuotaTallos { get; set; }
	}
}
