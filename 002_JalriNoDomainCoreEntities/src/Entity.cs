/*
 * Base entity class whose only state is a settable string Id.
 */
namespace JalriNo.Domain.Core.Entities
{
    public class Entity
    {
        public Entity()
        {
        }

        /// <summary>
        /// Starts null, since the constructor assigns nothing.
        /// </summary>
        public string Id { get; set; }
    }
}
