/*
 * Implements IService and holds an optional connection string name, which either a constructor or
 * the public setter can supply.
 */
namespace JalriNo.Application.Core
{
    public class Service : IService
    {
        /// <summary>
        /// Leaves ConnectionStringName null until the setter assigns it.
        /// </summary>
        public Service() { }

        public Service(string connectionStringName)
        {
            ConnectionStringName = connectionStringName;
        }

        public string ConnectionStringName { get; set; }

        public void Initialize()
        {
        }
    }
}
