/*
 * Records one issue found in a report, tying an IssueId and ReportId to counts, a percentage,
 * flags and comments, with its own change state.
 */
namespace JalriNo.Domain.Quality.Entities
{
    using JalriNo.Domain.Core.Entities;

    public class ReportIssue : Entity
    {

        public ObjectState State { get; set; }
        public int ReportIssueId { get; set; }
        /// <summary>
        /// ReportId and the Report reference are separate members, and nothing in this class keeps
        /// them in step.
        /// </summary>
        public int ReportId { get; set; }
        public int IssueId { get; set; }
        public int Sequence { get; set; }
        public bool? IsBoxesEntry { get; set; }
        public decimal? Bunches { get; set; }
        public decimal? Percentage { get; set; }
        public bool? IsReported { get; set; }
        public string Comments { get; set; }
        public Issue Issue { get; set; }

        public Report Report { get; set; }

        public bool? IsNonConformanceIssue { get; set; }


        public enum ObjectState
        {
            Added,
            Unchanged,
            Modified,
            Deleted
        }
    }
}
