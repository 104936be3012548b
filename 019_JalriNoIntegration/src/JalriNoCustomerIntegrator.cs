/*
 * Sends allocation sub-groups and their customers from a DataSet to the database in one stored
 * procedure call, and reports progress through OnProcessStateChanged. SaveData opens a connection
 * and passes the two tables as table-valued parameters, along with the level allocation. It
 * announces the start, then either the finish or the error text, through ProcessStateChanged.
 * Errors from the procedure call are caught and only reported as messages, not rethrown.
 */
using System;
using JalriNo.DataSync.Configuration;
using System.Data;
using System.Data.SqlClient;
using JalriNo.DataAccess;
using JalriNo.Common.DataAccess;
using JalriNo.BusinessEntities;
using JalriNo.Integration.BusinessEntities;
using JalriNo.General.DataAccess;
using JalriNo.General.BusinessEntities;
using JalriNo.Common.BusinessEntities;

namespace JalriNo.Integration
{
    class JalriNoCustomerIntegrator : IDataDestination
    {
        /// <summary>
        /// Set once by the constructor; each SaveData call opens its own connection with it.
        /// </summary>
        string connectionString = "";

        public JalriNoCustomerIntegrator(string ConnectionString)
        {
            connectionString = ConnectionString;
        }

        /// <summary>
        /// Saves records in JalriNo
        /// </summary>
        /// <param name="ds">DataSet</param>
        /// <param name="parameters"> 
        ///     Contains additional parameters
        ///     parameters[0] contains the Level Allocation
        ///     parameters[1] contains the Allocation Id
        /// </param>
        public void SaveData(DataSet ds, string[] parameters=null)
        {
            SqlConnection conn = new SqlConnection(connectionString);
            SqlCommand cmd = new SqlCommand();
            // The parameters array must hold at least two entries: [0] is sent to the procedure,
            // while [1] only labels the progress messages.
            string LevelAllocation = parameters[0].ToString().Trim();
            string AllocationId = parameters[1].ToString().Trim();
            string message = "";
            // The connection is opened before the try block, so an open failure reaches the caller
            // and no event is raised.
            conn.Open();
            cmd.Connection = conn;
            try
            {
                message = "Saving Allocation SubGroups in " + AllocationId;
                ProcessStateChanged(message);
                cmd.CommandType = CommandType.StoredProcedure;
                cmd.CommandText = "[dbo].[SaveAllocationSubGroups]";
                // Both tables are looked up by name, so the DataSet must use exactly these table
                // names.
                cmd.Parameters.AddWithValue("@AllocationSubGroups", ds.Tables["AllocationSubGroups"]);
                cmd.Parameters.AddWithValue("@AllocationSubGroupCustomers", ds.Tables["AllocationSubGroupCustomers"]);
                cmd.Parameters.AddWithValue("@LevelAllocation", LevelAllocation);
                cmd.ExecuteNonQuery();
                message = "Saved Allocation SubGroups in " + AllocationId;
                ProcessStateChanged(message);
            }
            catch (Exception ex)
            {
                string modified = "'";
                string emptyString = "";
                // Single quotes are stripped from the error text, so "can't" becomes "cant".
                message = "Error Saving Allocation SubGroups in " + AllocationId + " " + ex.Message.Replace(modified, emptyString);
                ProcessStateChanged(message);
            }
            finally
            {
                // Runs on both success and failure, so the connection is released either way.
                conn.Close();
                cmd.Dispose();
            }
           
        }

        public event EventHandler<DataSyncEventArgs> OnProcessStateChanged;
        /// <summary>
        /// Every message is sent with EventType Success, including error messages. Nothing happens
        /// when no handler is subscribed.
        /// </summary>
        protected void ProcessStateChanged(string message)
        {
            DataSyncEventArgs e = new DataSyncEventArgs();
            EventLogRecipient eventLogRecipient = new EventLogRecipient();
            eventLogRecipient.Name = "Sync. Customes/SalesPersons";
            e.eventLog.EventLogRecipient = eventLogRecipient;
            e.eventLog.EventType = EventLogType.Success;
            e.eventLog.LogDateTime = DateTime.Now;
            e.eventLog.User = "ZALRINO Sync";
            e.eventLog.Source = "ZALRINO To WF Customers Sync";
            e.eventLog.Message = message;
            if (OnProcessStateChanged != null)
            {
                OnProcessStateChanged(this,e);
            }
        }

    }
}
