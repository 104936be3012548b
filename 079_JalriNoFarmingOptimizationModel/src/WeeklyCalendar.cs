/*
 * Data record holding a week number together with its initial and final dates.
 */
using System;

namespace JalriNo.Farming.OptimizationModel
{
    public class WeeklyCalendar
    {
        public int Week { get; set; }
        public DateTime InitialDate { get; set; }
        public DateTime FinalDate { get; set; }
        public WeeklyCalendar()
        {

        }
    }
}
