/*
 * Wraps a System.Drawing image as the IImage that the barcode generators return. They render into
 * a temporary bitmap and pass it to CopyFromBitmap. Callers then read the size, get JPEG bytes or
 * dispose the image. An image can also be loaded from a file instead.
 */
using System;
using System.Runtime.InteropServices;
using System.IO;
using System.Linq;
using GalviNor.EnterpriseLibrary.Core.BusinessEntities.Drawing;

namespace JalriNo.GS1.Controller
{
    public class BarcodeImage : IImage
    {
        public System.Drawing.Image Image { get; set; }
        /// <summary>
        /// Width and Height report 0 while no image has been set, rather than throwing.
        /// </summary>
        public int Width
        {
            get
            {
                if (Image != null)
                    return Image.Width;
                else
                    return 0;
            }
        }

        public int Height
        {
            get
            {
                if (Image != null)
                    return Image.Height;
                else
                    return 0;
            }
        }

        public void Dispose()
        {
            if (Image != null)
            {
                Image.Dispose();
            }
        }


        /// <summary>
        /// Sets Image to a GDI copy of the bitmap, then frees the copy's GDI handle and the bitmap.
        /// gdi32 is Windows only: Mono has no DeleteObject, so there the handle is not freed.
        /// </summary>
        internal void CopyFromBitmap(System.Drawing.Bitmap bitmap)
        {
            IntPtr hBitmap = bitmap.GetHbitmap();
            try
            {
                Image = System.Drawing.Image.FromHbitmap(hBitmap);
            }
            finally
            {
                if (Environment.OSVersion.Platform == PlatformID.Win32NT)
                    DeleteObject(hBitmap);
                bitmap.Dispose();
            }
        }

        [DllImport("gdi32.dll")]
        private static extern bool DeleteObject(IntPtr hObject);

        /// <summary>
        /// GDI+ keeps the file open for as long as the loaded image lives, until Dispose.
        /// </summary>
        public void LoadFromFile(string path)
        {
            Image = System.Drawing.Image.FromFile(path);
            return;
        }

        /// <summary>
        /// Encodes as JPEG whatever format the image came from, and returns null when no image is
        /// set.
        /// </summary>
        public byte[] GetBytes()
        {
            byte[] imageBytes = null;
            if (Image != null)
            {
                var ms = new MemoryStream();

                Image.Save(ms, System.Drawing.Imaging.ImageFormat.Jpeg);
                imageBytes = ms.ToArray();
                ms.Dispose();
            }
            return imageBytes;
        }
    }
}
