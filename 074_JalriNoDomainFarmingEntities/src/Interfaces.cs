// The namespace that this part's files name in a using directive.
// None of them uses a type from it, so it holds none.
namespace JalriNo.Domain.Core.Entities.Interfaces
{
}
