/*
 * Stores free-text comments that one user makes for a block in a given week, keyed by string ids,
 * with nullable creation, modification and deletion dates.
 */
using System;
using JalriNo.Domain.Core.Entities.Interfaces;
using JalriNo.Domain.Core.Entities;


namespace JalriNo.Domain.Farming.Entities
{
    public class MonitoringCommentary : Entity
    {
        public string CommentaryId { get; set; }
        public string UserId { get; set; }
        public string WeekId { get; set; }
        public string BlockId { get; set; }
        public string Commentaries { get; set; }

        public DateTime? ModificationUtcDate { get; set; }
        public DateTime? CreationUtcDate { get; set; }
        public DateTime? DeletionUtcDate { get; set; }
    }
}
