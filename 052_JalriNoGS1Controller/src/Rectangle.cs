/*
 * Renders the Code text centred in a plain coloured box, as a text-only IBarcode. GetBarcodeImage
 * creates a Width by Height bitmap. DrawRectangle then clears it to BackGroundColor and draws the
 * text in ForeColor using FontName and FontSize. Finally the bitmap goes to
 * BarcodeImage.CopyFromBitmap, which copies it and disposes it. Colours are looked up by name with
 * Color.FromName.
 */
using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using Font = System.Drawing.Font;
using GalviNor.EnterpriseLibrary.Core.BusinessEntities.Drawing;

namespace JalriNo.GS1.Controller
{
    public class Rectangle : IBarcode
    {
        #region Constructor
        /// <summary>
        /// Width and Height are not set here and stay 0. They must be set to positive values before
        /// GetBarcodeImage, because the Bitmap constructor rejects a zero size.
        /// </summary>
        public Rectangle()
        {
            BackGroundColor = "White";
            ForeColor = "Black";
            FontName = "Arial";
            FontSize = 12;

        }
        #endregion
        #region IBarcode implementation
        public string Type
        {
            get
            {
                return "Text";
            }
        }

        public string Code { get; set; }
        #endregion

        #region Rectangle Specific definition
        public int Height { get; set; }
        public int Width { get; set; }
        public string BackGroundColor { get; set; }
        public string ForeColor { get; set; }
        public string FontName { get; set; }
        public int FontSize { get; set; }

        public IImage GetBarcodeImage()
        {
            //Create the resulting Image object
            BarcodeImage image = new BarcodeImage();

            //Create a temporary bitmap to use to generate the Graphics object
            Bitmap tempBitmap = new Bitmap(Width, Height);
            // This Graphics must be disposed before CopyFromBitmap, which disposes the bitmap it
            // draws on.
            Graphics graphics = Graphics.FromImage(tempBitmap);

            //Redraw the image based on the Graphics object
            DrawRectangle(graphics);

            //Clean up
            graphics.Dispose();

            //Copy the temporary image to the final Image object
            image.CopyFromBitmap(tempBitmap);

            return image;
        }


        #region Implementation
        protected void DrawRectangle(Graphics graphics)
        {
            //Save Graphic State
            GraphicsState state = graphics.Save();

            //Set up graphics preferences
            graphics.PageUnit = GraphicsUnit.Pixel;
            graphics.PageScale = 1.0f;

            graphics.Clear(Color.FromName(BackGroundColor));

            System.Drawing.SolidBrush foreBrush = new SolidBrush(Color.FromName(ForeColor));
            Font font = new Font(FontName, FontSize);

            if (!string.IsNullOrEmpty(Code))
            {
                float stringHeight = graphics.MeasureString(Code, font).Height;
                float stringWidth = graphics.MeasureString(Code, font).Width;
                int textLeft;
                // Centring example: Width 200 and a measured text width of 50.5 give ceil(149.5 /
                // 2) + 1 = 76. Text at least as wide as the box starts at x = 2 instead.
                if (Width > stringWidth)
                    textLeft = (int)Math.Ceiling((Width - stringWidth) / 2) + 1;
                else
                    textLeft = 2;


                int textTop;
                // The same rule applies vertically: Height 40 and a text height of 18.4 give
                // ceil(10.8) = 11, and text too tall for the box starts at y = 2.
                if (Height > stringHeight)
                    textTop = (int)Math.Ceiling((Height - stringHeight) / 2);
                else
                    textTop = 2;

                graphics.DrawString(Code, font, foreBrush, new PointF(textLeft, textTop));
            }

            //Restore the graphics state
            graphics.Restore(state);
        }
        #endregion

        #endregion

    }
}
