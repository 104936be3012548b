// The repository interface that 087's ShippingRepository implements
// (its IRepository members are implemented explicitly).
namespace JalriNo.Domain.Shipping
{
    using JalriNo.Domain.Core;

    public interface IShippingRepository<TEntity> : IRepository<TEntity> where TEntity : class
    {
    }
}
