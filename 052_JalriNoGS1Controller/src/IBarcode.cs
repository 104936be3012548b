/*
 * Contract for generators that render a settable code into an image.
 */
using System;
using GalviNor.EnterpriseLibrary.Core.BusinessEntities.Drawing;

namespace JalriNo.GS1.Controller
{
    public interface IBarcode
    {
        string Type { get;  }
        string Code { get; set; }
        IImage GetBarcodeImage();
    }
}
