// Draws a Code 128 barcode for 053's InventoryLabelBuilder.
// The bar pattern comes from the ZXing.Net package.
using System;
using System.Drawing;
using GalviNor.EnterpriseLibrary.Core.BusinessEntities.Drawing;
using ZXing.OneD;

namespace JalriNo.GS1.Controller
{
    /// <summary>
    /// Draws Code as a Code 128 barcode: each module is BarWeight pixels wide (at least 1) and the bars are
    /// 50 pixels high per unit of weight; AddQuiteZone adds 10 white modules on each side.
    /// </summary>
    public class Barcode128 : IBarcode
    {
        public string Type
        {
            get
            {
                return "Code128";
            }
        }

        public string Code { get; set; }

        public int BarWeight { get; set; }

        public bool AddQuiteZone { get; set; }

        public IImage GetBarcodeImage()
        {
            bool[] modules = new Code128Writer().encode(Code);
            int quietZone = AddQuiteZone ? 10 : 0;
            int weight = Math.Max(1, BarWeight);

            Bitmap bitmap = new Bitmap((modules.Length + 2 * quietZone) * weight, 50 * weight);
            using (Graphics graphics = Graphics.FromImage(bitmap))
            {
                graphics.Clear(Color.White);
                for (int i = 0; i < modules.Length; i++)
                {
                    if (modules[i])
                        graphics.FillRectangle(Brushes.Black, (quietZone + i) * weight, 0, weight, bitmap.Height);
                }
            }

            return new BarcodeImage { Image = bitmap };
        }
    }
}
