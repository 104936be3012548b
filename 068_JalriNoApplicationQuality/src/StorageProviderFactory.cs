/*
 * Builds the storage provider chosen by configuration. It reads the named connection string and
 * looks up the general setting that names the storage integrator. It then follows that
 * integrator's connection row to its parameter rows and its type row, and resolves the class from
 * the type row's ClassType name. The result is an instance created with one string argument, and
 * every call builds a new one with fresh database lookups.
 */
namespace JalriNo.Application.Quality
{
    using System;
    using System.Configuration;
    using GalviNor.Azure.CrossCutting;
    using JalriNo.Common.DataAccess;
    using JalriNo.DataAccess;

    /// <summary>
    /// StorageProviderFactory Class
    /// </summary>
    public class StorageProviderFactory
    {
        /// <summary>
        /// Gets the cloud file store.
        /// </summary>
        /// <returns>The cloud file store</returns>
        public static IStorageProvider GetStorageProvider(string ConnectionStringName)
        {
            // The ConnectionStrings indexer returns null for an unknown name, so reading
            // ConnectionString then throws.
            string connectionString = ConfigurationManager.ConnectionStrings[ConnectionStringName].ConnectionString;
            string StorageProvider = "";            
            DBManagerSettings _dbManagerSettings = new DBManagerSettings(connectionString);
            DBManagerCommon _dbManagerCommon = new DBManagerCommon(connectionString);

            StorageProvider = DBManagerSettings.GetGeneralSettings()["StorageProvider"].ToString();
            
            var integratorsConnection = _dbManagerCommon.GetIntegratorConnectionsDataRow(StorageProvider);
            var IntegratorConnectionId = (int)integratorsConnection["IntegratorConnectionId"];
            var IntegratorTypeId = (int)integratorsConnection["IntegratorTypeId"];
            var integratorConnectionParameters = _dbManagerCommon.GetIntegratorConnectionsParametersDataTable(IntegratorConnectionId);

            var integratorTypeRow = _dbManagerCommon.GetIntegratorTypesDataRow(IntegratorTypeId.ToString());
            var type = Type.GetType(integratorTypeRow["ClassType"].ToString().Trim());

            object[] constructorParameters = new object[1];
            // The array has one slot, which each row overwrites, so the constructor receives the
            // trimmed Value of the last parameter row; with no rows it receives null.
            foreach (System.Data.DataRow integratorConnectionParameter in integratorConnectionParameters.Rows)
            {
                constructorParameters[0] = integratorConnectionParameter["Value"].ToString().Trim();
                
            }

            return (IStorageProvider)Activator.CreateInstance(type, constructorParameters);
        }
    }
}
