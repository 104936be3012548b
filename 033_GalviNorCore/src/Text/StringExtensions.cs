using System.Collections.Generic;

namespace GalviNor.Core.Text
{
    public static class StringExtensions
    {
        /// <summary>
        /// Splits "a=1&amp;b=2" into pairs by itemSeparator and each pair at its first
        /// keyValueSeparator; a pair without one gets an empty value, and a repeated key keeps
        /// the last value.
        /// </summary>
        public static Dictionary<string, string> ToDictionary(this string text, char itemSeparator, char keyValueSeparator)
        {
            Dictionary<string, string> result = new Dictionary<string, string>();

            if (text == null)
                return result;

            foreach (string item in text.Split(itemSeparator))
            {
                if (item.Length == 0)
                    continue;

                int index = item.IndexOf(keyValueSeparator);
                if (index < 0)
                    result[item] = "";
                else
                    result[item.Substring(0, index)] = item.Substring(index + 1);
            }

            return result;
        }
    }
}
