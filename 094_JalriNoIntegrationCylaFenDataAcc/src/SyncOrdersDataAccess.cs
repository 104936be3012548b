/*
 * Sends a received DataSet of orders, bunches and bunch flowers to a destination database, then
 * marks those orders as transferred on a second database. SaveData stores the dataset and
 * parameter array in fields, and the table accessors, TransferProcess and UpdateOrdersTransferred
 * all read those fields, so they depend on SaveData having run first. SaveData calls
 * TransferProcess three times in a fixed order (orders, bunches, flowers), and each call runs a
 * stored procedure with one table passed as a table-valued parameter plus a transfer date.
 * Progress, the messages each procedure returns, and all errors are raised as DataSyncEventArgs
 * through the OnProcessStateChanged event.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using JalriNo.DataSync.Configuration;
using JalriNo.Common.BusinessEntities;
using System.Globalization;

namespace JalriNo.Integration.CylaFen.DataAccess
{
    /// <summary>
    /// Calls on one instance share the fields that SaveData sets, so a second SaveData call
    /// replaces the dataset and parameters that the helper methods read.
    /// </summary>
    class SyncOrdersDataAccess : IDataDestination
    {
        //Constants
        protected const string logRecipientName = "Orders Synchronization Process";
        /// <summary>
        /// Both constants go into the events this class raises: logRecipientName becomes the Source
        /// and the recipient Name, and currentUserProcess becomes the User.
        /// </summary>
        protected const string currentUserProcess = "Sync";

        //Global Variables
        protected string dbSyncOrdersConnectionString;
        /// <summary>
        /// Set by SaveData. Index 0 is the connection string that UpdateOrdersTransferred uses, and
        /// index 1 is the transfer date text that TransferProcess parses, where blank means now. An
        /// array shorter than that throws IndexOutOfRangeException, which ends up in SaveData's
        /// catch.
        /// </summary>
        protected String[] arraySyncOrdersParams;

        /// <summary>
        /// Holds the dataset given to SaveData. The accessors return its tables by position: 0 is
        /// orders, 1 is bunches, 2 is bunch flowers and 3 is returned by sigsAsignacion. The
        /// caller's table order therefore decides what each procedure receives.
        /// </summary>
        protected DataSet dataSetSyncOrders;

        /// <summary>
        /// Raised for the start and finish of a run, for each message row a procedure returns, and
        /// for each caught error.
        /// </summary>
        public event EventHandler<DataSyncEventArgs> OnProcessStateChanged;

        /// <summary>
        /// This connection string is for the destination database where the three sync procedures
        /// run. Each TransferProcess call builds its own connection from it.
        /// </summary>
        public SyncOrdersDataAccess(string dbConnectionString)
        {
            this.dbSyncOrdersConnectionString = dbConnectionString;
        }


        protected DataTable sigsPedidosTable()
        {
            DataTable dtSigsPedidos = new DataTable("SI_GS_Pedidos");

            dtSigsPedidos.Columns.Add(new DataColumn("COMERCIA", System.Type.GetType("System.String")));
            dtSigsPedidos.Columns.Add(new DataColumn("TIPO", System.Type.GetType("System.String")));
            dtSigsPedidos.Columns.Add(new DataColumn("FECHA", System.Type.GetType("System.String")));
            dtSigsPedidos.Columns.Add(new DataColumn("TIEMPO", System.Type.GetType("System.String")));
            dtSigsPedidos.Columns.Add(new DataColumn("SOPO", System.Type.GetType("System.String")));
            dtSigsPedidos.Columns.Add(new DataColumn("ITEM", System.Type.GetType("System.String")));
            dtSigsPedidos.Columns.Add(new DataColumn("FECHAINI", System.Type.GetType("System.DateTime")));
            dtSigsPedidos.Columns.Add(new DataColumn("CREATED", System.Type.GetType("System.DateTime")));
            dtSigsPedidos.Columns.Add(new DataColumn("TCREATED", System.Type.GetType("System.String")));
            dtSigsPedidos.Columns.Add(new DataColumn("FECHAMODI", System.Type.GetType("System.DateTime")));
            dtSigsPedidos.Columns.Add(new DataColumn("TFECHAMODI", System.Type.GetType("System.String")));
            dtSigsPedidos.Columns.Add(new DataColumn("MODIFICATE", System.Type.GetType("System.DateTime")));
            dtSigsPedidos.Columns.Add(new DataColumn("TMODIFICAT", System.Type.GetType("System.String")));
            dtSigsPedidos.Columns.Add(new DataColumn("FECHAPRE", System.Type.GetType("System.DateTime")));
            dtSigsPedidos.Columns.Add(new DataColumn("DUEDATE", System.Type.GetType("System.DateTime")));
            dtSigsPedidos.Columns.Add(new DataColumn("TDUEDATE", System.Type.GetType("System.String")));
            dtSigsPedidos.Columns.Add(new DataColumn("FECHAFIN", System.Type.GetType("System.DateTime")));
            dtSigsPedidos.Columns.Add(new DataColumn("HISFECHAFI", System.Type.GetType("System.DateTime")));
            dtSigsPedidos.Columns.Add(new DataColumn("DIAMIA", System.Type.GetType("System.Int32")));
            dtSigsPedidos.Columns.Add(new DataColumn("CLIENTE", System.Type.GetType("System.String")));
            dtSigsPedidos.Columns.Add(new DataColumn("PONUMERO", System.Type.GetType("System.String")));
            dtSigsPedidos.Columns.Add(new DataColumn("VENDEDOR", System.Type.GetType("System.String")));
            dtSigsPedidos.Columns.Add(new DataColumn("CAMPO1", System.Type.GetType("System.String")));
            dtSigsPedidos.Columns.Add(new DataColumn("DIMEMP", System.Type.GetType("System.String")));
            dtSigsPedidos.Columns.Add(new DataColumn("FLOR", System.Type.GetType("System.String")));
            dtSigsPedidos.Columns.Add(new DataColumn("VARIEDAD", System.Type.GetType("System.String")));
            dtSigsPedidos.Columns.Add(new DataColumn("CCOD", System.Type.GetType("System.String")));
            dtSigsPedidos.Columns.Add(new DataColumn("TIPCAJA", System.Type.GetType("System.String")));
            dtSigsPedidos.Columns.Add(new DataColumn("UNITPORCAJ", System.Type.GetType("System.Int32")));
            dtSigsPedidos.Columns.Add(new DataColumn("NCAJAS", System.Type.GetType("System.Int32")));
            dtSigsPedidos.Columns.Add(new DataColumn("ORICAJAS", System.Type.GetType("System.Int32")));
            dtSigsPedidos.Columns.Add(new DataColumn("UNITARIO", System.Type.GetType("System.Decimal")));
            dtSigsPedidos.Columns.Add(new DataColumn("BOXCHARG", System.Type.GetType("System.Decimal")));
            dtSigsPedidos.Columns.Add(new DataColumn("CARGOS1", System.Type.GetType("System.Decimal")));
            dtSigsPedidos.Columns.Add(new DataColumn("CARGOS2", System.Type.GetType("System.Decimal")));
            dtSigsPedidos.Columns.Add(new DataColumn("CARGOS3", System.Type.GetType("System.Decimal")));
            dtSigsPedidos.Columns.Add(new DataColumn("CARGOS4", System.Type.GetType("System.Decimal")));
            dtSigsPedidos.Columns.Add(new DataColumn("BOXTOTAL", System.Type.GetType("System.Decimal")));
            dtSigsPedidos.Columns.Add(new DataColumn("DESCRIP", System.Type.GetType("System.String")));
            dtSigsPedidos.Columns.Add(new DataColumn("TIPLABEL", System.Type.GetType("System.String")));
            dtSigsPedidos.Columns.Add(new DataColumn("BLANK", System.Type.GetType("System.String")));
            dtSigsPedidos.Columns.Add(new DataColumn("NOMBRE", System.Type.GetType("System.String")));
            dtSigsPedidos.Columns.Add(new DataColumn("INFOR1", System.Type.GetType("System.String")));
            dtSigsPedidos.Columns.Add(new DataColumn("INFOR2", System.Type.GetType("System.String")));
            dtSigsPedidos.Columns.Add(new DataColumn("INFOR3", System.Type.GetType("System.String")));
            dtSigsPedidos.Columns.Add(new DataColumn("SLEEVE", System.Type.GetType("System.String")));
            dtSigsPedidos.Columns.Add(new DataColumn("FOOD", System.Type.GetType("System.String")));
            dtSigsPedidos.Columns.Add(new DataColumn("UPC", System.Type.GetType("System.String")));
            dtSigsPedidos.Columns.Add(new DataColumn("MISCELLANE", System.Type.GetType("System.String")));
            dtSigsPedidos.Columns.Add(new DataColumn("SLOT", System.Type.GetType("System.String")));
            dtSigsPedidos.Columns.Add(new DataColumn("BOUQUETINF", System.Type.GetType("System.String")));
            dtSigsPedidos.Columns.Add(new DataColumn("CAMPO3", System.Type.GetType("System.String")));
            dtSigsPedidos.Columns.Add(new DataColumn("MODIFICA", System.Type.GetType("System.String")));
            dtSigsPedidos.Columns.Add(new DataColumn("FECHASMODI", System.Type.GetType("System.String")));
            dtSigsPedidos.Columns.Add(new DataColumn("CAMPO4", System.Type.GetType("System.String")));
            dtSigsPedidos.Columns.Add(new DataColumn("ORILINE", System.Type.GetType("System.String")));
            dtSigsPedidos.Columns.Add(new DataColumn("CAMPO5", System.Type.GetType("System.String")));
            dtSigsPedidos.Columns.Add(new DataColumn("BOXPRE", System.Type.GetType("System.String")));
            dtSigsPedidos.Columns.Add(new DataColumn("CAMPO6", System.Type.GetType("System.String")));
            dtSigsPedidos.Columns.Add(new DataColumn("FOB", System.Type.GetType("System.String")));
            dtSigsPedidos.Columns.Add(new DataColumn("UNIFOB", System.Type.GetType("System.Decimal")));
            dtSigsPedidos.Columns.Add(new DataColumn("CAMPO7", System.Type.GetType("System.String")));
            dtSigsPedidos.Columns.Add(new DataColumn("TIPOARCH", System.Type.GetType("System.String")));
            dtSigsPedidos.Columns.Add(new DataColumn("ESTADO", System.Type.GetType("System.String")));
            dtSigsPedidos.Columns.Add(new DataColumn("OPERADOR", System.Type.GetType("System.String")));
            dtSigsPedidos.Columns.Add(new DataColumn("CAMBIOS", System.Type.GetType("System.DateTime")));
            dtSigsPedidos.Columns.Add(new DataColumn("PROCESADO", System.Type.GetType("System.Boolean")));
            dtSigsPedidos.Columns.Add(new DataColumn("COMMOC", System.Type.GetType("System.String")));
            dtSigsPedidos.Columns.Add(new DataColumn("CODCAJA", System.Type.GetType("System.String")));
            dtSigsPedidos.Columns.Add(new DataColumn("COMSOPO", System.Type.GetType("System.String")));
            dtSigsPedidos.Columns.Add(new DataColumn("DIA", System.Type.GetType("System.Int32")));
            dtSigsPedidos.Columns.Add(new DataColumn("FALTANTE", System.Type.GetType("System.Int32")));
            dtSigsPedidos.Columns.Add(new DataColumn("ASIGNAR", System.Type.GetType("System.Int32")));
            dtSigsPedidos.Columns.Add(new DataColumn("ACAJAS", System.Type.GetType("System.Int32")));
            dtSigsPedidos.Columns.Add(new DataColumn("NCAJASIG", System.Type.GetType("System.Int32")));
            dtSigsPedidos.Columns.Add(new DataColumn("NCAJAPEN", System.Type.GetType("System.Int32")));
            dtSigsPedidos.Columns.Add(new DataColumn("FECHADESP", System.Type.GetType("System.DateTime")));
            dtSigsPedidos.Columns.Add(new DataColumn("ENTALLOS", System.Type.GetType("System.String")));
            dtSigsPedidos.Columns.Add(new DataColumn("CCODCOM", System.Type.GetType("System.String")));
            dtSigsPedidos.Columns.Add(new DataColumn("Id_Pedido", System.Type.GetType("System.Int32")));

            dtSigsPedidos.Columns.Add(new DataColumn("Horamodif", System.Type.GetType("System.String")));
            dtSigsPedidos.Columns.Add(new DataColumn("DateCreated", System.Type.GetType("System.DateTime")));

            return dataSetSyncOrders.Tables[0];
        }


        protected DataTable sigsRegreciTable()
        {
            DataTable dtSigsRegreci = new DataTable("SI_GS_Regreci");

            dtSigsRegreci.Columns.Add(new DataColumn("comercia", System.Type.GetType("System.String")));
            dtSigsRegreci.Columns.Add(new DataColumn("tipodoc", System.Type.GetType("System.String")));
            dtSigsRegreci.Columns.Add(new DataColumn("fechaarch", System.Type.GetType("System.String")));
            dtSigsRegreci.Columns.Add(new DataColumn("tiempoarch", System.Type.GetType("System.String")));
            dtSigsRegreci.Columns.Add(new DataColumn("sopo", System.Type.GetType("System.String")));
            dtSigsRegreci.Columns.Add(new DataColumn("item", System.Type.GetType("System.String")));
            dtSigsRegreci.Columns.Add(new DataColumn("numreceta", System.Type.GetType("System.String")));
            dtSigsRegreci.Columns.Add(new DataColumn("ramoxcaja", System.Type.GetType("System.Int32")));
            dtSigsRegreci.Columns.Add(new DataColumn("talloxramo", System.Type.GetType("System.Int32")));
            dtSigsRegreci.Columns.Add(new DataColumn("sleeve1", System.Type.GetType("System.String")));
            dtSigsRegreci.Columns.Add(new DataColumn("sleeve2", System.Type.GetType("System.String")));
            dtSigsRegreci.Columns.Add(new DataColumn("sleeve3", System.Type.GetType("System.String")));
            dtSigsRegreci.Columns.Add(new DataColumn("food1", System.Type.GetType("System.String")));
            dtSigsRegreci.Columns.Add(new DataColumn("food2", System.Type.GetType("System.String")));
            dtSigsRegreci.Columns.Add(new DataColumn("food3", System.Type.GetType("System.String")));
            dtSigsRegreci.Columns.Add(new DataColumn("pick1", System.Type.GetType("System.String")));
            dtSigsRegreci.Columns.Add(new DataColumn("pick2", System.Type.GetType("System.String")));
            dtSigsRegreci.Columns.Add(new DataColumn("pick3", System.Type.GetType("System.String")));
            dtSigsRegreci.Columns.Add(new DataColumn("tiplabelp", System.Type.GetType("System.String")));
            dtSigsRegreci.Columns.Add(new DataColumn("upc", System.Type.GetType("System.String")));
            dtSigsRegreci.Columns.Add(new DataColumn("nombre", System.Type.GetType("System.String")));
            dtSigsRegreci.Columns.Add(new DataColumn("texto1", System.Type.GetType("System.String")));
            dtSigsRegreci.Columns.Add(new DataColumn("texto2", System.Type.GetType("System.String")));
            dtSigsRegreci.Columns.Add(new DataColumn("texto3", System.Type.GetType("System.String")));
            dtSigsRegreci.Columns.Add(new DataColumn("texto4", System.Type.GetType("System.String")));
            dtSigsRegreci.Columns.Add(new DataColumn("tiplabel2", System.Type.GetType("System.String")));
            dtSigsRegreci.Columns.Add(new DataColumn("texlabel2", System.Type.GetType("System.String")));
            dtSigsRegreci.Columns.Add(new DataColumn("tiplabel3", System.Type.GetType("System.String")));
            dtSigsRegreci.Columns.Add(new DataColumn("texlabel3", System.Type.GetType("System.String")));
            dtSigsRegreci.Columns.Add(new DataColumn("assembly1", System.Type.GetType("System.String")));
            dtSigsRegreci.Columns.Add(new DataColumn("assembly2", System.Type.GetType("System.String")));
            dtSigsRegreci.Columns.Add(new DataColumn("deshojepin", System.Type.GetType("System.String")));
            dtSigsRegreci.Columns.Add(new DataColumn("blancos", System.Type.GetType("System.String")));
            dtSigsRegreci.Columns.Add(new DataColumn("tipoarch", System.Type.GetType("System.String")));
            dtSigsRegreci.Columns.Add(new DataColumn("comenline1", System.Type.GetType("System.String")));
            dtSigsRegreci.Columns.Add(new DataColumn("comenline2", System.Type.GetType("System.String")));
            dtSigsRegreci.Columns.Add(new DataColumn("gramoxramo", System.Type.GetType("System.Int32")));
            dtSigsRegreci.Columns.Add(new DataColumn("totlonramo", System.Type.GetType("System.Int32")));
            dtSigsRegreci.Columns.Add(new DataColumn("Controlreceta", System.Type.GetType("System.Int32")));
            dtSigsRegreci.Columns.Add(new DataColumn("Id_RegReci", System.Type.GetType("System.Int32")));
            dtSigsRegreci.Columns.Add(new DataColumn("Id_Pedido", System.Type.GetType("System.Int32")));

            return dataSetSyncOrders.Tables[1];


        }

        protected DataTable sigsRegflorTable()
        {
            DataTable dtSigsRegflor = new DataTable("SI_GS_Regflor");

            dtSigsRegflor.Columns.Add(new DataColumn("comercia", System.Type.GetType("System.String")));
            dtSigsRegflor.Columns.Add(new DataColumn("tipodoc", System.Type.GetType("System.String")));
            dtSigsRegflor.Columns.Add(new DataColumn("fechaarch", System.Type.GetType("System.String")));
            dtSigsRegflor.Columns.Add(new DataColumn("tiempoarch", System.Type.GetType("System.String")));
            dtSigsRegflor.Columns.Add(new DataColumn("sopo", System.Type.GetType("System.String")));
            dtSigsRegflor.Columns.Add(new DataColumn("item", System.Type.GetType("System.String")));
            dtSigsRegflor.Columns.Add(new DataColumn("numreceta", System.Type.GetType("System.String")));
            dtSigsRegflor.Columns.Add(new DataColumn("flowernu", System.Type.GetType("System.String")));
            dtSigsRegflor.Columns.Add(new DataColumn("talloxramo", System.Type.GetType("System.Int32")));
            dtSigsRegflor.Columns.Add(new DataColumn("blooxtallo", System.Type.GetType("System.Int32")));
            dtSigsRegflor.Columns.Add(new DataColumn("peso", System.Type.GetType("System.Int32")));
            dtSigsRegflor.Columns.Add(new DataColumn("longitud", System.Type.GetType("System.Int32")));
            dtSigsRegflor.Columns.Add(new DataColumn("blancos1", System.Type.GetType("System.String")));
            dtSigsRegflor.Columns.Add(new DataColumn("codflorp", System.Type.GetType("System.String")));
            dtSigsRegflor.Columns.Add(new DataColumn("codcolorp", System.Type.GetType("System.String")));
            dtSigsRegflor.Columns.Add(new DataColumn("codflor1", System.Type.GetType("System.String")));
            dtSigsRegflor.Columns.Add(new DataColumn("codcolor1", System.Type.GetType("System.String")));
            dtSigsRegflor.Columns.Add(new DataColumn("codflor2", System.Type.GetType("System.String")));
            dtSigsRegflor.Columns.Add(new DataColumn("codcolor2", System.Type.GetType("System.String")));
            dtSigsRegflor.Columns.Add(new DataColumn("codflor3", System.Type.GetType("System.String")));
            dtSigsRegflor.Columns.Add(new DataColumn("codcolor3", System.Type.GetType("System.String")));
            dtSigsRegflor.Columns.Add(new DataColumn("comentario", System.Type.GetType("System.String")));
            dtSigsRegflor.Columns.Add(new DataColumn("varcolcon1", System.Type.GetType("System.String")));
            dtSigsRegflor.Columns.Add(new DataColumn("varcolnum1", System.Type.GetType("System.String")));
            dtSigsRegflor.Columns.Add(new DataColumn("varcolcon2", System.Type.GetType("System.String")));
            dtSigsRegflor.Columns.Add(new DataColumn("varcolnum2", System.Type.GetType("System.String")));
            dtSigsRegflor.Columns.Add(new DataColumn("varcolcon3", System.Type.GetType("System.String")));
            dtSigsRegflor.Columns.Add(new DataColumn("varcolnum3", System.Type.GetType("System.String")));
            dtSigsRegflor.Columns.Add(new DataColumn("blancos2", System.Type.GetType("System.String")));
            dtSigsRegflor.Columns.Add(new DataColumn("tipoarch", System.Type.GetType("System.String")));
            dtSigsRegflor.Columns.Add(new DataColumn("blancos3", System.Type.GetType("System.String")));
            
            dtSigsRegflor.Columns.Add(new DataColumn("Id_RegFlor", System.Type.GetType("System.Int32")));
            dtSigsRegflor.Columns.Add(new DataColumn("Id_RegReci", System.Type.GetType("System.Int32")));
            
            return dataSetSyncOrders.Tables[2];
        }

        /// <summary>
        /// Returns table 3 of the stored dataset by position, like the other accessors.
        /// </summary>
        protected DataTable sigsAsignacion()
        {
            DataTable dtSigsAsignacion = new DataTable("SI_GS_ASIGNACION");


            dtSigsAsignacion.Columns.Add(new DataColumn("Comercia",
                                                     Type.GetType("System.String")));
            dtSigsAsignacion.Columns.Add(new DataColumn("Sopo",
                                                     Type.GetType("System.String")));
            dtSigsAsignacion.Columns.Add(new DataColumn("Item",
                                                     Type.GetType("System.String")));
            dtSigsAsignacion.Columns.Add(new DataColumn("Dimemp",
                                                     Type.GetType("System.String")));
            dtSigsAsignacion.Columns.Add(new DataColumn("Ncajas",
                                                     Type.GetType("System.Int32")));
            dtSigsAsignacion.Columns.Add(new DataColumn("Boxasig",
                                                     Type.GetType("System.Int32")));
            dtSigsAsignacion.Columns.Add(new DataColumn("Boxship",
                                                     Type.GetType("System.Int32")));
            dtSigsAsignacion.Columns.Add(new DataColumn("Fecha",
                                                     Type.GetType("System.DateTime")));
            dtSigsAsignacion.Columns.Add(new DataColumn("HisffinPb",
                                                     Type.GetType("System.DateTime")));
            dtSigsAsignacion.Columns.Add(new DataColumn("FechafinPb",
                                                     Type.GetType("System.DateTime")));
            dtSigsAsignacion.Columns.Add(new DataColumn("Procesado",
                                                     Type.GetType("System.Boolean")));
            dtSigsAsignacion.Columns.Add(new DataColumn("Reprox",
                                                     Type.GetType("System.Boolean")));
            return dataSetSyncOrders.Tables[3];
        }

        protected DataTable ordersTransferredTable()
        {
            DataTable dtOrdersTransferred = new DataTable("OrdersTransferred");


            dtOrdersTransferred.Columns.Add(new DataColumn("Comercia",
                                                     Type.GetType("System.String")));
            dtOrdersTransferred.Columns.Add(new DataColumn("Sopo",
                                                     Type.GetType("System.String")));
            dtOrdersTransferred.Columns.Add(new DataColumn("OrderId",
                                                     Type.GetType("System.Int32")));

            return dtOrdersTransferred;
        }

        /// <summary>
        /// This is the entry point: it stores the inputs, announces the start, then runs the
        /// transfer chain. Exceptions that TransferProcess does not catch itself, such as a missing
        /// table, a short parameter array or an unparsable date, land in the catch below and become
        /// one Error event. Nothing is rethrown to the caller.
        /// </summary>
        public void SaveData(DataSet dataSetToInsert, string[] parameters)
        {
            //Assing the parameters used on the class.
            this.dataSetSyncOrders = dataSetToInsert;
            // Both fields must be stored before any helper runs, because the accessors and both
            // helper methods read these fields instead of taking arguments.
            this.arraySyncOrdersParams = parameters;

            DataSyncEventArgs dataSyncEventArgs = new DataSyncEventArgs();
            EventLogRecipient logRecipient = new EventLogRecipient();

            dataSyncEventArgs = new DataSyncEventArgs();
            logRecipient = new EventLogRecipient();
            logRecipient.Name = logRecipientName;
            dataSyncEventArgs.eventLog.Source = logRecipientName;
            dataSyncEventArgs.eventLog.User = currentUserProcess;
            dataSyncEventArgs.eventLog.EventLogRecipient = logRecipient;
            dataSyncEventArgs.eventLog.LogDateTime = DateTime.Now;
            dataSyncEventArgs.eventLog.EventType = EventLogType.Information;
            dataSyncEventArgs.eventLog.Message = "Process [putting SyncOrders] on destination system, has been started.";
            // The start event is raised before any database work, so listeners see it even when
            // the first step fails at once.
            ProcessStateChanged(dataSyncEventArgs);

            //Transfer data to destination system
            try
            {
                //Sync Orders
                bool processHasBeenExecuted = false;
                // Each step runs only if the previous one returned true. TransferProcess returns
                // false after logging a failed procedure call, so a failure on orders skips
                // bunches, flowers and the status update.
                processHasBeenExecuted = this.TransferProcess(processToExecute.SyncOrders);

                //Sync OrdersBunches
                if(processHasBeenExecuted)
                    processHasBeenExecuted = this.TransferProcess(processToExecute.SyncOrdersBunches);

                //Sync OrdersBunchesFlower
                if (processHasBeenExecuted)
                    processHasBeenExecuted = this.TransferProcess(processToExecute.SyncOrdersBunchesFlowers);

                // update OrdersTransfer as TransferedOk
                if (processHasBeenExecuted)
                    this.UpdateOrdersTransferred();

                // This runs whenever the chain ended without an uncaught exception, even when a
                // step returned false. So a "finalized" message can follow an error event raised
                // by TransferProcess.
                dataSyncEventArgs = new DataSyncEventArgs();
                logRecipient = new EventLogRecipient();
                logRecipient.Name = logRecipientName;
                dataSyncEventArgs.eventLog.Source = logRecipientName;
                dataSyncEventArgs.eventLog.User = currentUserProcess;
                dataSyncEventArgs.eventLog.EventLogRecipient = logRecipient;
                dataSyncEventArgs.eventLog.LogDateTime = DateTime.Now;
                dataSyncEventArgs.eventLog.EventType = EventLogType.Information;
                dataSyncEventArgs.eventLog.Message = "Process [putting SyncOrders] on destination system, has been finalized.";
                ProcessStateChanged(dataSyncEventArgs);

            }
            catch (Exception ex)
            {
                dataSyncEventArgs = new DataSyncEventArgs();
                logRecipient = new EventLogRecipient();
                logRecipient.Name = logRecipientName;

                // Single quotes are removed from the exception text before it is put into the
                // message; both helper catch blocks do the same.
                string sourceException = ex.Message.Replace("'", "");
                dataSyncEventArgs.eventLog.Source = logRecipientName;
                dataSyncEventArgs.eventLog.User = currentUserProcess;
                dataSyncEventArgs.eventLog.EventLogRecipient = logRecipient;
                dataSyncEventArgs.eventLog.LogDateTime = DateTime.Now;
                dataSyncEventArgs.eventLog.EventType = EventLogType.Error;
                dataSyncEventArgs.eventLog.Message = "There was an error on Process [putting SyncOrders] in destination system, the details are: " + sourceException;
                ProcessStateChanged(dataSyncEventArgs);
            }
        }

        /// <summary>
        /// Runs one of the three sync procedures on the destination database and relays its result
        /// rows as events. It returns true when the call completed, even with no rows or with rows
        /// reporting errors, and false only when the try block throws. Work done before the try,
        /// such as fetching the table and reading or parsing the date, is not caught here.
        /// </summary>
        protected bool TransferProcess(processToExecute processToEval)
        {
             bool transferProccessOk = false;

             DataSyncEventArgs dataSyncEventArgs = new DataSyncEventArgs();
             EventLogRecipient logRecipient = new EventLogRecipient();

             string exceptionMessage = "";
             // Receives the procedure's result sets; only the first one is read below.
             DataSet dataSetSyncOrdersBunches = new DataSet();
             // This connection is never opened explicitly: SqlDataAdapter.Fill opens a closed
             // connection itself and closes it again once filling ends.
             SqlConnection dbSyncOrdersConnection = new SqlConnection(dbSyncOrdersConnectionString);

             SqlCommand cmdSyncOrdersBunches = new SqlCommand();

             // Two switches run on the same value: this one picks the procedure name, and the one
             // below picks the parameter name and table. A value outside the three cases leaves
             // CommandText empty and adds no table.
             switch (processToEval)
             {
                 case processToExecute.SyncOrders:
                     cmdSyncOrdersBunches.CommandText = "SyncOrders";
                     break;
                 case processToExecute.SyncOrdersBunches:
                     cmdSyncOrdersBunches.CommandText = "SyncOrdersBunches";
                     break;
                 case processToExecute.SyncOrdersBunchesFlowers:
                     cmdSyncOrdersBunches.CommandText = "SyncOrdersBunchesFlowers";
                     break;
             }
             

             cmdSyncOrdersBunches.Connection = dbSyncOrdersConnection;
             // With CommandType.StoredProcedure, CommandText is read as a procedure name, and the
             // parameters added below bind to it by name.
             cmdSyncOrdersBunches.CommandType = CommandType.StoredProcedure;

             

             // AddWithValue with a DataTable makes SqlClient send it as a table-valued parameter.
             // The columns of the caller's table must therefore fit the table type the procedure
             // declares.
             switch (processToEval)
            {
                case processToExecute.SyncOrders:
                    DataTable dtSigsPedidos = this.sigsPedidosTable();
                    cmdSyncOrdersBunches.Parameters.AddWithValue("@Orders", dtSigsPedidos);
                    break;
                case processToExecute.SyncOrdersBunches:
                    DataTable dtSigsRegreci = this.sigsRegreciTable();
                    cmdSyncOrdersBunches.Parameters.AddWithValue("@Bunches", dtSigsRegreci);
                    break;
                case processToExecute.SyncOrdersBunchesFlowers:
                    DataTable dtSigsRegflor = this.sigsRegflorTable();
                    cmdSyncOrdersBunches.Parameters.AddWithValue("@BunchesFlowers", dtSigsRegflor);
                    break;
            }
            
            // Index 1 of the parameters holds the transfer date. Calling ToString on a null
            // element throws NullReferenceException before the try, so that error reaches
            // SaveData's catch.
            string strDateExecuted = arraySyncOrdersParams[1].ToString();
            DateTime dateExecuted;
            // Empty or whitespace-only text falls back to the current local time.
            if (String.IsNullOrEmpty(strDateExecuted) || String.IsNullOrWhiteSpace(strDateExecuted))
            {
                dateExecuted = DateTime.Now;
            }
            else
            {
                // The text is parsed with Spanish (Spain) culture, so numeric dates are read day
                // first, then month. Text that does not parse throws FormatException, which
                // SaveData catches.
                dateExecuted = DateTime.Parse(strDateExecuted.Trim(), new CultureInfo("es-ES"));
            }
            // When the text is blank, DateTime.Now is taken on each call, so the three procedures
            // get slightly different times. Otherwise they all receive the same parsed value.
            cmdSyncOrdersBunches.Parameters.AddWithValue("@DateTransfered", dateExecuted);
            SqlDataAdapter daSyncOrdersBunches = new SqlDataAdapter();
            daSyncOrdersBunches.SelectCommand = cmdSyncOrdersBunches;

            ////Do it
            try
            {
                // Fill runs the procedure and loads its result sets. Any exception from the server
                // or the connection goes to the catch and makes the method return false.
                daSyncOrdersBunches.Fill(dataSetSyncOrdersBunches);
                if (!dataSetSyncOrdersBunches.Equals(null) &&
                    dataSetSyncOrdersBunches.Tables.Count > 0 &&
                    dataSetSyncOrdersBunches.Tables[0].Rows.Count > 0)
                {

                    // Each row of the first result set becomes one event. The procedure must
                    // return EventLogMessage and EventLogType columns; a missing column throws
                    // inside the try, and that turns the call into a failure even though the
                    // procedure already ran.
                    foreach (System.Data.DataRow row in dataSetSyncOrdersBunches.Tables[0].Rows)
                    {
                        dataSyncEventArgs = new DataSyncEventArgs();
                        logRecipient = new EventLogRecipient();
                        logRecipient.Name = logRecipientName;
                        dataSyncEventArgs.eventLog.EventLogRecipient = logRecipient;
                        dataSyncEventArgs.eventLog.Source = logRecipientName;
                        dataSyncEventArgs.eventLog.User = currentUserProcess;
                        dataSyncEventArgs.eventLog.LogDateTime = DateTime.Now;
                        dataSyncEventArgs.eventLog.Message = row["EventLogMessage"].ToString();

                        // Matching is case-insensitive through ToLower, so for example "Warning"
                        // or "WARNING" both map to Warning. Any other text leaves EventType as the
                        // new DataSyncEventArgs set it.
                        switch (row["EventLogType"].ToString().ToLower())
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

                        ProcessStateChanged(dataSyncEventArgs);
                    }
                }
                // This is reached even when the procedure returned no rows, so an empty result
                // counts as success.
                transferProccessOk = true;
            }
            catch (Exception ex)
            {

                // On failure, one Error event with the exception text is raised, then the method
                // returns false so that SaveData skips the remaining steps.
                dataSyncEventArgs = new DataSyncEventArgs();
                logRecipient = new EventLogRecipient();
                logRecipient.Name = logRecipientName;
                dataSyncEventArgs.eventLog.EventLogRecipient = logRecipient;
                dataSyncEventArgs.eventLog.Source = logRecipientName;
                dataSyncEventArgs.eventLog.User = currentUserProcess;
                dataSyncEventArgs.eventLog.LogDateTime = DateTime.Now;
                exceptionMessage = ex.Message.Replace("'", "");
                dataSyncEventArgs.eventLog.Message =
                    "There was an error calling procedure on CylaFen, the details are: " +
                    exceptionMessage;
                dataSyncEventArgs.eventLog.EventType = EventLogType.Error;
                ProcessStateChanged(dataSyncEventArgs);
                transferProccessOk = false;
            }
            finally
            {
                // Fill normally leaves the connection closed, so this check only closes one that
                // is still open. Dispose then releases the connection, and the command is disposed
                // as well.
                if(dbSyncOrdersConnection.State != ConnectionState.Closed)
                    dbSyncOrdersConnection.Close();

                dbSyncOrdersConnection.Dispose();
                cmdSyncOrdersBunches.Dispose();
            }

            return transferProccessOk;
        }

        /// <summary>
        /// Passes the keys of the orders just sent to syncUpdateOrdersForTVIntegration, on the
        /// database named by parameter index 0. SaveData calls it only after all three transfers
        /// returned true. Errors are raised as an event and not returned, so SaveData still raises
        /// its completion message afterwards.
        /// </summary>
        protected void UpdateOrdersTransferred()
        {

            DataSyncEventArgs dataSyncEventArgs = new DataSyncEventArgs();
            EventLogRecipient logRecipient = new EventLogRecipient();

            string exceptionMessage = "";
 
            // This is a different connection string from the constructor's: it comes from index 0
            // of the caller's parameters. It is read before the try, so a null element throws to
            // SaveData's catch.
            string sigConnStr = arraySyncOrdersParams[0].ToString();

            // A new table is built on every call, so rows from an earlier run are never sent
            // again.
            DataTable dtOrdersTransferred = this.ordersTransferredTable();
            
            SqlConnection dbSyncOrdersConnection = new SqlConnection(sigConnStr);
            SqlCommand cmdSyncOrdersBunches = new SqlCommand("syncUpdateOrdersForTVIntegration", dbSyncOrdersConnection);
            cmdSyncOrdersBunches.CommandType = CommandType.StoredProcedure;

            try
            {
                // With no dataset, no tables or an empty first table, the procedure is not called
                // and no event is raised.
                if(
                    dataSetSyncOrders != null &&
                    dataSetSyncOrders.Tables.Count >= 1 &&
                    dataSetSyncOrders.Tables[0].Rows.Count >= 1)
                {

                    // Copies three keys from each input order row. The first input table must have
                    // COMERCIA, SOPO and OrderId columns; a missing one throws ArgumentException,
                    // which the catch below turns into an Error event.
                    foreach (DataRow dataRow in dataSetSyncOrders.Tables[0].Rows)
                    {
                        DataRow dtOrdersTransferredRow = dtOrdersTransferred.NewRow();
                        dtOrdersTransferredRow["Comercia"] = dataRow["COMERCIA"];
                        dtOrdersTransferredRow["Sopo"] = dataRow["SOPO"];
                        dtOrdersTransferredRow["OrderId"] = dataRow["OrderId"];
                        dtOrdersTransferred.Rows.Add(dtOrdersTransferredRow);
                    }

                    // All orders go in one table-valued parameter, so a single procedure call
                    // updates the whole batch.
                    cmdSyncOrdersBunches.Parameters.AddWithValue("@OrdersTransferred", dtOrdersTransferred);

                    // The connection is opened only here, after the table is filled, so empty
                    // input never opens a connection.
                    if (dbSyncOrdersConnection.State == ConnectionState.Closed ||
                        dbSyncOrdersConnection.State == ConnectionState.Broken)
                    {
                        dbSyncOrdersConnection.Open();
                    }

                    // The update runs in its own call with no shared transaction, so a failure
                    // here does not undo rows the three sync procedures already wrote.
                    cmdSyncOrdersBunches.ExecuteNonQuery();
                }
            }
            catch (Exception ex)
            {
                // A failure is reported as an Error event naming tblOrders on the source system.
                // The method then returns normally.
                dataSyncEventArgs = new DataSyncEventArgs();
                logRecipient = new EventLogRecipient();
                logRecipient.Name = logRecipientName;
                dataSyncEventArgs.eventLog.Source = logRecipientName;
                dataSyncEventArgs.eventLog.LogDateTime = DateTime.Now;
                dataSyncEventArgs.eventLog.EventLogRecipient = logRecipient;
                exceptionMessage = "";
                exceptionMessage = ex.Message.Replace("'", "");
                dataSyncEventArgs.eventLog.Message = 
                    "There was an error updating tblOrders on Source System, the details are: " + 
                    exceptionMessage;
                dataSyncEventArgs.eventLog.EventType = EventLogType.Error;
                dataSyncEventArgs.eventLog.User = currentUserProcess;
                ProcessStateChanged(dataSyncEventArgs);
            }
            finally
            {
                // Disposing the connection also closes it if it is open, so this path needs no
                // separate Close call.
                dbSyncOrdersConnection.Dispose();
                cmdSyncOrdersBunches.Dispose();
            }
        }

        /// <summary>
        /// Every event in this class is raised through this method. With no subscriber nothing
        /// happens, so the messages are lost but the run still completes.
        /// </summary>
        protected void ProcessStateChanged(DataSyncEventArgs dataSyncEventArgs)
        {
             if(OnProcessStateChanged != null)
                 OnProcessStateChanged(this, dataSyncEventArgs);
        }

        /// <summary>
        /// Selects which procedure name, parameter name and table TransferProcess uses. SaveData
        /// passes only the first three values, always in the order 1, 2, 3.
        /// </summary>
        protected enum processToExecute
        {
            SyncOrders = 1,
            SyncOrdersBunches = 2,
            SyncOrdersBunchesFlowers = 3,
            SyncOrdersAssignments = 4
        };
    }

        
}
