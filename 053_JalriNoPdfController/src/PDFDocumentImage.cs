using System.Drawing;
using GalviNor.EnterpriseLibrary.Core.BusinessEntities.Drawing;

namespace JalriNo.Pdf.Controller
{
    /// <summary>
    /// Defines a PDF Document Image Class that implements the IImage Interface
    /// </summary>
    public class PDFDocumentImage:IImage
    {
        /// <summary>
        /// Stays null until LoadImageFromFile succeeds; Height and Width report 0 in that state,
        /// but GetBytes and Dispose need a loaded image.
        /// </summary>
        private Image image;
        /// <summary>
        /// Gets the height of the image
        /// </summary>
        /// <returns>The image's height</returns>
        public int Height
        {
            get
            {
                if (image != null)
                    return image.Height;
                return 0;
            }
        }

        /// <summary>
        /// Gets the width of the image
        /// </summary>
        /// <returns>The image's width</returns>
        public int Width
        {
            get
            {
                if (image != null)
                    return image.Width;
                return 0;
            }
        }

        /// <summary>
        /// Loads in an image from a file.
        /// </summary>
        /// <param name="path">Full path of the image to load</param>
        public void LoadImageFromFile(string path)
        {
            image = Image.FromFile(path);
        }

        /// <summary>
        /// Gets the binary data of the Document Image
        /// </summary>
        public byte[] GetBytes()
        {
            byte[] imgByteArray = null;

            System.IO.MemoryStream ms = new System.IO.MemoryStream();
            // Always re-encodes as JPEG whatever the source format was, so transparency in a PNG
            // or GIF source is not carried into the output bytes.
            image.Save(ms, System.Drawing.Imaging.ImageFormat.Jpeg);
            imgByteArray = ms.ToArray();
            ms.Dispose();
            return imgByteArray;

        }

        /// <summary>
        /// Releases this Document Image from memory.
        /// </summary>
        public void Dispose()
        {
            image.Dispose();
        }

    }
}
