// The repository interface that the Infra.Data repositories (083, 084, 086, 087)
// implement as JalriNo.Domain.Core.IRepository<TEntity>; members are the three they implement.
using System.Collections.Generic;

namespace JalriNo.Domain.Core
{
    public interface IRepository<TEntity> where TEntity : class
    {
        int Save(TEntity item);

        TEntity Get(string id);

        List<TEntity> GetItems(List<string> ids);
    }
}
