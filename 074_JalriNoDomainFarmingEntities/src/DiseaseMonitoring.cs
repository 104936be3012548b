/*
 * Describes how a disease is monitored: it links to a monitoring type and a disease by integer id,
 * can name a flower type and variety, and carries sampling settings and the grades the setup can
 * use. Entries can nest through the nullable _ParentId together with a Children count, and nothing
 * in the class fills or checks either one.
 */
using System;
using System.Collections.Generic;
using JalriNo.Domain.Core.Entities.Interfaces;
using JalriNo.Domain.Core.Entities;

namespace JalriNo.Domain.Farming.Entities
{
    public class DiseaseMonitoring : Entity
    {
        public int DiseaseMonitoringTypeId { get; set; }
        public int DiseaseId { get; set; }
        public int? _ParentId { get; set; }
        public int Children { get; set; }
        public int? FlowerTypeId { get; set; }
        public int? FlowerVarietyId { get; set; }

        public DateTime CreationUtcDate { get; set; }
        public string CreationUser { get; set; }
        public DateTime? ModificationUtcDate { get; set; }
        public string ModificationUser { get; set; }
        public DateTime? Deleted { get; set; }
        public DateTime? DeletionUtcDate { get; set; }


        public bool UsesGrades { get; set; }
        public int? TimeFrecuencyId { get; set; }
        public int? SampleDataMode { get; set; }
        public decimal? SampleSize { get; set; }
        
        

        public int ObjectState { get; set; }

        /// <summary>
        /// This list is not created here, so it stays null until a caller assigns it.
        /// </summary>
        public List<DiseaseMonitoringGrade> DiseaseMonitoringGrades { get; set; }

        public System.Guid GlobalId { get; set; }
    }
}
