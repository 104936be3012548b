/*
 * Describes a flower entry within a product as a Flower subclass that is mapped to the SI_REGFLOR
 * table through DatabaseColumn attributes and exposed to WCF-style serialization through
 * DataContract. Each property simply reads and writes its own private backing field, with no
 * checks. ExtendedProperties holds a list of SpecialComment type/value pairs, but it carries
 * neither DataMember nor DatabaseColumn, so the data contract serializer skips it.
 */
using System;
using System.Collections.Generic;

using System.Runtime.Serialization;

using GalviNor.Core.Data;

namespace IxbeRa.JalreRia.Products.BusinessEntities
{
    /// <summary>
    /// Represents a flower inside a product
    /// </summary>
    [DatabaseTable(Name = "SI_REGFLOR")]
    [DataContract]
    public class FlowerComponent : Flower 
    {
        #region Attributes
        /// <summary>
        /// Backing field for RecipeSequenceNumber, which maps to the non-nullable numreceta column.
        /// </summary>
        private string _receipeSequenceNumber;
        private string _sequenceNumber;
        /// <summary>
        /// The column allows null, but a plain int cannot hold null, so this stays 0 until it is
        /// set.
        /// </summary>
        private int _stemsPerBunch;
        /// <summary>
        /// Nullable so that an unknown blooms count stays distinct from 0; the value is mainly
        /// meaningful for spray varieties.
        /// </summary>
        private int? _bloomsPerStem;
        /// <summary>
        /// Nullable decimal, so a missing stem weight stays null rather than 0.
        /// </summary>
        private decimal? _weight;
        private string _comments;
        /// <summary>
        /// Both ids default to 0 until they are set, even though their columns allow null.
        /// </summary>
        private int _bunchId;
        private int _flowerId;
        /// <summary>
        /// Starts as null because nothing initializes it, so callers must assign a list before they
        /// add any entries.
        /// </summary>
        private List<SpecialComment> _extendedProperties;
        #endregion

        #region Properties
        
        /// <summary>
        /// Sequence Number
        /// </summary>
        [DatabaseColumn(ColumnName = "numreceta", AllowNullValue = false)]
        [DataMember]
        public string RecipeSequenceNumber
        {
            get { return _receipeSequenceNumber; }
            set { _receipeSequenceNumber = value; }
        }
        
        /// <summary>
        /// Sequence Number
        /// </summary>
        [DataMember]
        [DatabaseColumn(ColumnName = "flowernu", AllowNullValue = false)]
        public string SequenceNumber
        {
            get { return _sequenceNumber; }
            set { _sequenceNumber = value; }
        }

        
        /// <summary>
        /// Number of stems per Bunch (racimo) for this product.
        /// </summary>
        [DatabaseColumn(ColumnName = "talloxramo", AllowNullValue = true)]
        [DataMember]
        public int StemsPerBunch
        {
            get { return _stemsPerBunch; }
            set { _stemsPerBunch = value; }
        }

        /// <summary>
        /// Number of blooms per stem.  Relevant for spray varieties.
        /// </summary>
        [DatabaseColumn(ColumnName="blooxtallo", AllowNullValue=true)]
        [DataMember]
        public int? BloomsPerStem
        {
            get { return _bloomsPerStem; }
            set { _bloomsPerStem = value; }
        }

        /// <summary>
        /// Weigh of an stem in this Bunch
        /// </summary>
        [DataMember]
        [DatabaseColumn(ColumnName = "peso", AllowNullValue = true)]
        public decimal? Weight
        {
            get { return _weight; }
            set { _weight = value; }
        }

        

        /// <summary>
        /// Comments 
        /// </summary>
        [DatabaseColumn(ColumnName = "comentario", AllowNullValue = true)]
        [DataMember]
        public string Comments
        {
            get { return _comments; }
            set { _comments = value; }
        }


        /// <summary>
        /// Maps to the Id_Regreci column and identifies the bunch this flower belongs to.
        /// </summary>
        [DataMember]
        [DatabaseColumn(ColumnName = "Id_Regreci", AllowNullValue = true)]
        public int BunchId
        {
            get { return _bunchId; }
            set { _bunchId = value; }
        }

       

        /// <summary>
        /// Flower Id
        /// </summary>
        [DatabaseColumn(ColumnName = "Id_Regflor", AllowNullValue = true)]
        [DataMember]
        public int FlowerId
        {
            get { return _flowerId; }
            set { _flowerId = value; }
        }

        /// <summary>
        /// Without DataMember, the data contract serializer leaves this list out, so these comments
        /// are lost when the object is sent over a serialized contract.
        /// </summary>
        public List<SpecialComment> ExtendedProperties
        {
          get { return _extendedProperties; }
          set { _extendedProperties = value; }
        }        

        #endregion
    }

    /// <summary>
    /// A free-form type/value pair of strings with both members serialized; unlike FlowerComponent,
    /// it carries no DatabaseTable attribute.
    /// </summary>
    [DataContract]
    public class SpecialComment
    {
        #region Atributes
        
        private string _type;
        private string _value;
        
        #endregion

        #region Properties

        [DataMember]
        public string Type
        {
          get { return _type; }
          set { _type = value; }
        }
        [DataMember]
        public string Value
        {
          get { return _value; }
          set { _value = value; }
        }

        #endregion

    }
  

}
