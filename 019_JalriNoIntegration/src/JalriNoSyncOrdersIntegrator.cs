/*
 * Pulls four result sets of order data from a SQL Server database through stored procedures and
 * returns them together in one DataSet, reporting progress through the OnProcessStateChanged
 * event. GetData stores the caller's parameters and a fresh DataSet in fields and raises a start
 * event. It then calls FillSyncOrders once per processToExecute value in a fixed order and raises
 * a finish event. Each FillSyncOrders call runs one procedure with the owner code and date taken
 * from the stored parameters, appends its table to the shared DataSet, renames it, and raises a
 * row-count or error event. The renaming and table-count checks only line up when the steps run in
 * that order.
 */
using System;
using System.Data.SqlClient;
using JalriNo.DataSync.Configuration;
using System.Data;
using System.Globalization;
using JalriNo.Common.BusinessEntities;

namespace JalriNo.Integration
{
    /// <summary>
    /// Implements IDataSource; a caller must subscribe to OnProcessStateChanged before calling
    /// GetData to receive the log events, since events raised with no subscriber are dropped.
    /// </summary>
    class JalriNoSyncOrdersIntegrator : IDataSource
    {
        #region class level variables

        /// <summary>
        /// Used as both the event Source and the recipient Name in every event this class raises;
        /// if these arguments reach JalriNoCommonIntegrator.RegisterEvent, that method replaces the
        /// recipient with the one stored under this name.
        /// </summary>
        protected const string logRecipientName = "Orders Synchronization Process";
        protected const string currentUserProcess = "Sync";

        protected string dbSyncOrdersConnectionString;
        /// <summary>
        /// Set by GetData and read by FillSyncOrders, so FillSyncOrders only works after GetData
        /// has stored them; index 0 is the owner business code and index 1 the extraction date
        /// text.
        /// </summary>
        protected string[] arraySyncOrdersParams;
        /// <summary>
        /// Recreated on each GetData call and filled in place by the four FillSyncOrders calls.
        /// </summary>
        protected DataSet dataSetSyncOrders;

        /// <summary>
        /// Selects which stored procedure FillSyncOrders runs and which table position it expects
        /// to rename; the numeric values themselves are never read by this class.
        /// </summary>
        protected enum processToExecute
        {
            SyncOrders = 1,
            SyncOrdersBunches = 2,
            SyncOrdersBunchesFlowers = 3,
            SyncOrdersAssignments = 4
        }

        #endregion

        #region class events
        /// <summary>
        /// Raised synchronously on the calling thread for the start, the finish, each per-table row
        /// count and each error.
        /// </summary>
        public event EventHandler<DataSyncEventArgs> OnProcessStateChanged;
        #endregion

        #region class constructor
        public JalriNoSyncOrdersIntegrator(string dbConnectionString)
        {
            this.dbSyncOrdersConnectionString = dbConnectionString;
        }
        #endregion

        #region class methods

        /// <summary>
        /// Drives the master process of retrieving tables from remote db
        /// </summary>
        /// <param name="parameters">Array of string containing all required parameters</param>
        /// <returns></returns>
        public DataSet GetData(string[] parameters)
        {
            //Reinstanciating out and in 
            dataSetSyncOrders = new DataSet();

            //Here store the parameters received to be used inside of the process
            arraySyncOrdersParams = parameters;

            #region First SyncOrders process section

            //Raising up event with process state changed 
            DataSyncEventArgs evtSyncOrders = new DataSyncEventArgs();
            EventLogRecipient evtLogRecSyncOrders = new EventLogRecipient();
            evtLogRecSyncOrders.Name = logRecipientName;
            evtSyncOrders.eventLog.Source = logRecipientName;
            evtSyncOrders.eventLog.User = currentUserProcess;
            evtSyncOrders.eventLog.EventType = EventLogType.Information;
            evtSyncOrders.eventLog.LogDateTime = DateTime.Now;
            evtSyncOrders.eventLog.EventLogRecipient = evtLogRecSyncOrders;
            evtSyncOrders.eventLog.Message = "Getting [SyncOrders] process on source system has been started";
            // The start event is raised before any database work, so a subscriber sees it even if
            // the first procedure fails.
            this.ProcessStateChanged(evtSyncOrders);

            //Getting table records SyncOrders
            FillSyncOrders(processToExecute.SyncOrders, ref dataSetSyncOrders);

            #endregion

            #region Second SyncOrdersBunches process section

            // Must run after the first step, because it expects its table at index 1 of the same
            // DataSet.
            FillSyncOrders(processToExecute.SyncOrdersBunches, ref dataSetSyncOrders);

            #endregion

            #region Third SyncOrdersBunchesFlowers process section

            FillSyncOrders(processToExecute.SyncOrdersBunchesFlowers, ref dataSetSyncOrders);

            #endregion

            #region Fourth SyncOrderAssignments process section

            // A failure in any step is reported as an error event inside FillSyncOrders and does
            // not stop the later steps, so the returned DataSet can hold fewer than four tables.
            FillSyncOrders(processToExecute.SyncOrdersAssignments, ref dataSetSyncOrders);

            #endregion

            //Reinstanciating event
            evtSyncOrders = new DataSyncEventArgs();
            evtLogRecSyncOrders = new EventLogRecipient();

            evtLogRecSyncOrders.Name = logRecipientName;
            evtSyncOrders.eventLog.Source = logRecipientName;
            evtSyncOrders.eventLog.User = currentUserProcess;
            evtSyncOrders.eventLog.EventType = EventLogType.Information;
            evtSyncOrders.eventLog.LogDateTime = DateTime.Now;
            evtSyncOrders.eventLog.EventLogRecipient = evtLogRecSyncOrders;
            evtSyncOrders.eventLog.Message = "Getting [SyncOrders] process on source system has been finalized";
            this.ProcessStateChanged(evtSyncOrders);

            // Returns the object held in dataSetSyncOrders; the next GetData call points the field
            // at a new DataSet and leaves this returned instance as it is.
            return dataSetSyncOrders;
        }

        /// <summary>
        /// Runs one stored procedure and appends its result to dataSetToFill. The ref parameter is
        /// never reassigned here, so the table lands in the caller's DataSet either way.
        /// </summary>
        protected void FillSyncOrders(processToExecute processToDo, ref DataSet dataSetToFill)
        {
            #region Initializing variables

            //Raising up event with process state changed 
            DataSyncEventArgs evtSyncOrders = new DataSyncEventArgs();
            EventLogRecipient evtLogRecSyncOrders = new EventLogRecipient();

            // These reads sit outside the try block, so a parameter array with fewer than two
            // elements, a null element or an unparsable date throws to the caller of GetData
            // instead of raising an error event.
            string pOwnerBussinessCode = arraySyncOrdersParams[0].ToString();
            string pDateToExtract = arraySyncOrdersParams[1].ToString();
            DateTime pDateTimeToExtract;
            // Blank or whitespace-only date text means the current local date and time; otherwise
            // the text is parsed with the Spanish (Spain) culture, where numeric dates are read
            // day before month.
            if (string.IsNullOrEmpty(pDateToExtract) || string.IsNullOrWhiteSpace(pDateToExtract))
                pDateTimeToExtract = DateTime.Now;
            else
                pDateTimeToExtract = DateTime.Parse(pDateToExtract.Trim(), new CultureInfo("es-ES"));

            // A new connection for each step; SqlDataAdapter.Fill opens it when it is closed and
            // closes it again afterwards, and the finally block disposes it.
            SqlConnection synWebConnection = new SqlConnection(this.dbSyncOrdersConnectionString);

            SqlCommand synWebCommand = new SqlCommand();

            // Picks the procedure name for this step; an enum value outside these four cases
            // leaves CommandText empty.
            switch (processToDo)
            {
                case processToExecute.SyncOrders:
                    synWebCommand.CommandText = "syncOrdersForTVIntegration";
                    break;
                case processToExecute.SyncOrdersBunches:
                    synWebCommand.CommandText = "SyncOrdersBunchesForTVIntegration";
                    break;
                case processToExecute.SyncOrdersBunchesFlowers:
                    synWebCommand.CommandText = "SyncOrdersBunchesFlowersForTVIntegration";
                    break;
                case processToExecute.SyncOrdersAssignments:
                    synWebCommand.CommandText = "syncOrdersAssingmentsForTVIntegration";
                    break;
            }

            synWebCommand.Connection = synWebConnection;
            synWebCommand.CommandType = CommandType.StoredProcedure;
            // Every procedure receives the same two parameters: the owner code string and the
            // resolved DateTime.
            synWebCommand.Parameters.AddWithValue("@OwnerBusinessCode", pOwnerBussinessCode);
            synWebCommand.Parameters.AddWithValue("@DateToTransfer", pDateTimeToExtract);

            SqlDataAdapter sdaOrdersSource = new SqlDataAdapter(synWebCommand);

            #endregion

            try
            {
                // With no table mappings, Fill writes the first result set into a DataSet table
                // named "Table", creating it if absent. Because each earlier step renamed its
                // table, each step here adds a new table at the end; for example, the second step
                // makes Tables.Count 2 and puts its table at index 1.
                sdaOrdersSource.Fill(dataSetToFill);

                switch (processToDo)
                {
                    case processToExecute.SyncOrders:
                        // Exactly one table must exist after the first step; if the fill added
                        // none, the table is not renamed and no count event is raised.
                        if (dataSetToFill.Tables.Count > 0 && dataSetToFill.Tables.Count == 1)
                        {
                            // Renaming frees the name "Table" so that the next step's Fill creates
                            // a new table instead of merging rows into this one.
                            dataSetToFill.Tables[0].TableName = "SI_GS_Pedidos";

                            #region Raising up event with the process result
                            evtSyncOrders = new DataSyncEventArgs();
                            evtLogRecSyncOrders = new EventLogRecipient();

                            evtLogRecSyncOrders.Name = logRecipientName;
                            evtSyncOrders.eventLog.Source = logRecipientName;
                            evtSyncOrders.eventLog.LogDateTime = DateTime.Now;
                            evtSyncOrders.eventLog.EventLogRecipient = evtLogRecSyncOrders;
                            int recordsToTransfer = dataSetToFill.Tables[0].Rows.Count;
                            evtSyncOrders.eventLog.Message = "There are (" +
                                                    recordsToTransfer.ToString().Trim() + ") records inside table '" + dataSetToFill.Tables[0].TableName.Trim() + "' ready to transfer.";
                            evtSyncOrders.eventLog.EventType = EventLogType.Information;
                            evtSyncOrders.eventLog.User = currentUserProcess;

                            this.ProcessStateChanged(evtSyncOrders);
                            #endregion
                        }
                        break;
                    case processToExecute.SyncOrdersBunches:
                        // Expects two tables, which holds only if the first step added exactly
                        // one; otherwise this table keeps the name "Table" and the following
                        // step's Fill merges its rows into it.
                        if (dataSetToFill.Tables.Count > 0 && dataSetToFill.Tables.Count == 2)
                        {
                            dataSetToFill.Tables[1].TableName = "SI_GS_Regreci";

                            #region Raising up event with the process result
                            evtSyncOrders = new DataSyncEventArgs();
                            evtLogRecSyncOrders = new EventLogRecipient();

                            evtLogRecSyncOrders.Name = logRecipientName;
                            evtSyncOrders.eventLog.Source = logRecipientName;
                            evtSyncOrders.eventLog.LogDateTime = DateTime.Now;
                            evtSyncOrders.eventLog.EventLogRecipient = evtLogRecSyncOrders;
                            evtSyncOrders.eventLog.Message = "There are (" + dataSetToFill.Tables[1].Rows.Count.ToString().Trim()
                                                                     + ") records inside table '" + dataSetToFill.Tables[1].TableName.Trim() + "' ready to transfer.";
                            evtSyncOrders.eventLog.EventType = EventLogType.Information;
                            evtSyncOrders.eventLog.User = currentUserProcess;

                            this.ProcessStateChanged(evtSyncOrders);
                            #endregion
                        }
                        break;
                    case processToExecute.SyncOrdersBunchesFlowers:
                        // Expects three tables, so both earlier steps must each have added exactly
                        // one table for this rename and count event to happen.
                        if (dataSetToFill.Tables.Count > 0 && dataSetToFill.Tables.Count == 3)
                        {
                            dataSetToFill.Tables[2].TableName = "SI_GS_Regflor";

                            #region Raising up event with the process result
                            evtSyncOrders = new DataSyncEventArgs();
                            evtLogRecSyncOrders = new EventLogRecipient();

                            evtLogRecSyncOrders.Name = logRecipientName;
                            evtSyncOrders.eventLog.Source = logRecipientName;
                            evtSyncOrders.eventLog.LogDateTime = DateTime.Now;
                            evtSyncOrders.eventLog.EventLogRecipient = evtLogRecSyncOrders;
                            evtSyncOrders.eventLog.Message = "There are (" + dataSetToFill.Tables[2].Rows.Count.ToString().Trim() + ") records inside table '" +
                                                        dataSetToFill.Tables[2].TableName.Trim() + "' ready to transfer.";
                            evtSyncOrders.eventLog.EventType = EventLogType.Information;
                            evtSyncOrders.eventLog.User = currentUserProcess;

                            this.ProcessStateChanged(evtSyncOrders);
                            #endregion
                        }
                        break;
                    case processToExecute.SyncOrdersAssignments:
                        // Expects four tables; when an earlier step added no table, the count
                        // stays lower and this step raises no count event.
                        if (dataSetToFill.Tables.Count > 0 && dataSetToFill.Tables.Count == 4)
                        {
                            dataSetToFill.Tables[3].TableName = "SI_GS_Asignacion";

                            #region Raising up event with the process result
                            evtSyncOrders = new DataSyncEventArgs();
                            evtLogRecSyncOrders = new EventLogRecipient();

                            evtLogRecSyncOrders.Name = logRecipientName;
                            evtSyncOrders.eventLog.Source = logRecipientName;
                            evtSyncOrders.eventLog.LogDateTime = DateTime.Now;
                            evtSyncOrders.eventLog.EventLogRecipient = evtLogRecSyncOrders;
                            evtSyncOrders.eventLog.Message = "There are (" + dataSetToFill.Tables[3].Rows.Count.ToString().Trim() +
                                                    ") records inside table '" + dataSetToFill.Tables[3].TableName.Trim() + "' ready to transfer.";
                            evtSyncOrders.eventLog.EventType = EventLogType.Information;
                            evtSyncOrders.eventLog.User = currentUserProcess;

                            this.ProcessStateChanged(evtSyncOrders);
                            #endregion
                        }
                        break;
                } //switch (processToDo)...
            }
            catch (Exception e)
            {
                #region Raising up event with the process result
                evtSyncOrders = new DataSyncEventArgs();
                evtLogRecSyncOrders = new EventLogRecipient();

                evtLogRecSyncOrders.Name = logRecipientName;
                evtSyncOrders.eventLog.Source = logRecipientName;
                evtSyncOrders.eventLog.LogDateTime = DateTime.Now;
                evtSyncOrders.eventLog.EventLogRecipient = evtLogRecSyncOrders;
                string errorMessage = "";
                // Single quotes are stripped from the exception text before it goes into the log
                // message.
                errorMessage = e.Message.Replace("'", "");
                evtSyncOrders.eventLog.Message = "Error extracting data from source, the details are: " + errorMessage;
                evtSyncOrders.eventLog.EventType = EventLogType.Error;
                evtSyncOrders.eventLog.User = currentUserProcess;

                // The exception is not rethrown, so after this event control returns to GetData,
                // which goes on to the next step.
                this.ProcessStateChanged(evtSyncOrders);
                #endregion
            }
            finally
            {
                // Runs after both success and failure, so each step's connection is released
                // before the next step creates its own.
                synWebConnection.Dispose();
            }
        }

        /// <summary>
        /// Fires an event communicating state of process
        /// </summary>
        /// <param name="EventArg">Class containing all event´s params</param>
        protected void ProcessStateChanged(DataSyncEventArgs EventArg)
        {
            // With no subscribers the field is null, and the check skips raising the event instead
            // of throwing.
            if (OnProcessStateChanged != null)
                OnProcessStateChanged(this, EventArg);
        }

        #endregion
    }
}
