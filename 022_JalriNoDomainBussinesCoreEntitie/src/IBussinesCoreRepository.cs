// The repository interface that 083's BussinesCoreRepository implements
// (its IRepository members are implemented explicitly).
namespace JalriNo.Domain.BussinesCore
{
    using JalriNo.Domain.Core;

    public interface IBussinesCoreRepository<TEntity> : IRepository<TEntity> where TEntity : class
    {
    }
}
