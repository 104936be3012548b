/*
 * Holds one quality issue's identifiers and name, plus its type as both a numeric key and an
 * object.
 */
namespace JalriNo.Domain.Quality.Entities
{
    using System;
    using JalriNo.Domain.Core.Entities;

    public class Issue : Entity
    {
        public int IssueId { get; set; }
        public string Name { get; set; }
        public int IssueTypeId { get; set; }
        public string Code { get; set; }
        public Guid? GlobalId { get; set; }
        public IssueType IssueType { get; set; }
    }
}
