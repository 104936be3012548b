namespace IxbeRa.JalreRia.Flowers.BusinessEntities
{
    using System.Runtime.Serialization;
    using GalviNor.Core.Data;

    /// <summary>
    /// Thin record for SI_VARIEDAD that carries only the flower serial and color fields; its
    /// declared key SERIAL_VARIEDAD is not among the mapped properties.
    /// </summary>
    [DataContract]
    [DatabaseTable(Name = "SI_VARIEDAD", PrimaryKey = "SERIAL_VARIEDAD")]
    public class ThinVariedadFlor
    {
        private string serialFlor;
        private string codColor;
        private string colorMas1;

        [DataMember]
        [DatabaseColumn(ColumnName = "SERIAL_FLOR", AllowNullValue = false)]
        public string SERIAL_FLOR
        {
            get { return this.serialFlor; }
            set { this.serialFlor = value; }
        }

        [DataMember]
        [DatabaseColumn(ColumnName = "COD_COLOR", AllowNullValue = false)]
        public string COD_COLOR
        {
            get { return this.codColor; }
            set { this.codColor = value; }
        }

        /// <summary>
        /// The property name differs from its column "ColorMasUno", so the serialized member is
        /// Color_Mas_1 while the table column keeps the other spelling.
        /// </summary>
        [DataMember]
        [DatabaseColumn(ColumnName = "ColorMasUno", AllowNullValue = true)]
        public string Color_Mas_1
        {
            get { return this.colorMas1; }
            set { this.colorMas1 = value; }
        }
    }
}
