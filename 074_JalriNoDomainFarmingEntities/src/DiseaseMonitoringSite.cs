/*
 * Places a monitoring type at an integer Position for a given WeekType, with an optional creation
 * date, the creating user and an integer ObjectState.
 */
using System;
using JalriNo.Domain.Core.Entities.Interfaces;
using JalriNo.Domain.Core.Entities;

namespace JalriNo.Domain.Farming.Entities
{
    public class DiseaseMonitoringSite : Entity
    {
        public int DiseaseMonitoringTypeId { get; set; }
        public int WeekType { get; set; }
        public int Position { get; set; }
        public DateTime? CreationUtcDate { get; set; }
        public string CreationUser { get; set; }
        public int ObjectState { get; set; }
    }
}
