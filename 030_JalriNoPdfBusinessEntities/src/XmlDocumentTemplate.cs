/*
 * Holds everything one page template describes: a page size, a background image and one list per
 * element kind (images, text, Code 128 and UPC-A barcodes, rectangles). Each item in those lists
 * carries its own position and size from XmlDocumentTemplateItem. The constructor creates all five
 * lists empty, so a new template can be filled with Add calls straight away, while the background
 * image and page size keep their default values.
 */
using GalviNor.EnterpriseLibrary.Documents.BusinessEntities;
using System;
using System.Collections.Generic;

namespace JalriNo.Pdf.BusinessEntities
{
    /// <summary>
    /// Modello PDF
    /// </summary>
    [Serializable]
    public class XmlDocumentTemplate
    {
        private PageSize _pageSize;
        private List<ImageElement> _imageElements;
        private List<TextElement> _textElements;
        private List<Barcode128Element> _barcode128Elements;
        private List<UPCAElement> _upcaElements;
        private List<RectangleElement> _rectangleElements;
        /// <summary>
        /// The constructor never sets this, so it is null until assigned, and code reading it must
        /// treat null as having no background.
        /// </summary>
        private ImageElement _backgroundImage;

        /// <summary>
        /// Constructor
        /// </summary>
        public XmlDocumentTemplate()
        {
            // The property setters accept any list, including null, so these empty lists only
            // guarantee non-null collections for a freshly constructed template.
            ImageElements = new List<ImageElement>();
            TextElements = new List<TextElement>();
            UPCAElements = new List<UPCAElement>();
            Barcode128Elements = new List<Barcode128Element>();
            RectangleElements = new List<RectangleElement>();
        }

        /// <summary>
        /// Formato della pagina
        /// </summary>
        public PageSize PageSize { get { return _pageSize; } set { _pageSize = value; } }

        /// <summary>
        /// Lista di Image
        /// </summary>
        public List<ImageElement> ImageElements { get { return _imageElements; } set { _imageElements = value; } }

        /// <summary>
        /// Lista di Text
        /// </summary>
        public List<TextElement> TextElements { get { return _textElements; } set { _textElements = value; } }

        /// <summary>
        /// Lista di Barcode128
        /// </summary>
        public List<Barcode128Element> Barcode128Elements { get { return _barcode128Elements; } set { _barcode128Elements = value; } }

        /// <summary>
        /// Lista di UPCA
        /// </summary>
        public List<UPCAElement> UPCAElements { get { return _upcaElements; } set { _upcaElements = value; } }

        /// <summary>
        /// Lista di Rectangle
        /// </summary>
        public List<RectangleElement> RectangleElements { get { return _rectangleElements; } set { _rectangleElements = value; } }

        /// <summary>
        /// Immagine sullo sfondo
        /// </summary>
        public ImageElement BackgroundImage { get { return _backgroundImage; } set { _backgroundImage = value; } }
    }
}
