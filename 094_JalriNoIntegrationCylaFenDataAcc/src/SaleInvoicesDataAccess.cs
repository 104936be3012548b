/*
 * Pushes sales invoice data into a SQL Server database as the destination side of a data sync,
 * reporting progress through the OnProcessStateChanged event. SaveData stores the incoming DataSet
 * and parameter array in fields, raises a start message, then calls TransferInvoices.
 * TransferInvoices sends the first parameter and the DataSet's first seven tables, picked by
 * index, to the stored procedure SetInvoicesFromWFIntegration as table-valued parameters. Each row
 * of the procedure's first result set becomes one log event, its severity mapped from a text
 * column. Failures in the procedure call are logged inside TransferInvoices, while failures before
 * it, such as a missing table or parameter, reach SaveData's catch; every message goes out through
 * ProcessStateChanged.
 */
using System;
using System.Data;
using System.Data.SqlClient;

using JalriNo.Common.BusinessEntities;
using JalriNo.DataSync.Configuration;

namespace JalriNo.Integration.CylaFen.DataAccess
{
    /// <summary>
    /// The input DataSet and parameters are kept in instance fields rather than passed along, so a
    /// second SaveData call on the same instance replaces what an earlier call is still reading.
    /// </summary>
    class SaleInvoicesDataAccess : IDataDestination
    {
        /// <summary>
        /// Used as both the Source and the recipient Name on every event this class raises.
        /// </summary>
        protected const string logRecipientName = "TradingTransfer";
        /// <summary>
        /// Written into the User of every event log entry.
        /// </summary>
        protected const string currentUserProcess = "Sync";
        /// <summary>
        /// Set once by the constructor; TransferInvoices builds a fresh SqlConnection from it on
        /// each call.
        /// </summary>
        protected string dbConnectionStringInvoices;
        /// <summary>
        /// Only element 0 is read, as the owner business code; a null or empty array makes
        /// TransferInvoices throw before the procedure is called, and SaveData logs that as an
        /// error.
        /// </summary>
        protected string[] arrayParametersInvoices;

        /// <summary>
        /// Assigned by SaveData before TransferInvoices runs; the seven table helpers read tables 0
        /// to 6 from it by position, not by name.
        /// </summary>
        protected DataSet dataSetSalesInvoices;

        /// <summary>
        /// Receives every start, finish, error and procedure-returned message; raised only through
        /// ProcessStateChanged.
        /// </summary>
        public event EventHandler<DataSyncEventArgs> OnProcessStateChanged;

        /// <summary>
        /// Stores the connection string without opening or checking it; a malformed string only
        /// fails later, when TransferInvoices constructs its SqlConnection.
        /// </summary>
        public SaleInvoicesDataAccess(string dbConnectionString)
        {
            dbConnectionStringInvoices = dbConnectionString;
        }

        protected DataTable PartyBusinessCodesTable()
        {
            DataTable partyBusinessCodesDataTable = new DataTable("PartyBusinessCodes");
            partyBusinessCodesDataTable.Columns.Add(new DataColumn("TransactionNumber", Type.GetType("System.Int32")));
            partyBusinessCodesDataTable.Columns.Add(new DataColumn("PartyBussinesId", Type.GetType("System.Guid")));
            partyBusinessCodesDataTable.Columns.Add(new DataColumn("PartyBusinessCode", Type.GetType("System.String")));
            partyBusinessCodesDataTable.Columns.Add(new DataColumn("IsValidOnDestiny", Type.GetType("System.Boolean")));
            return dataSetSalesInvoices.Tables[0];
        }

        protected DataTable TradingPartiesTable()
        {
            DataTable tradingPartiesDataTable = new DataTable("TradingParties");
            tradingPartiesDataTable.Columns.Add(new DataColumn("TransactionNumber", Type.GetType("System.Int32")));
            tradingPartiesDataTable.Columns.Add(new DataColumn("TradingPartyId", Type.GetType("System.Guid")));
            tradingPartiesDataTable.Columns.Add(new DataColumn("TradingPartyTypeId", Type.GetType("System.Guid")));
            tradingPartiesDataTable.Columns.Add(new DataColumn("TradingPartyTypeNumber", Type.GetType("System.Int32")));
            tradingPartiesDataTable.Columns.Add(new DataColumn("OwnerBusinessId", Type.GetType("System.Guid")));
            tradingPartiesDataTable.Columns.Add(new DataColumn("OwnerBusinessCode", Type.GetType("System.String")));
            tradingPartiesDataTable.Columns.Add(new DataColumn("PartyBussinesId", Type.GetType("System.Guid")));
            tradingPartiesDataTable.Columns.Add(new DataColumn("PartyBusinessCode", Type.GetType("System.String")));
            tradingPartiesDataTable.Columns.Add(new DataColumn("IsValidOnDestiny", Type.GetType("System.Boolean")));
            return dataSetSalesInvoices.Tables[1];
        }

        protected DataTable TransactionsTable()
        {
            DataTable transactionsDataTable = new DataTable("Transactions");
            transactionsDataTable.Columns.Add(new DataColumn("TransactionNumber", Type.GetType("System.Int32")));
            transactionsDataTable.Columns.Add(new DataColumn("TransactionTypeId", Type.GetType("System.Guid")));
            transactionsDataTable.Columns.Add(new DataColumn("TransactionTypeNumber", Type.GetType("System.Int32")));
            transactionsDataTable.Columns.Add(new DataColumn("OwnerBusinessId", Type.GetType("System.Guid")));
            transactionsDataTable.Columns.Add(new DataColumn("OwnerBusinessCode", Type.GetType("System.String")));
            transactionsDataTable.Columns.Add(new DataColumn("PartyBussinesId", Type.GetType("System.Guid")));
            transactionsDataTable.Columns.Add(new DataColumn("PartyBusinessCode", Type.GetType("System.String")));
            transactionsDataTable.Columns.Add(new DataColumn("TransactionDateTime", Type.GetType("System.DateTime")));
            return dataSetSalesInvoices.Tables[2];
        }

        protected DataTable TransactionItemsTable()
        {
            DataTable transactionItemsDataTable = new DataTable("TransactionItems");
            transactionItemsDataTable.Columns.Add(new DataColumn("ItemNumber", Type.GetType("System.Int32")));
            transactionItemsDataTable.Columns.Add(new DataColumn("TransactionNumber", Type.GetType("System.Int32")));
            transactionItemsDataTable.Columns.Add(new DataColumn("ProductId", Type.GetType("System.Guid")));
            transactionItemsDataTable.Columns.Add(new DataColumn("ProductCategoryId", Type.GetType("System.Guid")));
            transactionItemsDataTable.Columns.Add(new DataColumn("ProductCode", Type.GetType("System.String")));
            transactionItemsDataTable.Columns.Add(new DataColumn("ProductName", Type.GetType("System.String")));
            transactionItemsDataTable.Columns.Add(new DataColumn("ProductDescription", Type.GetType("System.String")));
            transactionItemsDataTable.Columns.Add(new DataColumn("ContainerId", Type.GetType("System.Guid")));
            transactionItemsDataTable.Columns.Add(new DataColumn("ContainerCode", Type.GetType("System.String")));
            transactionItemsDataTable.Columns.Add(new DataColumn("ContainerQuantity", Type.GetType("System.Int32")));
            transactionItemsDataTable.Columns.Add(new DataColumn("InnerPack", Type.GetType("System.Int32")));
            transactionItemsDataTable.Columns.Add(new DataColumn("Quantity", Type.GetType("System.Decimal")));
            transactionItemsDataTable.Columns.Add(new DataColumn("QuantityMeasureUnitId", Type.GetType("System.Guid")));
            transactionItemsDataTable.Columns.Add(new DataColumn("QuantityMeasureUnitCode", Type.GetType("System.String")));
            transactionItemsDataTable.Columns.Add(new DataColumn("Price", Type.GetType("System.Decimal")));
            transactionItemsDataTable.Columns.Add(new DataColumn("GrossAmount", Type.GetType("System.Decimal")));
            transactionItemsDataTable.Columns.Add(new DataColumn("Charges", Type.GetType("System.Decimal")));
            transactionItemsDataTable.Columns.Add(new DataColumn("Debits", Type.GetType("System.Decimal")));
            transactionItemsDataTable.Columns.Add(new DataColumn("CurrencyCode", Type.GetType("System.String")));

            return dataSetSalesInvoices.Tables[3];
        }

        protected DataTable TransactionFinanceAdjustmentsTable()
        {
            DataTable transactionFinanceAdjustmentsDataTable = new DataTable("TransactionFinanceAdjustments");
            transactionFinanceAdjustmentsDataTable.Columns.Add(new DataColumn("TransactionId", Type.GetType("System.Guid")));
            transactionFinanceAdjustmentsDataTable.Columns.Add(new DataColumn("SequenceOrder", Type.GetType("System.Int32")));
            transactionFinanceAdjustmentsDataTable.Columns.Add(new DataColumn("TransactionNumber", Type.GetType("System.Int32")));
            transactionFinanceAdjustmentsDataTable.Columns.Add(new DataColumn("FinanceAjustmentId", Type.GetType("System.Guid")));
            transactionFinanceAdjustmentsDataTable.Columns.Add(new DataColumn("FinanceAjustmentCode", Type.GetType("System.String")));
            transactionFinanceAdjustmentsDataTable.Columns.Add(new DataColumn("FinanceAjustmentAppModeId", Type.GetType("System.Guid")));
            transactionFinanceAdjustmentsDataTable.Columns.Add(new DataColumn("FinanceAjustmentAppModeName", Type.GetType("System.String")));
            transactionFinanceAdjustmentsDataTable.Columns.Add(new DataColumn("AppLevel", Type.GetType("System.Int32")));
            transactionFinanceAdjustmentsDataTable.Columns.Add(new DataColumn("Name", Type.GetType("System.String")));
            transactionFinanceAdjustmentsDataTable.Columns.Add(new DataColumn("Value", Type.GetType("System.Decimal")));
            transactionFinanceAdjustmentsDataTable.Columns.Add(new DataColumn("Amount", Type.GetType("System.Decimal")));

            return dataSetSalesInvoices.Tables[4];
        }

        protected DataTable TransactionItemFinanceAdjustmentsTable()
        {
            DataTable transactionItemFinanceAdjustmentsDataTable = new DataTable("TransactionItemFinanceAdjustments");
            transactionItemFinanceAdjustmentsDataTable.Columns.Add(new DataColumn("TransactionId", Type.GetType("System.Guid")));
            transactionItemFinanceAdjustmentsDataTable.Columns.Add(new DataColumn("TransactionItemId", Type.GetType("System.Guid")));
            transactionItemFinanceAdjustmentsDataTable.Columns.Add(new DataColumn("SequenceOrder", Type.GetType("System.Int32")));
            transactionItemFinanceAdjustmentsDataTable.Columns.Add(new DataColumn("ItemNumber", Type.GetType("System.Int32")));
            transactionItemFinanceAdjustmentsDataTable.Columns.Add(new DataColumn("TransactionNumber", Type.GetType("System.Int32")));
            transactionItemFinanceAdjustmentsDataTable.Columns.Add(new DataColumn("FinanceAjustmentId", Type.GetType("System.Guid")));
            transactionItemFinanceAdjustmentsDataTable.Columns.Add(new DataColumn("FinanceAjustmentCode", Type.GetType("System.String")));
            transactionItemFinanceAdjustmentsDataTable.Columns.Add(new DataColumn("FinanceAjustmentAppModeId", Type.GetType("System.Guid")));
            transactionItemFinanceAdjustmentsDataTable.Columns.Add(new DataColumn("FinanceAjustmentAppModeName", Type.GetType("System.String")));
            transactionItemFinanceAdjustmentsDataTable.Columns.Add(new DataColumn("AppLevel", Type.GetType("System.Int32")));
            transactionItemFinanceAdjustmentsDataTable.Columns.Add(new DataColumn("Name", Type.GetType("System.String")));
            transactionItemFinanceAdjustmentsDataTable.Columns.Add(new DataColumn("Value", Type.GetType("System.Decimal")));
            transactionItemFinanceAdjustmentsDataTable.Columns.Add(new DataColumn("Amount", Type.GetType("System.Decimal")));

            return dataSetSalesInvoices.Tables[5];
        }

        protected DataTable TransactionFinanceAdjustmentsItemsTable()
        {
            DataTable transactionFinanceAdjustmentsItemsDataTable = new DataTable("TransactionFinanceAdjustmentsItems");
            transactionFinanceAdjustmentsItemsDataTable.Columns.Add(new DataColumn("TransactionFinanceAdjustmentId", Type.GetType("System.Guid")));
            transactionFinanceAdjustmentsItemsDataTable.Columns.Add(new DataColumn("TransactionId", Type.GetType("System.Guid")));
            transactionFinanceAdjustmentsItemsDataTable.Columns.Add(new DataColumn("TransactionNumber", Type.GetType("System.Int32")));
            transactionFinanceAdjustmentsItemsDataTable.Columns.Add(new DataColumn("ItemNumber", Type.GetType("System.Int32")));
            transactionFinanceAdjustmentsItemsDataTable.Columns.Add(new DataColumn("SequenceOrder", Type.GetType("System.Int32")));
            transactionFinanceAdjustmentsItemsDataTable.Columns.Add(new DataColumn("Amount", Type.GetType("System.Decimal")));

            return dataSetSalesInvoices.Tables[6];
        }
        
        /// <summary>
        /// Keeps ds and parameters in fields for the helpers, then brackets TransferInvoices with a
        /// start message and either a finish or an error message. Nothing is rethrown, so callers
        /// learn of a failure only through the event. Because TransferInvoices catches procedure
        /// errors itself, the finish message is still raised after such an error; the catch here
        /// sees only exceptions thrown while the command is being built.
        /// </summary>
        public void SaveData(DataSet ds, string[] parameters = null)
        {
            dataSetSalesInvoices = ds;
            arrayParametersInvoices = parameters;

            //Mensaje de Log
            DataSyncEventArgs eArgs = new DataSyncEventArgs();
            EventLogRecipient eventLogRecipient = new EventLogRecipient();

            eArgs = new DataSyncEventArgs();
            eventLogRecipient = new EventLogRecipient();
            eventLogRecipient.Name = logRecipientName;
            eArgs.eventLog.Source = logRecipientName;
            eArgs.eventLog.User = currentUserProcess;
            eArgs.eventLog.EventLogRecipient = eventLogRecipient;
            eArgs.eventLog.LogDateTime = DateTime.Now;
            eArgs.eventLog.EventType = EventLogType.Information;
            eArgs.eventLog.Message = "Process on destination system, has been started.";

            // Raised before any work, so handlers see a start message even when the parameters or
            // tables turn out to be unusable.
            ProcessStateChanged(eArgs);

            try
            {
                TransferInvoices();

                // A new DataSyncEventArgs is built for each message, so a handler that keeps an
                // earlier event does not see it change.
                eArgs = new DataSyncEventArgs();
                eventLogRecipient = new EventLogRecipient();
                eventLogRecipient.Name = logRecipientName;
                eArgs.eventLog.Source = logRecipientName;
                eArgs.eventLog.User = currentUserProcess;
                eArgs.eventLog.EventLogRecipient = eventLogRecipient;
                eArgs.eventLog.LogDateTime = DateTime.Now;
                eArgs.eventLog.EventType = EventLogType.Information;
                eArgs.eventLog.Message = "Process on destination system, has been finalized.";

                // Reached whenever TransferInvoices returns, including after it has logged its own
                // error.
                ProcessStateChanged(eArgs);
            }
            catch (Exception ex)
            {

                eArgs = new DataSyncEventArgs();
                eventLogRecipient = new EventLogRecipient();
                eventLogRecipient.Name = logRecipientName;
                // Single quotes are removed from the exception text before it is placed in the
                // message, as TransferInvoices also does.
                string ErrorMessage = ex.Message.Replace("'", "");
                eArgs.eventLog.Source = logRecipientName;
                eArgs.eventLog.User = currentUserProcess;
                eArgs.eventLog.EventLogRecipient = eventLogRecipient;
                eArgs.eventLog.LogDateTime = DateTime.Now;
                eArgs.eventLog.EventType = EventLogType.Error;
                eArgs.eventLog.Message = "There was an error Saving Data, the details are: " + ErrorMessage;

                ProcessStateChanged(eArgs);
            }
        }

        /// <summary>
        /// Builds the stored procedure call, runs it through a SqlDataAdapter and turns its first
        /// result set into log events. Everything up to the adapter setup sits outside the try, so
        /// a missing parameter or table propagates to SaveData instead of being logged here.
        /// </summary>
        protected void TransferInvoices()
        {
            DataSyncEventArgs eArgs = new DataSyncEventArgs();
            EventLogRecipient eventLogRecipient = new EventLogRecipient();

            string ErrorMessage = "";

            DataSet ds = new DataSet();

            // Not opened here; Fill opens a closed connection itself and closes it again when
            // done.
            SqlConnection cn = new SqlConnection(dbConnectionStringInvoices);
            SqlCommand cmd = new SqlCommand("SetInvoicesFromWFIntegration", cn);
            cmd.CommandType = CommandType.StoredProcedure;

            // ToString on element 0 throws if that element is null; otherwise its text is sent
            // unchanged as @OwnerBusinessCode.
            string OwnerBusinessCode = arrayParametersInvoices[0].ToString();
            cmd.Parameters.AddWithValue("@OwnerBusinessCode", OwnerBusinessCode);

            // AddWithValue with a DataTable makes each of these a table-valued parameter, and SQL
            // Server maps its columns by position, so each input table's column order and types
            // must match the procedure's table types. Tables 0 to 6 go to the seven parameters in
            // this order.
            DataTable PartyBusinessCodes = PartyBusinessCodesTable();
            cmd.Parameters.AddWithValue("@PartyBusinessCodes", PartyBusinessCodes);
            DataTable TradingParties = TradingPartiesTable();
            cmd.Parameters.AddWithValue("@TradingParties", TradingParties);
            DataTable Transactions = TransactionsTable();
            cmd.Parameters.AddWithValue("@Transactions", Transactions);
            DataTable TransactionItems = TransactionItemsTable();
            cmd.Parameters.AddWithValue("@TransactionItems", TransactionItems);
            DataTable TransactionFinanceAdjustments = TransactionFinanceAdjustmentsTable();
            cmd.Parameters.AddWithValue("@TransactionFinanceAdjustments", TransactionFinanceAdjustments);
            DataTable TransactionItemFinanceAdjustments = TransactionItemFinanceAdjustmentsTable();
            cmd.Parameters.AddWithValue("@TransactionItemFinanceAdjustments", TransactionItemFinanceAdjustments);
            DataTable TransactionFinanceAdjustmentsItems = TransactionFinanceAdjustmentsItemsTable();
            cmd.Parameters.AddWithValue("@TransactionFinanceAdjustmentsItems", TransactionFinanceAdjustmentsItems);

            // Running the procedure as the adapter's select command puts whatever result sets it
            // returns into ds.
            SqlDataAdapter adp = new SqlDataAdapter();
            adp.SelectCommand = cmd;
            try
            {
                adp.Fill(ds);
                // Messages are read only from the first returned table; when the procedure returns
                // no result set or an empty one, nothing is logged and the method returns
                // normally.
                if (!ds.Equals(null) && ds.Tables.Count > 0 && ds.Tables[0].Rows.Count > 0)
                {
                    foreach (DataRow row in ds.Tables[0].Rows)
                    {
                        eArgs = new DataSyncEventArgs();
                        eventLogRecipient = new EventLogRecipient();
                        eventLogRecipient.Name = logRecipientName;
                        eArgs.eventLog.EventLogRecipient = eventLogRecipient;
                        eArgs.eventLog.Source = logRecipientName;
                        eArgs.eventLog.User = currentUserProcess;
                        eArgs.eventLog.LogDateTime = DateTime.Now;

                        // Each result row must carry EventLogMessage and EventLogType columns; a
                        // missing column makes the indexer throw, and the catch below logs that as
                        // a procedure error.
                        eArgs.eventLog.Message = row["EventLogMessage"].ToString();
                        // Matching goes through ToLower, so "Warning" and "WARNING" both become
                        // EventLogType.Warning; "critical" maps to Alert.
                        switch (row["EventLogType"].ToString().ToLower())
                        {
                            case ("critical"):
                                eArgs.eventLog.EventType = EventLogType.Alert;
                                break;
                            case ("error"):
                                eArgs.eventLog.EventType = EventLogType.Error;
                                break;
                            case ("information"):
                                eArgs.eventLog.EventType = EventLogType.Information;
                                break;
                            case ("warning"):
                                eArgs.eventLog.EventType = EventLogType.Warning;
                                break;
                            // An unrecognised type leaves EventType as the DataSyncEventArgs
                            // constructor set it, and the row is still raised.
                            default:
                                break;
                        }
                        ProcessStateChanged(eArgs);
                    }
                }
                return;
            }
            catch (Exception ex)
            {
                // Any failure in opening, running or reading the procedure is reported here and
                // swallowed, so SaveData goes on to raise its finish message.
                eArgs = new DataSyncEventArgs();
                eventLogRecipient = new EventLogRecipient();
                eventLogRecipient.Name = logRecipientName;
                eArgs.eventLog.EventLogRecipient = eventLogRecipient;
                eArgs.eventLog.Source = logRecipientName;
                eArgs.eventLog.User = currentUserProcess;
                eArgs.eventLog.LogDateTime = DateTime.Now;

                ErrorMessage = ex.Message.Replace("'", "");
                eArgs.eventLog.Message = "There was an error calling procedure on CylaFen, the details are: " + ErrorMessage;
                eArgs.eventLog.EventType = EventLogType.Error;
                ProcessStateChanged(eArgs);
                return;
            }
            finally
            {
                // Runs on both the normal and the error path; the connection is closed only if
                // still open, then it and the command are disposed.
                if (!cn.State.Equals(ConnectionState.Closed))
                {
                    cn.Close();
                }
                cn.Dispose();
                cmd.Dispose();
            }
        }

        /// <summary>
        /// Every event goes through here; with no handler attached the null check skips the call
        /// and the message is dropped without error.
        /// </summary>
        protected void ProcessStateChanged(DataSyncEventArgs dataSyncEventArgs)
        {
            if (OnProcessStateChanged != null)
            {
                // Handlers run synchronously on the calling thread, so an exception thrown by a
                // handler propagates into whichever method raised the event.
                OnProcessStateChanged(this, dataSyncEventArgs);
            }
        }
    }
}
