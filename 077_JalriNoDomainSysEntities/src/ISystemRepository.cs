// The repository interface that 088's SystemRepository implements.
// Its callers (070) reach the repository through the class, so the interface names no members.
namespace JalriNo.Domain.Sys
{
    public interface ISystemRepository<TEntity> where TEntity : class
    {
    }
}
