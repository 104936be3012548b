/*
 * Writes one event log entry per call into the dbo.EventLogItems table of the database given at
 * construction. The entry takes its type, source and message from the DataSyncEventArgs passed in.
 */
using System;
using System.Data.SqlClient;
using JalriNo.Common.BusinessEntities;
using JalriNo.DataSync.Configuration;


namespace JalriNo.Integration.CylaFen.DataAccess
{
    public class CommonDataAccess : IEventProvider
    {
        protected string tvConnectionString;

        /// <summary>
        /// The connection string is only stored here; RegisterEvent opens a new connection on each
        /// call.
        /// </summary>
        public CommonDataAccess(string TvConnectionString)
        {
            this.tvConnectionString = TvConnectionString;
        }

        public void RegisterEvent(String[] parameters, DataSyncEventArgs dataSyncEventArgs)
        {
            
            SqlConnection conn = new SqlConnection(this.tvConnectionString);
            SqlCommand sqlCommand = new SqlCommand();
            String strInsert = "";

            // The connection is opened before the try, so a failure to connect is thrown to the
            // caller instead of reaching the catch below.
            conn.Open();
            sqlCommand.Connection = conn;

            int logEventTypeData = 0;
            String logSourceData = "";
            String logMessageData = "";

            // EventType is stored as its integer enum value. The row's time comes from the
            // server's GETDATE(), not from eventLog.LogDateTime, and Read starts at 0.
            logEventTypeData = Convert.ToInt32(dataSyncEventArgs.eventLog.EventType);
            logSourceData = dataSyncEventArgs.eventLog.Source;
            logMessageData = dataSyncEventArgs.eventLog.Message;

            try
            {
                //Create the insert clause to insert the event log data.
                strInsert = " INSERT INTO dbo.EventLogItems (EventType, LogDateTime, Source, Message, [Read])" +
                          " VALUES( ";
                strInsert = strInsert + "@EventType, GETDATE(), @Source, @Message, 0)";

                sqlCommand.CommandText = strInsert;
                sqlCommand.Parameters.AddWithValue("@EventType", logEventTypeData);
                sqlCommand.Parameters.AddWithValue("@Source", logSourceData.ToString());
                sqlCommand.Parameters.AddWithValue("@Message", logMessageData.ToString());
                sqlCommand.ExecuteNonQuery();
            }
            catch (Exception ex)
            {
                String messageException = ex.Message.ToString();
            }
            finally
            {
                conn.Close();
                sqlCommand.Dispose();
            }
        }
    }
}
