/*
 * Converts between strings and UTF-8 bytes or streams. The single encoder field is used in both
 * directions, so text encoded here decodes back to the same string.
 */
using System.IO;
using System.Text;

namespace GalviNor.Core.Text
{
    public class Encoding : IEncoding
    {
        #region [ Private Members ]

        private System.Text.Encoding encoder = System.Text.Encoding.UTF8;

        #endregion

        #region [ Public Methods ]
        
        public string Decode(byte[] bytes)
        {
            return this.Decode(new MemoryStream(bytes));
        }

        public string Decode(Stream stream)
        {
            string text = null;
            
            // Disposing the reader also disposes the stream passed in, so the caller cannot read
            // from it afterwards.
            using (var sr = new StreamReader(stream, encoder))
            {
                text = sr.ReadToEnd();
            }

            return text;
        }

        public byte[] Encode(string text)
        {
            return this.encoder.GetBytes(text);
        }

        public Stream EncodeToStream(string text)
        {
            byte[] bytes = this.Encode(text);
            return new MemoryStream(bytes);
        }

        #endregion
    }
}
