using System;

namespace JalriNo.GS1.Controller
{
    public class Gs1SsccIdentificationNumber : IGs1IdentificationNumber
    {
        public string ApplicationIdentifier
        {
            get
            {
                return "00";
            }
        }

        /// <summary>
        /// An extension digit must be assigned to every SSCC-18. This is followed by a company prefix, usually eight to nine characters long, then
        /// a sequential reference number.
        ///The extension digit is normally used to increase the capacity of the Prefix + Serial Number pairs. The SSCC-18 full 18 digit number
        ///is built as follows:
        ///EXTENSION DIGIT + PREFIX + SERIAL NUMBER + CHECK DIGIT
        /// </summary>
        /// <remarks>
        /// Extension digits allow companies to provide more numbers if needed. 
        /// </remarks>
        public string ExtensionDigit
        {
            get
            {
                return "0";
            }
        }

        /// <summary>
        /// Not used - use FullNumber to retrieve the full ssxx18 number.
        /// </summary>
        public string Number
        {
            get
            {
                return "";
            }
        }


        public string FullNumber
        {
            get
            {
                return BuildNumber();
            }
        }

        /// <summary>
        /// An SSCC-18 manufacturers prefix which uniquely identifies that company. 
        /// The prefix can be 7, 8, or 9 characters in length.
        /// </summary>
        public string CompanyPrefix { get; set; }


        /// <summary>
        /// A sequential reference number, padded with zeros to fill the digits left after the company prefix.
        /// </summary>
        public int SerialReference { get; set; }

        public int CheckDigit()
        {
            return int.Parse(FullNumber.Substring(FullNumber.Length - 1));
        }

        string BuildNumber()
        {

            // CompanyPrefix must be set and hold only digits. A null prefix throws here, and a
            // non-digit makes int.Parse throw below.
            int companyPrefixLength = CompanyPrefix.Trim().Length;
            // The extension digit, the prefix and the serial make 17 digits, so the serial gets 16
            // minus the prefix length. A 7-digit prefix leaves 9 serial digits.
            int maxSerialLength = 16 - companyPrefixLength;

            // Pads with leading zeros to maxSerialLength, so 42 with 9 digits becomes "000000042".
            string tempSerialNumber = SerialReference.ToString("#" + new string('0', maxSerialLength));
            string tempCompanyNumber = ExtensionDigit.Trim() + CompanyPrefix.Trim() + tempSerialNumber.Trim();
            // The application identifier "00" is added to the result but left out of the checksum,
            // giving 20 characters in all.
            string tempNumber = ApplicationIdentifier.Trim() + tempCompanyNumber.Trim();

            if (SerialReference.ToString().Length > maxSerialLength)
                throw new Exception("SSCC-18 Serial reference number length is greater than max. " + maxSerialLength);


            int count = 0;

            int tempTotalOne = 0;
            int tempTotalTwo = 0;

            int multiplierTotal = 0;
            string multiplierTotalStr = "";
            int checkDigit = 0;

            // Positions count from 1 on the left. Odd positions are weighted 3 and even positions
            // 1.
            foreach (char c in tempCompanyNumber)
            {
                count++;

                if (count % 2 == 0)
                {
                    tempTotalTwo = tempTotalTwo + int.Parse(c + "");
                }

                else
                {
                    tempTotalOne = tempTotalOne + int.Parse(c + "");
                }

            }

            multiplierTotal = (tempTotalOne * 3) + tempTotalTwo;

            multiplierTotalStr = multiplierTotal + "";
            // Only the last digit of the weighted sum matters. A sum of 87 gives 7, so the check
            // digit is 3.
            multiplierTotalStr = multiplierTotalStr.Substring(multiplierTotalStr.Length - 1);

            int lastDigit = int.Parse(multiplierTotalStr);

            // A sum ending in 0 gives check digit 0, not 10.
            if (lastDigit != 0)
                checkDigit = 10 - int.Parse(multiplierTotalStr);
            else checkDigit = 0;


            return tempNumber.Trim() + checkDigit.ToString();
        }
    }
}
