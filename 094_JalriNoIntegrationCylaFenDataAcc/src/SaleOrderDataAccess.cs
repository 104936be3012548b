/*
 * Sends one batch of sale orders, held in a seven-table DataSet, to a destination database through
 * a single stored procedure call, and reports progress as events. SaveData stores the DataSet and
 * the parameter array in fields, raises a start event and then calls TransferSaleOrders.
 * TransferSaleOrders passes the first parameter as the owner business code and each of the seven
 * tables, picked by position through the table methods, as a table-valued parameter. Each row the
 * procedure returns becomes one more event, so the database decides which messages subscribers
 * see. Every message reaches callers only through ProcessStateChanged and the
 * OnProcessStateChanged event.
 */
using System;
using System.Data.SqlClient;
using System.Data;
using JalriNo.DataSync.Configuration;
using JalriNo.Common.BusinessEntities;

namespace JalriNo.Integration.CylaFen.DataAccess
{ 
    /// <summary>
    /// Keeps per-call state in fields. SaveData must run before TransferSaleOrders, because
    /// TransferSaleOrders and the table methods read the DataSet and parameter array that SaveData
    /// stores, and each new SaveData call overwrites them.
    /// </summary>
    internal class SaleOrderDataAccess : IDataDestination
    {
        /// <summary>
        /// Used both as the recipient name and as the source of every event this class raises.
        /// </summary>
        protected const string logRecipientName = "TradingTransfer";
        /// <summary>
        /// Reported as the user on every event this class raises.
        /// </summary>
        protected const string currentUserProcess = "Sync";
        /// <summary>
        /// Destination connection string; each TransferSaleOrders call builds a new connection from
        /// it.
        /// </summary>
        protected string dbConnectionStringOrders;
        /// <summary>
        /// Set by SaveData, and only the first element is read, as the owner business code. A null
        /// or empty array throws inside TransferSaleOrders before the procedure runs, and SaveData
        /// reports that as an error event.
        /// </summary>
        protected string[] arrayParametersOrders;
        /// <summary>
        /// The DataSet given to SaveData; the table methods below read its tables by position, from
        /// index 0 to 6.
        /// </summary>
        protected DataSet dataSetSalesOrders;
        /// <summary>
        /// Receives every start, finish and error message and every message returned by the
        /// procedure; with no subscriber these messages are dropped.
        /// </summary>
        public event EventHandler<DataSyncEventArgs> OnProcessStateChanged;

        public SaleOrderDataAccess(string dbConnectionString)
        {
            dbConnectionStringOrders = dbConnectionString;
        }

        protected DataTable PartyBusinessCodesTable()
        {
            DataTable PartyBusinessCodes = new DataTable("PartyBusinessCodes");
            PartyBusinessCodes.Columns.Add(new DataColumn("TransactionNumber", typeof(Int32)));
            PartyBusinessCodes.Columns.Add(new DataColumn("PartyBussinesId", typeof(System.Guid)));
            PartyBusinessCodes.Columns.Add(new DataColumn("PartyBusinessCode", typeof(string)));
            PartyBusinessCodes.Columns.Add(new DataColumn("IsValidOnDestiny", typeof(bool)));
            return dataSetSalesOrders.Tables[0];
        }

        protected DataTable TradingPartiesTable()
        {
            DataTable TradingParties = new DataTable("TradingParties");
            TradingParties.Columns.Add(new DataColumn("TransactionNumber", typeof(Int32)));
            TradingParties.Columns.Add(new DataColumn("TradingPartyId", typeof(System.Guid)));
            TradingParties.Columns.Add(new DataColumn("TradingPartyTypeId", typeof(System.Guid)));
            TradingParties.Columns.Add(new DataColumn("TradingPartyTypeNumber", typeof(Int32)));
            TradingParties.Columns.Add(new DataColumn("OwnerBusinessId", typeof(System.Guid)));
            TradingParties.Columns.Add(new DataColumn("OwnerBusinessCode", typeof(string)));
            TradingParties.Columns.Add(new DataColumn("PartyBussinesId", typeof(System.Guid)));
            TradingParties.Columns.Add(new DataColumn("PartyBusinessCode", typeof(string)));
            TradingParties.Columns.Add(new DataColumn("IsValidOnDestiny", typeof(bool)));
            return dataSetSalesOrders.Tables[1];
        }

        protected DataTable TransactionsTable()
        {
            DataTable Transactions = new DataTable("Transactions");
            Transactions.Columns.Add(new DataColumn("TransactionNumber", typeof(Int32)));
            Transactions.Columns.Add(new DataColumn("TransactionTypeId", typeof(System.Guid)));
            Transactions.Columns.Add(new DataColumn("TransactionTypeNumber", typeof(Int32)));
            Transactions.Columns.Add(new DataColumn("OwnerBusinessId", typeof(System.Guid)));
            Transactions.Columns.Add(new DataColumn("OwnerBusinessCode", typeof(string)));
            Transactions.Columns.Add(new DataColumn("PartyBussinesId", typeof(System.Guid)));
            Transactions.Columns.Add(new DataColumn("PartyBusinessCode", typeof(string)));
            Transactions.Columns.Add(new DataColumn("TransactionDateTime", typeof(DateTime)));
            return dataSetSalesOrders.Tables[2];
        }

        protected DataTable TransactionItemsTable()
        {
            DataTable TransactionItems = new DataTable("TransactionItems");
            TransactionItems.Columns.Add(new DataColumn("ItemNumber", typeof(Int32)));
            TransactionItems.Columns.Add(new DataColumn("TransactionNumber", typeof(Int32)));
            TransactionItems.Columns.Add(new DataColumn("ProductId", typeof(System.Guid)));
            TransactionItems.Columns.Add(new DataColumn("ProductCategoryId", typeof(System.Guid)));
            TransactionItems.Columns.Add(new DataColumn("ProductCode", typeof(string)));
            TransactionItems.Columns.Add(new DataColumn("ProductName", typeof(string)));
            TransactionItems.Columns.Add(new DataColumn("ProductDescription", typeof(string)));
            TransactionItems.Columns.Add(new DataColumn("ContainerId", typeof(System.Guid)));
            TransactionItems.Columns.Add(new DataColumn("ContainerCode", typeof(string)));
            TransactionItems.Columns.Add(new DataColumn("ContainerQuantity", typeof(Int32)));
            TransactionItems.Columns.Add(new DataColumn("InnerPack", typeof(Int32)));
            TransactionItems.Columns.Add(new DataColumn("Quantity", typeof(decimal)));
            TransactionItems.Columns.Add(new DataColumn("QuantityMeasureUnitId", typeof(System.Guid)));
            TransactionItems.Columns.Add(new DataColumn("QuantityMeasureUnitCode", typeof(string)));
            TransactionItems.Columns.Add(new DataColumn("Price", typeof(decimal)));
            TransactionItems.Columns.Add(new DataColumn("GrossAmount", typeof(decimal)));
            TransactionItems.Columns.Add(new DataColumn("Charges", typeof(decimal)));
            TransactionItems.Columns.Add(new DataColumn("Debits", typeof(decimal)));
            TransactionItems.Columns.Add(new DataColumn("CurrencyCode", typeof(string)));
            return dataSetSalesOrders.Tables[3];
        }

        protected DataTable TransactionFinanceAdjustmentsTable()
        {
            DataTable TransactionFinanceAdjustments = new DataTable("TransactionFinanceAdjustments");
            TransactionFinanceAdjustments.Columns.Add(new DataColumn("TransactionId", typeof(System.Guid)));
            TransactionFinanceAdjustments.Columns.Add(new DataColumn("SequenceOrder", typeof(Int32)));
            TransactionFinanceAdjustments.Columns.Add(new DataColumn("TransactionNumber", typeof(Int32)));
            TransactionFinanceAdjustments.Columns.Add(new DataColumn("FinanceAjustmentId", typeof(System.Guid)));
            TransactionFinanceAdjustments.Columns.Add(new DataColumn("FinanceAjustmentCode", typeof(string)));
            TransactionFinanceAdjustments.Columns.Add(new DataColumn("FinanceAjustmentAppModeId", typeof(System.Guid)));
            TransactionFinanceAdjustments.Columns.Add(new DataColumn("FinanceAjustmentAppModeName", typeof(string)));
            TransactionFinanceAdjustments.Columns.Add(new DataColumn("AppLevel", typeof(Int32)));
            TransactionFinanceAdjustments.Columns.Add(new DataColumn("Name", typeof(string)));
            TransactionFinanceAdjustments.Columns.Add(new DataColumn("Value", typeof(decimal)));
            TransactionFinanceAdjustments.Columns.Add(new DataColumn("Amount", typeof(decimal)));
            return dataSetSalesOrders.Tables[4];
        }

        protected DataTable TransactionItemFinanceAdjustmentsTable()
        {
            DataTable TransactionItemFinanceAdjustments = new DataTable("TransactionItemFinanceAdjustments");
            TransactionItemFinanceAdjustments.Columns.Add(new DataColumn("TransactionId", typeof(System.Guid)));
            TransactionItemFinanceAdjustments.Columns.Add(new DataColumn("TransactionItemId", typeof(System.Guid)));
            TransactionItemFinanceAdjustments.Columns.Add(new DataColumn("SequenceOrder", typeof(Int32)));
            TransactionItemFinanceAdjustments.Columns.Add(new DataColumn("ItemNumber", typeof(Int32)));
            TransactionItemFinanceAdjustments.Columns.Add(new DataColumn("TransactionNumber", typeof(Int32)));
            TransactionItemFinanceAdjustments.Columns.Add(new DataColumn("FinanceAjustmentId", typeof(System.Guid)));
            TransactionItemFinanceAdjustments.Columns.Add(new DataColumn("FinanceAjustmentCode", typeof(string)));
            TransactionItemFinanceAdjustments.Columns.Add(new DataColumn("FinanceAjustmentAppModeId", typeof(System.Guid)));
            TransactionItemFinanceAdjustments.Columns.Add(new DataColumn("FinanceAjustmentAppModeName", typeof(string)));
            TransactionItemFinanceAdjustments.Columns.Add(new DataColumn("AppLevel", typeof(Int32)));
            TransactionItemFinanceAdjustments.Columns.Add(new DataColumn("Name", typeof(string)));
            TransactionItemFinanceAdjustments.Columns.Add(new DataColumn("Value", typeof(decimal)));
            TransactionItemFinanceAdjustments.Columns.Add(new DataColumn("Amount", typeof(decimal)));
            return dataSetSalesOrders.Tables[5];
        }

        protected DataTable TransactionFinanceAdjustmentsItemsTable()
        {
            DataTable TransactionFinanceAdjustmentsItems = new DataTable("TransactionFinanceAdjustmentsItems");
            TransactionFinanceAdjustmentsItems.Columns.Add(new DataColumn("TransactionFinanceAdjustmentId", typeof(System.Guid)));
            TransactionFinanceAdjustmentsItems.Columns.Add(new DataColumn("TransactionId", typeof(System.Guid)));
            TransactionFinanceAdjustmentsItems.Columns.Add(new DataColumn("TransactionNumber", typeof(Int32)));
            TransactionFinanceAdjustmentsItems.Columns.Add(new DataColumn("ItemNumber", typeof(Int32)));
            TransactionFinanceAdjustmentsItems.Columns.Add(new DataColumn("SequenceOrder", typeof(Int32)));
            TransactionFinanceAdjustmentsItems.Columns.Add(new DataColumn("Amount", typeof(decimal)));
            return dataSetSalesOrders.Tables[6];
        }

        /// <summary>
        /// Raises a start event, runs the transfer and then raises a finish event.
        /// TransferSaleOrders catches failures in the procedure call itself, so after such a
        /// failure the finish event still follows the error event. The catch here sees only
        /// failures that happen before the call, such as a missing first parameter, a missing table
        /// or a malformed connection string.
        /// </summary>
        public void SaveData(DataSet ds, string[] parameters = null)
        {
            // Kept in fields rather than passed as arguments, because TransferSaleOrders and the
            // table methods read them from there.
            dataSetSalesOrders = ds;
            arrayParametersOrders = parameters;
            DataSyncEventArgs dataSyncEventArgs = new DataSyncEventArgs();
            EventLogRecipient eventLogRecipient = new EventLogRecipient();

            dataSyncEventArgs = new DataSyncEventArgs();
            eventLogRecipient = new EventLogRecipient();

            eventLogRecipient.Name = logRecipientName;

            dataSyncEventArgs.eventLog.Source = logRecipientName;
            dataSyncEventArgs.eventLog.User = currentUserProcess;

            dataSyncEventArgs.eventLog.EventLogRecipient = eventLogRecipient;
            dataSyncEventArgs.eventLog.LogDateTime = DateTime.Now;
            dataSyncEventArgs.eventLog.EventType = EventLogType.Information;
            dataSyncEventArgs.eventLog.Message = "Process [putting sale orders] on destination system, has been started.";
            ProcessStateChanged(dataSyncEventArgs);

            try 
            { 
                TransferSaleOrders();

                dataSyncEventArgs = new DataSyncEventArgs();
                eventLogRecipient = new EventLogRecipient();
                eventLogRecipient.Name = logRecipientName;

                dataSyncEventArgs.eventLog.Source = logRecipientName;
                dataSyncEventArgs.eventLog.User = currentUserProcess;

                dataSyncEventArgs.eventLog.EventLogRecipient = eventLogRecipient;
                dataSyncEventArgs.eventLog.LogDateTime = DateTime.Now;
                dataSyncEventArgs.eventLog.EventType = EventLogType.Information;
                dataSyncEventArgs.eventLog.Message = "Process [putting sale orders] on destination system, has been finalized.";
                ProcessStateChanged(dataSyncEventArgs);
            }
            catch (Exception ex)
            {
                dataSyncEventArgs = new DataSyncEventArgs();
                eventLogRecipient = new EventLogRecipient();
                eventLogRecipient.Name = logRecipientName;
                // Single quotes are removed from the exception text before it is joined into the
                // event message.
                string details = ex.Message.Replace("'", "");

                dataSyncEventArgs.eventLog.Source = logRecipientName;
                dataSyncEventArgs.eventLog.User = currentUserProcess;

                dataSyncEventArgs.eventLog.EventLogRecipient = eventLogRecipient;
                dataSyncEventArgs.eventLog.LogDateTime = DateTime.Now;
                dataSyncEventArgs.eventLog.EventType = EventLogType.Error;
                dataSyncEventArgs.eventLog.Message = "There was an error on Process [putting sale orders] in destination system, the details are: " + details;
                ProcessStateChanged(dataSyncEventArgs);

            }
        }

        /// <summary>
        /// Calls SetOrdersFromWFIntegration once with the owner code and all seven tables, then
        /// relays each row the procedure returns as an event. Errors raised while filling are
        /// caught here and sent as one error event instead of being rethrown, so the caller cannot
        /// tell success from failure by exceptions.
        /// </summary>
        protected void TransferSaleOrders()
        {
            DataSyncEventArgs dataSyncEventArgs = new DataSyncEventArgs();
            EventLogRecipient eventLogRecipient = new EventLogRecipient();
            string details = "";

            DataSet ds = new DataSet();
            // Not opened here, because SqlDataAdapter.Fill opens a closed connection itself and
            // closes it again when it is done.
            SqlConnection con = new SqlConnection(dbConnectionStringOrders);
            SqlCommand cmd = new SqlCommand("SetOrdersFromWFIntegration", con);

            cmd.CommandType = CommandType.StoredProcedure;

            // Only the first element is read; any further elements in the parameter array are
            // ignored.
            string OwnerBusinessCode = arrayParametersOrders[0].ToString();

            cmd.Parameters.AddWithValue("@OwnerBusinessCode", OwnerBusinessCode);

            DataTable dtPartyBusinessCodes = PartyBusinessCodesTable();
            // AddWithValue with a DataTable value creates a Structured, table-valued parameter.
            // For a stored procedure no type name is needed, but the table's columns must match
            // the procedure's table type by position and compatible type.
            cmd.Parameters.AddWithValue("@PartyBusinessCodes", dtPartyBusinessCodes);

            DataTable dtTradingParties = TradingPartiesTable();
            cmd.Parameters.AddWithValue("@TradingParties", dtTradingParties);

            DataTable dtTransactions = TransactionsTable();
            cmd.Parameters.AddWithValue("@Transactions", dtTransactions);

            DataTable dtTransactionItems = TransactionItemsTable();
            cmd.Parameters.AddWithValue("@TransactionItems", dtTransactionItems);

            DataTable dtTransactionFinanceAdjustments = TransactionFinanceAdjustmentsTable();
            cmd.Parameters.AddWithValue("@TransactionFinanceAdjustments", dtTransactionFinanceAdjustments);

            DataTable dtTransactionItemFinanceAdjustments = TransactionItemFinanceAdjustmentsTable();
            cmd.Parameters.AddWithValue("@TransactionItemFinanceAdjustments", dtTransactionItemFinanceAdjustments);

            DataTable dtTransactionFinanceAdjustmentsItems = TransactionFinanceAdjustmentsItemsTable();
            cmd.Parameters.AddWithValue("@TransactionFinanceAdjustmentsItems", dtTransactionFinanceAdjustmentsItems);

            // Se crea una variable tipo SqlDataAdapter para obtener la informacion procedente de la 
            // base de datos y cargarla en la variable ds.
            SqlDataAdapter sqldaCargarDatos = new SqlDataAdapter();
            // The procedure runs as the adapter's select command, so its writes and the result set
            // it returns both come from the single Fill call below.
            sqldaCargarDatos.SelectCommand = cmd;

            // Ejecuta la operación necesaria para retornar los datos pertinentes
            // (Esta operación orgina la ejecución del procedimiento almacenado). 
            // El resultado de esto es un DataSet.
            try
            {
                // Llena los elementos al DataSet
                sqldaCargarDatos.Fill(ds);

                // Valida que el DataSet tenga elementos
                if ((!ds.Equals(null)) && (ds.Tables.Count > 0) && (ds.Tables[0].Rows.Count > 0))
                {
                    // itera en cada fila del DataTable que retorna el Procedimiento almacenado.
                    foreach (DataRow _dr in ds.Tables[0].Rows)
                    {
                        dataSyncEventArgs = new DataSyncEventArgs();
                        eventLogRecipient = new EventLogRecipient();
                        eventLogRecipient.Name = logRecipientName;

                        dataSyncEventArgs.eventLog.EventLogRecipient = eventLogRecipient;
                        dataSyncEventArgs.eventLog.Source = logRecipientName;
                        dataSyncEventArgs.eventLog.User = currentUserProcess;
                        dataSyncEventArgs.eventLog.LogDateTime = System.DateTime.Now;
                        // Each result row must have EventLogMessage and EventLogType columns. If a
                        // column is missing, ArgumentException is thrown and the catch below
                        // reports it as a procedure error; rows already relayed stay sent.
                        dataSyncEventArgs.eventLog.Message = _dr["EventLogMessage"].ToString();
                        // The text is lowered before matching, so "Error" and "ERROR" both map to
                        // Error. Any other value leaves EventType at whatever value the new
                        // DataSyncEventArgs carries.
                        switch (_dr["EventLogType"].ToString().ToLower())
                        {
                            case "critical":
                                dataSyncEventArgs.eventLog.EventType = EventLogType.Critical;
                                break;
                            case "error":
                                dataSyncEventArgs.eventLog.EventType = EventLogType.Error;
                                break;
                            case "information":
                                dataSyncEventArgs.eventLog.EventType = EventLogType.Information;
                                break;
                            case "warning":
                                dataSyncEventArgs.eventLog.EventType = EventLogType.Warning;
                                break;
                        }
                        // One event per returned row, raised in row order; an empty first result
                        // set raises none.
                        ProcessStateChanged(dataSyncEventArgs);

                    }
                }
            }
            catch (Exception ex)
            {
                // Reported as a single Error event and not rethrown, so SaveData goes on to raise
                // its finish event.
                dataSyncEventArgs = new DataSyncEventArgs();
                eventLogRecipient = new EventLogRecipient();
                eventLogRecipient.Name = logRecipientName;

                dataSyncEventArgs.eventLog.EventLogRecipient = eventLogRecipient;
                dataSyncEventArgs.eventLog.Source = logRecipientName;
                dataSyncEventArgs.eventLog.User = currentUserProcess;
                dataSyncEventArgs.eventLog.LogDateTime = System.DateTime.Now;
                details = ex.Message.Replace("'", "");
                dataSyncEventArgs.eventLog.Message = "There was an error calling procedure on CylaFen, the details are: " + details;
                dataSyncEventArgs.eventLog.EventType = EventLogType.Error;
                ProcessStateChanged(dataSyncEventArgs);


            }
            finally
            {
                // Libera los recursos asociados con el objeto Connection.
                if (con.State != ConnectionState.Closed)
                {
                    // Fill has normally closed the connection already, so this close runs only
                    // when the connection was left open.
                    con.Close();
                }
                con.Dispose();
                cmd.Dispose();
            }

        }

        /// <summary>
        /// Raises OnProcessStateChanged with this instance as the sender, but only when a handler
        /// is attached; otherwise the call does nothing.
        /// </summary>
        protected void ProcessStateChanged(DataSyncEventArgs dataSyncEventArgs)
        {
            if (OnProcessStateChanged != null)
            {
                OnProcessStateChanged(this, dataSyncEventArgs);
            }
        }

    }
}
