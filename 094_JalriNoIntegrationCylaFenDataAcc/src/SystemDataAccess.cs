/*
 * Runs named stored procedures against one connection string, either filling a DataTable from the
 * result or returning the affected-row count. The two general methods open and dispose a fresh
 * connection on each call, set a 360-second command timeout and attach whatever parameters they
 * are given. The remaining methods only choose a procedure name and build its parameters before
 * delegating to one of those two.
 */
using System;
using System.Data.SqlClient;
using System.Data;

namespace JalriNo.Integration.CylaFen.DataAccess
{
    public class SystemDataAccess
    {   
        /// <summary>
        /// Set only by the constructor and read by both general methods.
        /// </summary>
        private string connectionString { get; set; }

        public SystemDataAccess(string dbConnectionString)
        {
            connectionString = dbConnectionString;
        }

        /// <summary>
        /// A null parameter array adds no parameters. Only the first result set fills the table.
        /// The using blocks dispose the adapter, command and connection even when Fill throws, and
        /// the exception then reaches the caller.
        /// </summary>
        public DataTable GetDataTableInStoredProcedure(string storedProcedureName, params SqlParameter[] ArrayParameters)
        {
            DataTable dataTable = null;

            using (SqlConnection sqlConn = new SqlConnection(connectionString))
            {
                sqlConn.Open();

                using (SqlCommand sqlCmd = new SqlCommand())
                {

                    sqlCmd.Connection = sqlConn;
                    sqlCmd.CommandType = CommandType.StoredProcedure;
                    sqlCmd.CommandText = storedProcedureName;
                    // Measured in seconds, so a procedure that runs longer than six minutes fails
                    // with a timeout SqlException.
                    sqlCmd.CommandTimeout = 360;

                    if (ArrayParameters != null)
                    {
                        foreach (SqlParameter param in ArrayParameters)
                        {
                            sqlCmd.Parameters.Add(param);
                        }

                    }

                    using (SqlDataAdapter sqlDA = new SqlDataAdapter(sqlCmd))
                    {
                        dataTable = new DataTable();
                        sqlDA.Fill(dataTable);
                    }
                }
            }

            return dataTable;
        }

        /// <summary>
        /// Returns the count that ExecuteNonQuery reports, which is -1 when the procedure sets
        /// NOCOUNT ON.
        /// </summary>
        public int ExecuteStoredProcedure(string storedProcedureName, params SqlParameter[] ArrayParameters)
        {
            int rows = 0;

            using (SqlConnection sqlConn = new SqlConnection(connectionString))
            {
                sqlConn.Open();

                using (SqlCommand sqlCmd = new SqlCommand())
                {

                    sqlCmd.Connection = sqlConn;
                    sqlCmd.CommandType = CommandType.StoredProcedure;
                    sqlCmd.CommandText = storedProcedureName;
                    sqlCmd.CommandTimeout = 360;

                    if (ArrayParameters != null)
                    {
                        foreach (SqlParameter param in ArrayParameters)
                        {
                            sqlCmd.Parameters.Add(param);
                        }

                    }

                    rows = sqlCmd.ExecuteNonQuery();
                }
            }

            return rows;
        }

        public DataTable GetApplicationInstances()
        {
            string storedProcedureName = @"System.GetAppliactionsInstances"; 

            // A null variable passed to a params parameter arrives as a null array, not as an
            // array holding null, so the procedure runs with no parameters.
            SqlParameter[] ArrayParameters = null;

            return GetDataTableInStoredProcedure(storedProcedureName, ArrayParameters);

        }

        /// <summary>
        /// Reads the connection-string rows for the instance and returns only the first one, or
        /// null when there are none, so callers must check for null.
        /// </summary>
        public DataRow GetAppliactionsInstancesInformation(Guid InstanceId)
        {
            DataTable dataTable = null;

            dataTable = GetConnectionStringsByApplicationInstanceId(InstanceId);

            if (dataTable.Rows.Count > 0)
            {
                return dataTable.Rows[0];
            }

            return null;

        }

        public int AddApplicationInstanceUserSessions(Guid AppInstanceId, string SessionId, string UserName)
        {
            // Returns the affected-row count from ExecuteStoredProcedure.
            return ExecuteStoredProcedure(@"System.AddApplicationInstanceUserSessions", 
                new SqlParameter("@ApplicationInstanceId", AppInstanceId), 
                new SqlParameter("@SessionId", SessionId), new SqlParameter("@UserName", UserName));
        }

        /// <summary>
        /// A Guid value gives a uniqueidentifier parameter through type inference.
        /// </summary>
        public DataTable GetConnectionStringsByApplicationInstanceId(Guid AppInstanceId)
        {
            string storedProcedureName = @"System.GetConnectionStringsByApplicationInstanceId";

            return GetDataTableInStoredProcedure(storedProcedureName, new SqlParameter("@AppInstanceId", AppInstanceId));  
        }

        /// <summary>
        /// If SessionId is null, the parameter value is null, which SqlClient does not send, so a
        /// procedure that requires the parameter fails. The same applies to the session-based
        /// methods below.
        /// </summary>
        public DataTable GetConnectionStringBySessionId(string SessionId)
        {
            string storedProcedureName = @"[System].[GetConnectionStringBySessionId]";

            return GetDataTableInStoredProcedure(storedProcedureName, new SqlParameter("@SessionId", SessionId));  
        }

        public DataTable GetServiceProvidersAndParametersBySessionId(string SessionId)
        {
            string storedProcedureName = @"[System].[GetServiceProvidersAndParametersBySessionId]";

            return GetDataTableInStoredProcedure(storedProcedureName, new SqlParameter("@SessionId", SessionId));
        }

        public DataTable GetForwarderEndPointsAddressBySessionId(string SessionId)
        {
            string storedProcedureName = @"[System].[GetForwarderEndPointsAddressBySessionId]";

            return GetDataTableInStoredProcedure(storedProcedureName, new SqlParameter("@SessionId", SessionId));
        }

        /// <summary>
        /// The account type text is passed unchanged; the procedure decides which rows match it.
        /// </summary>
        public DataTable GetEmailAccountsByAccountType(string AccountType)
        {
            string storedProcedureName = @"[System].[GetEmailAccountsByAccountType]";

            return GetDataTableInStoredProcedure(storedProcedureName, new SqlParameter("@AccountType", AccountType));
        }
    }
}
