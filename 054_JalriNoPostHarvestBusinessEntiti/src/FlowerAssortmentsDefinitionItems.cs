/*
 * One line of an assortment, linked back to its definition through FlowerAssortmentDefinitionId.
 * It names a flower by type, color, optional grade and variety, plus a Flower object, with a
 * Contribution and an optional DateFrom and DateTo range.
 */
using System;
using System.Runtime.Serialization;

using GalviNor.Core.Data;

using JalriNo.Common.BusinessEntities;
using System.Web.Script.Services;

namespace JalriNo.PostHarvest.BusinessEntities
{
    [Serializable]
    [ScriptService]
    public class FlowerAssortmentsDefinitionItems : BusinessEntity
    {
        [DataMember]
        public int FlowerAssortmentDefinitionId { get; set; }

        [DataMember]
        public JalriNo.Flowers.BusinessEntities.Flower Flower { get; set; }


        [DataMember]
        public int FlowerTypeId { get; set; }

        [DataMember]
        public int? FlowerGradeId { get; set; }

        [DataMember]
        public int FlowerColorId { get; set; }

        [DataMember]
        public int? FlowerVarietyId { get; set; }

        /// <summary>
        /// Contribution is a decimal, and this class sets no unit or range for it.
        /// </summary>
        [DataMember]
        public decimal Contribution { get; set; }

        [DataMember]
        public DateTime? DateFrom { get; set; }

        [DataMember]
        public DateTime? DateTo { get; set; }

        [DataMember]
        public string CodeName { get; set; }
    }
}
