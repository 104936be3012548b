/*
 * Plain data holder for one problem entry; percentage is nullable, so null marks an absent value.
 */
namespace GalviNor.Core.Services
{
    public class ProblemsReport
    {
        public string type { get; set; }
        public string title { get; set; }
        public string boxes { get; set; }
        public double? percentage { get; set; }
        public string color { get; set; }
        public string comments { get; set; }
    }
}
