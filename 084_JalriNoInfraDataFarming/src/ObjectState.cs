/*
 * Declares four object states as a plain int-backed enum.
 */
namespace JalriNo.Infra.Data.Farming
{
    public enum ObjectState
    {
        /// <summary>
        /// Added is zero, so default(ObjectState) yields Added.
        /// </summary>
        Added,
        Unchanged,
        Modified,
        Deleted
    }
}
