using System;

namespace JalriNo.Pdf.BusinessEntities
{
    /// <summary>
    /// Barcode 128
    /// </summary>
    [Serializable]
    public class Barcode128Element : XmlDocumentTemplateItem
    {
        /// <summary>
        /// Code, BarWeight and IncludeQuiteZone are stored without validation; BarWeight defaults
        /// to zero and IncludeQuiteZone to false when not set.
        /// </summary>
        private string _code;
        private int _barWeight;
        private bool _includeQuiteZone;

        /// <summary>
        /// Codice da stampare
        /// </summary>
        public string Code
        {
            get { return _code; }
            set { _code = value; }
        }

        public int BarWeight
        {
            get { return _barWeight; }
            set { _barWeight = value; }
        }

        /// <summary>
        /// Visualizza le cifre sotto il barcode
        /// </summary>
        public bool IncludeQuiteZone
        {
            get { return _includeQuiteZone; }
            set { _includeQuiteZone = value; }
        }

        /// <summary>
        /// Constructor
        /// </summary>
        public Barcode128Element()
        {
        }
    }
}
