// The repository interface that 084's FarmingRepository implements;
// nothing calls through it, so it declares no members.
namespace JalriNo.Domain.Farming
{
    public interface IFarmingRepository<TEntity> where TEntity : class
    {
    }
}
