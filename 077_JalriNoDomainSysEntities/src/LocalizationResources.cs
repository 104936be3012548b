/*
 * Holds one culture's localized strings as key-value pairs, where the list allows duplicate keys.
 */
using System.Collections.Generic;

namespace JalriNo.Domain.Sys.Entities
{
    public class LocalizationResources
    {
        public string culture { get; set; }
        public List<KeyValuePair<string,string>> Dictionary { get; set; }
    }
}
