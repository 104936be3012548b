/*
 * Holds two data carriers: a Name/Value string pair and a view name mapping fields to ints.
 */
using System.Collections.Generic;


namespace GalviNor.Core.Services
{
    public class DataTableParameter
    {
        public string Name;
        public string Value;
    }

    public class DataViewAxisArgs
    {
        public string ViewName;
        /// <summary>
        /// Initialized empty, so callers can add entries directly.
        /// </summary>
        public Dictionary<string, int> AxisFieldsAndValues = new Dictionary<string, int>();
    }

}
