// Stand-in for the LZStringCSharp package (not served): the lz-string compression format
// (LZW-style dictionary coding written as variable-width bit codes), with the four methods
// 072 calls. Output is in the format of the lz-string JavaScript library, so browser clients
// can read what the server writes and the other way round.
using System;
using System.Collections.Generic;
using System.Text;

namespace LZStringCSharp
{
    public static class LZString
    {
        private const string UriSafeAlphabet = "ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz0123456789+-$";

        public static string CompressToUTF16(string input)
        {
            if (input == null) return "";
            return Compress(input, 15, code => (char)(code + 32)) + " ";
        }

        public static string DecompressFromUTF16(string compressed)
        {
            if (compressed == null) return "";
            if (compressed.Length == 0) return null;
            return Decompress(compressed.Length, 16384, index => compressed[index] - 32);
        }

        public static string CompressToEncodedURIComponent(string input)
        {
            if (input == null) return "";
            return Compress(input, 6, code => UriSafeAlphabet[code]);
        }

        public static string DecompressFromEncodedURIComponent(string compressed)
        {
            if (compressed == null) return "";
            if (compressed.Length == 0) return null;
            compressed = compressed.Replace(' ', '+');
            return Decompress(compressed.Length, 32, index => UriSafeAlphabet.IndexOf(compressed[index]));
        }

        // Writes bits least significant first into characters of bitsPerChar bits each.
        private sealed class BitWriter
        {
            private readonly int bitsPerChar;
            private readonly Func<int, char> toChar;
            private readonly StringBuilder output = new StringBuilder();
            private int value, position;

            public BitWriter(int bitsPerChar, Func<int, char> toChar) { this.bitsPerChar = bitsPerChar; this.toChar = toChar; }

            public void Write(int bits, int count)
            {
                for (int i = 0; i < count; i++)
                {
                    value = (value << 1) | (bits & 1);
                    bits >>= 1;
                    if (++position == bitsPerChar) { output.Append(toChar(value)); value = 0; position = 0; }
                }
            }

            public string Finish()
            {
                // Pad with zero bits up to the end of a character (at least one bit, as lz-string does).
                do Write(0, 1); while (position != 0);
                return output.ToString();
            }
        }

        private static string Compress(string input, int bitsPerChar, Func<int, char> toChar)
        {
            var dictionary = new Dictionary<string, int>();
            var pending = new HashSet<string>();   // single characters not yet written literally
            var writer = new BitWriter(bitsPerChar, toChar);
            string w = "";
            int enlargeIn = 2, dictSize = 3, numBits = 2;

            Action<string> emit = phrase =>
            {
                if (pending.Contains(phrase))
                {
                    int c = phrase[0];
                    if (c < 256) { writer.Write(0, numBits); writer.Write(c, 8); }
                    else { writer.Write(1, numBits); writer.Write(c, 16); }
                    if (--enlargeIn == 0) { enlargeIn = 1 << numBits; numBits++; }
                    pending.Remove(phrase);
                }
                else
                {
                    writer.Write(dictionary[phrase], numBits);
                }
                if (--enlargeIn == 0) { enlargeIn = 1 << numBits; numBits++; }
            };

            foreach (char ch in input)
            {
                string c = ch.ToString();
                if (!dictionary.ContainsKey(c)) { dictionary[c] = dictSize++; pending.Add(c); }
                string wc = w + c;
                if (dictionary.ContainsKey(wc)) { w = wc; continue; }
                emit(w);
                dictionary[wc] = dictSize++;
                w = c;
            }
            if (w != "") emit(w);
            writer.Write(2, numBits);   // end of stream
            return writer.Finish();
        }

        private static string Decompress(int length, int resetValue, Func<int, int> valueAt)
        {
            var dictionary = new List<string> { "0", "1", "2" };
            int enlargeIn = 4, numBits = 3, index = 0, value = valueAt(0), position = resetValue;

            Func<int, int> read = count =>
            {
                int bits = 0;
                for (int power = 1; power != 1 << count; power <<= 1)
                {
                    int bit = value & position;
                    position >>= 1;
                    if (position == 0) { position = resetValue; index++; value = index < length ? valueAt(index) : 0; }
                    if (bit > 0) bits |= power;
                }
                return bits;
            };

            string entry;
            switch (read(2))
            {
                case 0: entry = ((char)read(8)).ToString(); break;
                case 1: entry = ((char)read(16)).ToString(); break;
                case 2: return "";
                default: return null;
            }
            dictionary.Add(entry);
            string w = entry;
            var result = new StringBuilder(entry);
            while (true)
            {
                if (index >= length) return "";
                int code = read(numBits);
                if (code == 0 || code == 1)
                {
                    dictionary.Add(((char)read(code == 0 ? 8 : 16)).ToString());
                    code = dictionary.Count - 1;
                    if (--enlargeIn == 0) { enlargeIn = 1 << numBits; numBits++; }
                }
                else if (code == 2)
                {
                    return result.ToString();
                }

                if (code < dictionary.Count) entry = dictionary[code];
                else if (code == dictionary.Count) entry = w + w[0];
                else return null;
                result.Append(entry);
                dictionary.Add(w + entry[0]);
                if (--enlargeIn == 0) { enlargeIn = 1 << numBits; numBits++; }
                w = entry;
            }
        }
    }
}
