/*
 * Base data-contract entity for a non-flower item, holding its type, code and name; it names no
 * database table.
 */
using System;
using System.Runtime.Serialization;

namespace IxbeRa.JalreRia.Products.BusinessEntities
{
    [DataContract]
    public class Hardgood
    {
        [DataMember]
        public HardgoodType Type { get; set; }

        [DataMember]
        public string Code { get; set; }

        [DataMember]
        public string Name { get; set; }
    }
}
