/*
 * Defines a kind of disease monitoring: an optional fixed disease or monitoring device, flags for
 * whether flowers must or may be specified and at what level, the data variable type, a time
 * frequency, and sampling settings for the main sample and an optional sub-sample. It also has the
 * audit, ObjectState and GlobalId fields shared by the other disease classes.
 */
using System;
using JalriNo.Domain.Core.Entities.Interfaces;
using JalriNo.Domain.Core.Entities;

namespace JalriNo.Domain.Farming.Entities
{
    public class DiseaseMonitoringType : Entity
    {
        public string Code { get; set; }
        public string Name { get; set; }
        public bool Direct { get; set; }
        public int? DiseaseId { get; set; }
        public int? MonitoringDeviceId { get; set; }
        public bool ForceSpecificFlowers { get; set; }
        public bool AllowSpecificFlowers { get; set; }
        public int? FlowerSpecificationLevel { get; set; }
        public int DataVariableType { get; set; }
        public int TimeFrecuencyId { get; set; }
        public int SampleItem { get; set; }
        public bool SubSampleItem { get; set; }
        public int? SampleDataMode { get; set; }
        public decimal? SampleSize { get; set; }
        public int? SubSampleDataMode { get; set; }
        /// <summary>
        /// The sub-sample size is given as a min and max pair, while the main sample has a single
        /// SampleSize.
        /// </summary>
        public decimal? SubSampleMinSize { get; set; }
        public decimal? SubSampleMaxSize { get; set; }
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
