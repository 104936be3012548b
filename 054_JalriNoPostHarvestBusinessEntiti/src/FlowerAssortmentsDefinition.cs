/*
 * Defines a named flower assortment for a flower type, a color and an optional grade, with a box
 * size code and its FlowerAssortmentsDefinitionItems lines. It has no DatabaseTable or
 * DatabaseColumn attributes.
 */
using System;
using System.Collections.Generic;
using System.Runtime.Serialization;

using GalviNor.Core.Data;

using JalriNo.Common.BusinessEntities;
using System.Web.Script.Services;

namespace JalriNo.PostHarvest.BusinessEntities
{
    [Serializable]
    [ScriptService]
    public class FlowerAssortmentsDefinition : BusinessEntity
    {
        [DataMember]
        public int FlowerTypeId { get; set; }

        [DataMember]
        public int? FlowerGradeId { get; set; }

        [DataMember]
        public int FlowerColorId { get; set; }

        [DataMember]
        public JalriNo.Flowers.BusinessEntities.Flower Flower { get; set; }

        [DataMember]
        public string BoxSizeCode { get; set; }

        [DataMember]
        public string CodeName { get; set; }

        /// <summary>
        /// Not initialized here, so the list is null until a caller assigns it.
        /// </summary>
        [DataMember]
        public List<FlowerAssortmentsDefinitionItems> FlowerAssortmentsDefinitionItemLines { get; set; }
    }
}
