using System.IO;

namespace GalviNor.Core.Text
{
    /// <summary>
    /// Turns text into bytes and back; GalviNor.Core.Text.Encoding implements it with UTF-8.
    /// </summary>
    public interface IEncoding
    {
        string Decode(byte[] bytes);

        string Decode(Stream stream);

        byte[] Encode(string text);

        Stream EncodeToStream(string text);
    }
}
