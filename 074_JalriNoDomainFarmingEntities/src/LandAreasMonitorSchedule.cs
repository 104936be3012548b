/*
 * Schedules monitoring for an employee in a given week, holding the employee both by code and by
 * integer id, and owns its LandAreasMonitorAssignment rows. Its nested ObjectState enum has the
 * same names and values as the one in LandAreasMonitorAssignment, but it is a separate type, so
 * values need an explicit cast to move between them.
 */
using System;
using System.Collections.Generic;
using JalriNo.Domain.Core.Entities.Interfaces;
using JalriNo.Domain.Core.Entities;


namespace JalriNo.Domain.Farming.Entities
{
    public class LandAreasMonitorSchedule : Entity
    {
        public string EmployeeCode { get; set; }
        public int EmployeeId { get; set; }
        public int WeekId { get; set; }
        public DateTime? DateCreated { get; set; }
        public string CreatedBy { get; set; }
        public ObjectState State { get; set; }
        public enum ObjectState
        {
            Added = 0,
            Unchanged = 1,
            Modified = 2,
            Deleted = 3
        }
        public List<LandAreasMonitorAssignment> LandAreasMonitorAssignments { get; set; }
                
    }
}
