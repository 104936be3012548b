/*
 * Plain data entity with no logic: a Value and a LinkedValue string, tied to a LandAreaPropertyId
 * and a Sequence number.
 */
using JalriNo.Domain.Core.Entities;

namespace JalriNo.Domain.Farming.Entities
{
    public class LandAreaPropertyValue : Entity
    {
        public string LandAreaPropertyId { get; set; }

        public int Sequence { get; set; }

        public string Value { get; set; }

        public string LinkedValue { get; set; }
    }
}
