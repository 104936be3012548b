/*
 * Describes one image attached to a report: Base64 content, id, relative path, size, ordering
 * sequence and its own change state.
 */
namespace JalriNo.Domain.Quality.Entities
{
    using JalriNo.Domain.Core.Entities;

    public class ReportImage : Entity
    {
        public string ImageBase64 { get; set; }
        public int Sequence { get; set; }
        public ObjectState State { get; set; }
        public string ImageId { get; set; }
        public string RelativePath { get; set; }
        public int Size { get; set; }

        public enum ObjectState
        {
            Added,
            Unchanged,
            Modified,
            Deleted
        }
    }
}
