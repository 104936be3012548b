/*
 * Exposes lookups of application instances, session-scoped connection strings, service providers,
 * forwarder endpoints and email accounts, and records user sessions, by passing every call to one
 * SystemDataAccess built from the constructor's connection string. The controller adds no logic of
 * its own. Arguments and results pass through unchanged, so any filtering, null handling or error
 * behaviour comes from the data access layer.
 */
using System;
using System.Data;
using JalriNo.Integration.CylaFen.DataAccess;

namespace JalriNo.Integration.CylaFen
{
    public class SystemController
    {
        #region Private Attributes

        /// <summary>
        /// Created once in the constructor and shared by every method. It is never replaced, so all
        /// calls use the same connection string.
        /// </summary>
        private SystemDataAccess _systemDataAccess;
        
        #endregion

        #region Private Properties

        private string ConnectionString { get; set; }

        #endregion

        #region Constructor

        public SystemController(string connString)
        {
            ConnectionString = connString;

            _systemDataAccess = new SystemDataAccess(ConnectionString);
        }

        #endregion

        public DataTable GetApplicationInstances()
        {
            return _systemDataAccess.GetApplicationInstances();
        }

        public DataRow GetAppliactionsInstancesInformation(Guid InstanceId)
        {
            return _systemDataAccess.GetAppliactionsInstancesInformation(InstanceId);
        }

        /// <summary>
        /// Returns whatever integer the data access call yields. This class does not interpret it.
        /// </summary>
        public int AddApplicationInstanceUserSessions(Guid AppInstanceId, string SessionId, string UserName)
        {
            return _systemDataAccess.AddApplicationInstanceUserSessions(AppInstanceId, SessionId, UserName);
        }

        public DataTable GetConnectionStringsByApplicationInstanceId(Guid AppInstanceId)
        {
            return _systemDataAccess.GetConnectionStringsByApplicationInstanceId(AppInstanceId);
        }

        public DataTable GetConnectionStringBySessionId(string SessionId)
        {
            return _systemDataAccess.GetConnectionStringBySessionId(SessionId);
        }

        public DataTable GetServiceProvidersAndParametersBySessionId(string SessionId)
        {
            return _systemDataAccess.GetServiceProvidersAndParametersBySessionId(SessionId);
        }

        public DataTable GetForwarderEndPointsAddressBySessionId(string SessionId)
        {
            return _systemDataAccess.GetForwarderEndPointsAddressBySessionId(SessionId);
        }

        public DataTable GetEmailAccountsByAccountType(string AccountType)
        {
            return _systemDataAccess.GetEmailAccountsByAccountType(AccountType);
        }
    }
}
