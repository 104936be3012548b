/*
 * Provides an ISystemAppService implementation that is constructed from a connection string.
 */
namespace Jalsarel.Application.System
{
    public class SystemAppService : ISystemAppService
    {
        public SystemAppService(string connectionString)
        {
            
        }
    }
}
