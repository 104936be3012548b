// An image that 052 (BarcodeImage) and 053 (PDFDocumentImage)
// implement and that documents keep as resources.
namespace GalviNor.EnterpriseLibrary.Core.BusinessEntities.Drawing
{
    using System;

    /// <summary>
    /// An image with its size in pixels and its encoded bytes.
    /// </summary>
    public interface IImage : IDisposable
    {
        int Width { get; }

        int Height { get; }

        byte[] GetBytes();
    }
}
