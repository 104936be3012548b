/*
 * One grade level of a DiseaseMonitoring setup, tied back to it by DiseaseMonitoringId. It carries
 * a Sequence, a decimal Weight and a Name, plus the same audit, ObjectState and GlobalId fields as
 * the other disease classes.
 */
using System;
using JalriNo.Domain.Core.Entities.Interfaces;
using JalriNo.Domain.Core.Entities;

namespace JalriNo.Domain.Farming.Entities
{
    public class DiseaseMonitoringGrade : Entity
    {
        public int DiseaseMonitoringId { get; set; }
        public int Sequence { get; set; }
        public decimal Weight { get; set; }
        public string Name { get; set; }
        
        public DateTime CreationUtcDate { get; set; }
        public string CreationUser { get; set; }
        public DateTime? ModificationUtcDate { get; set; }
        public string ModificationUser { get; set; }
        public DateTime? Deleted { get; set; }
        public DateTime? DeletionUtcDate { get; set; }
        
        public int ObjectState { get; set; }

        public System.Guid GlobalId { get; set; }
    }
}
