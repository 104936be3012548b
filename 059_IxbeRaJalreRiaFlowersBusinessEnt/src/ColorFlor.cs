/*
 * Carries one color row of the vwColoresDeFlores source, keyed by COD_COLOR, the same column name
 * VariedadFlor uses for a variety's color; RGB is kept as a string and IND_ACT_REGISTRO as object.
 */
using System.Runtime.Serialization;
using GalviNor.Core.Data;

namespace IxbeRa.JalreRia.Flowers.BusinessEntities
{
	[DatabaseTable(Name="vwColoresDeFlores",
		PrimaryKey="COD_COLOR")]
	[DataContract]
	public class ColorFlor
	{
		[DataMember][DatabaseColumn(ColumnName = "COD_COLOR", AllowNullValue = false)]
		public string COD_COLOR { get; set; }
		[DataMember][DatabaseColumn(ColumnName = "NOMBRE", AllowNullValue = false)]
		public string NOMBRE { get; set; }
		[DataMember][DatabaseColumn(ColumnName = "RGB", AllowNullValue = false)]
		public string RGB { get; set; }
		[DataMember][DatabaseColumn(ColumnName = "IND_ACT_REGISTRO", AllowNullValue = false)]
		public object IND_ACT_REGISTRO { get; set; }
	}
}
