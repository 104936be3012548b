
/*
 * Holds one flower's descriptive values as plain strings in data-contract properties, so a
 * DataContractSerializer writes and reads each value under its property name. No value is checked
 * or converted, and null passes through unchanged.
 */
namespace IxbeRa.JalreRia.Flowers.BusinessEntities
{
    /// <summary>
    /// Flower information including its attributes.
    /// </summary>
    [System.Runtime.Serialization.DataContract]
    public class FlowerSpecification
    {
        /// <summary>
        /// These backing fields carry no DataMember attribute, so they never appear in serialized
        /// output. Each one is reached only through the property paired with it below.
        /// </summary>
        private string _ID;
        private string _Name;
        private string _PriceType;
        private string _LowerCriteria;
        private string _UpperCriteria;
        private string _Price;
        private string _Code;

        [System.Runtime.Serialization.DataMember()]
        public string FlowerType
        {
            // FlowerType reads and writes _ID, not a field of its own name, and every property
            // here is paired with a differently named field in the same way.
            get { return this._ID; }
            set { this._ID = value; }
        }

        [System.Runtime.Serialization.DataMember()]
        public string FlowerColor
        {
            get { return this._Name; }
            set { this._Name = value; }
        }

        [System.Runtime.Serialization.DataMember()]
        public string FlowerGrade
        {
            get { return this._PriceType; }
            set { this._PriceType = value; }
        }

        [System.Runtime.Serialization.DataMember()]
        public string FlowerVariety
        {
            get { return this._LowerCriteria; }
            set { this._LowerCriteria = value; }
        }

        [System.Runtime.Serialization.DataMember()]
        public string FlowerColorCode
        {
            get { return this._UpperCriteria; }
            set { this._UpperCriteria = value; }
        }

        [System.Runtime.Serialization.DataMember()]
        public string FlowerVarietySerialNumber
        {
            // FlowerVarietySerialNumber is stored in _Price, so changing _Price changes the serial
            // number and not any price.
            get { return this._Price; }
            set { this._Price = value; }
        }

        [System.Runtime.Serialization.DataMember()]
        public string Code
        {
            get { return this._Code; }
            set { this._Code = value; }
        }
    }
}
