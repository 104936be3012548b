// The repository interface that 086's QualityRepository implements;
// nothing calls through it, so it declares no members.
namespace JalriNo.Domain.Quality
{
    public interface IQualityRepository<TEntity> where TEntity : class
    {
    }
}
