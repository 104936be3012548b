using JalriNo.Pdf.BusinessEntities;
using System.Data;

namespace JalriNo.Pdf.Controller
{
    /// <summary>
    /// Interface defining a PDF document builder.
    /// </summary>
    public interface IPDFDocumentBuilder
    {
        /// <summary>
        /// Gets / Sets the XMLDocumentTemplate that defines the layout of this PDF Document.
        /// </summary>
        XmlDocumentTemplate XmlDocumentTemplate { get; set; }
        /// <summary>
        /// Gets / Sets the DataSource that servers as the data for this PDF Document.
        /// </summary>
        DataTable DataSource { get; set; }
        
        /// <summary>
        /// Gets a PDF Document based on the specified XmlDocumentTemplate and DataSource.
        /// </summary>
        /// <returns>A byte array containing the PDF document.</returns>
        byte[] GetPDFDocument();
    }
}
