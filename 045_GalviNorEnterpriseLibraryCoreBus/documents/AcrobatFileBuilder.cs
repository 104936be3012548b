// Part of the PDF document engine that 053 writes its documents with.
// The PDF itself is written by the iTextSharp.LGPLv2.Core package.
namespace GalviNor.EnterpriseLibrary.Documents.BusinessEntities
{
    using System.Collections.Generic;
    using System.Globalization;
    using System.IO;
    using System.Text;
    using GalviNor.EnterpriseLibrary.Core.BusinessEntities.Drawing;
    using iTextSharp.text.pdf;
    using PdfDocument = iTextSharp.text.Document;
    using PdfImage = iTextSharp.text.Image;

    /// <summary>
    /// Writes a Document as an Acrobat (PDF) file.
    /// </summary>
    public class AcrobatFileBuilder
    {
        /// <summary>
        /// Returns the PDF bytes: one PDF page per page, the "Background" resource under each, then its
        /// elements in the order they were added.
        /// </summary>
        public byte[] BuildFile(Document document)
        {
            MemoryStream stream = new MemoryStream();
            PdfDocument pdf = new PdfDocument();
            PdfWriter writer = PdfWriter.GetInstance(pdf, stream);
            Dictionary<string, BaseFont> fonts = new Dictionary<string, BaseFont>();
            Dictionary<string, PdfImage> images = new Dictionary<string, PdfImage>();

            foreach (Page page in document.Pages)
            {
                pdf.SetPageSize(new iTextSharp.text.Rectangle(page.Size.Width, page.Size.Height));
                if (pdf.IsOpen())
                    pdf.NewPage();
                else
                    pdf.Open();
                writer.PageEmpty = false;

                if (document.ResourceDictionary.ContainsKey("Background"))
                    AddImage(writer.DirectContentUnder, GetImage(document, "Background", images), 0, 0, page.Size.Width, page.Size.Height, page.Size.Height);

                foreach (object element in page.Elements.Values)
                {
                    TextElement text = element as TextElement;
                    ImageElement image = element as ImageElement;
                    if (text != null)
                    {
                        BaseFont font;
                        if (!fonts.TryGetValue(text.ResourceKey, out font))
                            fonts[text.ResourceKey] = font = CreateFont((Font)document.ResourceDictionary[text.ResourceKey]);
                        PdfContentByte content = writer.DirectContent;
                        content.BeginText();
                        content.SetFontAndSize(font, text.Size);
                        content.SetTextMatrix(text.Left, page.Size.Height - text.Top - font.GetFontDescriptor(BaseFont.ASCENT, text.Size));
                        content.ShowText(text.Text ?? "");
                        content.EndText();
                    }
                    else if (image != null)
                    {
                        AddImage(writer.DirectContent, GetImage(document, image.ResourceKey, images), image.Left, image.Top, image.Width, image.Height, page.Size.Height);
                    }
                }
            }

            // A document with no pages is written as one blank page: a PDF holds at least one.
            if (!pdf.IsOpen())
                pdf.Open();
            writer.PageEmpty = false;
            pdf.Close();
            return stream.ToArray();
        }

        private static PdfImage GetImage(Document document, string key, Dictionary<string, PdfImage> images)
        {
            PdfImage image;
            if (!images.TryGetValue(key, out image))
                images[key] = image = PdfImage.GetInstance(((IImage)document.ResourceDictionary[key]).GetBytes());
            return image;
        }

        private static void AddImage(PdfContentByte content, PdfImage image, float left, float top, float width, float height, float pageHeight)
        {
            content.AddImage(image, width, 0, 0, height, left, pageHeight - top - height);
        }

        /// <summary>
        /// A font is written unembedded under its own name, with the encoding, widths and descriptor values
        /// that the resource gives (as font metrics handed to iTextSharp); the viewer supplies the glyphs.
        /// </summary>
        private static BaseFont CreateFont(Font font)
        {
            FontDescriptor descriptor = font.Descriptor;
            StringBuilder metrics = new StringBuilder();
            metrics.AppendLine("StartFontMetrics 4.1");
            metrics.AppendLine("FontName " + font.Name);
            metrics.AppendLine("EncodingScheme AdobeStandardEncoding");
            metrics.AppendLine(Invariant("ItalicAngle {0}", descriptor.ItalicAngle));
            metrics.AppendLine(Invariant("FontBBox {0} {1} {2} {3}", descriptor.BoundingBox.Point1.X, descriptor.BoundingBox.Point1.Y, descriptor.BoundingBox.Point2.X, descriptor.BoundingBox.Point2.Y));
            metrics.AppendLine(Invariant("CapHeight {0}", descriptor.CapHeight));
            metrics.AppendLine(Invariant("XHeight {0}", descriptor.XHeight));
            metrics.AppendLine(Invariant("Ascender {0}", descriptor.Ascent));
            metrics.AppendLine(Invariant("Descender {0}", descriptor.Descent));
            metrics.AppendLine(Invariant("StdVW {0}", descriptor.StemV));
            metrics.AppendLine("StartCharMetrics");
            // Widths are listed by character code of the WinAnsiEncoding that the resource names.
            for (int code = 0; code < font.Widths.Count && code < 256; code++)
            {
                string glyph = GlyphList.UnicodeToName(PdfEncodings.ConvertToString(new[] { (byte)code }, BaseFont.WINANSI)[0]);
                if (glyph != null)
                    metrics.AppendLine(Invariant("C {0} ; WX {1} ; N {2} ;", code, font.Widths[code], glyph));
            }
            metrics.AppendLine("EndCharMetrics");
            metrics.AppendLine("EndFontMetrics");
            return BaseFont.CreateFont(font.Name + ".afm", BaseFont.WINANSI, BaseFont.NOT_EMBEDDED, false, Encoding.ASCII.GetBytes(metrics.ToString()), null);
        }

        private static string Invariant(string format, params object[] values)
        {
            return string.Format(CultureInfo.InvariantCulture, format, values);
        }
    }
}
