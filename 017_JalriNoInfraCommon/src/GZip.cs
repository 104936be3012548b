/*
 * Round-trips text through gzip in memory: CompressContent turns a string into gzip bytes and
 * UncompressContent turns those bytes back into text, with null in either giving null.
 */
using System.IO;
using ICSharpCode.SharpZipLib.GZip;

namespace JalriNo.Infra.Common
{
    public static class GZip
    {
        public static byte[] CompressContent(string content)
        {
            if (content == null) return null;

            using (Stream stream = new MemoryStream())
            {
                using (var gz = new GZipOutputStream(stream))
                {
                    using (var sw = new StreamWriter(gz))
                    {
                        sw.Write(content);
                        // Flush pushes buffered characters into the gzip stream, then Finish
                        // writes the remaining compressed data and trailer without closing the
                        // memory stream, so both must run before reading.
                        sw.Flush();
                        gz.Finish();
                        byte[] buffer = new byte[stream.Length];
                        // Writing left the position at the end, so rewind before copying the whole
                        // stream out.
                        stream.Seek(0, SeekOrigin.Begin);
                        stream.Read(buffer, 0, buffer.Length);
                        return buffer;
                    }
                }
            }
        }

        public static string UncompressContent(byte[] bytes)
        {
            if (bytes == null) return null;

            using (Stream stream = new MemoryStream(bytes))
            {
                using (var gz = new GZipInputStream(stream))
                {
                    using (var sr = new StreamReader(gz))
                    {
                        // Decompresses to the end and decodes the result as text.
                        return sr.ReadToEnd();
                    }
                }
            }
        }
    }
}
