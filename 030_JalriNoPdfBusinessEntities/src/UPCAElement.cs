using System;

namespace JalriNo.Pdf.BusinessEntities
{
    /// <summary>
    /// Barcode UPCA
    /// </summary>
    [Serializable]
    public class UPCAElement : XmlDocumentTemplateItem
    {
        /// <summary>
        /// The code is stored exactly as set; neither length nor digits are checked here, so any
        /// string can reach the barcode renderer.
        /// </summary>
        private string _code;

        /// <summary>
        /// Codice da stampare
        /// </summary>
        public string Code
        {
            get { return _code; }
            set { _code = value; }
        }

        /// <summary>
        /// Constructor
        /// </summary>
        public UPCAElement()
        {
        }
    }
}
