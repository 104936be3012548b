// Stand-in for the GenCode128 library (not served by a package registry): only the member that 073 and 097
// call. The bar pattern comes from the ZXing.Net package.
using System;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using ZXing.OneD;

namespace GenCode128
{
    public static class Code128Rendering
    {
        /// <summary>
        /// Returns a Code 128 barcode of the text as a PNG data URI for an img src: one pixel per module,
        /// 10 white modules on each side, 50 pixels high.
        /// </summary>
        public static string MakeBarcodeImageBase64(string InputData)
        {
            bool[] modules = new Code128Writer().encode(InputData);
            using (Bitmap bitmap = new Bitmap(modules.Length + 20, 50))
            using (MemoryStream stream = new MemoryStream())
            {
                using (Graphics graphics = Graphics.FromImage(bitmap))
                {
                    graphics.Clear(Color.White);
                    for (int i = 0; i < modules.Length; i++)
                    {
                        if (modules[i])
                            graphics.FillRectangle(Brushes.Black, 10 + i, 0, 1, bitmap.Height);
                    }
                }
                bitmap.Save(stream, ImageFormat.Png);
                return "data:image/png;base64," + Convert.ToBase64String(stream.ToArray());
            }
        }
    }
}
