/*
 * Validates an 11- or 12-digit UPC-A number and draws it as a barcode image. Setting Code checks
 * the length, then either appends the computed check digit or verifies the given one. A
 * successfully set code therefore has 12 digits, which ProductType, ManufacturerCode, ProductCode
 * and CheckDigit slice by position. GetBarcodeImage sizes a bitmap from Scale and calls
 * DrawUpcABarcode. That method turns the digits into a string of 0/1 modules through the pattern
 * tables, fills a bar for each 1 and places the four digit groups under the bars.
 */
using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using Font = System.Drawing.Font;
using Point = System.Drawing.Point;
using System.Text;
using GalviNor.EnterpriseLibrary.Core.BusinessEntities.Drawing;

namespace JalriNo.GS1.Controller
{
    public class UPCABarcode : IBarcode
    {
        #region Constructor
        public UPCABarcode()
        {
            
        }
        #endregion

        #region IBarcode implementation
        public string Type
        {
            get
            {
                return "UPC-A";
            }
        }

        /// <summary>
        /// Holds the 12-digit code. It is null until Code is first set, so the slicing properties
        /// throw before then.
        /// </summary>
        string code;

        public string Code
        {
            get
            {
                return code;
            }
            set
            {
                // Only lengths 11 and 12 are accepted; anything else throws. Non-digit characters
                // fail later, when the checksum parsing runs.
                if (string.IsNullOrEmpty(value) || value.Length > 12)
                {
                    throw new Exception("Invalid code.");
                }
                
                if (value.Length < 11)
                {
                    throw new Exception( "Invalid code.");
                }

                code = value;

                // Example: "12345678901" becomes "123456789012". A 12-digit value passes only if
                // its last digit equals the checksum of its first 11.
                if (code.Length < 12)
                {
                    CalculateChecksumDigit();
                }
                else
                {
                    //Check the checksum digit
                    int checksum = int.Parse(code.Substring(code.Length - 1, 1));
                    if (CalculateChecksumDigit(code.Substring(0, 11)) != checksum)
                        throw new Exception("Invalid UPC Number.");
                }
            }
        }

        /// <summary>
        /// Digit layout: position 0 is ProductType, 1 to 5 ManufacturerCode, 6 to 10 ProductCode,
        /// and 11 CheckDigit.
        /// </summary>
        public string ProductType
        {
            get
            {
                return code.Substring(0, 1);
            }
        }

        public string ManufacturerCode
        {
            get
            {
                return code.Substring(1, 5);
            }
        }

        public string ProductCode
        {
            get
            {
                return code.Substring(6, 5);
            }
        }

        public string CheckDigit
        {
            get
            {
                return code.Substring(11, 1);
            }
        }        
        #endregion

		#region UPCABarcode specific definition

        float scale = 1.0f;
        float width = 1.469f;
        float height = 1.02f;
        float fontSize = 8.0f;
        float minimumAllowableScale = 0.800f;
        float maximumAllowableScale = 2.0f;
        /// <summary>
        /// Seven-module pattern for each digit 0 to 9, indexed by the digit; 1 draws a bar and 0
        /// leaves a space. Each right-side pattern is the left one with every module inverted.
        /// </summary>
        string[] leftSideDigits = new string[] { "0001101", "0011001", "0010011", "0111101", "0100011", "0110001", "0101111", "0111011", "0110111", "0001011" };
        string[] rightSideDigits = new string[] { "1110010", "1100110", "1101100", "1000010", "1011100","1001110","1010000","1000100","1001000","1110100"};
        string quiteZone = "0000000000";
        string leadTail = "101";
        string separator = "01010";

        public float Scale
        {
            get 
            {
                return scale;
            }
            set
            {
                // The accepted range is 0.8 to 2.0 inclusive. Other values throw and leave the
                // scale unchanged.
                if (value < minimumAllowableScale || value > maximumAllowableScale)
                    throw new Exception("Invalid scale");
                scale = value;
            }
        }

        public IImage GetBarcodeImage()
        {
            if (string.IsNullOrEmpty(Code))
            {
                throw new Exception("Invalid code");
            }
            //Create the resulting Image object
            BarcodeImage image = new BarcodeImage();
            
            // The bitmap gets 100 pixels per inch of barcode size: 146.9 by 102 at scale 1, before
            // the int casts drop the fractions.
            float tempWidth = width * Scale * 100;
            float tempHeight = height * Scale * 100;

            //Create a temporary bitmap to use to generate the Graphics object
            Bitmap tempBitmap = new Bitmap((int)tempWidth, (int)tempHeight);
            Graphics graphics = Graphics.FromImage(tempBitmap);

            //Redraw the image based on the Graphics object
            DrawUpcABarcode(graphics);

            //Clean up
            graphics.Dispose();

            //Copy the temporary image to the final Image object
            image.CopyFromBitmap(tempBitmap);

            return image;
        }
        #endregion

        #region Implementation

        protected void DrawUpcABarcode(Graphics graphics)
        {
            //Bars width and height
            float upcHeight = height * Scale;
            float upcWidth = width * Scale;
            // One module is 1.469 / 113, about 0.013 inch, at scale 1.
            float upcBarWidth = upcWidth / 113.0f;

            //Drawing start point
            Point startPoint = new Point(0, 0);

            //Save Graphic State
            GraphicsState state = graphics.Save();

            //Set up graphics preferences
            graphics.PageUnit = GraphicsUnit.Inch;
            graphics.Clear(Color.White);
            graphics.PageScale = 1.0f;

            System.Drawing.SolidBrush foreBrush = new SolidBrush(Color.Black);

            float currentXPoint = 0.0f;

            StringBuilder displayedCode = new StringBuilder();

            float tempPointX = startPoint.X;
            float tempPointY = startPoint.Y;
            float lastPointX = 0.0f;
            Font font = new Font("Arial", fontSize * Scale);

            //Build the black bars as a bmp image
            displayedCode.AppendFormat("{0}{1}{2}{3}{4}{5}{6}{1}{0}",
                quiteZone,
                leadTail, 
                ConvertToDigitPatterns(ProductType, leftSideDigits),
                ConvertToDigitPatterns(ManufacturerCode, leftSideDigits),
                separator,
                ConvertToDigitPatterns(ProductCode, rightSideDigits),
                ConvertToDigitPatterns(CheckDigit, rightSideDigits)
                );

            //Start drawing the UPC-A numbers manually rather than calling the embedded Arial code font.
            //This provides for more precise control over the placement of each set of numbers
            float tempCodeHeight = MeasureString(graphics, displayedCode.ToString(), font).Height;

            // The module string has 115 characters. Quiet zone 0-9, start guard 10-12, number
            // system digit 13-19, manufacturer 20-54, centre guard 55-59, product 60-94, check
            // digit 95-101, end guard 102-104, quiet zone 105-114. Only the manufacturer and
            // product bars are shortened by one text line.
            for (int i = 0; i < displayedCode.Length; i++)
            {
                if (displayedCode.ToString().Substring(i, 1) == "1")
                {
                    // Records the x of the first bar, index 10 in the start guard, so the digits
                    // can be placed relative to it. Later bars have x above zero and never pass
                    // this test.
                    if (tempPointX == startPoint.X)
                        tempPointX = currentXPoint;

                    //first 20 bars, separator(fisrt 5, seconds 5), last 20 bars
                    if ((i > 19 && i < 56) || ((i > 59 && i < 95)))
                    {
                        graphics.FillRectangle(foreBrush, currentXPoint, tempPointY, upcBarWidth, upcHeight - tempCodeHeight);
                    }
                    else
                        graphics.FillRectangle(foreBrush, currentXPoint, tempPointY, upcBarWidth, upcHeight);
                }
                currentXPoint += upcBarWidth;
                lastPointX = currentXPoint;
            }
           
            //Start drawing the digits
            currentXPoint = tempPointX - MeasureString(graphics, ProductType, font).Width;
            // The digits sit just below the shortened bars, whose height is upcHeight minus one
            // text line measured from the module string.
            float tempTXTPointY = tempPointY + (upcHeight - tempCodeHeight);

            //Draw the md code number
            DrawString(graphics,
                ProductType,
                font,
                foreBrush,
                new PointF(
                    (float)currentXPoint,
                    (float)tempTXTPointY
                    )
                );

            //Draw the vendor code number
            currentXPoint += MeasureString(graphics, ProductType, font).Width + 45 * upcBarWidth - MeasureString(graphics, ManufacturerCode, font).Width;
            // The manufacturer text is right-aligned to end 45 modules after the first bar, where
            // the centre guard starts at index 55. The number system digit before it ends at the
            // first bar.
            DrawString(graphics,
                ManufacturerCode,
                font,
                foreBrush,
                new PointF(
                    (float)currentXPoint,
                    (float)tempTXTPointY
                    )
                );

            //Draw the item code number
            currentXPoint += MeasureString(graphics, ManufacturerCode, font).Width + 5 * upcBarWidth;

            // The product digits start 5 modules after the manufacturer text ends, at the first
            // product module, index 60.
            DrawString(graphics,
                ProductCode,
                font,
                foreBrush,
                new PointF(
                    (float)currentXPoint,
                    (float)tempTXTPointY
                    )
                );

            //Draw the Checksum
            currentXPoint += 46 * upcBarWidth;
            
            // Starting 46 modules after index 60 puts the check digit at index 106, just past the
            // end guard.
            DrawString(graphics,
                CheckDigit,
                font,
                foreBrush,
                new PointF(
                    (float)currentXPoint,
                    (float)tempTXTPointY
                    )
                );

            //Restore the graphics state
            graphics.Restore(state);
            return;
        }

        /// <summary>
        /// Measures text in inches, the page unit used here. It measures in pixels and divides by the
        /// resolution, since Mono's MeasureString ignores PageUnit; GDI+ on Windows gives the same sizes.
        /// </summary>
        SizeF MeasureString(Graphics graphics, string text, Font font)
        {
            GraphicsUnit unit = graphics.PageUnit;
            graphics.PageUnit = GraphicsUnit.Pixel;
            SizeF size = graphics.MeasureString(text, font);
            // The previous unit is put back so that the inch-based FillRectangle calls in
            // DrawUpcABarcode keep working.
            graphics.PageUnit = unit;
            return new SizeF(size.Width / graphics.DpiX, size.Height / graphics.DpiY);
        }

        /// <summary>
        /// Draws text at a point given in inches, for the same reason: Mono's DrawString takes the point
        /// as pixels.
        /// </summary>
        void DrawString(Graphics graphics, string text, Font font, Brush brush, PointF point)
        {
            GraphicsUnit unit = graphics.PageUnit;
            graphics.PageUnit = GraphicsUnit.Pixel;
            graphics.DrawString(text, font, brush, point.X * graphics.DpiX, point.Y * graphics.DpiY);
            graphics.PageUnit = unit;
        }

        protected string ConvertToDigitPatterns(string inputNumber, string[] patterns)
        {
            StringBuilder sb = new StringBuilder();
            int tempNumber = 0;

            //Key section
            for (int i = 0; i < inputNumber.Length; i++)
            {
                // Each digit selects one 7-module pattern, so n digits yield 7n modules; for
                // example, "5" with the left table gives 0110001. A non-digit makes
                // Convert.ToInt32 throw.
                tempNumber = Convert.ToInt32(inputNumber.Substring(i, 1));
                sb.Append(patterns[tempNumber]);
            }

            return sb.ToString();

        }

        

        /// <summary>
        /// Writes its result into code: with 11 digits the check digit is appended, and with 12 it
        /// computes but changes nothing.
        /// </summary>
        protected void CalculateChecksumDigit()
        {
            int oddSum = 0, evenSum = 0, number;
            int checkChksum = 0;
            for (int i = 1; i <= code.Length; i++)
            {
                number = Convert.ToInt32(code.Substring(i - 1, 1));
                // Positions count from 1; odd positions weigh 3 and even positions weigh 1. For
                // "12345678901", the odd digits sum to 26, times 3 is 78, and the even digits sum
                // to 20. The total of 98 gives (10 - 8) % 10 = 2.
                if (i % 2 == 0)
                    evenSum += number;
                else
                    oddSum += number * 3;
            }
            // The outer % 10 turns a total already divisible by 10 into check digit 0 instead of
            // 10.
            checkChksum = (10 - (oddSum + evenSum) % 10) % 10;
            if (code.Length < 12)
                code += checkChksum.ToString();
        }

        /// <summary>
        /// Uses the same weighting on the given string and returns the digit without touching code.
        /// The Code setter passes it the first 11 digits.
        /// </summary>
        public int CalculateChecksumDigit(string upcACode)
        {
            int oddSum = 0, evenSum = 0, number;
            int checkChksum = 0;
            for (int i = 1; i <= upcACode.Length; i++)
            {
                number = Convert.ToInt32(upcACode.Substring(i - 1, 1));
                if (i % 2 == 0)
                    evenSum += number;
                else
                    oddSum += number * 3;
            }
            checkChksum = (10 - (oddSum + evenSum) % 10) % 10;
            return checkChksum;
        }
        #endregion
    }
}
