/*
 * Defines a sales order line as a plain data class. Each property carries DataMember for
 * data-contract serialization, and all but Product also carry a DatabaseColumn attribute that ties
 * it to a column of the SI_PEDIDOS table. The class holds no logic, so its behavior comes from
 * code that reads these attributes.
 */
using IxbeRa.JalreRia.Products.BusinessEntities;
using System;
using System.Runtime.Serialization;
using GalviNor.Core.Data;

namespace IxbeRa.JalreRia.Sales.BusinessEntities
{
	/// <summary>
	/// Data-contract serialization includes only members marked DataMember, and every property here
	/// is marked.
	/// </summary>
	[DataContract]
	[DatabaseTable(Name = "SI_PEDIDOS", PrimaryKey = "OrderLineId")]
	public class OrderLine
	{
		[DatabaseColumn(ColumnName = "COMERCIA", AllowNullValue = false)]
		[DataMember]
		public String CustomerCode { get; set; }

		/// <summary>
		/// OrderTypeCode keeps the raw code from column TIPO, while the OrderType property below
		/// holds a typed value in its own column; nothing in this class keeps the two in step.
		/// </summary>
		[DataMember]
		[DatabaseColumn(ColumnName = "TIPO", AllowNullValue = false)]
		public String OrderTypeCode { get; set; }

		[DataMember]
		[DatabaseColumn(ColumnName = "OrderType", AllowNullValue = false)]
		public OrderType OrderType { get; set; }

		[DatabaseColumn(ColumnName = "SOPO", AllowNullValue = false)]
		[DataMember]
		public String OrderNumber { get; set; }

		[DatabaseColumn(ColumnName = "ITEM", AllowNullValue = true)]
		[DataMember]
		public String LineNumber { get; set; }

		[DatabaseColumn(ColumnName = "ProductCode", AllowNullValue = true)]
		[DataMember]
		public String ProductCode { get; set; }

		[DataMember]
		[DatabaseColumn(ColumnName = "NOMBRE", AllowNullValue = true)]
		public String Name { get; set; }

		/// <summary>
		/// Columns that allow null use nullable types here, so a missing value stays null rather
		/// than becoming 0.
		/// </summary>
		[DataMember]
		[DatabaseColumn(ColumnName = "UNITPORCAJ", AllowNullValue = true)]
		public int? UnitsPerBox { get; set; }

		[DatabaseColumn(ColumnName = "UNITARIO", AllowNullValue = true)]
		[DataMember]
		public Decimal? PricePerUnit { get; set; }

		/// <summary>
		/// Boxes is a plain int, matching AllowNullValue false; a line that never sets it holds 0.
		/// </summary>
		[DataMember]
		[DatabaseColumn(ColumnName = "BoxAsig", AllowNullValue = false)]
		public int Boxes { get; set; }

		[DatabaseColumn(ColumnName = "TIPCAJA", AllowNullValue = true)]
		[DataMember]
		public String BoxSizeCode { get; set; }

		[DataMember]
		[DatabaseColumn(ColumnName = "SLEEVE", AllowNullValue = true)]
		public String SleeveCode { get; set; }

		[DataMember]
		[DatabaseColumn(ColumnName = "TIPLABEL", AllowNullValue = true)]
		public String LabelCode { get; set; }

		[DatabaseColumn(ColumnName = "FOOD", AllowNullValue = true)]
		[DataMember]
		public String FoodCode { get; set; }

		[DataMember]
		[DatabaseColumn(ColumnName = "MISCELLANE", AllowNullValue = true)]
		public String MisCode { get; set; }

		[DataMember]
		[DatabaseColumn(ColumnName = "UPC", AllowNullValue = true)]
		public String Upc { get; set; }

		[DatabaseColumn(ColumnName = "SLOT", AllowNullValue = true)]
		[DataMember]
		public String Slot { get; set; }

		[DataMember]
		[DatabaseColumn(ColumnName = "Comments", AllowNullValue = true)]
		public String Comments { get; set; }

		[DatabaseColumn(ColumnName = "COMCCOD", AllowNullValue = true)]
		[DataMember]
		public String ComCcod { get; set; }

		[DataMember]
		[DatabaseColumn(ColumnName = "DateModified", AllowNullValue = true)]
		public DateTime DateModified { get; set; }

		[DataMember]
		[DatabaseColumn(ColumnName = "FechaAsignacion", AllowNullValue = true)]
		public DateTime? DateAssigned { get; set; }

		[DatabaseColumn(ColumnName = "FechaFin", AllowNullValue = true)]
		[DataMember]
		public DateTime? DueUP { get; set; }

		/// <summary>
		/// Product has no DatabaseColumn attribute, so it is serialized with the line but is not
		/// tied to a column of this table.
		/// </summary>
		[DataMember]
		public ProductBox Product { get; set; }
	}
}
