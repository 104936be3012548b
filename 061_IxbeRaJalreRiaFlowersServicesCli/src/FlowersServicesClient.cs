namespace IxbeRa.JalreRia.Flowers.ServicesClient
{
    using System.Runtime.Serialization;
    using System;
    
    
    /// <summary>
    /// Holds the data contracts of the flowers service.
    /// </summary>
    public class FlowersServicesClient {

    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "3.0.0.0")]
    [System.Runtime.Serialization.DataContractAttribute(Name="TipoFlor", Namespace="http://schemas.datacontract.org/2004/07/IxbeRa.JalreRia.Flowers.BusinessE" +
        "ntities")]
    public class TipoFlor : object, System.Runtime.Serialization.IExtensibleDataObject {
        
        private System.Runtime.Serialization.ExtensionDataObject extensionDataField;

        private string CODIGO_USDAField;

        private string COD_EQUIVALENCIA_MERCADEOField;

        private string COD_FLORField;

        private string COD_FLOR_TECNICOField;

        private string DGRUPOFLOR_FIESTA_COMERCIALField;

        private string DTIPO_FLORField;

        private string DTIPO_MANEJOField;

        private string DUNIDAD_COSTEOField;

        private System.Nullable<decimal> FACTOR_CONVERSIONField;

        private System.DateTime FECHA_ACTUALIZACIONField;

        private decimal GRAMOS_RAMOField;

        private string IND_ACT_REGISTROField;

        private string MANEJO_AREA_SIEMBRAField;

        private string NOMBREField;

        private string POSICION_ARANCELARIAField;

        private string POSICION_ARANCELARIA_EXTField;

        private string POSICION_ARANCELARIA_NALField;

        private System.Nullable<decimal> PRECIO_REPRESENTATIVOField;

        private string REFERENCIA_COMERCIALField;

        private string SERIAL_FLORField;

        private decimal TALLOS_RAMOField;

        private decimal TALLOS_UNIDAD_COSTEOField;

        private string TIPO_CODIGOField;

        private decimal UNIDADES_CAJAField;

        /// <summary>
        /// Gets or sets the extension data.
        /// </summary>
        public System.Runtime.Serialization.ExtensionDataObject ExtensionData {
            get {
                return this.extensionDataField;
            }
            set {
                this.extensionDataField = value;
            }
        }

        /// <summary>
        /// Gets or sets the cod usda.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string CODIGO_USDA {
            get {
                return this.CODIGO_USDAField;
            }
            set {
                this.CODIGO_USDAField = value;
            }
        }

        /// <summary>
        /// Gets or sets the cod equivalencia mercadeo.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string COD_EQUIVALENCIA_MERCADEO {
            get {
                return this.COD_EQUIVALENCIA_MERCADEOField;
            }
            set {
                this.COD_EQUIVALENCIA_MERCADEOField = value;
            }
        }

        /// <summary>
        /// Gets or sets the cod flor.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string COD_FLOR {
            get {
                return this.COD_FLORField;
            }
            set {
                this.COD_FLORField = value;
            }
        }
        
        /// <summary>
        /// Gets or sets the cod flor tecnico.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string COD_FLOR_TECNICO {
            get {
                return this.COD_FLOR_TECNICOField;
            }
            set {
                this.COD_FLOR_TECNICOField = value;
            }
        }
        
        /// <summary>
        /// Gets or sets the dgrupoflor fiesta comercial.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string DGRUPOFLOR_FIESTA_COMERCIAL {
            get {
                return this.DGRUPOFLOR_FIESTA_COMERCIALField;
            }
            set {
                this.DGRUPOFLOR_FIESTA_COMERCIALField = value;
            }
        }
        
        /// <summary>
        /// Gets or sets the dtipo_ flor.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string DTIPO_FLOR {
            get {
                return this.DTIPO_FLORField;
            }
            set {
                this.DTIPO_FLORField = value;
            }
        }
        
        /// <summary>
        /// Gets or sets the dtipo_ manejo.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string DTIPO_MANEJO {
            get {
                return this.DTIPO_MANEJOField;
            }
            set {
                this.DTIPO_MANEJOField = value;
            }
        }
        
        /// <summary>
        /// Gets or sets the dunidad costeo.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string DUNIDAD_COSTEO {
            get {
                return this.DUNIDAD_COSTEOField;
            }
            set {
                this.DUNIDAD_COSTEOField = value;
            }
        }
        
        /// <summary>
        /// Gets or sets the factor conversion.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.Nullable<decimal> FACTOR_CONVERSION {
            get {
                return this.FACTOR_CONVERSIONField;
            }
            set {
                this.FACTOR_CONVERSIONField = value;
            }
        }
        
        /// <summary>
        /// Gets or sets the fecha actualizacion.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.DateTime FECHA_ACTUALIZACION {
            get {
                return this.FECHA_ACTUALIZACIONField;
            }
            set {
                this.FECHA_ACTUALIZACIONField = value;
            }
        }
        
        /// <summary>
        /// Gets or sets the gramos ramo.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public decimal GRAMOS_RAMO {
            get {
                return this.GRAMOS_RAMOField;
            }
            set {
                this.GRAMOS_RAMOField = value;
            }
        }
        
        /// <summary>
        /// Gets or sets the ind act registro.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string IND_ACT_REGISTRO {
            get {
                return this.IND_ACT_REGISTROField;
            }
            set {
                this.IND_ACT_REGISTROField = value;
            }
        }
        
        /// <summary>
        /// Gets or sets the manejo area de la siembra.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string MANEJO_AREA_SIEMBRA {
            get {
                return this.MANEJO_AREA_SIEMBRAField;
            }
            set {
                this.MANEJO_AREA_SIEMBRAField = value;
            }
        }
        
        /// <summary>
        /// Gets or sets the nombre.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string NOMBRE {
            get {
                return this.NOMBREField;
            }
            set {
                this.NOMBREField = value;
            }
        }
        
        /// <summary>
        /// Gets or sets the posicion arancelaria.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string POSICION_ARANCELARIA {
            get {
                return this.POSICION_ARANCELARIAField;
            }
            set {
                this.POSICION_ARANCELARIAField = value;
            }
        }
        
        /// <summary>
        /// Gets or sets the posicion arancelaria ext.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string POSICION_ARANCELARIA_EXT {
            get {
                return this.POSICION_ARANCELARIA_EXTField;
            }
            set {
                this.POSICION_ARANCELARIA_EXTField = value;
            }
        }
        
        /// <summary>
        /// Gets or sets the posicion arancelaria nal.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string POSICION_ARANCELARIA_NAL {
            get {
                return this.POSICION_ARANCELARIA_NALField;
            }
            set {
                this.POSICION_ARANCELARIA_NALField = value;
            }
        }
        
        /// <summary>
        /// Gets or sets the precio representativo.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.Nullable<decimal> PRECIO_REPRESENTATIVO {
            get {
                return this.PRECIO_REPRESENTATIVOField;
            }
            set {
                this.PRECIO_REPRESENTATIVOField = value;
            }
        }
        
        /// <summary>
        /// Gets or sets the referencia comercial.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string REFERENCIA_COMERCIAL {
            get {
                return this.REFERENCIA_COMERCIALField;
            }
            set {
                this.REFERENCIA_COMERCIALField = value;
            }
        }
        
        /// <summary>
        /// Gets or sets the serial de la flor.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string SERIAL_FLOR {
            get {
                return this.SERIAL_FLORField;
            }
            set {
                this.SERIAL_FLORField = value;
            }
        }
        
        /// <summary>
        /// Gets or sets the tallos ramo.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public decimal TALLOS_RAMO {
            get {
                return this.TALLOS_RAMOField;
            }
            set {
                this.TALLOS_RAMOField = value;
            }
        }
        
        /// <summary>
        /// Gets or sets the tallos unidad costeo.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public decimal TALLOS_UNIDAD_COSTEO {
            get {
                return this.TALLOS_UNIDAD_COSTEOField;
            }
            set {
                this.TALLOS_UNIDAD_COSTEOField = value;
            }
        }
        
        /// <summary>
        /// Gets or sets the tipo codigo.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string TIPO_CODIGO {
            get {
                return this.TIPO_CODIGOField;
            }
            set {
                this.TIPO_CODIGOField = value;
            }
        }
        
        /// <summary>
        /// Gets or sets the unidades caja.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public decimal UNIDADES_CAJA {
            get {
                return this.UNIDADES_CAJAField;
            }
            set {
                this.UNIDADES_CAJAField = value;
            }
        }
    }

    /// <summary>
    /// Class that represents the ColorFlor data
    /// </summary>
    [System.Runtime.Serialization.DataContractAttribute(Name = "ColorFlor", Namespace = "http://schemas.datacontract.org/2004/07/IxbeRa.JalreRia.Flowers.BusinessE" +
        "ntities")]
    [System.Runtime.Serialization.KnownTypeAttribute(typeof(IxbeRa.JalreRia.Flowers.BusinessEntities.ThinVariedadFlor))]
    [System.Runtime.Serialization.KnownTypeAttribute(typeof(IxbeRa.JalreRia.Flowers.BusinessEntities.FlowerSpecification))]
    [System.Runtime.Serialization.KnownTypeAttribute(typeof(IxbeRa.JalreRia.Flowers.BusinessEntities.VariedadFlor))]
    [System.Runtime.Serialization.KnownTypeAttribute(typeof(IxbeRa.JalreRia.Flowers.BusinessEntities.ThinVariedadFlor[]))]
    [System.Runtime.Serialization.KnownTypeAttribute(typeof(IxbeRa.JalreRia.Flowers.BusinessEntities.FlowerSpecification[]))]
    [System.Runtime.Serialization.KnownTypeAttribute(typeof(IxbeRa.JalreRia.Flowers.BusinessEntities.VariedadFlor[]))]
    [System.Runtime.Serialization.KnownTypeAttribute(typeof(string[]))]
    [System.Runtime.Serialization.KnownTypeAttribute(typeof(IxbeRa.JalreRia.Flowers.BusinessEntities.TipoFlor[]))]
    [System.Runtime.Serialization.KnownTypeAttribute(typeof(IxbeRa.JalreRia.Flowers.BusinessEntities.CalidadFlor[]))]
    [System.Runtime.Serialization.KnownTypeAttribute(typeof(IxbeRa.JalreRia.Flowers.BusinessEntities.TipoFlor))]
    [System.Runtime.Serialization.KnownTypeAttribute(typeof(IxbeRa.JalreRia.Flowers.BusinessEntities.ColorFlor[]))]
    [System.Runtime.Serialization.KnownTypeAttribute(typeof(IxbeRa.JalreRia.Flowers.BusinessEntities.CalidadFlor))]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "3.0.0.0")]
    public class ColorFlor : object, System.Runtime.Serialization.IExtensibleDataObject {
        
        private System.Runtime.Serialization.ExtensionDataObject extensionDataField;

        private string COD_COLORField;

        private object IND_ACT_REGISTROField;

        private string NOMBREField;

        private string RGBField;

        /// <summary>
        /// Gets or sets the extension data.
        /// </summary>
        public System.Runtime.Serialization.ExtensionDataObject ExtensionData {
            get {
                return this.extensionDataField;
            }
            set {
                this.extensionDataField = value;
            }
        }

        /// <summary>
        /// Gets or sets the cod color.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string COD_COLOR {
            get {
                return this.COD_COLORField;
            }
            set {
                this.COD_COLORField = value;
            }
        }

        /// <summary>
        /// Gets or sets the ind act registro.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public object IND_ACT_REGISTRO {
            get {
                return this.IND_ACT_REGISTROField;
            }
            set {
                this.IND_ACT_REGISTROField = value;
            }
        }

        /// <summary>
        /// Gets or sets the nombre.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string NOMBRE {
            get {
                return this.NOMBREField;
            }
            set {
                this.NOMBREField = value;
            }
        }

        /// <summary>
        /// Gets or sets the rgb.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string RGB {
            get {
                return this.RGBField;
            }
            set {
                this.RGBField = value;
            }
        }
    }

    /// <summary>
    /// Class that represents the CalidadFlor data
    /// </summary>
    [System.Runtime.Serialization.DataContractAttribute(Name = "CalidadFlor", Namespace = "http://schemas.datacontract.org/2004/07/IxbeRa.JalreRia.Flowers.BusinessE" +
        "ntities")]
    [System.Runtime.Serialization.KnownTypeAttribute(typeof(IxbeRa.JalreRia.Flowers.BusinessEntities.TipoFlor[]))]
    [System.Runtime.Serialization.KnownTypeAttribute(typeof(IxbeRa.JalreRia.Flowers.BusinessEntities.CalidadFlor[]))]
    [System.Runtime.Serialization.KnownTypeAttribute(typeof(IxbeRa.JalreRia.Flowers.BusinessEntities.ColorFlor[]))]
    [System.Runtime.Serialization.KnownTypeAttribute(typeof(IxbeRa.JalreRia.Flowers.BusinessEntities.TipoFlor))]
    [System.Runtime.Serialization.KnownTypeAttribute(typeof(IxbeRa.JalreRia.Flowers.BusinessEntities.ColorFlor))]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.Runtime.Serialization.KnownTypeAttribute(typeof(IxbeRa.JalreRia.Flowers.BusinessEntities.VariedadFlor[]))]
    [System.Runtime.Serialization.KnownTypeAttribute(typeof(IxbeRa.JalreRia.Flowers.BusinessEntities.VariedadFlor))]
    [System.Runtime.Serialization.KnownTypeAttribute(typeof(IxbeRa.JalreRia.Flowers.BusinessEntities.ThinVariedadFlor[]))]
    [System.Runtime.Serialization.KnownTypeAttribute(typeof(IxbeRa.JalreRia.Flowers.BusinessEntities.ThinVariedadFlor))]
    [System.Runtime.Serialization.KnownTypeAttribute(typeof(IxbeRa.JalreRia.Flowers.BusinessEntities.FlowerSpecification))]
    [System.Runtime.Serialization.KnownTypeAttribute(typeof(IxbeRa.JalreRia.Flowers.BusinessEntities.FlowerSpecification[]))]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "3.0.0.0")]
    [System.Runtime.Serialization.KnownTypeAttribute(typeof(string[]))]
    public class CalidadFlor : object, System.Runtime.Serialization.IExtensibleDataObject {
        
        private System.Runtime.Serialization.ExtensionDataObject extensionDataField;

        private string COD_BARRASField;

        private string COD_FLORField;

        private string COD_GRADOField;

        private string DUNIDAD_COSTEOField;

        private System.DateTime FECHA_ACTUALIZACIONField;

        private object IND_ACT_REGISTROField;

        private string NEMONICOField;

        private string NOMBRE_COMERCIALField;

        private System.Nullable<int> ORDEN_GRADOField;

        private string SERIAL_FLORField;

        /// <summary>
        /// Gets or sets the extension data.
        /// </summary>
        public System.Runtime.Serialization.ExtensionDataObject ExtensionData {
            get {
                return this.extensionDataField;
            }
            set {
                this.extensionDataField = value;
            }
        }

        /// <summary>
        /// Gets or sets the cod barras.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string COD_BARRAS {
            get {
                return this.COD_BARRASField;
            }
            set {
                this.COD_BARRASField = value;
            }
        }
        
        /// <summary>
        /// Gets or sets the cod flor.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string COD_FLOR {
            get {
                return this.COD_FLORField;
            }
            set {
                this.COD_FLORField = value;
            }
        }
        
        /// <summary>
        /// Gets or sets the cod grado.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string COD_GRADO {
            get {
                return this.COD_GRADOField;
            }
            set {
                this.COD_GRADOField = value;
            }
        }
        
        /// <summary>
        /// Gets or sets the dunidad costeo.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string DUNIDAD_COSTEO {
            get {
                return this.DUNIDAD_COSTEOField;
            }
            set {
                this.DUNIDAD_COSTEOField = value;
            }
        }
        
        /// <summary>
        /// Gets or sets the fecha actualizacion.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.DateTime FECHA_ACTUALIZACION {
            get {
                return this.FECHA_ACTUALIZACIONField;
            }
            set {
                this.FECHA_ACTUALIZACIONField = value;
            }
        }
        
        /// <summary>
        /// Gets or sets the ind act registro.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public object IND_ACT_REGISTRO {
            get {
                return this.IND_ACT_REGISTROField;
            }
            set {
                this.IND_ACT_REGISTROField = value;
            }
        }
        
        /// <summary>
        /// Gets or sets the nemonico.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string NEMONICO {
            get {
                return this.NEMONICOField;
            }
            set {
                this.NEMONICOField = value;
            }
        }
        
        /// <summary>
        /// Gets or sets the nombre comercial.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string NOMBRE_COMERCIAL {
            get {
                return this.NOMBRE_COMERCIALField;
            }
            set {
                this.NOMBRE_COMERCIALField = value;
            }
        }
        
        /// <summary>
        /// Gets or sets the Orden grado.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public Nullable<int> ORDEN_GRADO {
            get {
                return this.ORDEN_GRADOField;
            }
            set {
                this.ORDEN_GRADOField = value;
            }
        }
        
        /// <summary>
        /// Gets or sets the serial flor.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string SERIAL_FLOR {
            get {
                return this.SERIAL_FLORField;
            }
            set {
                this.SERIAL_FLORField = value;
            }
        }
    }

    /// <summary>
    /// VariedadFlor
    /// </summary>
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "3.0.0.0")]
    [System.Runtime.Serialization.DataContractAttribute(Name="VariedadFlor", Namespace="http://schemas.datacontract.org/2004/07/IxbeRa.JalreRia.Flowers.BusinessE" +
        "ntities")]
    public class VariedadFlor : object, System.Runtime.Serialization.IExtensibleDataObject {
        
        private System.Runtime.Serialization.ExtensionDataObject extensionDataField;
        
        private string CODIGO_COSTOSField;
        
        private string COD_AGRUPA_DOSField;
        
        private string COD_AGRUPA_TRESField;
        
        private string COD_COLORField;
        
        private string COD_GRUPOField;
        
        private string COD_MERCADEOField;
        
        private string COD_VARIEDADField;
        
        private string COD_VARIEDAD_TECNICOField;
        
        private string COLOR_VARIEDAD_TECNICOField;
        
        private string Color_Mas_1Field;
        
        private System.DateTime FECHA_ACTUALIZACIONField;
        
        private string GRUPO_ANALISISField;
        
        private string GRUPO_ANALISIS_02Field;
        
        private string GRUPO_ANALISIS_03Field;
        
        private string GRUPO_VARIEDADField;
        
        private string IND_ACT_REGISTROField;
        
        private string IND_SOLIDOField;
        
        private string NOMBREField;
        
        private string NUMERO_GRUPO_COLORField;
        
        private System.Nullable<decimal> ORDEN_CONSULTAField;
        
        private decimal PERIODO_VEGETATIVOField;
        
        private decimal PRECIO_REPRESENTATIVOField;
        
        private string SERIAL_FLORField;
        
        private string SERIAL_VARIEDADField;
        
        private string SUBGRUPO_ANALISISField;
        
        private string SUBGRUPO_ANALISIS_02Field;
        
        private string SUBGRUPO_ANALISIS_03Field;
        
        private string TIPO_CODIGOField;
        
        private System.Nullable<decimal> VALOR_INVERSION_MCField;
        
        private System.Nullable<decimal> VALOR_REINVERSION_DIFERIDA_MCField;
        
        private System.Nullable<decimal> VALOR_REINVERSION_MCField;
        
        private string VARIEDAD_SILLOGField;
        
        /// <summary>
        /// Gets or sets the extension data.
        /// </summary>
        public System.Runtime.Serialization.ExtensionDataObject ExtensionData {
            get {
                return this.extensionDataField;
            }
            set {
                this.extensionDataField = value;
            }
        }
        
        /// <summary>
        /// Gets or sets the codigo costos.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string CODIGO_COSTOS {
            get {
                return this.CODIGO_COSTOSField;
            }
            set {
                this.CODIGO_COSTOSField = value;
            }
        }
        
        /// <summary>
        /// Gets or sets the cod agrupa dos.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string COD_AGRUPA_DOS {
            get {
                return this.COD_AGRUPA_DOSField;
            }
            set {
                this.COD_AGRUPA_DOSField = value;
            }
        }
        
        /// <summary>
        /// Gets or sets the cod agrupa tres.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string COD_AGRUPA_TRES {
            get {
                return this.COD_AGRUPA_TRESField;
            }
            set {
                this.COD_AGRUPA_TRESField = value;
            }
        }
        
        /// <summary>
        /// Gets or sets the cod color.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string COD_COLOR {
            get {
                return this.COD_COLORField;
            }
            set {
                this.COD_COLORField = value;
            }
        }
        
        /// <summary>
        /// Gets or sets the cod grupo.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string COD_GRUPO {
            get {
                return this.COD_GRUPOField;
            }
            set {
                this.COD_GRUPOField = value;
            }
        }
        
        /// <summary>
        /// Gets or sets the cod mercadeo.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string COD_MERCADEO {
            get {
                return this.COD_MERCADEOField;
            }
            set {
                this.COD_MERCADEOField = value;
            }
        }
        
        /// <summary>
        /// Gets or sets the cod variedad.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string COD_VARIEDAD {
            get {
                return this.COD_VARIEDADField;
            }
            set {
                this.COD_VARIEDADField = value;
            }
        }
        
        /// <summary>
        /// Gets or sets the cod variedad tecnico.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string COD_VARIEDAD_TECNICO {
            get {
                return this.COD_VARIEDAD_TECNICOField;
            }
            set {
                this.COD_VARIEDAD_TECNICOField = value;
            }
        }
        
        /// <summary>
        /// Gets or sets the color variedad tecnico.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string COLOR_VARIEDAD_TECNICO {
            get {
                return this.COLOR_VARIEDAD_TECNICOField;
            }
            set {
                this.COLOR_VARIEDAD_TECNICOField = value;
            }
        }
        
        /// <summary>
        /// Gets or sets the color mas 1.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string Color_Mas_1 {
            get {
                return this.Color_Mas_1Field;
            }
            set {
                this.Color_Mas_1Field = value;
            }
        }
        
        /// <summary>
        /// Gets or sets the fecha actualizacion.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.DateTime FECHA_ACTUALIZACION {
            get {
                return this.FECHA_ACTUALIZACIONField;
            }
            set {
                this.FECHA_ACTUALIZACIONField = value;
            }
        }
        
        /// <summary>
        /// Gets or sets the grupo analisis.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string GRUPO_ANALISIS {
            get {
                return this.GRUPO_ANALISISField;
            }
            set {
                this.GRUPO_ANALISISField = value;
            }
        }
        
        /// <summary>
        /// Gets or sets the grupo analisis 02.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string GRUPO_ANALISIS_02 {
            get {
                return this.GRUPO_ANALISIS_02Field;
            }
            set {
                this.GRUPO_ANALISIS_02Field = value;
            }
        }
        
        /// <summary>
        /// Gets or sets the grupo analisis 03.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string GRUPO_ANALISIS_03 {
            get {
                return this.GRUPO_ANALISIS_03Field;
            }
            set {
                this.GRUPO_ANALISIS_03Field = value;
            }
        }
        
        /// <summary>
        /// Gets or sets the grupo variedad.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string GRUPO_VARIEDAD {
            get {
                return this.GRUPO_VARIEDADField;
            }
            set {
                this.GRUPO_VARIEDADField = value;
            }
        }
        
        /// <summary>
        /// Gets or sets the ind act registro.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string IND_ACT_REGISTRO {
            get {
                return this.IND_ACT_REGISTROField;
            }
            set {
                this.IND_ACT_REGISTROField = value;
            }
        }
        
        /// <summary>
        /// Gets or sets the ind solido.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string IND_SOLIDO {
            get {
                return this.IND_SOLIDOField;
            }
            set {
                this.IND_SOLIDOField = value;
            }
        }
        
        /// <summary>
        /// Gets or sets the nombre.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string NOMBRE {
            get {
                return this.NOMBREField;
            }
            set {
                this.NOMBREField = value;
            }
        }
        
        /// <summary>
        /// Gets or sets the numero grupo color.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string NUMERO_GRUPO_COLOR {
            get {
                return this.NUMERO_GRUPO_COLORField;
            }
            set {
                this.NUMERO_GRUPO_COLORField = value;
            }
        }
        
        /// <summary>
        /// Gets or sets the orden consulta.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.Nullable<decimal> ORDEN_CONSULTA {
            get {
                return this.ORDEN_CONSULTAField;
            }
            set {
                this.ORDEN_CONSULTAField = value;
            }
        }
        
        /// <summary>
        /// Gets or sets the periodo vegetativo.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public decimal PERIODO_VEGETATIVO {
            get {
                return this.PERIODO_VEGETATIVOField;
            }
            set {
                this.PERIODO_VEGETATIVOField = value;
            }
        }
        
        /// <summary>
        /// Gets or sets the precio representativo.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public decimal PRECIO_REPRESENTATIVO {
            get {
                return this.PRECIO_REPRESENTATIVOField;
            }
            set {
                this.PRECIO_REPRESENTATIVOField = value;
            }
        }
        
        /// <summary>
        /// Gets or sets the serial flor.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string SERIAL_FLOR {
            get {
                return this.SERIAL_FLORField;
            }
            set {
                this.SERIAL_FLORField = value;
            }
        }
        
        /// <summary>
        /// Gets or sets the serial variedad.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string SERIAL_VARIEDAD {
            get {
                return this.SERIAL_VARIEDADField;
            }
            set {
                this.SERIAL_VARIEDADField = value;
            }
        }
        
        /// <summary>
        /// Gets or sets the subgrupo analisis.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string SUBGRUPO_ANALISIS {
            get {
                return this.SUBGRUPO_ANALISISField;
            }
            set {
                this.SUBGRUPO_ANALISISField = value;
            }
        }
        
        /// <summary>
        /// Gets or sets the subgrupo analisis 02.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string SUBGRUPO_ANALISIS_02 {
            get {
                return this.SUBGRUPO_ANALISIS_02Field;
            }
            set {
                this.SUBGRUPO_ANALISIS_02Field = value;
            }
        }
        
        /// <summary>
        /// Gets or sets the subgrupo analisis 03.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string SUBGRUPO_ANALISIS_03 {
            get {
                return this.SUBGRUPO_ANALISIS_03Field;
            }
            set {
                this.SUBGRUPO_ANALISIS_03Field = value;
            }
        }
        
        /// <summary>
        /// Gets or sets the tipo codigo.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string TIPO_CODIGO {
            get {
                return this.TIPO_CODIGOField;
            }
            set {
                this.TIPO_CODIGOField = value;
            }
        }
        
        /// <summary>
        /// Gets or sets the valor inversion mc.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.Nullable<decimal> VALOR_INVERSION_MC {
            get {
                return this.VALOR_INVERSION_MCField;
            }
            set {
                this.VALOR_INVERSION_MCField = value;
            }
        }
        
        /// <summary>
        /// Gets or sets the valor reinversion diferida mc.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.Nullable<decimal> VALOR_REINVERSION_DIFERIDA_MC {
            get {
                return this.VALOR_REINVERSION_DIFERIDA_MCField;
            }
            set {
                this.VALOR_REINVERSION_DIFERIDA_MCField = value;
            }
        }
        
        /// <summary>
        /// Gets or sets the valor reinversion mc.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.Nullable<decimal> VALOR_REINVERSION_MC {
            get {
                return this.VALOR_REINVERSION_MCField;
            }
            set {
                this.VALOR_REINVERSION_MCField = value;
            }
        }
        
        /// <summary>
        /// Gets or sets the variedad sillog.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string VARIEDAD_SILLOG {
            get {
                return this.VARIEDAD_SILLOGField;
            }
            set {
                this.VARIEDAD_SILLOGField = value;
            }
        }
    }

    /// <summary>
    /// The thin variedadflor.
    /// </summary>
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "3.0.0.0")]
    [System.Runtime.Serialization.DataContractAttribute(Name="ThinVariedadFlor", Namespace="http://schemas.datacontract.org/2004/07/IxbeRa.JalreRia.Flowers.BusinessE" +
        "ntities")]
    public class ThinVariedadFlor : object, System.Runtime.Serialization.IExtensibleDataObject {
        
        private System.Runtime.Serialization.ExtensionDataObject extensionDataField;

        private string COD_COLORField;

        private string Color_Mas_1Field;

        private string SERIAL_FLORField;

        /// <summary>
        /// Gets or sets the extension data.
        /// </summary>
        public System.Runtime.Serialization.ExtensionDataObject ExtensionData {
            get {
                return this.extensionDataField;
            }
            set {
                this.extensionDataField = value;
            }
        }

        /// <summary>
        /// Gets or sets the cod color.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string COD_COLOR {
            get {
                return this.COD_COLORField;
            }
            set {
                this.COD_COLORField = value;
            }
        }

        /// <summary>
        /// Gets or sets the color mas 1.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string Color_Mas_1 {
            get {
                return this.Color_Mas_1Field;
            }
            set {
                this.Color_Mas_1Field = value;
            }
        }

        /// <summary>
        /// Gets or sets the serial flor.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string SERIAL_FLOR {
            get {
                return this.SERIAL_FLORField;
            }
            set {
                this.SERIAL_FLORField = value;
            }
        }
    }

    /// <summary>
    /// Class that represent a combination of TipoFlor-ColorFlor-CalidadFlor
    /// </summary>
    [System.Runtime.Serialization.DataContractAttribute(Name="FlowerSpecification", Namespace="http://schemas.datacontract.org/2004/07/IxbeRa.JalreRia.Flowers.BusinessE" +
        "ntities")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "3.0.0.0")]
    public class FlowerSpecification : object, System.Runtime.Serialization.IExtensibleDataObject {
        
        private System.Runtime.Serialization.ExtensionDataObject extensionDataField;
        
        private string CodeField;
        
        private string FlowerColorField;
        
        private string FlowerColorCodeField;
        
        private string FlowerGradeField;
        
        private string FlowerTypeField;
        
        private string FlowerVarietyField;
        
        private string FlowerVarietySerialNumberField;
        
        /// <summary>
        /// Gets or sets the extension data.
        /// </summary>
        public System.Runtime.Serialization.ExtensionDataObject ExtensionData {
            get {
                return this.extensionDataField;
            }
            set {
                this.extensionDataField = value;
            }
        }
        
        /// <summary>
        /// Gets or sets the codigo de la especificacion
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string Code {
            get {
                return this.CodeField;
            }
            set {
                this.CodeField = value;
            }
        }
        
        /// <summary>
        /// Gets or sets the color de la flor
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string FlowerColor {
            get {
                return this.FlowerColorField;
            }
            set {
                this.FlowerColorField = value;
            }
        }
        
        /// <summary>
        /// Gets or sets the codigo del color de la flor
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string FlowerColorCode {
            get {
                return this.FlowerColorCodeField;
            }
            set {
                this.FlowerColorCodeField = value;
            }
        }
        
        /// <summary>
        /// Gets or sets the calidad de la flor
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string FlowerGrade {
            get {
                return this.FlowerGradeField;
            }
            set {
                this.FlowerGradeField = value;
            }
        }
        
        /// <summary>
        /// Gets or sets the tipo de la flor
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string FlowerType {
            get {
                return this.FlowerTypeField;
            }
            set {
                this.FlowerTypeField = value;
            }
        }
        
        /// <summary>
        /// Gets or sets the variedad (nombre) de la flor
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string FlowerVariety {
            get {
                return this.FlowerVarietyField;
            }
            set {
                this.FlowerVarietyField = value;
            }
        }
        
        /// <summary>
        /// Gets or sets the serial para la variedad de la flor
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string FlowerVarietySerialNumber {
            get {
                return this.FlowerVarietySerialNumberField;
            }
            set {
                this.FlowerVarietySerialNumberField = value;
            }
        }
    }
    }
}
