/*
 * Assigns one land area, at a given level, to a LandAreasMonitorSchedule, with creator details and
 * a nested ObjectState enum whose values are Added, Unchanged, Modified and Deleted, numbered 0 to
 * 3.
 */
using System;
using JalriNo.Domain.Core.Entities.Interfaces;
using JalriNo.Domain.Core.Entities;

namespace JalriNo.Domain.Farming.Entities
{
    public class LandAreasMonitorAssignment : Entity
    {
        public int LandAreaId { get; set; }
        public int LandAreaLevel { get; set; }
        public string CreatedBy { get; set; }
        public DateTime? DateCreated { get; set; }
        public int LandAreasMonitorScheduleId { get; set; }
        public ObjectState State { get; set; }
        public enum ObjectState
        {
            Added = 0,
            Unchanged = 1,
            Modified = 2,
            Deleted = 3
        }
                
    }
}
