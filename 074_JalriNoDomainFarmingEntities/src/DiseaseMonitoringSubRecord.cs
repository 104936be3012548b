/*
 * Holds one sub-sample reading under a DiseaseMonitoringRecord, which it references both by the
 * integer DiseaseMonitoringRecordId and by the RecordIdentifier Guid. It also has an optional
 * SubItem label, disease and grade, a Qty, a Clean flag and its own Identifier.
 */
using System;
using JalriNo.Domain.Core.Entities.Interfaces;
using JalriNo.Domain.Core.Entities;

namespace JalriNo.Domain.Farming.Entities
{
    public class DiseaseMonitoringSubRecord :  Entity
    {
        public int DiseaseMonitoringRecordId { get; set; }
        public int? Sequence { get; set; }
        public string SubItem { get; set; }
        public DateTime? RecordedUtcDate { get; set; }
        public DateTime CreationUtcDate { get; set; }
        public int? DiseaseId { get; set; }
        public int? DiseaseMonitoringGradeId { get; set; }
        public decimal Qty { get; set; }
        public DateTime? Closed { get; set; }
        public bool Clean { get; set; }
        public DateTime? ModificationUtcDate { get; set; }
        public DateTime? DeletionUtcDate { get; set; }
        public System.Guid Identifier { get; set; }
        /// <summary>
        /// This lets a sub-record be matched to its parent record by Guid as well as by integer id.
        /// </summary>
        public System.Guid RecordIdentifier { get; set; }
    }
}
