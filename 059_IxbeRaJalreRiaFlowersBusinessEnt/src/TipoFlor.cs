/*
 * Maps one row of the SI_FLOR table, keyed by SERIAL_FLOR, to a property bag. The same object can
 * travel two ways: through the GalviNor data layer, which reads the DatabaseTable and
 * DatabaseColumn attributes, and through data-contract serialization, which reads DataContract and
 * DataMember. Each public property reads and writes one private field with no checks or
 * conversions. Property names repeat the column names exactly, so both mappings use the same names
 * for the same values.
 */
namespace IxbeRa.JalreRia.Flowers.BusinessEntities
{
    using System;
    using System.Runtime.Serialization;
    using GalviNor.Core.Data;

    /// <summary>
    /// All twenty-four properties are marked DataMember, so none is left out of serialization, and
    /// each one also names its own column.
    /// </summary>
    [DataContract]
    [DatabaseTable(Name = "SI_FLOR", PrimaryKey = "SERIAL_FLOR")]
    public class TipoFlor
    {
        /// <summary>
        /// Backing fields start at their type defaults. Strings start as null, non-nullable
        /// decimals as zero, and fechaActualizacion as DateTime.MinValue. An instance created in
        /// code but never filled still holds these values.
        /// </summary>
        private string serialFlor;
        private DateTime fechaActualizacion;
        private string indActRegistro;
        private string codFlor;
        private string nombre;
        private string dTipoFlor;
        private decimal taLlosRamo;
        private decimal taLlosUnidadCosteo;
        private string codEquivalenciaMercadeo;
        private string dUnidadCosteo;
        private string dTipoManejo;
        private decimal unidadesCaja;
        private string posicionArancelaria;
        private string posicionArancelariaNal;
        private string posicionArancelariaExt;
        /// <summary>
        /// precioRepresentativo is decimal?, as is factorConversion, so a column mapped with
        /// AllowNullValue = true can stay null instead of collapsing to zero.
        /// </summary>
        private decimal? precioRepresentativo;
        private string dgrupoFlorFiestaComercial;
        private decimal gramosRamo;
        private string manejoAreaSiembra;
        private string codigoUsda;
        private string tipoCodigo;
        private string referenciaComercial;
        private decimal? factorConversion;
        private string codFlorTecnico;

        /// <summary>
        /// SERIAL_FLOR is the column named as PrimaryKey on the table attribute. The setter does
        /// not check it, so an empty or null key is accepted here.
        /// </summary>
        [DataMember]
        [DatabaseColumn(ColumnName = "SERIAL_FLOR", AllowNullValue = false)]
        public string SERIAL_FLOR
        {
            get { return this.serialFlor; }
            set { this.serialFlor = value; }
        }

        /// <summary>
        /// FECHA_ACTUALIZACION is a non-nullable DateTime, so a value that was never assigned reads
        /// back as DateTime.MinValue rather than null.
        /// </summary>
        [DataMember]
        [DatabaseColumn(ColumnName = "FECHA_ACTUALIZACION", AllowNullValue = false)]
        public DateTime FECHA_ACTUALIZACION
        {
            get { return this.fechaActualizacion; }
            set { this.fechaActualizacion = value; }
        }

        /// <summary>
        /// AllowNullValue = false on a string column is declared only for the mapping. The C#
        /// property itself still accepts and returns null.
        /// </summary>
        [DataMember]
        [DatabaseColumn(ColumnName = "IND_ACT_REGISTRO", AllowNullValue = false)]
        public string IND_ACT_REGISTRO
        {
            get { return this.indActRegistro; }
            set { this.indActRegistro = value; }
        }

        [DataMember]
        [DatabaseColumn(ColumnName = "COD_FLOR", AllowNullValue = false)]
        public string COD_FLOR
        {
            get { return this.codFlor; }
            set { this.codFlor = value; }
        }

        [DataMember]
        [DatabaseColumn(ColumnName = "NOMBRE", AllowNullValue = false)]
        public string NOMBRE
        {
            get { return this.nombre; }
            set { this.nombre = value; }
        }

        [DataMember]
        [DatabaseColumn(ColumnName = "DTIPO_FLOR", AllowNullValue = false)]
        public string DTIPO_FLOR
        {
            get { return this.dTipoFlor; }
            set { this.dTipoFlor = value; }
        }

        /// <summary>
        /// TALLOS_RAMO, TALLOS_UNIDAD_COSTEO, UNIDADES_CAJA and GRAMOS_RAMO are plain decimal,
        /// which matches their AllowNullValue = false. Nothing here stops a zero or negative value
        /// from being set.
        /// </summary>
        [DataMember]
        [DatabaseColumn(ColumnName = "TALLOS_RAMO", AllowNullValue = false)]
        public decimal TALLOS_RAMO
        {
            get { return this.taLlosRamo; }
            set { this.taLlosRamo = value; }
        }

        [DataMember]
        [DatabaseColumn(ColumnName = "TALLOS_UNIDAD_COSTEO", AllowNullValue = false)]
        public decimal TALLOS_UNIDAD_COSTEO
        {
            get { return this.taLlosUnidadCosteo; }
            set { this.taLlosUnidadCosteo = value; }
        }

        /// <summary>
        /// String codes such as COD_EQUIVALENCIA_MERCADEO pass through unchanged. The setter does
        /// no trimming, casing or length check.
        /// </summary>
        [DataMember]
        [DatabaseColumn(ColumnName = "COD_EQUIVALENCIA_MERCADEO", AllowNullValue = false)]
        public string COD_EQUIVALENCIA_MERCADEO
        {
            get { return this.codEquivalenciaMercadeo; }
            set { this.codEquivalenciaMercadeo = value; }
        }

        [DataMember]
        [DatabaseColumn(ColumnName = "DUNIDAD_COSTEO", AllowNullValue = false)]
        public string DUNIDAD_COSTEO
        {
            get { return this.dUnidadCosteo; }
            set { this.dUnidadCosteo = value; }
        }

        [DataMember]
        [DatabaseColumn(ColumnName = "DTIPO_MANEJO", AllowNullValue = false)]
        public string DTIPO_MANEJO
        {
            get { return this.dTipoManejo; }
            set { this.dTipoManejo = value; }
        }

        [DataMember]
        [DatabaseColumn(ColumnName = "UNIDADES_CAJA", AllowNullValue = false)]
        public decimal UNIDADES_CAJA
        {
            get { return this.unidadesCaja; }
            set { this.unidadesCaja = value; }
        }

        [DataMember]
        [DatabaseColumn(ColumnName = "POSICION_ARANCELARIA", AllowNullValue = false)]
        public string POSICION_ARANCELARIA
        {
            get { return this.posicionArancelaria; }
            set { this.posicionArancelaria = value; }
        }

        [DataMember]
        [DatabaseColumn(ColumnName = "POSICION_ARANCELARIA_NAL", AllowNullValue = false)]
        public string POSICION_ARANCELARIA_NAL
        {
            get { return this.posicionArancelariaNal; }
            set { this.posicionArancelariaNal = value; }
        }

        [DataMember]
        [DatabaseColumn(ColumnName = "POSICION_ARANCELARIA_EXT", AllowNullValue = false)]
        public string POSICION_ARANCELARIA_EXT
        {
            get { return this.posicionArancelariaExt; }
            set { this.posicionArancelariaExt = value; }
        }

        /// <summary>
        /// PRECIO_REPRESENTATIVO is the first column declared nullable. From here on the mapping
        /// mixes nullable columns with non-nullable ones such as GRAMOS_RAMO and
        /// MANEJO_AREA_SIEMBRA, so the flag must be checked per property.
        /// </summary>
        [DataMember]
        [DatabaseColumn(ColumnName = "PRECIO_REPRESENTATIVO", AllowNullValue = true)]
        public decimal? PRECIO_REPRESENTATIVO
        {
            get { return this.precioRepresentativo; }
            set { this.precioRepresentativo = value; }
        }

        [DataMember]
        [DatabaseColumn(ColumnName = "DGRUPOFLOR_FIESTA_COMERCIAL", AllowNullValue = true)]
        public string DGRUPOFLOR_FIESTA_COMERCIAL
        {
            get { return this.dgrupoFlorFiestaComercial; }
            set { this.dgrupoFlorFiestaComercial = value; }
        }

        [DataMember]
        [DatabaseColumn(ColumnName = "GRAMOS_RAMO", AllowNullValue = false)]
        public decimal GRAMOS_RAMO
        {
            get { return this.gramosRamo; }
            set { this.gramosRamo = value; }
        }

        [DataMember]
        [DatabaseColumn(ColumnName = "MANEJO_AREA_SIEMBRA", AllowNullValue = false)]
        public string MANEJO_AREA_SIEMBRA
        {
            get { return this.manejoAreaSiembra; }
            set { this.manejoAreaSiembra = value; }
        }

        /// <summary>
        /// CODIGO_USDA, TIPO_CODIGO, REFERENCIA_COMERCIAL, FACTOR_CONVERSION and COD_FLOR_TECNICO
        /// are all declared with AllowNullValue = true, so a record may leave any of them unset.
        /// </summary>
        [DataMember]
        [DatabaseColumn(ColumnName = "CODIGO_USDA", AllowNullValue = true)]
        public string CODIGO_USDA
        {
            get { return this.codigoUsda; }
            set { this.codigoUsda = value; }
        }

        [DataMember]
        [DatabaseColumn(ColumnName = "TIPO_CODIGO", AllowNullValue = true)]
        public string TIPO_CODIGO
        {
            get { return this.tipoCodigo; }
            set { this.tipoCodigo = value; }
        }

        [DataMember]
        [DatabaseColumn(ColumnName = "REFERENCIA_COMERCIAL", AllowNullValue = true)]
        public string REFERENCIA_COMERCIAL
        {
            get { return this.referenciaComercial; }
            set { this.referenciaComercial = value; }
        }

        /// <summary>
        /// FACTOR_CONVERSION being nullable lets a caller tell an absent factor from a factor of
        /// zero. For example, null means no value was stored, while 0m is a real zero factor.
        /// </summary>
        [DataMember]
        [DatabaseColumn(ColumnName = "FACTOR_CONVERSION", AllowNullValue = true)]
        public decimal? FACTOR_CONVERSION
        {
            get { return this.factorConversion; }
            set { this.factorConversion = value; }
        }

        [DataMember]
        [DatabaseColumn(ColumnName = "COD_FLOR_TECNICO", AllowNullValue = true)]
        public string COD_FLOR_TECNICO
        {
            get { return this.codFlorTecnico; }
            set { this.codFlorTecnico = value; }
        }
    }
}
