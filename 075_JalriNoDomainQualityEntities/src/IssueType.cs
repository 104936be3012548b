/*
 * Plain data class naming an issue category; GlobalId is nullable, so a type may lack one.
 */
namespace JalriNo.Domain.Quality.Entities
{
    using System;
    using JalriNo.Domain.Core.Entities;

    public class IssueType : Entity
    {
        public int IssueTypeId { get; set; }
        public string Name { get; set; }
        public string Code { get; set; }
        public Guid? GlobalId { get; set; }
    }
}
