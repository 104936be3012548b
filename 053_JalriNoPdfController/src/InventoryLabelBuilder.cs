/*
 * Turns each row of the DataSource table into one label page of a PDF, laid out by the
 * XmlDocumentTemplate, and returns the finished file as bytes. GetPDFDocument makes a new document
 * held in a field that every other method shares. It first registers the background image and the
 * font resources, then builds one page per row. For each page, the row's images, Code 128
 * barcodes, UPC-A barcodes and rectangles are first stored in the document's resource dictionary
 * under keys built from their content and template index. Page elements are then added that point
 * to those keys, and elements without a set size take it from the stored resource.
 */
using System;
using System.Text;
using JalriNo.Pdf.BusinessEntities;
using GalviNor.EnterpriseLibrary.Documents.BusinessEntities;
using GalviNor.EnterpriseLibrary.Core.BusinessEntities.Drawing;
using System.IO;
using JalriNo.GS1.Controller;
using System.Data;

namespace JalriNo.Pdf.Controller
{
    /// <summary>
    /// Builds inventory label PDF documents.
    /// </summary>
    public class InventoryLabelBuilder : IPDFDocumentBuilder
    {
        /// <summary>
        /// Shared state for one build. BuildDocument replaces it, the Initialize and Add methods
        /// read its resource dictionary, and GetPDFDocument disposes it. Two calls on one instance
        /// running at once would share this field.
        /// </summary>
        private Document document;
        
        /// <summary>
        /// Gets / Sets the XML Document Template that defines this PDF Document.
        /// </summary>
        public XmlDocumentTemplate XmlDocumentTemplate { get; set; }

        /// <summary>
        /// Gets / Sets the DataSource that servers as the data for this PDF Document.
        /// </summary>
        public DataTable DataSource { get; set; }
        
        /// <summary>
        /// Gets the specified PDF Document.
        /// </summary>
        public byte[] GetPDFDocument()
        {
            // XmlDocumentTemplate and DataSource must both be set before this call, because
            // BuildDocument reads the table's rows and every page method reads the template.
            AcrobatFileBuilder fileBuilder = new GalviNor.EnterpriseLibrary.Documents.BusinessEntities.AcrobatFileBuilder();
            BuildDocument();
            // The file is built only after BuildDocument has filled the document, so every page
            // and resource is in place when it is written out.
            byte[] retVal = fileBuilder.BuildFile(document);
            // The byte array has already been made, so the document and the resources it holds can
            // be released before returning.
            document.Dispose();
            return retVal;
        }


        /// <summary>
        /// Builds the actual document
        /// </summary>
        private void BuildDocument()
        {
            DataTable sourceTable = this.DataSource;
            // A new document on each call keeps resources from an earlier call out of this file.
            // It also means the fixed keys "Background" and "CourierNew" are added only once.
            document = new Document();
            // Document-wide resources go in before any page is built and are shared by all pages.
            InitializeRequiredDocumentResources();
            Page documentPage;
            // Pages follow the table's row order, one per row. A table with no rows gives a
            // document with no pages.
            foreach (DataRow row in sourceTable.Rows)
            {
                documentPage = this.BuildDocumentPage(row);
                document.Pages.Add(documentPage);
            }
        }


        /// <summary>
        /// Builds a PDF Document Page
        /// </summary>
        /// <param name="data">Data used in this PDF document.</param>
        /// <returns>A Page</returns>
        private Page BuildDocumentPage(DataRow data)
        {
            Page page = new Page();
            // Every page takes the same size from the template, whatever the row holds.
            page.Size = XmlDocumentTemplate.PageSize;
            // The four Initialize calls must come before the Add calls. The barcode and rectangle
            // Add methods read the stored images to size elements whose template Width or Height
            // is not positive.
            InitializeRequiredPageImages(data);
            InitializeRequiredPageBarcodes128(data);
            InitializeRequiredPageUPCABarcodes(data);
            InitializeRequiredPageRectangles(data);
            // Each Add method puts page elements under keys that include the template index, such
            // as "text_0" or "Barcode128_2", so elements of one kind do not clash on the same
            // page.
            AddPageTextElements(ref page, data);
            AddPageImageElements(ref page, data);
            AddPageBarcode128Elements(ref page, data);
            AddPageUPCAElements(ref page, data);
            AddPageRectangleElements(ref page, data);
            return page;
        }

        
        /// <summary>
        /// Initializes all the required, document resources needed for this builder.
        /// </summary>
        private void InitializeRequiredDocumentResources()
        {
            InitializeRequiredDocumentImages();
            InitializeRequiredDocumentFonts();
        }

        /// <summary>
        /// Initializes the required document images.
        /// </summary>
        private void InitializeRequiredDocumentImages()
        {
            // The background is optional and is loaded only when the template names one.
            if(XmlDocumentTemplate.BackgroundImage != null)
            {
                PDFDocumentImage image = new PDFDocumentImage();
                image.LoadImageFromFile(XmlDocumentTemplate.BackgroundImage.Path);
                document.ResourceDictionary.Add("Background", image);
            }
        }

        /// <summary>
        /// Initializes the required document fonts.
        /// </summary>
        private void InitializeRequiredDocumentFonts()
        {
            // The only font this builder registers is stored under the key "CourierNew". Text
            // elements find their font by using the template's FontName as the resource key.
            Font courierNew = new Font();
            courierNew.Name = "CourierNewPSMT";
            courierNew.Type = FontTypes.TrueType;
            courierNew.Encoder = "WinAnsiEncoding";
            

            // The loop runs for i from 0 to 255, which adds 256 width entries. Each one is 725,
            // the same as DefaultWidth, so every character code gets the same width.
            for (int i = 0; i <= 255; i++)
            {
               courierNew.Widths.Add(725);   
            }

            courierNew.Descriptor = new FontDescriptor();
            courierNew.Descriptor.Ascent = 613;
            courierNew.Descriptor.Descent = -188;
            courierNew.Descriptor.CapHeight = 571;
            courierNew.Descriptor.Flags = FontFlags.Normal;
            courierNew.Descriptor.BoundingBox = new GalviNor.EnterpriseLibrary.Core.BusinessEntities.Drawing.Rectangle();
            courierNew.Descriptor.BoundingBox.Point1.X = -122;
            courierNew.Descriptor.BoundingBox.Point1.Y = -680;
            courierNew.Descriptor.BoundingBox.Point2.X = 623;
            courierNew.Descriptor.BoundingBox.Point2.Y = 1021;
            courierNew.Descriptor.ItalicAngle = 0;
            courierNew.Descriptor.StemV = 87;
            courierNew.Descriptor.XHeight = 423;
            courierNew.Descriptor.DefaultWidth = 725;
            // A new document is made on each build, so this key is added only once per document.
            document.ResourceDictionary.Add("CourierNew", courierNew);
        }

        /// <summary>
        /// Initializes all required images for a page.
        /// </summary>
        /// <param name="pageData">Data used in this PDF document.</param>
        private void InitializeRequiredPageImages(DataRow pageData)
        {
            // This runs once per row, so each row can name a different image file.
            foreach (BusinessEntities.ImageElement element in XmlDocumentTemplate.ImageElements)
            {
                //Let's check the original file...
                FileInfo fileInfo = String.IsNullOrEmpty(element.Path) ? null : new FileInfo(element.Path);
                // The template Path is used first. The row's DataMember column is read only when
                // Path is empty or names a file that does not exist, and then the column value is
                // treated as a file path.
                if (fileInfo == null || !fileInfo.Exists)
                {
                    //is it using a data member???
                    if (!String.IsNullOrEmpty(element.DataMember) && pageData.Table.Columns.Contains(element.DataMember))
                        fileInfo = new FileInfo(pageData[element.DataMember].ToString());
                    else
                        fileInfo = null;
                }
                PDFDocumentImage image = new PDFDocumentImage();
                // If neither source names an existing file, nothing is loaded or stored for this
                // element, and AddPageImageElements skips it too.
                if (fileInfo != null && fileInfo.Exists)
                    image.LoadImageFromFile(fileInfo.FullName);
                else
                    image = null;

                if (image != null)
                {
                    // The key joins the file name and the template index. For example, "logo.jpg"
                    // at index 1 gives "Image_logo.jpg1". When the same file turns up again on a
                    // later row, the image loaded first is kept and this one is not stored.
                    if (!document.ResourceDictionary.ContainsKey("Image_" + fileInfo.Name + XmlDocumentTemplate.ImageElements.IndexOf(element)))
                        document.ResourceDictionary.Add("Image_" + fileInfo.Name + XmlDocumentTemplate.ImageElements.IndexOf(element), image);
                }
            }
        }

        /// <summary>
        /// Initializes all required barcodes 128 for a page.
        /// </summary>
        /// <param name="pageData">Data used in this PDF document.</param>
        private void InitializeRequiredPageBarcodes128(DataRow pageData)
        {
            BarcodeImage image;
            GS1.Controller.Barcode128 barcode;
            foreach (Barcode128Element element in XmlDocumentTemplate.Barcode128Elements)
            {
                barcode = new GS1.Controller.Barcode128();
                image = new BarcodeImage();
                // A value from the row is trimmed of surrounding spaces. The template's own Code
                // is used only when the element has no DataMember or the table lacks that column.
                if (!String.IsNullOrEmpty(element.DataMember) && pageData.Table.Columns.Contains(element.DataMember))
                    barcode.Code = pageData[element.DataMember].ToString().Trim();
                else
                    barcode.Code = element.Code;
                barcode.BarWeight = element.BarWeight;
                // The template's IncludeQuiteZone value is handed to the barcode's AddQuiteZone
                // setting as it is.
                barcode.AddQuiteZone = element.IncludeQuiteZone;
                image = barcode.GetBarcodeImage() as BarcodeImage;
                
                // For example, code "ABC" at template index 0 gives the key "Barcode128_ABC0".
                // Rows that repeat the same code reuse the image already stored instead of adding
                // another.
                if(!document.ResourceDictionary.ContainsKey("Barcode128_" + barcode.Code + XmlDocumentTemplate.Barcode128Elements.IndexOf(element)))
                    document.ResourceDictionary.Add("Barcode128_" + barcode.Code + XmlDocumentTemplate.Barcode128Elements.IndexOf(element), image);
            }
        }

        /// <summary>
        /// Initializes all required UPCA barcodes for a page.
        /// </summary>
        /// <param name="pageData">Data used in this PDF document.</param>
        private void InitializeRequiredPageUPCABarcodes(DataRow pageData)
        {
            BarcodeImage image;
            GS1.Controller.UPCABarcode barcode;
            foreach (UPCAElement element in XmlDocumentTemplate.UPCAElements)
            {
                barcode = new GS1.Controller.UPCABarcode();
                image = new BarcodeImage();
                // The code is chosen the same way as for Code 128: the trimmed row value when the
                // column exists, otherwise the template Code.
                if (!String.IsNullOrEmpty(element.DataMember) && pageData.Table.Columns.Contains(element.DataMember))
                    barcode.Code = pageData[element.DataMember].ToString().Trim();
                else
                    barcode.Code = element.Code;
                
                image = barcode.GetBarcodeImage() as BarcodeImage;

                // The key is "UPCA_" followed by the code and the template index. If the key
                // already exists, the image made from an earlier row is kept.
                if (!document.ResourceDictionary.ContainsKey("UPCA_" + barcode.Code + XmlDocumentTemplate.UPCAElements.IndexOf(element)))
                    document.ResourceDictionary.Add("UPCA_" + barcode.Code + XmlDocumentTemplate.UPCAElements.IndexOf(element), image);
            }
        }

        /// <summary>
        /// Initializes all required rectangles for a page.
        /// </summary>
        /// <param name="pageData">Data used in this PDF document.</param>
        private void InitializeRequiredPageRectangles(DataRow pageData)
        {
            BarcodeImage image;
            GS1.Controller.Rectangle rect;
            foreach (RectangleElement element in XmlDocumentTemplate.RectangleElements)
            {
                rect = new GS1.Controller.Rectangle();
                image = new BarcodeImage();
                // A rectangle's Code comes from the row or the template just as for barcodes, and
                // it becomes part of the resource key.
                if (!String.IsNullOrEmpty(element.DataMember) && pageData.Table.Columns.Contains(element.DataMember))
                    rect.Code = pageData[element.DataMember].ToString().Trim();
                else
                    rect.Code = element.Code;
                // The colours, font and size from the template are passed to the Rectangle, which
                // then draws the image returned by GetBarcodeImage.
                rect.BackGroundColor = element.BackGroundColor;
                rect.ForeColor = element.ForeColor;
                rect.FontName = element.FontName;
                rect.FontSize = element.FontSize;
                rect.Height = element.Height;
                rect.Width = element.Width;
                image = rect.GetBarcodeImage() as BarcodeImage;

                // The key is "RECTANGLE_" followed by the code and the template index.
                // AddPageRectangleElements builds the same string to find this image.
                if (!document.ResourceDictionary.ContainsKey("RECTANGLE_" + rect.Code + XmlDocumentTemplate.RectangleElements.IndexOf(element)))
                    document.ResourceDictionary.Add("RECTANGLE_" + rect.Code + XmlDocumentTemplate.RectangleElements.IndexOf(element), image);
            }
        }





        /// <summary>
        /// Adds all the text elements to the specified PDF document.
        /// </summary>
        /// <param name="page">An instance of the PDF Document.</param>
        /// <param name="pageData">Data used in this PDF document.</param>
        private void AddPageTextElements(ref Page page, DataRow pageData)
        {
            GalviNor.EnterpriseLibrary.Documents.BusinessEntities.TextElement pdfText;
            foreach (BusinessEntities.TextElement element in XmlDocumentTemplate.TextElements)
            {
                pdfText = new GalviNor.EnterpriseLibrary.Documents.BusinessEntities.TextElement();
                // Text comes from the row column when the element has a DataMember the table
                // contains. Otherwise the template's DefaultText is used. A DBNull cell turns into
                // an empty string through ToString.
                if (!String.IsNullOrEmpty(element.DataMember) && pageData.Table.Columns.Contains(element.DataMember))
                    pdfText.Text = pageData[element.DataMember].ToString();
                else
                    pdfText.Text = element.DefaultText;
                pdfText.Left = element.Left;
                pdfText.Top = element.Top;
                pdfText.Size = element.FontSize;
                // FontName is used as a resource dictionary key, so it should match a font key
                // registered on the document, such as "CourierNew".
                pdfText.ResourceKey = element.FontName;
                if(element.MaxLength > 0)
                {
                    // Truncation keeps MaxLength characters, so with MaxLength 10 a 15
                    // character value becomes 10 characters. A MaxLength of 0 or less means no limit.
                    if (pdfText.Text.Length > element.MaxLength)
                        pdfText.Text = pdfText.Text.Substring(0, element.MaxLength);
                }
                // The page key uses only the template index, for example "text_3", so two text
                // elements showing the same value still get separate entries.
                page.Elements.Add("text_" + XmlDocumentTemplate.TextElements.IndexOf(element), pdfText);
            }
        }

        /// <summary>
        /// Adds all the image elements to the specified PDF document.
        /// </summary>
        /// <param name="page">An instance of the PDF Document.</param>
        /// <param name="pageData">Data used in this PDF document.</param>
        private void AddPageImageElements(ref Page page, DataRow pageData)
        {
            // A page element is added only when the resolved file exists, which matches when
            // InitializeRequiredPageImages stored a resource.
            GalviNor.EnterpriseLibrary.Documents.BusinessEntities.ImageElement pdfImage;
            
            //Let's go through each of the images and check for file existence.
            //images are added if only the file exists...

            foreach (BusinessEntities.ImageElement element in XmlDocumentTemplate.ImageElements)
            {
                pdfImage = new GalviNor.EnterpriseLibrary.Documents.BusinessEntities.ImageElement();

                //Let's check the original file...
                FileInfo fileInfo = String.IsNullOrEmpty(element.Path) ? null : new FileInfo(element.Path);
                // The file is resolved again with the same rule as in
                // InitializeRequiredPageImages, template Path first and then the row column. This
                // gives the same file name, so the resource key built below matches.
                if (fileInfo == null || !fileInfo.Exists)
                {
                    //is it using a data member???
                    if (!String.IsNullOrEmpty(element.DataMember) && pageData.Table.Columns.Contains(element.DataMember))
                        fileInfo = new FileInfo(pageData[element.DataMember].ToString());
                    else
                        fileInfo = null;
                }

                if (fileInfo != null && fileInfo.Exists)
                {
                    pdfImage.Top = element.Top;
                    pdfImage.Left = element.Left;
                    pdfImage.Width = element.Width;
                    pdfImage.Height = element.Height;
                    // The resource key holds the file name, for example "Image_logo.jpg1". The
                    // page key holds only the index, for example "Image_1".
                    pdfImage.ResourceKey = "Image_" + fileInfo.Name + XmlDocumentTemplate.ImageElements.IndexOf(element);
                    page.Elements.Add("Image_" + XmlDocumentTemplate.ImageElements.IndexOf(element), pdfImage);
                }
            }
        }

        /// <summary>
        /// Adds all the barcode 128 elements to the specified PDF document.
        /// </summary>
        /// <param name="page">An instance of the PDF Document.</param>
        /// <param name="pageData">Data used in this PDF document.</param>
        private void AddPageBarcode128Elements(ref Page page, DataRow pageData)
        {
            GalviNor.EnterpriseLibrary.Documents.BusinessEntities.ImageElement pdfBarcode;
            foreach (Barcode128Element element in XmlDocumentTemplate.Barcode128Elements)
            {
                pdfBarcode = new GalviNor.EnterpriseLibrary.Documents.BusinessEntities.ImageElement();
                // The row value is written into the template element's Code itself. That value
                // then stays on the element and builds the key used below.
                if (!String.IsNullOrEmpty(element.DataMember) && pageData.Table.Columns.Contains(element.DataMember))
                    element.Code = pageData[element.DataMember].ToString().Trim();
                
                pdfBarcode.Top = element.Top;
                pdfBarcode.Left = element.Left;
                // The template size is used only when both Width and Height are positive. For
                // example, Width 0 with Height 50 takes both values from the stored barcode image.
                if (element.Width > 0 && element.Height > 0)
                {
                    pdfBarcode.Width = element.Width;
                    pdfBarcode.Height = element.Height;
                }
                else
                {
                    // This lookup needs the resource stored by InitializeRequiredPageBarcodes128
                    // for this page, found under the same code and index.
                    pdfBarcode.Width = ((BarcodeImage)document.ResourceDictionary["Barcode128_" + element.Code + XmlDocumentTemplate.Barcode128Elements.IndexOf(element)]).Width;
                    pdfBarcode.Height = ((BarcodeImage)document.ResourceDictionary["Barcode128_" + element.Code + XmlDocumentTemplate.Barcode128Elements.IndexOf(element)]).Height;
                }

                pdfBarcode.ResourceKey = "Barcode128_" + element.Code + XmlDocumentTemplate.Barcode128Elements.IndexOf(element);
                page.Elements.Add("Barcode128_" + XmlDocumentTemplate.Barcode128Elements.IndexOf(element), pdfBarcode);
            }
        }

        /// <summary>
        /// Adds all the UPCA elements to the specified PDF document.
        /// </summary>
        /// <param name="page">An instance of the PDF Document.</param>
        /// <param name="pageData">Data used in this PDF document.</param>
        private void AddPageUPCAElements(ref Page page, DataRow pageData)
        {
            GalviNor.EnterpriseLibrary.Documents.BusinessEntities.ImageElement pdfBarcode;
            // One UPCABarcode object serves every element, and it is used here only to work out
            // checksum digits.
            UPCABarcode barcode = new UPCABarcode();
            foreach (UPCAElement element in XmlDocumentTemplate.UPCAElements)
            {
                pdfBarcode = new GalviNor.EnterpriseLibrary.Documents.BusinessEntities.ImageElement();
                // Like the Code 128 case, the trimmed row value replaces the template element's
                // Code.
                if (!String.IsNullOrEmpty(element.DataMember) && pageData.Table.Columns.Contains(element.DataMember))
                    element.Code = pageData[element.DataMember].ToString().Trim();

                // A code shorter than 12 characters gets one check digit from
                // CalculateChecksumDigit added to its end, so an 11-digit code becomes 12 digits.
                // A code that is already 12 or more characters is left as it is.
                if(element.Code.Length < 12)
                    element.Code += barcode.CalculateChecksumDigit(element.Code).ToString();
                
                pdfBarcode.Top = element.Top;
                pdfBarcode.Left = element.Left;
                if (element.Width > 0 && element.Height > 0)
                {
                    pdfBarcode.Width = element.Width;
                    pdfBarcode.Height = element.Height;
                }
                else
                {
                    // The key here is built from element.Code after any check digit has been
                    // added.
                    pdfBarcode.Width = ((BarcodeImage)document.ResourceDictionary["UPCA_" + element.Code + XmlDocumentTemplate.UPCAElements.IndexOf(element)]).Width;
                    pdfBarcode.Height = ((BarcodeImage)document.ResourceDictionary["UPCA_" + element.Code + XmlDocumentTemplate.UPCAElements.IndexOf(element)]).Height;
                }

                pdfBarcode.ResourceKey = "UPCA_" + element.Code + XmlDocumentTemplate.UPCAElements.IndexOf(element);
                page.Elements.Add("UPCA_" + XmlDocumentTemplate.UPCAElements.IndexOf(element), pdfBarcode);
            }
        }

        /// <summary>
        /// Adds all the rectangle elements to the specified PDF document.
        /// </summary>
        /// <param name="page">An instance of the PDF Document.</param>
        /// <param name="pageData">Data used in this PDF document.</param>
        private void AddPageRectangleElements(ref Page page, DataRow pageData)
        {
            GalviNor.EnterpriseLibrary.Documents.BusinessEntities.ImageElement pdfRectangle;
            // This Rectangle object is never read inside the loop. Sizes and keys come from the
            // element and from the image stored earlier.
            GS1.Controller.Rectangle rect = new GS1.Controller.Rectangle();
            foreach (RectangleElement element in XmlDocumentTemplate.RectangleElements)
            {
                pdfRectangle = new GalviNor.EnterpriseLibrary.Documents.BusinessEntities.ImageElement();
                if (!String.IsNullOrEmpty(element.DataMember) && pageData.Table.Columns.Contains(element.DataMember))
                    element.Code = pageData[element.DataMember].ToString().Trim();

                pdfRectangle.Top = element.Top;
                pdfRectangle.Left = element.Left;
                // As with barcodes, the template size is used only when both sides are positive.
                // Otherwise the size of the drawn rectangle image is used.
                if (element.Width > 0 && element.Height > 0)
                {
                    pdfRectangle.Width = element.Width;
                    pdfRectangle.Height = element.Height;
                }
                else
                {
                    pdfRectangle.Width = ((BarcodeImage)document.ResourceDictionary["RECTANGLE_" + element.Code + XmlDocumentTemplate.RectangleElements.IndexOf(element)]).Width;
                    pdfRectangle.Height = ((BarcodeImage)document.ResourceDictionary["RECTANGLE_" + element.Code + XmlDocumentTemplate.RectangleElements.IndexOf(element)]).Height;
                }

                pdfRectangle.ResourceKey = "RECTANGLE_" + element.Code + XmlDocumentTemplate.RectangleElements.IndexOf(element);
                // Unlike the other Add methods, the page key here holds the code as well as the
                // index, so it is the same string as the resource key.
                page.Elements.Add("RECTANGLE_" + element.Code + XmlDocumentTemplate.RectangleElements.IndexOf(element), pdfRectangle);
            }
        }
        
    }
}
