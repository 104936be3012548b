/*
 * Captures one monitoring observation: the monitoring type, then optional links to the setup,
 * disease, grade, land area, flower type, variety and monitoring device item, plus a decimal Qty,
 * a Clean flag and a nullable Closed date. Unlike the setup classes it has no user names and no
 * ObjectState, and it carries two Guids.
 */
using System;
using System.Collections.Generic;
using JalriNo.Domain.Core.Entities.Interfaces;
using JalriNo.Domain.Core.Entities;

namespace JalriNo.Domain.Farming.Entities
{
    public class DiseaseMonitoringRecord :  Entity
    {
        public int DiseaseMonitoringTypeId { get; set; }
        public int? DiseaseMonitoringId { get; set; }
        public int? Sequence { get; set; }
        public DateTime? RecordedUtcDate { get; set; }
        public DateTime CreationUtcDate { get; set; }
        public int? DiseaseId { get; set; }
        public int? DiseaseMonitoringGradeId { get; set; }
        public int? LandAreaId { get; set; }
        public int? FlowerTypeId { get; set; }
        public int? FlowerVarietyId { get; set; }
        public int? MonitoringDeviceItemId { get; set; }
        public decimal Qty { get; set; }
        public DateTime? Closed { get; set; }
        public bool Clean { get; set; }
        public DateTime? ModificationUtcDate { get; set; }
        public DateTime? DeletionUtcDate { get; set; }
        public System.Guid ApplicationInstanceId { get; set; }
        public System.Guid Identifier { get; set; }
        /// <summary>
        /// These are the sub-records for this observation; the list is null until assigned.
        /// </summary>
        public List<DiseaseMonitoringSubRecord> DiseaseMonitoringSubRecords { get; set; }
    }
}
