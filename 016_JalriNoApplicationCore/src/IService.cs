/*
 * Declares a one-method contract for services that have a parameterless Initialize step.
 */
namespace JalriNo.Application.Core
{
    public interface IService   
    {
        void Initialize();
    }
}
