using System;
using System.Drawing;
using System.IO;
using JalriNo.GS1.Controller;
using Xunit;

namespace JalriNo.GS1.Tests
{
    public class Gs1SsccIdentificationNumberTests
    {
        [Fact]
        public void FullNumber_IsIdentifierExtensionPrefixPaddedSerialAndCheckDigit()
        {
            // 0 0614141 000000042: weighted sum 3*(0+6+4+4+0+0+0+0+2) + (0+1+1+1+0+0+0+4) = 55, check digit 5.
            var sscc = new Gs1SsccIdentificationNumber { CompanyPrefix = "0614141", SerialReference = 42 };

            Assert.Equal("00" + "0" + "0614141" + "000000042" + "5", sscc.FullNumber);
            Assert.Equal(5, sscc.CheckDigit());
        }

        [Fact]
        public void FullNumber_WeightedSumEndingInZero_GivesCheckDigitZero()
        {
            // 3*(0+6+4+4+1+3+5+7+9) + (0+1+1+1+2+4+6+8) = 140.
            var sscc = new Gs1SsccIdentificationNumber { CompanyPrefix = "0614141", SerialReference = 123456789 };

            Assert.Equal("00006141411234567890", sscc.FullNumber);
        }

        [Fact]
        public void FullNumber_SerialLongerThanRoomLeftByPrefix_Throws()
        {
            var sscc = new Gs1SsccIdentificationNumber { CompanyPrefix = "061414112", SerialReference = 12345678 };

            Assert.Throws<Exception>(() => sscc.FullNumber);
        }
    }

    public class UPCABarcodeTests
    {
        [Fact]
        public void Code_ElevenDigits_GetsCheckDigitAppended_TwelveWithRightDigitKept()
        {
            var barcode = new UPCABarcode();
            barcode.Code = "03600029145";
            Assert.Equal("036000291452", barcode.Code);
            Assert.Equal(2, barcode.CalculateChecksumDigit("03600029145"));

            barcode.Code = "012345678905";
            Assert.Equal("012345678905", barcode.Code);
        }

        [Fact]
        public void Code_WrongCheckDigitOrLength_Throws()
        {
            var barcode = new UPCABarcode();

            Assert.Throws<Exception>(() => barcode.Code = "036000291453");
            Assert.Throws<Exception>(() => barcode.Code = "0360002914");
            Assert.Throws<Exception>(() => barcode.Code = "0360002914521");
            Assert.Throws<Exception>(() => barcode.Code = null);
        }

        [Fact]
        public void GetBarcodeImage_IsJpegThatDecodesBackToTheCode()
        {
            // At scale 1 a module is 1.25 pixels, too narrow for the reader; at scale 2 it is 2.5.
            var barcode = new UPCABarcode { Code = "03600029145", Scale = 2f };

            byte[] jpeg = barcode.GetBarcodeImage().GetBytes();

            Assert.Equal(new byte[] { 0xFF, 0xD8 }, new[] { jpeg[0], jpeg[1] });
            using (var bitmap = new Bitmap(new MemoryStream(jpeg)))
            {
                Assert.Equal(293, bitmap.Width);
                Assert.Equal("036000291452", Decode(bitmap, ZXing.BarcodeFormat.UPC_A));
            }
        }

        internal static string Decode(Bitmap bitmap, ZXing.BarcodeFormat format)
        {
            var reader = new ZXing.BarcodeReader();
            reader.Options.PossibleFormats = new[] { format };
            reader.Options.TryHarder = true;
            return reader.Decode(bitmap)?.Text;
        }
    }

    public class Barcode128Tests
    {
        [Fact]
        public void GetBarcodeImage_DecodesBackToTheCode_QuietZoneWidensImageByBarWeight()
        {
            var plain = new Barcode128 { Code = "P000123", BarWeight = 2 };
            var quiet = new Barcode128 { Code = "P000123", BarWeight = 2, AddQuiteZone = true };

            var plainImage = (BarcodeImage)plain.GetBarcodeImage();
            var quietImage = (BarcodeImage)quiet.GetBarcodeImage();

            Assert.Equal(plainImage.Width + 2 * 10 * 2, quietImage.Width);
            Assert.Equal("P000123", UPCABarcodeTests.Decode((Bitmap)quietImage.Image, ZXing.BarcodeFormat.CODE_128));
        }
    }

    public class RectangleTests
    {
        [Fact]
        public void GetBarcodeImage_DrawsTextInForeColorOnBackGroundColor()
        {
            var rectangle = new JalriNo.GS1.Controller.Rectangle { Code = "GRADE A", Width = 200, Height = 60, BackGroundColor = "Yellow", ForeColor = "Blue", FontSize = 20 };

            var image = (Bitmap)((BarcodeImage)rectangle.GetBarcodeImage()).Image;

            Assert.Equal(200, image.Width);
            Color corner = image.GetPixel(0, 0);
            Assert.True(corner.R > 200 && corner.G > 200 && corner.B < 50);
            bool hasText = false;
            for (int x = 0; x < image.Width; x++)
                for (int y = 0; y < image.Height; y++)
                {
                    Color c = image.GetPixel(x, y);
                    hasText |= c.B > 200 && c.R < 50 && c.G < 50;
                }
            Assert.True(hasText);
        }
    }
}
