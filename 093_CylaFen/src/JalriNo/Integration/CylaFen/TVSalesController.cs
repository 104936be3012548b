using System;
using System.Collections.Generic;
using System.Linq;
using System.Data.SqlClient;

using System.Data;

using JalriNo.Common.BusinessEntities;
using JalriNo.Common.DataAccess;
using JalriNo.Hardgoods.BusinessEntities;
using JalriNo.BusinessEntities;
using JalriNo.DataAccess;
using JalriNo.Products.BusinessEntities;

using IxbeRa.JalreRia.Sales.DataAccess;
using IxbeRa.JalreRia.Sales.BusinessEntities;

using IxbeRa.JalreRia.Products.BusinessEntities;
using GalviNor.Core.Data;

using System.Threading;
using System.Globalization;
using GalviNor.Core.Services;

namespace JalriNo.Integration.CylaFen
{
    /// <summary>
    /// Imports pre-booked orders from the sales system into JalriNo: customers, orders, lines and
    /// standing orders. Progress and errors are logged and raised through ExecutionEvent.
    /// </summary>
    public class TVSalesController
    {
        /// <summary>
        /// The constructor reads the active product model from JalriNo settings, so the JalriNo
        /// database must be reachable when the object is built.
        /// </summary>
        public TVSalesController(string JalriNoConnectionString, string TVConnectionString, string UserFullName, string CompanyCode, int CompanyType)
        {
            // The two connection strings serve different databases. tvConnectionString feeds
            // SalesDataAccess, SalesFileDataAccess, the OrdersChanges writes and the
            // assignment-record read, while jalriNoConnectionString feeds every DBManager
            // instance, the event log and the customer transactions. companyType is kept as an int
            // that methods cast to CompanyType or compare against its values.
            this.jalriNoConnectionString = JalriNoConnectionString;
            this.tvConnectionString = TVConnectionString;
            this.userFullName = UserFullName;
            this.companyCode = CompanyCode;
            this.companyType = CompanyType;


            //Default settings
            FlowerSpecificationSource = FlowerSpecificationSourceEnum.Bridezo;
            // These defaults hold until the caller assigns the public settings; nothing in the
            // constructor reads them, so assigning any of them after construction but before an
            // import call is enough to change the run.
            JalriNoHardgoodsDefaultVendorId = 0;
            ReaderInAdvanceDays = 0;
            // Nothing in this class assigns this field again, so SaveSaleOrders passes 4 to
            // CreateOrActivateSaleStandingOrder.
            standingOrderReplicationWeeksInAdvance = 4;
            AllowSubRecipesOnDefaultRecipe = false;
            // Compared against OrdersObtainingSource.CSFIService. ImportSaleOrders(DateTime) uses
            // the service command when it matches and SalesDataAccess otherwise, and
            // ImportSaleOrdersDayByDay throws when it matches.
            OrdersObtainingSource = 0;
            // Stays null until ImportSaleOrders(DateTime) takes the service path, which replaces
            // it with a new client on every call.
            serviceClient = null;
            RegisterChangedItemsLocally = false;

            // Runs last because GetActiveProductModel builds its settings manager from
            // jalriNoConnectionString, which must already be assigned above. The result is cached
            // for the object's lifetime, so a change to the setting in the database only reaches
            // controllers built afterwards.
            activeProductModel = GetActiveProductModel();
        }


        protected string jalriNoConnectionString;
        protected string tvConnectionString;
        protected string userFullName;
        protected string companyCode;
        protected int companyType;
        /// <summary>
        /// Set true by the file-based ImportSaleOrders and false by the day-by-day and
        /// DateTime-based entry points.
        /// </summary>
        protected bool readingFromCSFIFile;
        protected int standingOrderReplicationWeeksInAdvance;
        protected ServiceClient serviceClient;

        /// <summary>
        /// Holds a ProductModelType value as an int. ImportSaleOrderLines checks it against
        /// CustomProducts to decide whether to reuse a previously saved custom product and whether
        /// to copy the product's category onto the line.
        /// </summary>
        protected int activeProductModel;

        /// <summary>
        /// Passed unchanged to every SalesDataAccess constructor and as the fourth argument of the
        /// service GetOrders call; no default is assigned, so it is 0 until the caller sets it.
        /// </summary>
        public int SalesProgram;

        public int OrdersObtainingSource;

        #region Types

        /// <summary>
        /// Signature shared by ExecutionEvent and its no-op default handler: one text message per
        /// call.
        /// </summary>
        public delegate void ExecutionEventDelegate(string message);

        /// <summary>
        /// Only copied onto TVProductsController.FlowerSpecificationSource in ImportSaleOrderLines;
        /// this class does not branch on it.
        /// </summary>
        public enum FlowerSpecificationSourceEnum : int
        {
            Bridezo = 0,
            StandardCodes = 1,
        }

        #endregion

        #region Properties
        public FlowerSpecificationSourceEnum FlowerSpecificationSource { get; set; }
        public int JalriNoHardgoodsDefaultVendorId { get; set; }
        /// <summary>
        /// Forwarded to SalesDataAccess.ReaderInAdvanceDays before GetDistinctOrdersDueDate and
        /// GetOrders, and sent as the last argument of the service GetOrders call.
        /// </summary>
        public int ReaderInAdvanceDays { get; set; }
        /// <summary>
        /// Applies to orders not yet stored in JalriNo: ImportSaleOrder marks an order that already
        /// exists as released and uses this value otherwise, and SaveSaleOrder uses it again when
        /// no stored order matches.
        /// </summary>
        public bool Released { get; set; }
        /// <summary>
        /// Looked up by name through GetEventLogRecipientByName on every SaveEventLogItem call, so
        /// each log entry repeats that lookup.
        /// </summary>
        public string EventLogRecipientName { get; set; }
        /// <summary>
        /// When true, ImportSaleOrder requires a final customer code on each order and rejects
        /// orders without one; the file reader also receives this value.
        /// </summary>
        public bool UseFinalCustomerInfo { get; set; }
        /// <summary>
        /// Enables the per-component specification branch in ImportSaleOrderLines for simple,
        /// non-combo lines whose product Id is 0.
        /// </summary>
        public bool AllowSubRecipesOnDefaultRecipe { get; set; }
        /// <summary>
        /// For companies other than BridezoCorporation, selects ShippingDate instead of
        /// CustomerDueDate as the order's due date; BridezoCorporation always uses ShippingDate.
        /// </summary>
        public bool UseFarmDateAsDueDate { get; set; }
        public bool RegisterChangedItemsLocally { get; set; }

        #endregion

        #region Events

        /// <summary>
        /// Starting with an empty anonymous delegate lets the class raise ExecutionEvent directly,
        /// without a null check, whether or not anyone has subscribed.
        /// </summary>
        public event ExecutionEventDelegate ExecutionEvent = delegate { };

        #endregion

        #region Methods

        /// <summary>
        /// Runs one order end to end against the connection strings named CylaFenTestSales and
        /// CylaFenTestOrders in the application configuration. A second controller does the work,
        /// and this instance only contributes its settings.
        /// </summary>
        public void ImportTestSaleOrders()
        {
            // The sales side is opened with company code RQ, the BridezoCorporation company type
            // and sales program 0, independent of this instance's own company settings.
            SalesDataAccess jalreria = new SalesDataAccess("dbo", System.Configuration.ConfigurationManager.ConnectionStrings["CylaFenTestSales"].ConnectionString, "RQ", IxbeRa.JalreRia.Sales.BusinessEntities.CompanyType.BridezoCorporation, 0);
            // Reads only the orders due on one fixed date.
            List<Order> ol = jalreria.GetOrdersByDueDate(DateTime.Parse("2012-11-01"));


            // The second controller gets an empty sales connection string and company type 0; its
            // constructor reads the product model from the CylaFenTestOrders database.
            TVSalesController tvsc = new TVSalesController(System.Configuration.ConfigurationManager.ConnectionStrings["CylaFenTestOrders"].ConnectionString, "", "System Admin", "RQ", 0);
            
            // Copies this instance's settings across, except RegisterChangedItemsLocally, which is
            // forced to false.
            tvsc.JalriNoHardgoodsDefaultVendorId = this.JalriNoHardgoodsDefaultVendorId;
            tvsc.FlowerSpecificationSource = this.FlowerSpecificationSource;
            tvsc.JalriNoHardgoodsDefaultVendorId = this.JalriNoHardgoodsDefaultVendorId;
            tvsc.ReaderInAdvanceDays = this.ReaderInAdvanceDays;
            tvsc.Released = this.Released;
            tvsc.EventLogRecipientName = this.EventLogRecipientName;
            tvsc.UseFinalCustomerInfo = this.UseFinalCustomerInfo;
            tvsc.AllowSubRecipesOnDefaultRecipe = this.AllowSubRecipesOnDefaultRecipe;
            tvsc.SalesProgram = this.SalesProgram;
            tvsc.OrdersObtainingSource = this.OrdersObtainingSource;
            tvsc.UseFarmDateAsDueDate = this.UseFarmDateAsDueDate;
            tvsc.RegisterChangedItemsLocally = false;

            // FirstOrDefault yields null when no order is due on that date, and ImportSaleOrder
            // then throws on its first read of the order. That exception leaves this method
            // uncaught.
            SaleOrder so= tvsc.ImportSaleOrder(ol.FirstOrDefault());
            // ImportSaleOrder has already saved the header and lines; SaveSaleOrder saves the
            // order again, merged with any stored order of the same key.
            so = tvsc.SaveSaleOrder(so);

        }

        /// <summary>
        /// Builds a fresh SalesDataAccess for each call with this instance's company settings and
        /// ReaderInAdvanceDays, and returns whatever date list it produces.
        /// </summary>
        public List<DateTime> GetDistinctOrdersDueDate(DateTime startDate)
        {
            List<DateTime> dtl = new List<DateTime>();

            // The stored int is cast straight to CompanyType, so the caller's integer must follow
            // that enum's numbering.
            CompanyType compType = (CompanyType)companyType;


            SalesDataAccess gca = new SalesDataAccess("dbo", tvConnectionString, companyCode, compType, this.SalesProgram);
            gca.ReaderInAdvanceDays = ReaderInAdvanceDays;
            dtl = gca.GetDistinctOrdersDueDate(startDate);


            return dtl;

        }

        /// <summary>
        /// Imports one due date at a time so progress can be reported per day. Each order is saved
        /// by ImportSaleOrder as it is read, and SaveSaleOrders, with its standing-order handling
        /// and merging, is never called on this path.
        /// </summary>
        public void ImportSaleOrdersDayByDay(DateTime startDate)
        {
            // This check sits outside the try, so the exception for the service source reaches the
            // caller, whereas every other failure below is logged and swallowed.
            if (OrdersObtainingSource == (int)JalriNo.Common.BusinessEntities.OrdersObtainingSource.CSFIService)
            {
                throw (new Exception("Metodo no implementado"));
            }

            try
            {
                readingFromCSFIFile = false;
                // Sets en-US on the calling thread and leaves it set after returning. Every later
                // date and number formatting on that thread follows it, including
                // ToShortDateString in the messages below.
                Thread.CurrentThread.CurrentCulture = new CultureInfo("en-US");

                CompanyType compType = (CompanyType)companyType;


                // A separate SalesDataAccess from the one inside GetDistinctOrdersDueDate; this
                // one carries the logging handlers and fetches the orders themselves.
                SalesDataAccess gca = new SalesDataAccess("dbo", tvConnectionString, companyCode, compType, this.SalesProgram);
                
                // Routes the data layer's error and information callbacks into SaveEventLogItem
                // and ExecutionEvent through the handler methods at the end of the class.
                gca.ExecutionError += new SalesDataAccess.ExecutionErrorDelegate(JalreRiaOrdersImporter_ExecutionError);
                gca.ExecutionInformation += new SalesDataAccess.ExecutionInformationDelegate(JalreRiaOrdersImporter_ExecutionInformation);


                List<Order> jalreRiaOrders;

                // Declared outside the day loop, so it accumulates across days. With 3 orders
                // saved on the first day and 2 on the second, the summary messages report 3 and
                // then 5.
                List<int> IdList = new List<int>();
                SaleOrder saleOrderE = null;



                //FILL ORDERS
                List<DateTime> orderDueDates = GetDistinctOrdersDueDate(startDate);



                // The day count is read before the null check below, so a null date list throws
                // here and is logged by the outer catch.
                SaveEventLogItem(JalriNo.Common.BusinessEntities.EventLogType.Information, "Prebooks Reader", "Main Process", "Proceso de Obtencion de Preventas Iniciado (" + orderDueDates.Count.ToString() + " Dias a futuro).");
                ExecutionEvent("Proceso de Obtencion de Preventas Iniciado (" + orderDueDates.Count.ToString() + " Dias a futuro).");


                if (orderDueDates != null && orderDueDates.Count > 0)
                {
                    foreach (DateTime dday in orderDueDates)
                    {
                        // IndexOf gives the zero-based position of the date, so the first day is
                        // reported as day 0; with a repeated date both passes report the first
                        // position.
                        SaveEventLogItem(JalriNo.Common.BusinessEntities.EventLogType.Information, "Prebooks Reader", "Main Process", "Obteniendo Ordenes desde TV Para dia " + orderDueDates.IndexOf(dday).ToString() + " (" + dday.ToShortDateString() + ")");
                        ExecutionEvent("Obteniendo Ordenes desde TV Para dia " + orderDueDates.IndexOf(dday).ToString() + " (" + dday.ToShortDateString() + ")");

                        // All orders for this due date are loaded in one call before any of them
                        // is imported.
                        jalreRiaOrders = gca.GetOrdersByDueDate(dday);

                        SaveEventLogItem(JalriNo.Common.BusinessEntities.EventLogType.Information, "Prebooks Reader", "Main Process", "Ordenes Satisfactoriamente Obtenidas desde TV.");
                        ExecutionEvent("Ordenes Satisfactoriamente Obtenidas desde TV.");

                        SaveEventLogItem(JalriNo.Common.BusinessEntities.EventLogType.Information, "Prebooks Reader", "Main Process", "Importando Ordenes a JalriNo Para dia " + orderDueDates.IndexOf(dday).ToString() + " (" + dday.ToShortDateString() + ")");
                        ExecutionEvent("Importando Ordenes a JalriNo Para dia " + orderDueDates.IndexOf(dday).ToString() + " (" + dday.ToShortDateString() + ")");


                        int totalOrders = jalreRiaOrders.Count;
                        // Splits the day's orders into quarters for progress messages. With 8
                        // orders the step is 2, and messages of 25, 50 and 75 percent are raised
                        // as counter reaches 2, 4 and 6. With fewer than 4 orders the step is 0
                        // and no progress message is raised.
                        int progressStep = totalOrders / 4;
                        int progress=0;


                        // Iterates by index so each entry can be replaced with null once it has
                        // been processed.
                        for (int counter = 0; counter < jalreRiaOrders.Count(); counter++)
                        {

                            Order order = jalreRiaOrders[counter];

                            // Orders that are null or have no lines are skipped silently: no log
                            // entry, no count and no progress check.
                            if (order != null && order.Lines != null && order.Lines.Count > 0)
                            {
                                try
                                {
                                    // ImportSaleOrder has already written the header and lines by
                                    // the time it returns, so the Id logged below is the saved
                                    // JalriNo order id.
                                    saleOrderE = ImportSaleOrder(order);
                                    if (saleOrderE != null)
                                    {
                                        IdList.Add(saleOrderE.Id);
                                        SaveEventLogItem(JalriNo.Common.BusinessEntities.EventLogType.Information, "Prebooks Reader", "Orden #: " + saleOrderE.Id.ToString("#000000"), "Orden #: " + saleOrderE.Id.ToString("#000000") + " Guardada exitosamente");
                                        ExecutionEvent("Orden #: " + saleOrderE.Id.ToString("#000000") + " Guardada exitosamente");

                                        saleOrderE = null;
                                    }
                                    else
                                    {
                                        // A null result means ImportSaleOrder rejected the order
                                        // for a missing customer or final customer, and it has
                                        // already written the reason to the event log; only
                                        // ExecutionEvent is raised here.
                                        ExecutionEvent("Error Obteniendo Orden " + order.CustomerCode + "-" + order.OrderNumber);
                                    }
                                }
                                catch (Exception ex)
                                {
                                    // A failure in one order is logged, and the loop moves on to
                                    // the next order of the same day.
                                    SaveEventLogItem(JalriNo.Common.BusinessEntities.EventLogType.Error, "Prebooks Reader", "-", ex.Message);
                                    ExecutionEvent(ex.Message);
                                }

                                //Events
                                if (progressStep > 0)
                                {
                                    // The counter > 0 test keeps the first order from raising a 25
                                    // percent message, since 0 divides evenly by any step.
                                    if (counter > 0 && counter % progressStep == 0)
                                    {
                                        progress += 25;
                                        SaveEventLogItem(JalriNo.Common.BusinessEntities.EventLogType.Information, "Prebooks Reader", "Main Process", progress.ToString() + "% Completado de proceso de Importacion de Ordenes a JalriNo");
                                        ExecutionEvent(progress.ToString() + "% Completado de proceso de Importacion de Ordenes a JalriNo");
                                    }
                                }

                                // Drops the list's reference to the finished order.
                                jalreRiaOrders[counter] = null;
                            }
                        }

                        SaveEventLogItem(JalriNo.Common.BusinessEntities.EventLogType.Information, "Prebooks Reader", "Main Process", IdList.Count().ToString() + " Ordenes Satisfactoriamente Importadas a JalriNo");
                        ExecutionEvent(IdList.Count().ToString() + " Ordenes Satisfactoriamente Importadas a JalriNo");


                    }//end of for each(orderDueDates)

                }//end of if


                SaveEventLogItem(JalriNo.Common.BusinessEntities.EventLogType.Information, "Prebooks Reader", "Main Process", "Proceso de Obtencion de Preventas Finalizado");
                ExecutionEvent("Proceso de Obtencion de Preventas Finalizado");

            }
            catch (Exception e)
            {
                // Any failure outside a single order, such as reading dates or orders from the
                // sales database, ends the whole run here. It is logged with the time of day and
                // not rethrown, so the caller sees a normal return.
                SaveEventLogItem(JalriNo.Common.BusinessEntities.EventLogType.Error, "Prebooks Reader", "Main Process", e.Message + "  " + DateTime.Now.ToShortTimeString());
                ExecutionEvent("Error: " + e.Message);
            }
        }


        /// <summary>
        /// Records in the sales database's OrdersChanges table the line, box count and due date
        /// that JalriNo now holds for one saved line. It builds a one-row table keyed like the
        /// sales line and passes it to SaveOrdersChangesRecords. SaveSaleOrderLine calls this after
        /// committing the line and catches anything it throws.
        /// </summary>
        protected void SaveOrderLineChangesRecord(SaleOrderLine savedSaleOrderLine, Order csfiOrder)
        {
            // Create a new DataTable.
            DataTable table = new DataTable("OrdersChanges");


            DataColumn column;
            DataRow row;

            // Column names match the fields that SaveOrdersChangesRecords reads by name and writes
            // into OrdersChanges; renaming one here requires the same change there.
            column = new DataColumn("CompanyCode", System.Type.GetType("System.String"));
            table.Columns.Add(column);
            column = new DataColumn("Comercia", System.Type.GetType("System.String"));
            table.Columns.Add(column);
            column = new DataColumn("Tipo", System.Type.GetType("System.String"));
            table.Columns.Add(column);
            column = new DataColumn("Sopo", System.Type.GetType("System.String"));
            table.Columns.Add(column);
            column = new DataColumn("Item", System.Type.GetType("System.String"));
            table.Columns.Add(column);
            column = new DataColumn("Boxes", System.Type.GetType("System.Int32"));
            table.Columns.Add(column);
            column = new DataColumn("LastModificationDateTime", System.Type.GetType("System.DateTime"));
            table.Columns.Add(column);
            column = new DataColumn("DueDate", System.Type.GetType("System.DateTime"));
            table.Columns.Add(column);




            //Set column mappings from XML element attributes
            foreach (DataColumn dc in table.Columns)
            {
                // Attribute mapping only affects how the table would be written as XML; the SQL
                // writes read rows by column name and are unaffected.
                dc.ColumnMapping = MappingType.Attribute;
            }



            // Finds the sales line by casting its LineNumber to int and comparing it with the
            // saved line's ExternalSequenceNumber, the same key ImportSaleOrderLines used to pair
            // them.
            OrderLine csfiOrderLine = csfiOrder.Lines.Where(item => (int)DBManagerCommon.Cast(item.LineNumber, TypeCode.Int32) == savedSaleOrderLine.ExternalSequenceNumber).FirstOrDefault();


            // When no sales line matches, the exception goes up to SaveSaleOrderLine, which logs
            // it and keeps the already committed line.
            if (csfiOrderLine == null || savedSaleOrderLine == null || table == null)
            {
                throw (new Exception("Invalid Arguments"));
            }


            // A row is added only for a line with a non-negative Id and a product Id above 0;
            // otherwise the table stays empty and the save below does nothing. For example, a line
            // saved with a product whose Id is 0 leaves no change record.
            if (savedSaleOrderLine != null && savedSaleOrderLine.Id >= 0 && savedSaleOrderLine.Product != null && savedSaleOrderLine.Product.Id > 0 && savedSaleOrderLine.ExternalSequenceNumber == (int)DBManagerCommon.Cast(csfiOrderLine.LineNumber, TypeCode.Int32))
            {
                row = table.NewRow();
                // The key fields come from the sales line rather than the JalriNo line, so the
                // record carries the sales system's own keys; Boxes and LastModificationDateTime
                // are the sales values that were just imported.
                row["CompanyCode"] = companyCode;
                row["Comercia"] = csfiOrderLine.CustomerCode;
                row["Tipo"] = csfiOrderLine.OrderTypeCode;
                row["Sopo"] = csfiOrderLine.OrderNumber;
                row["Item"] = csfiOrderLine.LineNumber;
                row["Boxes"] = csfiOrderLine.Boxes;
                row["LastModificationDateTime"] = csfiOrderLine.DateModified;

                // The due date rule here matches ImportSaleOrder. Bridezo always uses
                // ShippingDate. Other companies use ShippingDate when UseFarmDateAsDueDate is set,
                // and CustomerDueDate otherwise. The two places must stay in step, or the change
                // record's date will differ from the order's.
                if (companyType == (int)CompanyType.BridezoCorporation)
                {
                    row["DueDate"] = csfiOrder.ShippingDate;
                }
                else
                {
                    if (UseFarmDateAsDueDate)
                    {
                        row["DueDate"] = csfiOrder.ShippingDate;
                    }
                    else
                    {
                        row["DueDate"] = csfiOrder.CustomerDueDate;
                    }
                }


                table.Rows.Add(row);
            }

            // Called even when no row was added; SaveOrdersChangesRecords returns at once for an
            // empty table.
            SaveOrdersChangesRecords(table);
        }
        /// <summary>
        /// Upserts each row into OrdersChanges in the sales database: a SELECT looks for an
        /// existing record by key, then an UPDATE or an INSERT follows. All rows share one
        /// connection and one command, whose parameters are cleared before each statement. No
        /// transaction spans the rows, so rows written before a failure stay written.
        /// </summary>
        protected void SaveOrdersChangesRecords(DataTable ordersChanges)
        {

            if (ordersChanges.Rows.Count > 0)
            {

                // Uses the sales connection string, not the JalriNo one.
                SqlConnection contextConnection = new SqlConnection(tvConnectionString);
                SqlCommand command = new SqlCommand();

                contextConnection.Open();
                command.Connection = contextConnection;

                try
                {
                    int orderChangeId;
                    //OrderChangeId
                    //Comercia
                    //Tipo
                    //Sopo
                    //Item
                    //Boxes
                    //LastModificationDateTime
                    //DueDate

                    foreach (DataRow row in ordersChanges.Rows)
                    {
                        orderChangeId = -1;

                        command.Parameters.Clear();

                        // The key depends on the order type. For type P, in any case, the due date
                        // is not part of the key, so one record per line is kept and later imports
                        // overwrite its DueDate. For other types the due date is part of the key.
                        // For example, a line whose due date moves from the 5th to the 6th updates
                        // its single record when the type is P, and gains a second record
                        // otherwise.
                        if (row["Tipo"].ToString().ToUpper() == "P")
                        {
                            command.CommandText = "SELECT OrderChangeId FROM OrdersChanges WHERE CompanyCode = @CompanyCode AND Comercia = @Comercia AND Tipo = @Tipo AND Sopo = @Sopo AND Item = @Item ";

                            command.Parameters.Add(new SqlParameter("@CompanyCode", row["CompanyCode"].ToString()));
                            command.Parameters.Add(new SqlParameter("@Comercia", row["Comercia"].ToString()));
                            command.Parameters.Add(new SqlParameter("@Tipo", row["Tipo"].ToString()));
                            command.Parameters.Add(new SqlParameter("@Sopo", row["Sopo"].ToString()));
                            command.Parameters.Add(new SqlParameter("@Item", row["Item"].ToString()));

                        }
                        else
                        {
                            command.CommandText = "SELECT OrderChangeId FROM OrdersChanges WHERE CompanyCode = @CompanyCode AND Comercia = @Comercia AND Tipo = @Tipo AND Sopo = @Sopo AND Item = @Item AND DueDate = @DueDate ";

                            command.Parameters.Add(new SqlParameter("@CompanyCode", row["CompanyCode"].ToString()));
                            command.Parameters.Add(new SqlParameter("@Comercia", row["Comercia"].ToString()));
                            command.Parameters.Add(new SqlParameter("@Tipo", row["Tipo"].ToString()));
                            command.Parameters.Add(new SqlParameter("@Sopo", row["Sopo"].ToString()));
                            command.Parameters.Add(new SqlParameter("@Item", row["Item"].ToString()));
                            // Dates are sent as yyyy-MM-dd text, so the time of day is dropped and
                            // the match is by calendar date.
                            command.Parameters.Add(new SqlParameter("@DueDate", Convert.ToDateTime(row["DueDate"]).ToString("yyyy-MM-dd")));

                        }


                        // ExecuteScalar returns the first column of the first row, or null when no
                        // record matches; null selects the insert branch.
                        object result = command.ExecuteScalar();

                        if (result != null && result != DBNull.Value)
                        {
                            // Parameters are cleared again because the UPDATE uses a different set
                            // from the SELECT, and leftover ones would be sent with it.
                            command.Parameters.Clear();
                            orderChangeId = Convert.ToInt32(result);



                            command.CommandText = "UPDATE OrdersChanges SET LastModificationDateTime = @LastModificationDateTime, Boxes = @Boxes, DueDate = @DueDate WHERE OrderChangeId = @OrderChangeId";


                            // The timestamp is formatted to whole seconds, so fractional seconds
                            // from the sales line are not stored.
                            command.Parameters.Add(new SqlParameter("@LastModificationDateTime", Convert.ToDateTime(row["LastModificationDateTime"]).ToString("yyyy-MM-dd HH:mm:ss")));
                            command.Parameters.Add(new SqlParameter("@Boxes", Convert.ToInt32(row["Boxes"])));
                            command.Parameters.Add(new SqlParameter("@OrderChangeId", orderChangeId));

                            // A null due date is written as SQL NULL instead of going through the
                            // date conversion.
                            if (row["DueDate"] == null || row["DueDate"] == DBNull.Value)
                            {
                                command.Parameters.Add(new SqlParameter("@DueDate", DBNull.Value));
                            }
                            else
                            {
                                command.Parameters.Add(new SqlParameter("@DueDate", Convert.ToDateTime(row["DueDate"]).ToString("yyyy-MM-dd")));

                            }

                            command.ExecuteNonQuery();

                        }
                        else
                        {
                            command.Parameters.Clear();

                            // A new record carries the full key plus Boxes, the modification time
                            // and the due date, in the same formats as the update.
                            command.CommandText = "INSERT INTO OrdersChanges(CompanyCode, Comercia, Tipo, Sopo, Item, Boxes, LastModificationDateTime, DueDate) VALUES ( @CompanyCode, @Comercia, @Tipo, @Sopo, @Item, @Boxes, @LastModificationDateTime, @DueDate)";

                            command.Parameters.Add(new SqlParameter("@CompanyCode", row["CompanyCode"].ToString()));
                            command.Parameters.Add(new SqlParameter("@Comercia", row["Comercia"].ToString()));
                            command.Parameters.Add(new SqlParameter("@Tipo", row["Tipo"].ToString()));
                            command.Parameters.Add(new SqlParameter("@Sopo", row["Sopo"].ToString()));
                            command.Parameters.Add(new SqlParameter("@Item", row["Item"].ToString()));
                            command.Parameters.Add(new SqlParameter("@Boxes", Convert.ToInt32(row["Boxes"])));
                            command.Parameters.Add(new SqlParameter("@LastModificationDateTime", Convert.ToDateTime(row["LastModificationDateTime"]).ToString("yyyy-MM-dd HH:mm:ss")));

                            if (row["DueDate"] == null || row["DueDate"] == DBNull.Value)
                            {
                                command.Parameters.Add(new SqlParameter("@DueDate", DBNull.Value));
                            }
                            else
                            {
                                command.Parameters.Add(new SqlParameter("@DueDate", Convert.ToDateTime(row["DueDate"]).ToString("yyyy-MM-dd")));

                            }

                            command.ExecuteNonQuery();
                        }

                    }
                }
                catch (Exception e)
                {
                    // Rethrown for SaveOrderLineChangesRecord's caller to log; the finally block
                    // still closes the connection.
                    throw e;
                }
                finally
                {
                    // The command is disposed only inside this branch, together with closing the
                    // connection.
                    if (contextConnection.State != ConnectionState.Closed)
                    {
                        contextConnection.Close();
                        command.Dispose();
                    }
                }
            }

        }

        /// <summary>
        /// Sends the whole table in one call to the JalriNo stored procedure SaveOrdersImportedLog.
        /// AddWithValue with a DataTable makes it a table-valued parameter, so the table's column
        /// layout must match the procedure's table type. Failures are logged as Critical and not
        /// rethrown.
        /// </summary>
        protected void SaveOrdersChangesRecordsInJalriNo(DataTable ordersChanges)
        {
            if (ordersChanges.Rows.Count > 0)
            {
                SqlConnection contextConnection = new SqlConnection(jalriNoConnectionString);
                SqlCommand command = new SqlCommand();

                contextConnection.Open();
                command.Connection = contextConnection;

                try
                {
                    command.Parameters.Clear();
                    command.CommandType = CommandType.StoredProcedure;
                    command.CommandText = "SaveOrdersImportedLog";
                    command.Parameters.AddWithValue("@OrdersImportedLog", ordersChanges);
                    command.ExecuteNonQuery();
                }
                catch (Exception ex)
                {
                    SaveEventLogItem(JalriNo.Common.BusinessEntities.EventLogType.Critical, "Prebooks Reader", "Main Process", "Error guardando registro de cambio de ordenes (PPM) en instancia local de JalriNo: " + ex.Message);
                    ExecutionEvent("Error guardando registro de cambio de ordenes (PPM) en instancia local de JalriNo" + ex.Message);
                }
                finally
                {
                    if (contextConnection.State != ConnectionState.Closed)
                    {
                        contextConnection.Close();
                        command.Dispose();
                    }
                }
            }
        }




        /// <summary>
        /// Copies the assignment records for one due date from the sales database into JalriNo.
        /// Both steps use a single connection object, which is re-pointed from the sales connection
        /// string to the JalriNo one after it is closed.
        /// </summary>
        protected void ImportSOAssignmentRecordsOwnedByCSFI(DateTime dueUC)
        {
            SqlConnection sqlCon, sqlCon1;

            sqlCon = sqlCon1 = new SqlConnection();
            SqlCommand sqlCmd = new SqlCommand();
            SqlDataAdapter sda = new SqlDataAdapter();
            DataTable oa = new DataTable();

            try
            {
                sqlCon.ConnectionString = tvConnectionString;
                sqlCon.Open();
                sqlCmd.Connection = sqlCon;
                sqlCmd.Parameters.Clear();
                // Allows each stored procedure up to 330 seconds; the same timeout is set again
                // for the save.
                sqlCmd.CommandTimeout = 330;
                sqlCmd.CommandType = CommandType.StoredProcedure;
                sqlCmd.CommandText = "GetSOAssignmentRecordsOwnedByCSFI";
                // The due date goes to both procedures as yyyy-MM-dd text, so only the calendar
                // date matters.
                sqlCmd.Parameters.AddWithValue("@DueUC", dueUC.ToString("yyyy-MM-dd"));
                sda.SelectCommand = sqlCmd;
                // Fill reads on the already open connection; the adapter is disposed right after,
                // while sqlCmd is kept for the second call.
                sda.Fill(oa);
                sda.Dispose();


                // Closing here is required before the connection string is changed below, since
                // SqlConnection accepts a new ConnectionString only while closed.
                sqlCon.Close();

                // Nothing is sent to JalriNo when the sales side returns no rows for that date.
                if (oa != null && oa.Rows.Count > 0)
                {

                    sqlCon1.ConnectionString = jalriNoConnectionString;
                    sqlCon1.Open();
                    sqlCmd.CommandTimeout = 330;
                    sqlCmd.Parameters.Clear();
                    sqlCmd.CommandType = CommandType.StoredProcedure;
                    sqlCmd.CommandText = "SaveSOAssignmentRecordsOwnedByCSFI";
                    sqlCmd.Parameters.AddWithValue("@DueUC", dueUC.ToString("yyyy-MM-dd"));
                    // Passed as a table-valued parameter together with the date, so the JalriNo
                    // procedure receives every row in one call.
                    sqlCmd.Parameters.AddWithValue("@OrderAssignments", oa);
                    sqlCmd.ExecuteNonQuery();

                }
            }
            catch (Exception ex)
            {
                // Rethrown to the caller; the finally block closes whichever database the
                // connection currently points at.
                throw ex;
            }
            finally
            {
                if (sqlCon.State != ConnectionState.Closed)
                {
                    sqlCon.Close();
                    sqlCmd.Dispose();
                }
            }
        }


        /// <summary>
        /// Reads every pending order from the sales database or the service, converts and saves the
        /// orders through the list overload, and returns the saved orders. It returns null after
        /// logging when anything outside a single order fails, so callers must tell null (a
        /// failure) from an empty list (nothing imported).
        /// </summary>
        public List<SaleOrder> ImportSaleOrders(DateTime startDate)
        {
            try
            {
                readingFromCSFIFile = false;
                Thread.CurrentThread.CurrentCulture = new CultureInfo("en-US");

                CompanyType compType = (CompanyType)companyType;


                List<Order> jalreRiaOrders;

                //FILL ORDERS
                SaveEventLogItem(JalriNo.Common.BusinessEntities.EventLogType.Information, "Prebooks Reader", "Main Process", "Proceso de Obtencion de Preventas Iniciado." + DateTime.Now.ToShortTimeString());
                ExecutionEvent("Proceso de Obtencion de Preventas Iniciado." + DateTime.Now.ToShortTimeString());


                // Any value other than CSFIService falls through to direct database access.
                if(OrdersObtainingSource == (int)JalriNo.Common.BusinessEntities.OrdersObtainingSource.CSFIService)
                {
                    // Each call builds a new session with fresh random GUIDs for the session, user
                    // and client ids. The arguments are positional, so their order must match what
                    // GetOrders on GSBDUService expects.
                    ServiceRequest request = new ServiceRequest()
                    {
                        ServiceName = "GSBDUService",
                        Session = new ServiceSession()
                        {
                            SessionId = Guid.NewGuid().ToString(),
                            UserId = Guid.NewGuid().ToString(),
                            SystemClientId = Guid.NewGuid().ToString()
                        },
                        MethodName = "GetOrders",
                        Args = new List<object>() { startDate, companyCode, companyType, SalesProgram, ReaderInAdvanceDays }
                    };

                    // The client is built from the endpoint configuration named
                    // CustomBinding_IWebServiceCommand and kept in the serviceClient field.
                    serviceClient = new ServiceClient("CustomBinding_IWebServiceCommand");
                    ServiceResult result = serviceClient.ExecuteCommand(request);
                    // A result with a Value is cast directly to a list of sales Order objects,
                    // which throws InvalidCastException if the service returns another type.
                    // Without a Value, the service's exception message and any inner message are
                    // thrown as a new exception.
                    if ((result != null) && (result.Value != null))
                    {
                        jalreRiaOrders = (List<IxbeRa.JalreRia.Sales.BusinessEntities.Order>)result.Value;
                    }
                    else
                        throw (new Exception(result.Exception.Message + "\r\n" + (result.Exception.InnerException != null ? result.Exception.InnerException.Message : "")));
                }
                else
                {
                    // The database path gets ReaderInAdvanceDays and the error handler, but not
                    // the information handler that the day-by-day import attaches.
                    SalesDataAccess gca = new SalesDataAccess("dbo", tvConnectionString, companyCode, compType, this.SalesProgram);
                    gca.ReaderInAdvanceDays = ReaderInAdvanceDays;
                    gca.ExecutionError += new SalesDataAccess.ExecutionErrorDelegate(JalreRiaOrdersImporter_ExecutionError);
                    
                    jalreRiaOrders = gca.GetOrders(startDate);
                }



               


               SaveEventLogItem(JalriNo.Common.BusinessEntities.EventLogType.Information, "Prebooks Reader", "Main Process", "Proceso de Obtencion de Preventas Finalizado." + DateTime.Now.ToShortTimeString());
                ExecutionEvent("Proceso de Obtencion de Preventas Finalizado.");

                SaveEventLogItem(JalriNo.Common.BusinessEntities.EventLogType.Information, "Prebooks Reader", "Main Process", "Proceso de Conversion y Salvado de Preventas a JalriNo Iniciado." + DateTime.Now.ToShortTimeString());
                ExecutionEvent("Proceso de Conversion y Salvado de Preventas a JalriNo Iniciado." + DateTime.Now.ToShortTimeString());

                // Conversion and saving happen in the list overload; its exceptions end up in the
                // catch below.
                List<SaleOrder> saleOrders = ImportSaleOrders(jalreRiaOrders);


               SaveEventLogItem(JalriNo.Common.BusinessEntities.EventLogType.Information, "Prebooks Reader", "Main Process", "Proceso de Conversion y Salvado de Preventas a JalriNo Finalizado" + DateTime.Now.ToShortTimeString());
                ExecutionEvent("Proceso de Conversion y Salvado de Preventas a JalriNo Finalizado." + DateTime.Now.ToShortTimeString());

                return saleOrders;
            }
            catch (Exception e)
            {
                // Logged with the time of day and swallowed; the method then falls through to
                // return null.
                SaveEventLogItem(JalriNo.Common.BusinessEntities.EventLogType.Error, "Prebooks Reader", "Main Process", e.Message + "  " + DateTime.Now.ToShortTimeString());
                ExecutionEvent("Error: " + e.Message);
            }

            return null;
        }

        /// <summary>
        /// File-based variant: orders come from the sales files at salesFilesPath, read according
        /// to configurationFilePath, and then take the same list overload as the database import.
        /// Like the DateTime overload, it returns null after logging a failure.
        /// </summary>
        public List<SaleOrder> ImportSaleOrders(string salesFilesPath, string configurationFilePath)
        {
            try
            {
                Thread.CurrentThread.CurrentCulture = new CultureInfo("en-US");

                // Writes a fixed marker entry to the event log at the start of each file import.
                SaveEventLogItem(JalriNo.Common.BusinessEntities.EventLogType.Information, "Prebooks Reader", "Main Process", "Version Test");


                SaveEventLogItem(JalriNo.Common.BusinessEntities.EventLogType.Information, "Prebooks Reader", "Main Process", "Proceso de Obtencion de Preventas Iniciado." + DateTime.Now.ToShortTimeString());
                ExecutionEvent("Proceso de Obtencion de Preventas Iniciado." + DateTime.Now.ToShortTimeString());

                readingFromCSFIFile = true;

                
                // The file reader is also given the sales connection string and the company code.
                SalesFileDataAccess gcafd = new SalesFileDataAccess("dbo", tvConnectionString, companyCode);

                gcafd.ExecutionError += new SalesFileDataAccess.ExecutionErrorDelegate(JalreRiaOrdersImporter_ExecutionError);
                // The file reader's progress callback is logged at Information level through
                // JalreRiaOrdersImporter_ExecutionEvent.
                gcafd.ExecutionEvent += new SalesFileDataAccess.ExecutionEventDelegate(JalreRiaOrdersImporter_ExecutionEvent);
                gcafd.SalesFilesPath = salesFilesPath;
                gcafd.ConfigurationFilePath = configurationFilePath;
                gcafd.UseFinalCustomerInfo = UseFinalCustomerInfo;
              

                // GetOrders takes no arguments here; the files and configuration set above decide
                // which orders are read.
                List<Order> jalreRiaOrders = gcafd.GetOrders();


                SaveEventLogItem(JalriNo.Common.BusinessEntities.EventLogType.Information, "Prebooks Reader", "Main Process", "Proceso de Obtencion de Preventas Finalizado." + DateTime.Now.ToShortTimeString());
                ExecutionEvent("Proceso de Obtencion de Preventas Finalizado.");

                SaveEventLogItem(JalriNo.Common.BusinessEntities.EventLogType.Information, "Prebooks Reader", "Main Process", "Proceso de Conversion y Salvado de Preventas a JalriNo Iniciado." + DateTime.Now.ToShortTimeString());
                ExecutionEvent("Proceso de Conversion y Salvado de Preventas a JalriNo Iniciado." + DateTime.Now.ToShortTimeString());

                List<SaleOrder> saleOrders = ImportSaleOrders(jalreRiaOrders);


               SaveEventLogItem(JalriNo.Common.BusinessEntities.EventLogType.Information, "Prebooks Reader", "Main Process", "Proceso de Conversion y Salvado de Preventas a JalriNo Finalizado" + DateTime.Now.ToShortTimeString());
                ExecutionEvent("Proceso de Conversion y Salvado de Preventas a JalriNo Finalizado." + DateTime.Now.ToShortTimeString());

                return saleOrders;
            }
            catch (Exception e)
            {
                SaveEventLogItem(JalriNo.Common.BusinessEntities.EventLogType.Error, "Prebooks Reader", "Main Process", e.Message + "  " + DateTime.Now.ToShortTimeString());
                ExecutionEvent("Error: " + e.Message);
            }

            return null;
        }
        /// <summary>
        /// Converts each order with ImportSaleOrder, which already writes its header and lines,
        /// then passes the collected orders to SaveSaleOrders for standing-order handling and a
        /// merged re-save. Orders without lines are skipped, and orders whose conversion throws are
        /// logged and left out, so the result can be shorter than the input.
        /// </summary>
        protected List<SaleOrder> ImportSaleOrders(List<IxbeRa.JalreRia.Sales.BusinessEntities.Order> jalreRiaOrders)
        {
            try
            {
                List<SaleOrder> saleOrders = new List<SaleOrder>();
                SaleOrder saleOrderE = null;

                foreach (Order order in jalreRiaOrders)
                {
                    if (order != null && order.Lines != null && order.Lines.Count > 0)
                    {                            
                        try
                        {
                            saleOrderE = ImportSaleOrder(order);
                            if (saleOrderE != null)
                            {
                                saleOrders.Add(saleOrderE);
                            }
                        }
                        catch (Exception ex)
                        {
                            SaveEventLogItem(JalriNo.Common.BusinessEntities.EventLogType.Error, "Prebooks Reader", "-", ex.Message);
                            ExecutionEvent(ex.Message);
                        }
                              
                    }
                   
                }

                // SaveSaleOrders is skipped for an empty list, which is returned as is.
                if(saleOrders.Count>0)
                {
                    saleOrders = SaveSaleOrders(saleOrders);
                }

                return saleOrders;
            }
            catch (Exception e)
            {
                // Exceptions from SaveSaleOrders, or from a null input list, go to the public
                // overload, which logs them and returns null.
                throw e;
            }
        }
        /// <summary>
        /// Converts one sales Order into a JalriNo SaleOrder and saves it. It resolves the
        /// customer, finds any stored order with the same PO number, sales program, due date and
        /// customer, fills and saves the header, then imports the lines. It returns null after
        /// logging when the customer or a required final customer cannot be resolved, and rethrows
        /// other failures. It also rewrites CustomerCode and FinalCustomerCode on the passed Order
        /// in some cases.
        /// </summary>
        public SaleOrder ImportSaleOrder(Order jalreRiaOrder)
        {
            try
            {
                DBManagerCustomers DBM = new DBManagerCustomers(jalriNoConnectionString);
                DBManagerSettings dbmSettings = new DBManagerSettings(jalriNoConnectionString);
                DBManagerSales salesDBManager = new DBManagerSales(jalriNoConnectionString);


                ThinSaleOrder tinySaleOrder = new ThinSaleOrder();
                SaleOrder saleOrderE;

                // The order starts with Id, InvoiceId and Invoice at -1 and is filled from a
                // stored order below when one exists.
                saleOrderE = new SaleOrder();
                saleOrderE.Id = -1;
                saleOrderE.InvoiceId = -1;
                saleOrderE.Invoice = -1;
                saleOrderE.CreatedBy = userFullName;

                // Read from the production settings for every order; the header's fulfillment date
                // is the due date minus this many days. For example, a due date of the 10th with a
                // setting of 2 gives a fulfillment date of the 8th.
                int daysBeforeFulfillmentDate = (int)DBManagerCommon.TryParse(DBManagerSettings.GetProductionSettings()["DaysBeforeFulfillmentDate"], TypeCode.Int32);

                // For Trader companies with a company code, the customer code becomes the trimmed
                // customer code followed by the trimmed final customer code; for example, AB and
                // 77 give AB77. This changes the input Order, and the line import reads the same
                // modified code.
                if (companyType == (int)CompanyType.Trader && !string.IsNullOrWhiteSpace(companyCode))
                {
                    jalreRiaOrder.CustomerCode = jalreRiaOrder.CustomerCode.Trim() + jalreRiaOrder.FinalCustomerCode.Trim();
                }

                // A customer code of exactly FO is renamed FN, and every FO inside the final
                // customer code is replaced with FN; for example, FO12 becomes FN12. For Trader
                // companies this runs after the concatenation above, so it matches only when the
                // final code was empty.
                if (jalreRiaOrder.CustomerCode == "FO")
                {
                    jalreRiaOrder.CustomerCode = "FN";
                    jalreRiaOrder.FinalCustomerCode = jalreRiaOrder.FinalCustomerCode.Replace("FO", "FN");
                }




                // The customer must already exist in JalriNo under this code; an unknown code
                // rejects the whole order with a log entry and nothing saved.
                ThinCustomer thinCustomer = DBM.GetThinCustomer(jalreRiaOrder.CustomerCode);

                if (thinCustomer == null)
                {
                    SaveEventLogItem(JalriNo.Common.BusinessEntities.EventLogType.Error, "Sale Order", jalreRiaOrder.CustomerCode + "-" + jalreRiaOrder.OrderNumber, "No existe un cliente asociado en JalriNo [comercia: '" + jalreRiaOrder.CustomerCode + "']");
                    ExecutionEvent("No existe un Cliente asociado en JalriNo [comercia: '" + jalreRiaOrder.CustomerCode + "']");

                    return null;
                }


                // The due date chosen here is the lookup key for the stored order, and the header
                // dates below repeat the same branches, so both must change together.
                DateTime chosenDueDate;

                if (companyType == (int)CompanyType.BridezoCorporation)
                {
                    chosenDueDate = jalreRiaOrder.ShippingDate;
                }
                else
                {
                    if(UseFarmDateAsDueDate)
                    {
                        chosenDueDate=jalreRiaOrder.ShippingDate;
                    }
                    else
                    {
                        chosenDueDate=jalreRiaOrder.CustomerDueDate;
                    }
                }

                // The sales OrderType integer is cast straight to JalriNo's SalesProgram, so the
                // two numberings must agree.
                ThinSaleOrder savedOrder = salesDBManager.GetThinSaleOrder(jalreRiaOrder.OrderNumber, (JalriNo.Enums.SalesProgram)jalreRiaOrder.OrderType, chosenDueDate,thinCustomer);

                if (savedOrder != null)
                {
                    // FillFromThinObject takes its target as a ref object, so the order is placed
                    // in an object variable and cast back afterwards; the cast replaces saleOrderE
                    // with whatever the call left in that variable.
                    object tso = saleOrderE;
                    DBManagerCommon.FillFromThinObject(savedOrder, ref tso);
                    saleOrderE = (SaleOrder)tso;
                }

                // Set after the fill so the header always carries the customer just looked up.
                saleOrderE.Customer = thinCustomer;

                if (UseFinalCustomerInfo)
                {
                    if (!string.IsNullOrWhiteSpace(jalreRiaOrder.FinalCustomerCode))
                    {

                        ThinCustomer fthinCustomer;

                        // A final code that already starts with the two-character customer code is
                        // looked up as is; otherwise the customer code is put in front of it. For
                        // customer AB, both 77 and AB77 look up AB77. A final code of one
                        // character makes Substring throw, which rejects the order through the
                        // caller's catch.
                        if (jalreRiaOrder.FinalCustomerCode.Substring(0, 2) == jalreRiaOrder.CustomerCode)
                        {

                            fthinCustomer = DBM.GetThinCustomer(jalreRiaOrder.FinalCustomerCode);
                        }
                        else
                        {
                            fthinCustomer = DBM.GetThinCustomer(jalreRiaOrder.CustomerCode + jalreRiaOrder.FinalCustomerCode);
                        }

                        if (fthinCustomer != null)
                        {
                            // An existing final customer is refreshed from the central service,
                            // and the return value is ignored. A -1 from a failed or empty service
                            // lookup leaves the customer as it was, while an exception from the
                            // database work aborts this order.
                            this.UpdateCustomer(fthinCustomer, jalreRiaOrder.FinalCustomerCode.Trim(), jalreRiaOrder.CustomerCode.Trim(), "");//Get directamente del servicio
                            saleOrderE.FinalCustomerId = fthinCustomer.Id;
                        }
                        else
                        {
                            // InsertCustomer puts the customer code in front of the account
                            // itself, so a code that already starts with it has that prefix
                            // removed first: AB77 with customer AB is passed as 77 and stored as
                            // AB77. Replace removes every occurrence, not only the leading one.
                            if (jalreRiaOrder.FinalCustomerCode.Substring(0, 2) == jalreRiaOrder.CustomerCode)
                            {

                                saleOrderE.FinalCustomerId = this.InsertCustomer(jalreRiaOrder.FinalCustomerCode.Trim().Replace(jalreRiaOrder.CustomerCode.Trim(), ""), jalreRiaOrder.CustomerCode.Trim());
                            }
                            else
                            {
                                saleOrderE.FinalCustomerId = this.InsertCustomer(jalreRiaOrder.FinalCustomerCode.Trim(), jalreRiaOrder.CustomerCode.Trim());
                            }


                            // A result of -1 is treated as a failed insert and rejects the order.
                            if (saleOrderE.FinalCustomerId == -1)
                            {
                                SaveEventLogItem(JalriNo.Common.BusinessEntities.EventLogType.Error, "Sale Order", jalreRiaOrder.CustomerCode + "-" + jalreRiaOrder.OrderNumber, "No existe un cliente asociado en JalriNo [cliente: '" + jalreRiaOrder.FinalCustomerCode + "']");
                                ExecutionEvent("No existe un cliente asociado en JalriNo [cliente: '" + jalreRiaOrder.FinalCustomerCode + "']");
                                return null;
                            }
                        }

                    }
                    else
                    {
                        // With UseFinalCustomerInfo on, an order without a final customer code is
                        // rejected.
                        SaveEventLogItem(JalriNo.Common.BusinessEntities.EventLogType.Error, "Sale Order", jalreRiaOrder.CustomerCode + "-" + jalreRiaOrder.OrderNumber, "No se ha definido un Cliente final");
                        ExecutionEvent("No se ha definido un Cliente final");
                        return null;
                    }
                }

                // An order already stored in JalriNo is always marked released, and a new one
                // takes the Released setting. With Released false, a reimported order is released
                // and a first-time order is not.
                saleOrderE.Released = savedOrder != null || this.Released;
                saleOrderE.PONumber = jalreRiaOrder.OrderNumber;
                saleOrderE.SalesProgram = (JalriNo.Enums.SalesProgram)jalreRiaOrder.OrderType;
                saleOrderE.CutoffTime = "00:00";
                saleOrderE.FinalCustomerPONumber = DBManagerCommon.Cast("", TypeCode.String).ToString();
                // A new, empty ThinCarrier replaces any carrier filled from the stored order.
                saleOrderE.Carrier = new ThinCarrier();

                // All three branches set the same fields and differ only in the source of DueDate;
                // DeliveryDate is always CustomerDueDate and the fulfillment date is derived from
                // DueDate. Take a non-Bridezo company, ShippingDate the 3rd, CustomerDueDate the
                // 5th and a setting of 1. With UseFarmDateAsDueDate, the due date is the 3rd and
                // fulfillment the 2nd; without it, they are the 5th and the 4th.
                if (companyType == (int)CompanyType.BridezoCorporation)
                {
                    saleOrderE.DueDate = jalreRiaOrder.ShippingDate;
                    saleOrderE.FulFillmentDate = saleOrderE.DueDate.AddDays(daysBeforeFulfillmentDate * -1);
                    saleOrderE.DeliveryDate = jalreRiaOrder.CustomerDueDate;
                    saleOrderE.StandingOrderDayOfWeek = -1;
                }
                else
                {
                    if (UseFarmDateAsDueDate)
                    {
                        saleOrderE.DueDate = jalreRiaOrder.ShippingDate;
                        saleOrderE.FulFillmentDate = saleOrderE.DueDate.AddDays(daysBeforeFulfillmentDate * -1);
                        saleOrderE.DeliveryDate = jalreRiaOrder.CustomerDueDate;
                        saleOrderE.StandingOrderDayOfWeek = -1;
                    }
                    else
                    {
                        saleOrderE.DueDate = jalreRiaOrder.CustomerDueDate;
                        saleOrderE.FulFillmentDate = saleOrderE.DueDate.AddDays(daysBeforeFulfillmentDate * -1);
                        saleOrderE.DeliveryDate = jalreRiaOrder.CustomerDueDate;
                        saleOrderE.StandingOrderDayOfWeek = -1;
                    }

                    
                }

                // Standing orders replace the -1 set above with the sales day of week. Reading
                // Value throws InvalidOperationException when the sales order leaves that day
                // empty, which rejects the order.
                if (saleOrderE.SalesProgram == JalriNo.Enums.SalesProgram.StandingOrder)
                {
                    saleOrderE.StandingOrderDayOfWeek = jalreRiaOrder.StandingOrderCustomerDayOfWeek.Value;
                }

                // The header is saved before the lines because ImportSaleOrderLines needs the
                // saved order's Id to load its stored lines and to set OrderId on new ones.
                saleOrderE = salesDBManager.SaveSaleOrderFixed(saleOrderE);
                // Lines holds only the lines that were saved successfully; failed lines are logged
                // and left out.
                saleOrderE.Lines = this.ImportSaleOrderLines(jalreRiaOrder, saleOrderE);


                return saleOrderE;
            }
            catch (Exception e)
            {
                throw e;
            }
        }
        /// <summary>
        /// Converts and saves each sales line of one order and returns the lines that were saved.
        /// For each line it resolves the JalriNo product through TVProductsController and pairs the
        /// line with any stored line of the same ExternalSequenceNumber. It then sets pack, labels,
        /// comments and price, and saves the line through SaveSaleOrderLine in its own transaction.
        /// Product failures fall back to the product from GetThinProduct(0); a timeout aborts the
        /// whole order.
        /// </summary>
        protected List<SaleOrderLine> ImportSaleOrderLines(Order jalreRiaOrder, SaleOrder jalriNoSaleOrder)
        {
            try
            {
              
                // The product controller receives the same flower specification source and
                // hardgoods vendor as this controller.
                TVProductsController productsController = new TVProductsController(jalriNoConnectionString,userFullName);
                DBManagerCustomers DBM = new DBManagerCustomers(jalriNoConnectionString);
                DBManagerSales sDBM = new DBManagerSales(jalriNoConnectionString);
                JalriNo.Products.DataAccess.DBManagerProducts pDBM = new JalriNo.Products.DataAccess.DBManagerProducts(jalriNoConnectionString);


                productsController.FlowerSpecificationSource = this.FlowerSpecificationSource;
                productsController.JalriNoHardgoodsDefaultVendorId = this.JalriNoHardgoodsDefaultVendorId;

                // Stored lines are loaded once and matched to sales lines by
                // ExternalSequenceNumber below.
                List<SaleOrderLine> savedOrderLines = sDBM.GetSaleOrderLines(jalriNoSaleOrder.Id);





                List<SaleOrderLine> result = new List<SaleOrderLine>();
                SaleOrderLine soli = null;//original savedSaleOrderLine
                // Holds a DeepClone copy of the stored line taken before any change, so
                // SaveSaleOrderLine can compare old and new values; it stays null for a line that
                // is not stored yet.
                SaleOrderLine savedSaleOrderLine = null;
                ThinProduct thinProduct = null;
                JalriNo.Products.BusinessEntities.Product product = null;

                string ProductName;
                bool productCheckOut = false;
                // Looked up by the possibly rewritten customer code; ImportSaleOrder has already
                // confirmed that this customer exists.
                ThinCustomer thinCustomer = DBM.GetThinCustomer(jalreRiaOrder.CustomerCode);
                bool valid = false;

                int? Pack = null;


                //Processing
                foreach (OrderLine jalreRiaOrderLine in jalreRiaOrder.Lines)
                {
                    // Per-line values are reset so that a missing product starts from null and the
                    // zero-box flag is recomputed for each line.
                    Pack = null;
                    thinProduct = null;
                    ProductName = jalreRiaOrderLine.ProductCode;
                    valid = false;

                    // A product code ending in a dash is completed with the trimmed ComCcod; for
                    // example, AB- with ComCcod 12 gives AB-12.
                    if (!string.IsNullOrEmpty(ProductName) && ProductName.Trim().EndsWith("-"))
                    {
                        ProductName = ProductName + ((string)DBManagerCommon.TryParse(jalreRiaOrderLine.ComCcod, TypeCode.String)).Trim();
                    }

                    // A line with zero boxes is marked valid, which suppresses its error logging
                    // and the exception for a missing product; valid does not mean that the
                    // product was resolved.
                    if (jalreRiaOrderLine.Boxes == 0)
                    {
                        valid = true;
                    }

                    try
                    {
                        if (jalreRiaOrderLine.Product != null)
                        {

                            JalriNo.Products.BusinessEntities.Product savedCustomProduct = null;

                            // Under the custom-products model, the code looks for a stored line
                            // with the same due date, customer, program, PO number and line
                            // number. If that line holds a custom product with a non-zero Id, the
                            // product is loaded and passed to GetProduct.
                            if (activeProductModel == (int)JalriNo.Common.BusinessEntities.ProductModelType.CustomProducts)
                            {
                                ThinSaleOrderLine savedLine = sDBM.GetSaleOrderLine(jalriNoSaleOrder.DueDate, jalriNoSaleOrder.Customer, jalriNoSaleOrder.SalesProgram, jalriNoSaleOrder.PONumber, (int)DBManagerCommon.Cast(jalreRiaOrderLine.LineNumber, TypeCode.Int32));
                                if (savedLine != null && savedLine.Product != null && savedLine.Product.Id != 0 && savedLine.Product.LifeCycle == JalriNo.Common.BusinessEntities.ProductLifeCycle.CustomProduct)
                                {
                                    savedCustomProduct = pDBM.GetProduct(savedLine.Product.Id);
                                }

                            }

                            // Product is assignable to ThinProduct, so thinProduct and product
                            // refer to the same converted object.
                            product = productsController.GetProduct(jalreRiaOrderLine.Product, savedCustomProduct);
                            thinProduct = product;
                        }
                        else
                        {
                            // A missing product on a line with boxes throws into the catch below,
                            // which logs it and falls back to the default product. A zero-box line
                            // without a product leaves thinProduct null and is skipped.
                            if (!valid)
                            {
                                throw (new Exception("El producto '" + jalreRiaOrderLine.ProductCode + "' no se pudo obtener. (Ver errores previos)"));
                            }
                        }


                    }
                    catch (Exception ex)
                    {
                        string msg = "";
                        // Errors are classified by message text. A primary-key violation is
                        // reported as repeated sub-recipes. A timeout is rethrown as a new
                        // exception naming the line, which ends the import of this order's
                        // remaining lines and reaches ImportSaleOrder's caller, although the
                        // header is already saved. Any other error is reported according to
                        // whether the sales product has components and a ComCcod.
                        if (ex.Message.Contains("Violation of PRIMARY KEY constraint"))
                        {
                            msg = "El Producto '" + jalreRiaOrderLine.ProductCode + "' contiene Sub-Recetas Repetidas.";
                        }
                        else if (ex.Message.Contains("Timeout expired"))
                        {
                            msg = jalreRiaOrder.CustomerCode + "-" + jalreRiaOrder.OrderNumber + "-" + jalreRiaOrderLine.LineNumber + " - Producto: " + jalreRiaOrderLine.ProductCode;
                            msg += " Time Out transformando el producto a estructura JalriNo, Guardado de Orden abortado.";
                            throw new Exception(msg);
                        }
                        else
                        {
                            if (jalreRiaOrderLine.Product == null)
                            {
                                msg = ex.Message;
                            }
                            else
                            {
                                if (jalreRiaOrderLine.Product.Products == null || jalreRiaOrderLine.Product.Products.Count == 0)
                                {

                                    if (!string.IsNullOrWhiteSpace(jalreRiaOrderLine.Product.ComCcod))
                                    {
                                        msg = "El Producto '" + jalreRiaOrderLine.ProductCode + "' tiene CCOD de comercializadora pero falta informacion de receta o flor.";
                                    }
                                    else
                                    {
                                        msg = "El Producto '" + jalreRiaOrderLine.ProductCode + "' tiene CCOD bridezo.";
                                    }

                                    // An empty component list is put in place so the comment and
                                    // label code further down can iterate Products without a null
                                    // check.
                                    jalreRiaOrderLine.Product.Products = new List<IxbeRa.JalreRia.Products.BusinessEntities.Product>();
                                }
                                else
                                {
                                    msg = ex.Message;
                                }
                            }


                        }

                        if (!valid)
                        {
                            string source = jalreRiaOrder.CustomerCode + "-" + jalreRiaOrder.OrderNumber + "-" + jalreRiaOrderLine.LineNumber + " - Producto: " + jalreRiaOrderLine.ProductCode;

                            SaveEventLogItem(JalriNo.Common.BusinessEntities.EventLogType.Error, "Sale Order Line", source, msg);
                            ExecutionEvent(msg + " " + source);
                        }
                        // Every failure other than a timeout still produces a line, which is saved
                        // with the product from GetThinProduct(0).
                        thinProduct = productsController.GetThinProduct(0);
                    }

                    if (thinProduct != null)
                    {
                        // Pairs the sales line with the first stored line that has the same
                        // ExternalSequenceNumber.
                        soli = savedOrderLines.Where(item => item.ExternalSequenceNumber == (int)DBManagerCommon.Cast(jalreRiaOrderLine.LineNumber, TypeCode.Int32)).FirstOrDefault();
                        savedSaleOrderLine = null;

                        if (soli == null)
                        {
                            // A new line starts with Id -1 and OriginalRecipeId -1, which makes
                            // the pack-and-product step below always assign both.
                            soli = new SaleOrderLine();
                            soli.Id = -1;
                            soli.OrderId = jalriNoSaleOrder.Id;
                            soli.ExternalSequenceNumber = (int)DBManagerCommon.Cast(jalreRiaOrderLine.LineNumber, TypeCode.Int32);
                            soli.CreatedBy = userFullName;

                            soli.OriginalRecipeId = -1;

                        }
                        else
                        {

                            // The copy is taken before any change because soli refers to the
                            // object in the loaded list and is modified in place from here on.
                            savedSaleOrderLine = (SaleOrderLine)soli.DeepClone();
                        }


                        // Set true for each line that reaches this point and cleared only when
                        // saving fails; it decides whether the line goes into the result.
                        productCheckOut = true;

                        // Every line gets a fresh label here; lines with a sales product get
                        // another fresh label further down, filled from the product.
                        soli.UPCBox = new UPCLabel();

                        if (activeProductModel == (int)JalriNo.Common.BusinessEntities.ProductModelType.CustomProducts)
                        {
                            soli.ProductCategory = thinProduct.ProductCategory;
                        }


                        // Pack-unit rules: a non-combo line with AsStems Y (trimmed, any case) is
                        // counted in stems. A combo with AsStems Y is counted in boxes, with a
                        // pack computed from its components. Everything else is counted in boxes.
                        if (!thinProduct.IsCombo && jalreRiaOrderLine.Product != null && jalreRiaOrderLine.Product.AsStems != null && jalreRiaOrderLine.Product.AsStems.ToUpper().Trim() == "Y")
                        {
                            soli.PackUnit = JalriNo.Common.BusinessEntities.EnumPackUnits.StemUnit;
                        }
                        else if (thinProduct.IsCombo && jalreRiaOrderLine.Product != null && jalreRiaOrderLine.Product.AsStems != null && jalreRiaOrderLine.Product.AsStems.ToUpper().Trim() == "Y")
                        {
                            soli.PackUnit = JalriNo.Common.BusinessEntities.EnumPackUnits.BoxUnit;

                            if (jalreRiaOrderLine.Product.Products != null)
                            {


                                // A combo component without a stems-per-unit value, or with 0,
                                // cannot take part in the pack division, so the line falls back to
                                // the default product in stems and the problem is logged unless
                                // the line has zero boxes.
                                var prodWOUPB = jalreRiaOrderLine.Product.Products.Where(item => !item.StemsPerUnit.HasValue || item.StemsPerUnit == 0).ToList();

                                if (prodWOUPB.Count > 0)
                                {
                                    thinProduct = productsController.GetThinProduct(0);
                                    soli.PackUnit = JalriNo.Common.BusinessEntities.EnumPackUnits.StemUnit;

                                    if (!valid)
                                    {
                                        string msg = jalreRiaOrder.CustomerCode + "-" + jalreRiaOrder.OrderNumber + "-" + jalreRiaOrderLine.LineNumber + " - Producto: " + jalreRiaOrderLine.ProductCode;
                                        SaveEventLogItem(JalriNo.Common.BusinessEntities.EventLogType.Error, "Sale Order Line", msg, "Informacion faltante de Tallos por ramo, no se puede obtener el empaque en ramos.");
                                        ExecutionEvent("Informacion faltante de Tallos por ramo, no se puede obtener el empaque en ramos. " + msg);
                                    }

                                }
                                else
                                {

                                    /*para combos que se pidan en ramos -> calcular el pack con la suma de todos los "tallos por ramo" de cada flor*/
                                    Pack = jalreRiaOrderLine.Product.Products.Select(item => item.UnitsPerBox / item.StemsPerUnit.Value).Sum();

                                    // The computation above adds, for each component, its units
                                    // per box divided by its stems per unit, using integer
                                    // division. Components of 24 stems at 12 per bunch and 20
                                    // stems at 10 per bunch give 2 + 2 = 4. A component of 10
                                    // stems at 12 per bunch contributes 0, and a total of 0 takes
                                    // the fallback branch.
                                    if (Pack.HasValue && Pack.Value > 0)
                                    {
                                        soli.Pack = Pack.Value;
                                    }
                                    else
                                    {
                                        // With no usable pack the line falls back to the default
                                        // product in stems; the reason logged depends on whether
                                        // components exist and whether ComCcod is set.
                                        thinProduct = productsController.GetThinProduct(0);
                                        soli.PackUnit = JalriNo.Common.BusinessEntities.EnumPackUnits.StemUnit;

                                        soli.Product = thinProduct;

                                        if (!valid)
                                        {
                                            if (jalreRiaOrderLine.Product == null || jalreRiaOrderLine.Product.Products == null || jalreRiaOrderLine.Product.Products.Count == 0)
                                            {
                                                if (!string.IsNullOrWhiteSpace(jalreRiaOrderLine.Product.ComCcod))
                                                {

                                                    string msg = jalreRiaOrder.CustomerCode + "-" + jalreRiaOrder.OrderNumber + "-" + jalreRiaOrderLine.LineNumber + " - Producto: " + jalreRiaOrderLine.ProductCode;
                                                    SaveEventLogItem(JalriNo.Common.BusinessEntities.EventLogType.Error, "Sale Order Line", msg, "El Producto tiene CCOD de comercializadora pero falta informacion de receta o flor.");
                                                    ExecutionEvent("El Producto tiene CCOD de comercializadora pero falta informacion de receta o flor. " + msg);

                                                }
                                                else
                                                {

                                                    string msg = jalreRiaOrder.CustomerCode + "-" + jalreRiaOrder.OrderNumber + "-" + jalreRiaOrderLine.LineNumber + " - Producto: " + jalreRiaOrderLine.ProductCode;
                                                    SaveEventLogItem(JalriNo.Common.BusinessEntities.EventLogType.Error, "Sale Order Line", msg, "Falta informacion de Receta o Flor.");
                                                    ExecutionEvent("Falta informacion de Receta o Flor. " + msg);

                                                }
                                            }
                                            else
                                            {
                                                string msg = jalreRiaOrder.CustomerCode + "-" + jalreRiaOrder.OrderNumber + "-" + jalreRiaOrderLine.LineNumber + " - Producto: " + jalreRiaOrderLine.ProductCode;
                                                SaveEventLogItem(JalriNo.Common.BusinessEntities.EventLogType.Error, "Sale Order Line", msg, "Ramos por caja no validos. las cantidades deberian estar expresadas en tallos pero presentan inconsistencias.");
                                                ExecutionEvent("Ramos por caja no validos. las cantidades deberian estar expresadas en tallos pero presentan inconsistencias. " + msg);
                                            }
                                        }
                                    }

                                }
                            }
                        }
                        else
                        {
                            soli.PackUnit = JalriNo.Common.BusinessEntities.EnumPackUnits.BoxUnit;
                        }

                        // A stored line whose OriginalRecipeId names a product other than the one
                        // it holds keeps its product and is not given the pack below. New lines,
                        // lines with OriginalRecipeId -1 and lines still holding their original
                        // recipe take the imported values. The Id check comes first, so
                        // soli.Product is not read for a new line.
                        if (soli.Id == -1 || soli.OriginalRecipeId == -1 || soli.OriginalRecipeId == soli.Product.Id)
                        {
                            // The computed combo pack is used when there is one; otherwise the
                            // sales line's UnitsPerBox is truncated to an int.
                            if(Pack.HasValue )
                            {
                                soli.Pack = Pack.Value;
                            }
                            else
                            {
                                soli.Pack = (int)jalreRiaOrderLine.UnitsPerBox;
                            }

                            soli.Product = thinProduct;
                        }

                        soli.ProductName = ProductName;



                        // The customer's own box code for this box size is used when one is
                        // configured; otherwise the sales box size code is stored as is.
                        string boxCode = DBM.GetCustomerBoxCode(thinCustomer.Id, jalreRiaOrderLine.BoxSizeCode);

                        if (!string.IsNullOrWhiteSpace(boxCode))
                        {
                            soli.BoxCode = boxCode;
                        }
                        else
                        {
                            soli.BoxCode = jalreRiaOrderLine.BoxSizeCode;
                        }

                        soli.Boxes = jalreRiaOrderLine.Boxes;
                        // Price is cleared here and set again after the price computation below.
                        soli.Price = 0;
                        soli.SKU = ((string)DBManagerCommon.TryParse(jalreRiaOrderLine.Slot, TypeCode.String)).ToString();

                        soli.VendorCode = jalreRiaOrderLine.ProductCode;
                        soli.FoodCode = ((string)DBManagerCommon.TryParse(jalreRiaOrderLine.FoodCode, TypeCode.String)).ToString();
                        soli.SleeveCode = ((string)DBManagerCommon.TryParse(jalreRiaOrderLine.SleeveCode, TypeCode.String)).ToString();
                        soli.MiscCode = ((string)DBManagerCommon.TryParse(jalreRiaOrderLine.MisCode, TypeCode.String)).ToString();
                        soli.UPCLabelType = ((string)DBManagerCommon.TryParse(jalreRiaOrderLine.LabelCode, TypeCode.String)).ToString();

                        soli.Comments = ((string)DBManagerCommon.TryParse(jalreRiaOrderLine.Comments, TypeCode.String)).Trim();
                        soli.CustomerReference = ((string)DBManagerCommon.TryParse(jalreRiaOrderLine.ComCcod, TypeCode.String)).Trim();
                        soli.CustomerComments = ((string)DBManagerCommon.TryParse(jalreRiaOrderLine.Comments, TypeCode.String)).Trim();

                        // A pack of 0 is stored as 1, which also keeps the per-pack price division
                        // below from dividing by zero.
                        if (soli.Pack == 0)
                        {
                            soli.Pack = 1;
                        }

                        if (jalreRiaOrderLine.Product != null)
                        {
                            // The product-level comments are appended straight after the line
                            // comments, with no separator.
                            soli.Comments += ((string)DBManagerCommon.TryParse(jalreRiaOrderLine.Product.Comments, TypeCode.String)).Trim();
                        }



                        if (jalreRiaOrderLine.Product != null)
                        {
                            // Box label fields come from the sales product; the combo and
                            // sub-recipe specifications below start from DeepClone copies of this
                            // label.
                            soli.UPCBox = new UPCLabel();
                            soli.UPCBox.Number = ((string)DBManagerCommon.TryParse(jalreRiaOrderLine.Product.UPC, TypeCode.String)).ToString();
                            soli.UPCBox.RetailPrice = ((string)DBManagerCommon.TryParse(jalreRiaOrderLine.Product.RetailPrice, TypeCode.String)).ToString();
                            soli.UPCBox.PullDate = ((string)DBManagerCommon.TryParse(jalreRiaOrderLine.Product.PullDate, TypeCode.String)).ToString();
                            soli.UPCBox.Name = ((string)DBManagerCommon.TryParse(jalreRiaOrderLine.Product.UpcName, TypeCode.String)).ToString();

                            // Combo lines get one specification per recipe component. Each holds
                            // the component's recipe as a thin product, with the component
                            // quantity as its pack, and a copy of the box label overridden by the
                            // matching sales component's values.
                            if (thinProduct.IsCombo && product != null && product.RecipeComponents != null)
                            {
                                //PRODUCTO COMBO
                                ThinProduct tp = null;
                                ProductSpecification p = null;

                                soli.UPCProducts = new List<ProductSpecification>();

                                foreach (ThinRecipeComponent trc in product.RecipeComponents)
                                {
                                    object objProduct = new object();
                                    tp = new ThinProduct();
                                    objProduct = tp;
                                    p = new ProductSpecification();


                                    DBManagerCommon.FillFromThinObject(trc.Recipe, ref objProduct);
                                    tp = (ThinProduct)objProduct;
                                    tp.Pack = trc.Quantity;
                                    p.Product = tp;
                                    p.UPCLabel = (UPCLabel)soli.UPCBox.DeepClone();

                                    int sn;

                                    // A component sequence number is formatted to three digits and
                                    // matched against the sales components' trimmed sequence
                                    // numbers; 7 becomes 007 and matches a sales component
                                    // numbered 007. With no match, or no sequence number, the
                                    // component's position in the recipe is used as the index
                                    // instead.
                                    if (!string.IsNullOrWhiteSpace(trc.SequenceNumber))
                                    {
                                        sn = Convert.ToInt32(trc.SequenceNumber);
                                        string sqn = sn.ToString("#000");
                                        IxbeRa.JalreRia.Products.BusinessEntities.Product prod = jalreRiaOrderLine.Product.Products.Where(item => item.SequenceNumber != null && item.SequenceNumber.Trim() == sqn.Trim()).FirstOrDefault();
                                        if (prod != null)
                                        {
                                            sn = jalreRiaOrderLine.Product.Products.IndexOf(prod);
                                        }
                                        else
                                        {
                                            sn = product.RecipeComponents.IndexOf(trc);
                                        }

                                    }
                                    else
                                    {
                                        //Using the order
                                        sn = product.RecipeComponents.IndexOf(trc);
                                    }

                                    // A component whose index falls outside the sales component
                                    // list is left out of UPCProducts entirely.
                                    if (jalreRiaOrderLine.Product.Products != null && jalreRiaOrderLine.Product.Products.Count > sn)
                                    {
                                        if (!string.IsNullOrWhiteSpace(jalreRiaOrderLine.Product.Products[sn].SequenceNumber))
                                        {
                                            p.SequenceNumber = int.Parse(jalreRiaOrderLine.Product.Products[sn].SequenceNumber);
                                        }
                                        else
                                        {
                                            p.SequenceNumber = null;
                                        }


                                        // Each label field follows the same rule: use the sales
                                        // component's value when present; otherwise use the box
                                        // label's value for CorporateOutputFormat products, and an
                                        // empty string for any other structure.
                                        if (!string.IsNullOrWhiteSpace(jalreRiaOrderLine.Product.Products[sn].RetailPrice))
                                        {
                                            p.UPCLabel.RetailPrice = jalreRiaOrderLine.Product.Products[sn].RetailPrice;

                                        }
                                        else
                                        {
                                            if (jalreRiaOrderLine.Product.StructureType == IxbeRa.JalreRia.Products.BusinessEntities.ProductStructureType.CorporateOutputFormat)
                                            {
                                                p.UPCLabel.RetailPrice = soli.UPCBox.RetailPrice;
                                            }
                                            else
                                            {
                                                p.UPCLabel.RetailPrice = "";
                                            }
                                        }

                                        if (!string.IsNullOrWhiteSpace(jalreRiaOrderLine.Product.Products[sn].PullDate))
                                        {
                                            p.UPCLabel.PullDate = jalreRiaOrderLine.Product.Products[sn].PullDate;

                                        }
                                        else
                                        {
                                            if (jalreRiaOrderLine.Product.StructureType == IxbeRa.JalreRia.Products.BusinessEntities.ProductStructureType.CorporateOutputFormat)
                                            {
                                                p.UPCLabel.PullDate = soli.UPCBox.PullDate;
                                            }
                                            else
                                            {
                                                p.UPCLabel.PullDate = "";
                                            }
                                        }

                                        if (!string.IsNullOrWhiteSpace(jalreRiaOrderLine.Product.Products[sn].Upc))
                                        {
                                            p.UPCLabel.Number = jalreRiaOrderLine.Product.Products[sn].Upc;
                                        }
                                        else
                                        {
                                            if (jalreRiaOrderLine.Product.StructureType == IxbeRa.JalreRia.Products.BusinessEntities.ProductStructureType.CorporateOutputFormat)
                                            {
                                                p.UPCLabel.Number = soli.UPCBox.Number;
                                            }
                                            else
                                            {
                                                p.UPCLabel.Number = "";
                                            }
                                        }

                                        if (!string.IsNullOrWhiteSpace(jalreRiaOrderLine.Product.Products[sn].UpcName))
                                        {
                                            p.UPCLabel.Name = jalreRiaOrderLine.Product.Products[sn].UpcName;

                                        }
                                        else
                                        {
                                            if (jalreRiaOrderLine.Product.StructureType == IxbeRa.JalreRia.Products.BusinessEntities.ProductStructureType.CorporateOutputFormat)
                                            {
                                                p.UPCLabel.Name = soli.UPCBox.Name;
                                            }
                                            else
                                            {
                                                p.UPCLabel.Name = "";
                                            }
                                        }

                                        soli.UPCProducts.Add(p);
                                    }


                                }
                            }
                            else
                            {
                                //PRODUCTOS SIMPLES
                                if (AllowSubRecipesOnDefaultRecipe && soli.Product.Id == 0)
                                {
                                    /*FUNCIONALIDAD PARA ROSAS NEGRAS**********************************************************/
                                    //Se agrega el CCOD del acrilico como flor, y se forma la receta por defecto que son las subrecetas 
                                   
                                    soli.UPCProducts = new List<ProductSpecification>();


                                    // With AllowSubRecipesOnDefaultRecipe on and the default
                                    // product (Id 0) on a simple line, each sales component
                                    // becomes a specification. It holds a copy of the line's
                                    // product, with that component's units per box as the pack, or
                                    // 1 when the component has none.
                                    for(int i=0;i<jalreRiaOrderLine.Product.Products.Count;i++)
                                    {
                                        int index=i;

                                        ProductSpecification p=new ProductSpecification();
                                        p.Product=(ThinProduct)soli.Product.DeepClone();
                                        p.UPCLabel=(UPCLabel)soli.UPCBox.DeepClone();

                                        if(jalreRiaOrderLine.Product.Products[index].UnitsPerBox!=null)
                                        {
                                            p.Product.Pack=jalreRiaOrderLine.Product.Products[index].UnitsPerBox.Value;
                                        }
                                        else
                                        {
                                            p.Product.Pack=1;
                                        }

                                        

                                        // A blank sequence number becomes the one-based position
                                        // for CorporateOutputFormat products or when StructureType
                                        // is null, and null for any other structure. For example,
                                        // the third component becomes 3.
                                        if (!string.IsNullOrWhiteSpace(jalreRiaOrderLine.Product.Products[index].SequenceNumber))
                                        {
                                            p.SequenceNumber = int.Parse(jalreRiaOrderLine.Product.Products[index].SequenceNumber);

                                        }
                                        else
                                        {
                                            if(jalreRiaOrderLine.Product.StructureType!=null)
                                            {
                                                if(jalreRiaOrderLine.Product.StructureType != IxbeRa.JalreRia.Products.BusinessEntities.ProductStructureType.CorporateOutputFormat)
                                                {
                                                    p.SequenceNumber = null;
                                                }
                                                else
                                                {
                                                    p.SequenceNumber = index + 1;
                                                }
                                            }
                                            else
                                            {
                                                p.SequenceNumber = index + 1;
                                            }


                                            
                                        }

                                        // Label fields follow the same fallback rule as in the
                                        // combo branch.
                                        if (!string.IsNullOrWhiteSpace(jalreRiaOrderLine.Product.Products[index].RetailPrice))
                                        {
                                            p.UPCLabel.RetailPrice = jalreRiaOrderLine.Product.Products[index].RetailPrice;
                                        }
                                        else
                                        {
                                            if (jalreRiaOrderLine.Product.StructureType == IxbeRa.JalreRia.Products.BusinessEntities.ProductStructureType.CorporateOutputFormat)
                                            {
                                                p.UPCLabel.RetailPrice = soli.UPCBox.RetailPrice;
                                            }
                                            else
                                            {
                                                p.UPCLabel.RetailPrice = "";
                                            }
                                        }

                                        if (!string.IsNullOrWhiteSpace(jalreRiaOrderLine.Product.Products[index].PullDate))
                                        {
                                            p.UPCLabel.PullDate = jalreRiaOrderLine.Product.Products[index].PullDate;
                                        }
                                        else
                                        {
                                            if (jalreRiaOrderLine.Product.StructureType == IxbeRa.JalreRia.Products.BusinessEntities.ProductStructureType.CorporateOutputFormat)
                                            {
                                                p.UPCLabel.PullDate = soli.UPCBox.PullDate;
                                            }
                                            else
                                            {
                                                p.UPCLabel.PullDate = "";
                                            }
                                        }

                                        if (!string.IsNullOrWhiteSpace(jalreRiaOrderLine.Product.Products[index].Upc))
                                        {
                                            p.UPCLabel.Number = jalreRiaOrderLine.Product.Products[index].Upc;
                                        }
                                        else
                                        {
                                            if (jalreRiaOrderLine.Product.StructureType == IxbeRa.JalreRia.Products.BusinessEntities.ProductStructureType.CorporateOutputFormat)
                                            {
                                                p.UPCLabel.Number = soli.UPCBox.Number;
                                            }
                                            else
                                            {
                                                p.UPCLabel.Number = "";
                                            }
                                        }

                                        if (!string.IsNullOrWhiteSpace(jalreRiaOrderLine.Product.Products[index].UpcName))
                                        {
                                            p.UPCLabel.Name = jalreRiaOrderLine.Product.Products[index].UpcName;
                                        }
                                        else
                                        {
                                            if (jalreRiaOrderLine.Product.StructureType == IxbeRa.JalreRia.Products.BusinessEntities.ProductStructureType.CorporateOutputFormat)
                                            {
                                                p.UPCLabel.Name = soli.UPCBox.Name;
                                            }
                                            else
                                            {
                                                p.UPCLabel.Name = "";
                                            }
                                        }

                                        soli.UPCProducts.Add(p);
                                    }
                                }
                                else
                                {
                                    //standard use
                                    soli.UPCProducts = new List<ProductSpecification>();
                                    // The standard case has a single specification that takes the
                                    // line's product and box label directly, without the DeepClone
                                    // copies used in the other branches.
                                    ProductSpecification p = new ProductSpecification();



                                    p.Product = soli.Product;
                                    p.UPCLabel = soli.UPCBox;

                                    // Only the first sales component's sequence number is used;
                                    // with no components, or a blank number, the sequence number
                                    // is null.
                                    if (jalreRiaOrderLine.Product.Products.Count > 0 && !string.IsNullOrWhiteSpace(jalreRiaOrderLine.Product.Products[0].SequenceNumber))
                                    {
                                        p.SequenceNumber = int.Parse(jalreRiaOrderLine.Product.Products[0].SequenceNumber);
                                    }
                                    else
                                    {
                                        p.SequenceNumber = null;
                                    }

                                    soli.UPCProducts.Add(p);

                                }
                            }


                            soli.UPCText1 = ((string)DBManagerCommon.TryParse(jalreRiaOrderLine.Product.UPCText, TypeCode.String)).ToString();

                            // Comments are built from every sales component: its special comments
                            // first, then its flower substitutions, conditions and varieties.
                            foreach (IxbeRa.JalreRia.Products.BusinessEntities.Product jalreRiaProduct in jalreRiaOrderLine.Product.Products)
                            {
                                List<SpecialComment> comments = jalreRiaProduct.SpecialComments.Where(comment => comment.Value.Trim().Length > 0).ToList();

                                if (comments.Count > 0)
                                {
                                    // A <ProductName> placeholder is appended, replaced by a name
                                    // header at the first non-blank comment, and then removed. The
                                    // name is the converted product's name, else the sales
                                    // component's name, else the vendor code. For example, one
                                    // Color comment with value red under a product named Roses
                                    // appends Roses: and a line break, then Color: red and a line
                                    // break.
                                    soli.Comments += "<ProductName>";

                                    foreach (SpecialComment spCom in jalreRiaProduct.SpecialComments)
                                    {
                                        if (spCom.Value.Length > 0 && !string.IsNullOrWhiteSpace(spCom.Value))
                                        {
                                            if (product != null && product.Name != null)
                                            {
                                                soli.Comments = soli.Comments.Replace("<ProductName>", product.Name.ToString() + ":\r\n");
                                            }
                                            else if (jalreRiaProduct.Name != null)
                                            {
                                                soli.Comments = soli.Comments.Replace("<ProductName>", jalreRiaProduct.Name.ToString() + ":\r\n");
                                            }
                                            else
                                            {
                                                soli.Comments = soli.Comments.Replace("<ProductName>", soli.VendorCode.Trim() + ":\r\n");
                                            }

                                            if (!string.IsNullOrWhiteSpace(spCom.Value))
                                            {
                                                soli.Comments = soli.Comments + spCom.Type + ": " + spCom.Value + "\r\n";
                                            }

                                            soli.Comments = soli.Comments.Replace("<ProductName>", "");
                                        }
                                    }
                                }

                                        // For each flower, a substitution is listed only when both
                                        // its flower code and color code are present, and a
                                        // condition or variety line is added for each non-blank
                                        // value. The Flower: header carries the line number,
                                        // component sequence, flower sequence and the flower code
                                        // plus color. It is written only when the flower has
                                        // comments or substitutions, so variety lines alone appear
                                        // without a header.
                                        if (jalreRiaProduct.Flowers != null)
                                        {

                                            foreach (FlowerComponent jalreRiaFlower in jalreRiaProduct.Flowers)
                                            {
                                                string flowerComment = "";
                                                string varietyComment = "";

                                                if (!string.IsNullOrWhiteSpace(jalreRiaFlower.FlowerCode1) && !string.IsNullOrWhiteSpace(jalreRiaFlower.FlowerColorCode1))
                                                {
                                                    flowerComment += "Substitution1: " + jalreRiaFlower.FlowerCode1.Trim() + jalreRiaFlower.FlowerColorCode1.Trim() + "\r\n";
                                                }

                                                if (!string.IsNullOrWhiteSpace(jalreRiaFlower.FlowerCode2) && !string.IsNullOrWhiteSpace(jalreRiaFlower.FlowerColorCode2))
                                                {
                                                    flowerComment += "Substitution2: " + jalreRiaFlower.FlowerCode2.Trim() + jalreRiaFlower.FlowerColorCode2.Trim() + "\r\n";
                                                }

                                                if (!string.IsNullOrWhiteSpace(jalreRiaFlower.FlowerCode3) && !string.IsNullOrWhiteSpace(jalreRiaFlower.FlowerColorCode3))
                                                {
                                                    flowerComment += "Substitution3: " + jalreRiaFlower.FlowerCode3.Trim() + jalreRiaFlower.FlowerColorCode3.Trim() + "\r\n";
                                                }

                                                if (!string.IsNullOrWhiteSpace(jalreRiaFlower.FlowerVarietyCondition1))
                                                {
                                                    varietyComment += "Cond1: " + jalreRiaFlower.FlowerVarietyCondition1.Trim() + "\r\n";
                                                }

                                                if (!string.IsNullOrWhiteSpace(jalreRiaFlower.FlowerVariety1))
                                                {
                                                    varietyComment += "Var1: " + jalreRiaFlower.FlowerVariety1.Trim() + "\r\n";
                                                }


                                                if (!string.IsNullOrWhiteSpace(jalreRiaFlower.FlowerVarietyCondition2))
                                                {
                                                    varietyComment += "Cond2: " + jalreRiaFlower.FlowerVarietyCondition2.Trim() + "\r\n";
                                                }

                                                if (!string.IsNullOrWhiteSpace(jalreRiaFlower.FlowerVariety2))
                                                {
                                                    varietyComment += "Var2: " + jalreRiaFlower.FlowerVariety2.Trim() + "\r\n";
                                                }


                                                if (!string.IsNullOrWhiteSpace(jalreRiaFlower.FlowerVarietyCondition3))
                                                {
                                                    varietyComment += "Cond3: " + jalreRiaFlower.FlowerVarietyCondition3.Trim() + "\r\n";
                                                }

                                                if (!string.IsNullOrWhiteSpace(jalreRiaFlower.FlowerVariety3))
                                                {
                                                    varietyComment += "Var3: " + jalreRiaFlower.FlowerVariety3.Trim() + "\r\n";
                                                }


                                                /*AGREGAR COMENTARIOS DE FLOR EN CASO DE NECESITAR INFO.*/
                                                if (!string.IsNullOrWhiteSpace(jalreRiaFlower.Comments) || !string.IsNullOrWhiteSpace(flowerComment))
                                                {
                                                    soli.Comments += "Flower: " + jalreRiaProduct.LineNumber + "-" + jalreRiaProduct.SequenceNumber + "-" + jalreRiaFlower.SequenceNumber + " " + ((string)DBManagerCommon.Cast(jalreRiaFlower.FlowerCode, TypeCode.String)).ToString() + ((string)DBManagerCommon.Cast(jalreRiaFlower.FlowerColorCode, TypeCode.String)).ToString() + ":\r\n";
                                                }

                                                if (!string.IsNullOrWhiteSpace(jalreRiaFlower.Comments))
                                                {
                                                    soli.Comments += ((string)DBManagerCommon.Cast(jalreRiaFlower.Comments, TypeCode.String)).Trim() + "\r\n";
                                                }

                                                if (!string.IsNullOrWhiteSpace(flowerComment))
                                                {
                                                    soli.Comments += ((string)DBManagerCommon.Cast(flowerComment, TypeCode.String)).Trim() + "\r\n";
                                                }

                                                if (!string.IsNullOrWhiteSpace(varietyComment))
                                                {
                                                    soli.Comments += ((string)DBManagerCommon.Cast(varietyComment, TypeCode.String)).Trim() + "\r\n";
                                                }
                                            }

                                            // Any placeholder still present is replaced by the
                                            // same name header and then cleared.
                                            if (product != null && product.Name != null)
                                            {
                                                soli.Comments = soli.Comments.Replace("<ProductName>", product.Name.ToString() + ":\r\n");
                                            }
                                            else if (jalreRiaProduct.Name != null)
                                            {
                                                soli.Comments = soli.Comments.Replace("<ProductName>", jalreRiaProduct.Name.ToString() + ":\r\n");
                                            }
                                            else
                                            {
                                                soli.Comments = soli.Comments.Replace("<ProductName>", soli.VendorCode.Trim() + ":\r\n");
                                            }

                                            soli.Comments = soli.Comments.Replace("<ProductName>", "");

                                        }

                            }
                        }

                        // An AsStems value of "N" or blank means the line is priced and measured
                        // in bunches ("BU", CostUnit 0). Any other value means stems ("SM",
                        // CostUnit 1). This reads AsStems on jalreRiaOrderLine.Product, so a line
                        // reaching here with a null Product or a null AsStems throws and aborts
                        // the whole order's line import.
                        if (jalreRiaOrderLine.Product.AsStems.Trim().ToUpper() == "N" || jalreRiaOrderLine.Product.AsStems.Trim().ToUpper() == "")
                        {
                            soli.CostUnit = 0;
                            soli.CustomerUnitOfMeasure = "BU";
                        }
                        else
                        {
                            soli.CostUnit = 1;
                            soli.CustomerUnitOfMeasure = "SM";
                        }

                        // A missing unit price is set to 0 on the sales line itself before the
                        // price is computed.
                        if (jalreRiaOrderLine.PricePerUnit == null)
                        {
                            jalreRiaOrderLine.PricePerUnit = 0;
                        }

                        double Price = 0;
                        // Combo lines measured in bunches keep the unit price. Combo lines in
                        // stems convert it to a price per pack unit: the box price is the unit
                        // price times the sales line's units per box, divided by the pack. For
                        // example, 0.50 per stem with 100 stems per box and a pack of 4 gives 50
                        // per box and 12.5 per unit. Non-combo lines keep the unit price.
                        if (soli.Product.IsCombo)
                        {
                            if (soli.CustomerUnitOfMeasure == "BU")
                            {
                                Price = Convert.ToDouble(jalreRiaOrderLine.PricePerUnit.Value);
                            }
                            else
                            {
                                decimal boxPrice = jalreRiaOrderLine.PricePerUnit.Value * (decimal)jalreRiaOrderLine.UnitsPerBox.Value;
                                double boxPriceAsDouble = Convert.ToDouble(boxPrice);

                                if (soli.Pack > 0)
                                {
                                    Price = boxPriceAsDouble / soli.Pack;
                                }
                                else
                                {
                                    Price = 0;
                                }
                  
                            }
                        }
                        else
                        {
                            Price = Convert.ToDouble(jalreRiaOrderLine.PricePerUnit.Value);
                        }
                       

                        // The sales line's assignment date, modification date and DueUP are stored
                        // as received.
                        soli.DateAssigned = jalreRiaOrderLine.DateAssigned;
                        soli.LastExternalModificationDate = jalreRiaOrderLine.DateModified;
                        soli.DueUP = jalreRiaOrderLine.DueUP;

                        // Company types above BridezoCorporation store the computed value as the
                        // line price. Bridezo stores it only as CustomerPrice and forces Price to
                        // 0.
                        if (companyType > (int)CompanyType.BridezoCorporation)
                        {
                            soli.Price = Price;
                        }
                        else
                        {
                            soli.CustomerPrice = (decimal)Price;
                            soli.Price = 0;
                        }


                        //SAVE SALE ORDER LINE

                        try
                        {
                            // Each line is saved in its own transaction, so earlier lines stay
                            // saved when a later one fails; a failed save is logged, and the loop
                            // continues with the next line.
                            soli = SaveSaleOrderLine(jalriNoSaleOrder, savedSaleOrderLine, soli,jalreRiaOrder);
                            string msg = jalreRiaOrder.CustomerCode + "-" + jalreRiaOrder.OrderNumber + "-" + jalreRiaOrderLine.LineNumber;

                            SaveEventLogItem(JalriNo.Common.BusinessEntities.EventLogType.Information, "Sale Order Line", msg, "Item " + msg + " Guardado exitosamente");
                            ExecutionEvent("Item " + msg + " Guardado exitosamente");

                        }
                        catch (Exception ex)
                        {
                            string msg = jalreRiaOrder.CustomerCode + "-" + jalreRiaOrder.OrderNumber + "-" + jalreRiaOrderLine.LineNumber + " - Producto: " + jalreRiaOrderLine.ProductCode;

                            SaveEventLogItem(JalriNo.Common.BusinessEntities.EventLogType.Error, "Sale Order Line", msg, "Error Guardando Item: " + ex.Message);
                            ExecutionEvent("Error Guardando Item: " + ex.Message + " " + msg);

                            productCheckOut = false;

                        }


                        if (productCheckOut) result.Add(soli);

                    }


                }



                return result;
            }
            catch (Exception e)
            {
                // Exceptions not handled inside the loop, including the timeout thrown above, end
                // the import of this order's remaining lines and go to ImportSaleOrder.
                throw e;
            }
        }
        /// <summary>
        /// Saves one line and its modification report in a single JalriNo transaction, then writes
        /// the sales-side change record outside that transaction. originalSaleOrderLine is the
        /// stored state before the import, or null for a new line. The caller keeps the saved line
        /// returned by the data layer.
        /// </summary>
        protected SaleOrderLine SaveSaleOrderLine(SaleOrder savedSaleOrder, SaleOrderLine originalSaleOrderLine, SaleOrderLine saleOrderLineToSave, Order jalreRiaOrder)
        {
            DBManagerSales sdbm = new DBManagerSales(jalriNoConnectionString);
            SqlConnection conn = new SqlConnection(jalriNoConnectionString);
            SqlTransaction transac;
            SqlCommand command = new SqlCommand();

            conn.Open();
            transac = conn.BeginTransaction();
            command.Connection = conn;
            command.Transaction = transac;



            SaleOrderLine savedOrderLine;

            try
            {

                // The report compares the stored line with the line about to be saved; when it
                // finds at least one difference, the line's LastDateModified is stamped with the
                // current UTC time.
                List<ModificationReportItem> reportItems = sdbm.GetModificationReportItems(savedSaleOrder.Id, new List<SaleOrderLine>() { originalSaleOrderLine }, new List<SaleOrderLine>() { saleOrderLineToSave }, userFullName);

                if (reportItems.Count > 0)
                {
                    saleOrderLineToSave.LastDateModified = System.DateTime.UtcNow;
                }

                // Both writes go through the same command and therefore the same transaction, so a
                // failure in either leaves neither saved after the rollback below.
                savedOrderLine = sdbm.SaveSaleOrderLine(savedSaleOrder.Id, saleOrderLineToSave, command);
                sdbm.SaveModificationReportItems(reportItems, ref command);

                transac.Commit();

                // The change record in the sales database is written only after the commit. If it
                // fails, the line stays saved in JalriNo, the failure is logged, and the saved
                // line is still returned.
                try
                {
                    this.SaveOrderLineChangesRecord(savedOrderLine, jalreRiaOrder);
                }
                catch (Exception ex)
                {
                    string source = jalreRiaOrder.CustomerCode + "-" + jalreRiaOrder.OrderNumber + "-" + savedOrderLine.ExternalSequenceNumber;
                    SaveEventLogItem(JalriNo.Common.BusinessEntities.EventLogType.Error, "Sale Order Line", source, "Error guardando registro de cambio de ordenes: " + ex.Message);
                    ExecutionEvent("Error guardando registro de cambio de ordenes: " + ex.Message + " " + source);
                }
            }
            catch (Exception e)
            {
                // Rolled back and rethrown to ImportSaleOrderLines, which logs the error and
                // leaves the line out of its result.
                transac.Rollback();
                throw e;
            }
            finally
            {
                if (conn.State != ConnectionState.Closed)
                {
                    conn.Close();
                }
            }

            return savedOrderLine;
        }

        /// <summary>
        /// Creates, in one transaction, a JalriNo customer whose account number is CustomerCode
        /// followed by accountNumber. When the central service knows the account and returns a
        /// LevelAllocation, it also creates or reuses the DC customer and links group, DC and
        /// store; otherwise only the customer is inserted. It returns the new customer's id, or
        /// rolls back and rethrows.
        /// </summary>
        protected int InsertCustomer(string accountNumber, string CustomerCode)
        {


            SqlConnection conn = new SqlConnection(jalriNoConnectionString);
            SqlTransaction transac;
            SqlCommand command = new SqlCommand();

            conn.Open();
            transac = conn.BeginTransaction();

            try
            {

                command.Connection = conn;
                command.Transaction = transac;

                DBManagerCustomers DBM = new DBManagerCustomers(jalriNoConnectionString);

                GalviNor.Core.Data.DataView dt = new GalviNor.Core.Data.DataView();
                // The group id is read through a separate manager, outside this transaction.
                int groupId = DBM.GetCustomerGroupId(CustomerCode);

                try
                {
                    // A service failure is only logged as a warning, and dt keeps the newly
                    // constructed view.
                    dt = this.GetCustomer(CustomerCode, accountNumber);
                }
                catch (Exception ex)
                {
                    ExecutionEvent("El servicio de sincronizacion de clientes con la base de datos central no se encuentra disponible temporalmente " + ex.Message);
                    SaveEventLogItem(EventLogType.Warning, "Sale Order", "Actualizar ", "El servicio de sincronizacion de clientes con la base de datos central no se encuentra disponible temporalmente ");
                }

                bool isEmpty = false;

                if (dt.Rows.Count == 0)
                {
                    isEmpty = true;
                }
                Customer newCustomer = new Customer();
                newCustomer.AccountNumber = CustomerCode + accountNumber;

                if (isEmpty)
                {
                    // Without central data the name is just the account number; with it, the name
                    // is the account number, a dash and the trimmed central customer name.
                    newCustomer.Name = newCustomer.AccountNumber.Trim();
                }
                else
                {
                    newCustomer.Name = newCustomer.AccountNumber + " - " + dt.Rows[0].Cells["CustomerName"].ToString().Trim();
                }

                newCustomer.ShipmentMethodOfPayment = "PP";
                newCustomer.PaymentConditionId = 5;
                newCustomer.Type = JalriNo.Enums.CustomerType.Retail;
                newCustomer.CustomerGroupId = groupId;

                int clientID= -1;
                if (!isEmpty)
                {
                    // Without a LevelAllocation the customer is inserted alone, and the method
                    // commits and returns early.
                    if (dt.Rows[0].Cells["LevelAllocation"] == null)
                    {
                        ExecutionEvent("El cliente [" + accountNumber + "] no posee informacion de distrito en la central y no se incluira en estructura en JalriNo");
                        clientID = DBM.InsertCustomer(newCustomer, command);//Se inserta el cliente sin dc
                        transac.Commit();
                        return clientID;
                    }
                    // The DC is saved before the customer because the group link and the store
                    // link both need the DC's id; the store link comes after the insert because it
                    // needs the new customer's id.
                    clientID = SaveCustomerDC(groupId, CustomerCode, dt.Rows[0].Cells["LevelAllocation"].ToString(), command);
                    SaveCustomerGroupsAndCenters(groupId, clientID, accountNumber, CustomerCode, dt.Rows[0].Cells["LevelAllocation"].ToString(), command);
                }

                int insertedId = DBM.InsertCustomer(newCustomer, command);
                if (!isEmpty)
                {
                    SavetblCustomerCentersAndStores(groupId, clientID, insertedId, command);
                }


                transac.Commit();

                return insertedId;
            }
            catch (Exception ex)
            {
                ExecutionEvent("Error Insertando el Cliente [" + accountNumber + "]  " + ex.Message);
                transac.Rollback();
                throw ex;
            }
            finally
            {
                // Runs on every exit, including the early return, and releases the connection,
                // command and transaction.
                conn.Close();
                conn.Dispose();
                command.Dispose();
                transac.Dispose();
            }
        }

        /// <summary>
        /// Refreshes an existing JalriNo customer, identified by thinCustomer.Id, from the central
        /// service. It rebuilds the name, payment settings and group, and when a LevelAllocation is
        /// present it saves the DC and the group and store links in the same transaction. It
        /// returns -1 without writing when the service fails or does not know the account, the
        /// customer id on success, and rolls back and rethrows other failures.
        /// </summary>
        protected int UpdateCustomer(ThinCustomer thinCustomer, string accountNumber, string CustomerCode, string CustomerName)
        {


            SqlConnection conn = new SqlConnection(jalriNoConnectionString);
            SqlTransaction transac;
            SqlCommand command = new SqlCommand();

            conn.Open();
            transac = conn.BeginTransaction();

            try
            {

                command.Connection = conn;
                command.Transaction = transac;

                DBManagerCustomers DBM = new DBManagerCustomers(jalriNoConnectionString);



                CustomerCode = CustomerCode.Trim();
                CustomerName = CustomerName.Trim();


                // The central lookup uses the account without the customer code, so a leading
                // two-character copy of it is removed: AB77 with code AB becomes 77. An account
                // shorter than two characters makes Substring throw.
                if (accountNumber.Substring(0, 2) == CustomerCode)
                {
                    accountNumber = accountNumber.Substring(2);
                }

                GalviNor.Core.Data.DataView dt = new GalviNor.Core.Data.DataView();

                try
                {
                    dt = this.GetCustomer(CustomerCode, accountNumber);
                }
                catch (Exception ex)
                {
                    ExecutionEvent("El servicio de sincronizacion de clientes con la base de datos central no se encuentra disponible temporalmente " + ex.Message);
                    SaveEventLogItem(EventLogType.Warning, "Sale Order", "Actualizar ", "El servicio de sincronizacion de clientes con la base de datos central no se encuentra disponible temporalmente ");

                    // Returns before any write; the uncommitted transaction is disposed in the
                    // finally block, which rolls it back.
                    return -1;
                }


                if (dt.Rows.Count == 0)
                {
                    return -1;
                }

                Customer customerE = new Customer();
                customerE.AccountNumber = CustomerCode + accountNumber;
                customerE.Name = customerE.AccountNumber + " - " + dt.Rows[0].Cells["CustomerName"].ToString().Trim();
                customerE.ShipmentMethodOfPayment = "PP";
                customerE.PaymentConditionId = 5;

                int groupId = DBM.GetCustomerGroupId(CustomerCode);
                customerE.CustomerGroupId = groupId;

                customerE.Type = JalriNo.Enums.CustomerType.Retail;
                customerE.Id = thinCustomer.Id;



                // Without a LevelAllocation only the customer row is updated and committed.
                if (dt.Rows[0].Cells["LevelAllocation"] == null)
                {
                    int updatedId = DBM.UpdateCustomer(customerE, command);
                    transac.Commit();
                    return updatedId;
                }
                else
                {
                    int parentId = -1;
                    int selfId = -1;

                    parentId = SaveCustomerDC(groupId, CustomerCode, dt.Rows[0].Cells["LevelAllocation"].ToString().Trim(), command);

                    // A negative DC id is only logged as a warning; the group and store links are
                    // still attempted with it.
                    if (parentId < 0)
                    {
                        SaveEventLogItem(EventLogType.Warning, "Sale Order", "Actualizar ", "El cliente [" + accountNumber + "] del grupo: [" + CustomerCode + "] no se guardo el DC  y no se incluira en estructura en JalriNo");
                    }

                    SaveCustomerGroupsAndCenters(groupId, parentId, accountNumber, CustomerCode, dt.Rows[0].Cells["LevelAllocation"].ToString(), command);

                    selfId = DBM.UpdateCustomer(customerE, command);




                    // Any positive result from UpdateCustomer counts as success, and the store
                    // link then uses thinCustomer.Id rather than that result. A result of 0 or
                    // less throws, which rolls back everything.
                    if (selfId > 0)
                    {
                        selfId = thinCustomer.Id;
                        SavetblCustomerCentersAndStores(groupId, parentId, selfId, command);
                    }
                    else
                    {

                        throw new Exception("No se guardó el Cliente [" + accountNumber + "]");
                    }

                    transac.Commit();

                    return selfId;
                }

            }
            catch (Exception ex)
            {
                ExecutionEvent("Error Actualizando el cliente [" + accountNumber + "]" + ex.Message);
                transac.Rollback();
                throw ex;
            }
            finally
            {
                conn.Close();
                conn.Dispose();
                command.Dispose();
                transac.Dispose();
            }
        }

        /// <summary>
        /// Fetches the tblCustomers view from the central service, filtered by company id and
        /// customer account. The parameter companyCode hides the field of the same name, and
        /// callers pass the sales customer code here, not this controller's company code.
        /// </summary>
        private GalviNor.Core.Data.DataView GetCustomer(string companyCode, string customerAccount)
        {
            try
            {
                DataViewResult dvr = null;

                GetDataViewArgs getDataViewArgs = new GetDataViewArgs();

                DbColumnFilterGroup fg1 = new DbColumnFilterGroup();

                DbColumnFilter f = null;

                getDataViewArgs.ViewName = "tblCustomers";
                getDataViewArgs.FilterGroups = new List<DbColumnFilterGroup>();
                getDataViewArgs.FilterGroups.Add(fg1);

                f = new DbColumnFilter();
                f.Name = "CompanyId";
                f.DataType = BasicDataTypes.Text;
                f.ConditionType = ConditionTypes.EqualsTo;
                // Both filters sit in one group and are joined with And, so a row must match both
                // the company and the account.
                f.ConditionValues.Add(companyCode);
                f.LogicalOperator = LogicalOperators.And;
                fg1.Filters.Add(f);

                f = new DbColumnFilter();
                f.Name = "CustomerAccount";
                f.DataType = BasicDataTypes.Text;
                f.ConditionType = ConditionTypes.EqualsTo;
                f.ConditionValues.Add(customerAccount);
                f.LogicalOperator = LogicalOperators.And;
                fg1.Filters.Add(f);

                DbColumnSort sort = new DbColumnSort() { Name = "CustomerAccount", SortDirection = SortDirections.Ascending };
                getDataViewArgs.Sorts = new List<DbColumnSort>() { sort };




                // The request is built like the order request, with fresh random GUIDs on each
                // call, but is addressed to GetDataView on CsfiService.
                ServiceRequest request = new ServiceRequest()
                {
                    ServiceName = "CsfiService",
                    Session = new ServiceSession()
                    {
                        SessionId = Guid.NewGuid().ToString(),
                        UserId = Guid.NewGuid().ToString(),
                        SystemClientId = Guid.NewGuid().ToString()
                    },
                    MethodName = "GetDataView",
                    Args = new List<object>() { getDataViewArgs }
                };

                ServiceClient sc = new ServiceClient("CustomBinding_IWebServiceCommand");

                ServiceResult result = sc.ExecuteCommand(request);
                // With no value, the service's exception message, plus any inner message, is
                // thrown as a new exception for the caller to handle.
                if ((result != null) && (result.Value != null))
                {
                    dvr = (DataViewResult)result.Value;
                }
                else
                    throw (new Exception(result.Exception.Message + "\r\n" + (result.Exception.InnerException != null ? result.Exception.InnerException.Message : "")));

              
                return dvr.DataView;



            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        /// <summary>
        /// Returns the id of the DC customer whose account is the customer code followed by the DC
        /// name, and creates it in the caller's transaction when it does not exist. Accounts longer
        /// than 17 characters are cut to their first 16: an 18-character account keeps 16, while a
        /// 17-character one is kept whole.
        /// </summary>
        private int SaveCustomerDC(int groupId, string CustomerCode, string DCName, SqlCommand contextCommand)
        {
            try
            {
                CustomerCode = CustomerCode.Trim();
                DCName = DCName.Trim();

                string DCAccount = CustomerCode + DCName;
                if (DCAccount.Length > 17)
                {
                    DCAccount = DCAccount.Substring(0, 16);
                }




                DBManagerCustomers DBM = new DBManagerCustomers(jalriNoConnectionString);

                // The lookup goes through a separate manager with an empty first argument; any id
                // of 0 or more is reused.
                int id = DBM.GetCustomerIdFromAccountNumber("", DCAccount);
                if (id > -1)
                {

                    return int.Parse(id.ToString());
                }
                else
                {
                    Customer newCustomer = new Customer();
                    newCustomer.AccountNumber = DCAccount;
                    newCustomer.Name = DCName;
                    newCustomer.ShipmentMethodOfPayment = "PP";
                    newCustomer.PaymentConditionId = 5;
                    newCustomer.CustomerGroupId = groupId;
                    newCustomer.Type = JalriNo.Enums.CustomerType.Retail;

                    // The new DC is inserted through the caller's command, so it commits or rolls
                    // back with the caller's transaction.
                    int insertedId = DBM.InsertCustomer(newCustomer, contextCommand);

                    return insertedId;
                }


            }
            catch (Exception ex)
            {
                ExecutionEvent("Error Guardando DC  [" + CustomerCode + "]  [" + DCName + "] " + ex.Message);
                throw ex;
            }
        }

        /// <summary>
        /// Ensures that the DC given by centerId is linked to customerGroupId. An existing link to
        /// the same group is left alone, a link to another group is updated after a warning, and a
        /// missing link is inserted. Any write that affects no row throws, which makes the caller
        /// roll back.
        /// </summary>
        private bool SaveCustomerGroupsAndCenters(int customerGroupId, int centerId, string Customer, string customerGroup, string center, SqlCommand contextCommand)
        {
            try
            {
                DBManagerCustomers DBM = new DBManagerCustomers(jalriNoConnectionString);

                int result = DBM.GetCustomerGroupsAndCentersGroupId(centerId);
                if (result > -1)
                {
                    if (result == customerGroupId)
                    {
                        return true;
                    }


                    SaveEventLogItem(EventLogType.Warning, "Sale Order", "Actualizar ", "El cliente [" + Customer + "] Cambiará al DC [" + center + "] ");
                    ExecutionEvent("El cliente [" + Customer + "]  Cambiará al DC [" + center + "] ");


                    int updateResult = DBM.UpdateCustomerGroupsAndCenters(customerGroupId, centerId, contextCommand);
                    if (updateResult > 0)
                    {
                        return true;
                    }
                    ExecutionEvent("No se pudo actualizar la relacion del grupo  [" + customerGroup + "]  con el DC = [" + center + "]");
                    throw new Exception("No se pudo actualizar la relacion del grupo   [" + customerGroup + "]  con el DC = [" + center + "]");



                }
                else
                {

                    int insertResult = DBM.InsertCustomerGroupsAndCenters(customerGroupId, centerId, contextCommand);

                    if (insertResult > 0)
                    {
                        return true;
                    }

                    ExecutionEvent("No se pudo insertar la relacion del grupo   [" + customerGroup + "]  con el DC = [" + center + "]");
                    throw new Exception("No se pudo insertar la relacion del grupo   [" + customerGroup + "]  con el DC = [" + center + "]");

                }

            }
            catch (Exception ex)
            {
                ExecutionEvent("Error Guardando la relación del grupo   [" + customerGroup + "]  con el DC = [" + center + "] " + ex.Message);
                throw ex;
            }
        }

        /// <summary>
        /// Ensures that the store has a link to the given group and DC: a matching row is left
        /// alone, a differing row is updated, and a missing one is inserted. Only the first
        /// returned row is compared, and a write that affects no row throws.
        /// </summary>
        private bool SavetblCustomerCentersAndStores(int customerGroupId, int centerId, int storeId, SqlCommand contextCommand)
        {
            try
            {

                DBManagerCustomers DBM = new DBManagerCustomers(jalriNoConnectionString);

                DataTable dt = DBM.GetCustomerCentersAndStoresFromStoreId(storeId);


                if (dt.Rows.Count > 0)
                {
                    // GroupId and centerId are parsed from text, so an empty or non-numeric value
                    // throws.
                    if (int.Parse(dt.Rows[0]["GroupId"].ToString()) == customerGroupId && int.Parse(dt.Rows[0]["centerId"].ToString()) == centerId)
                    {
                        return true;
                    }
                    else
                    {
                        int result = DBM.UpdateCustomerCentersAndStores(customerGroupId, centerId, storeId, contextCommand);
                        if (result > 0)
                        {
                            return true;
                        }
                        throw (new Exception("No se pudo actualizar la relación Grupo, DC, Store"));
                    }

                }
                else
                {
                    int result = DBM.InsertCustomerCentersAndStores(customerGroupId, centerId, storeId, contextCommand);
                    if (result > 0)
                    {
                        return true;
                    }

                    throw (new Exception("No se pudo insertar tblCustomerCentersAndStores  GroupId = " + customerGroupId + "  CenterId= " + centerId + "  storeId= " + storeId));

                }


            }
            catch (Exception ex)
            {
                ExecutionEvent("Error Guardando la relación Cliente-DC-Grupo   " + ex.Message);
                throw ex;
            }
        }

        /// <summary>
        /// Re-saves each converted order, first creating or activating its standing order when it
        /// belongs to that program. A per-order failure is logged and leaves that entry null in the
        /// returned list; orders that are skipped stay in the list as they were passed in.
        /// </summary>
        public List<SaleOrder> SaveSaleOrders(List<SaleOrder> saleOrders)
        {
            try
            {

                DBManagerSales salesDBManager = new DBManagerSales(jalriNoConnectionString);

                //Standing Orders
                List<SaleStandingOrder> savedSalesStandingOrders = null;
                SaleStandingOrder createdSaleStandingOrder = null;

                int StandingOrdersCount = saleOrders.Where(item => item.SalesProgram == JalriNo.Enums.SalesProgram.StandingOrder).Count();

                if (StandingOrdersCount > 0)
                {
                    // Active standing orders are loaded only when the batch contains standing
                    // orders, so the list stays null otherwise. Each entry is set inactive in
                    // memory and set active again when its order is created or activated below.
                    savedSalesStandingOrders = salesDBManager.GetActiveSaleStandingOrders();
                    //Now all the elements wiil be disabled and the generated ones will be activated lately
                    foreach (SaleStandingOrder so in savedSalesStandingOrders)
                    {
                        so.IsActive = false;
                    }
                }


                string orderNumberString;


                for (int so = 0; so < saleOrders.Count; so++)
                {

                    SaleOrder saleOrderE = saleOrders[so];
                    orderNumberString = null;

                    if (saleOrderE != null && saleOrderE.Lines.Count > 0)
                    {
                        // An order is saved when it is new (Id -1), or when it is not a standing
                        // order due on an earlier weekday than today. If today is Wednesday, a
                        // stored standing order due on Monday is skipped, one due on Friday is
                        // saved, and an order in any other program is saved whatever its day.
                        // Sunday counts as 0.
                        if (saleOrderE.Id == -1 | !(saleOrderE.SalesProgram == JalriNo.Enums.SalesProgram.StandingOrder & (int)saleOrderE.DueDate.DayOfWeek < (int)System.DateTime.Now.DayOfWeek))
                        {

                            orderNumberString = saleOrderE.PONumber.Trim();


                            try
                            {
                                if (saleOrderE.SalesProgram == JalriNo.Enums.SalesProgram.StandingOrder)
                                {
                                    try
                                    {
                                        // The standing order is created or activated with this
                                        // controller's replication horizon; if that throws, the
                                        // failure is logged and the order is left unsaved in the
                                        // list.
                                        createdSaleStandingOrder = salesDBManager.CreateOrActivateSaleStandingOrder(saleOrderE, this.standingOrderReplicationWeeksInAdvance);


                                    }
                                    catch (Exception ex)
                                    {
                                        createdSaleStandingOrder = null;

                                        SaveEventLogItem(EventLogType.Error, "Sale Order", orderNumberString, "Error Creando/Activando Standing Order: " + orderNumberString + " - " + ex.Message);
                                        ExecutionEvent("Error Creando/Activando Standing Order: " + orderNumberString + " - " + ex.Message);

                                    }

                                    if (createdSaleStandingOrder != null)
                                    {
                                        // A standing order already in the loaded list is flagged
                                        // active; a newly created one is added to the list.
                                        SaleStandingOrder ssSTOrder = savedSalesStandingOrders.Where(item => item.Id == createdSaleStandingOrder.Id).FirstOrDefault();
                                        if (ssSTOrder != null)
                                        {
                                            ssSTOrder.IsActive = true;
                                        }
                                        else
                                        {
                                            savedSalesStandingOrders.Add(createdSaleStandingOrder);
                                        }

                                        saleOrderE.SaleStandingOrderId = createdSaleStandingOrder.Id;

                                        // The order is saved only after its standing order id is
                                        // set, so the saved order carries the link.
                                        saleOrderE = SaveSaleOrder(saleOrderE);
                                        saleOrders[so] = saleOrderE;
                                    }
                                }
                                else
                                {
                                    // Orders outside the standing program are saved with no
                                    // standing order link.
                                    saleOrderE.SaleStandingOrderId = null;
                                    saleOrderE = SaveSaleOrder(saleOrderE);
                                    saleOrders[so] = saleOrderE;
                                }
                            }
                            catch (Exception ex)
                            {
                                saleOrderE = null;
                                saleOrders[so] = null;
                                SaveEventLogItem(EventLogType.Error, "Sale Order", orderNumberString, "Error Guardando Orden de venta: " + orderNumberString + " - " + ex.Message);
                                ExecutionEvent("Error Guardando Orden de venta: " + orderNumberString + " - " + ex.Message);
                            }

                            if (saleOrderE != null)
                            {
                                SaveEventLogItem(EventLogType.Information, "Sale Order", saleOrderE.PONumber, "Orden #:" + saleOrderE.Id.ToString("#00000") + " guardada exitosamente.");
                                ExecutionEvent("Orden #:" + saleOrderE.Id.ToString("#00000") + " guardada exitosamente.");
                            }

                        }


                    }

                }

                return saleOrders;
            }
            catch (Exception e)
            {
                throw e;
            }
        }


        /// <summary>
        /// Works on the object returned by DeepClone rather than the caller's order. When JalriNo
        /// already holds an order with the same PO number, program, due date and customer, the
        /// imported values are merged into the stored one; otherwise the copy is saved with the
        /// Released setting.
        /// </summary>
        protected SaleOrder SaveSaleOrder(SaleOrder saleOrder)
        {
            try
            {
                DBManagerSales sDBM = new DBManagerSales(jalriNoConnectionString);

                SaleOrder toSaveOrder = (SaleOrder)saleOrder.DeepClone();
                SaleOrder attemptedOrder = sDBM.GetSaleOrder(toSaveOrder.PONumber, toSaveOrder.SalesProgram, toSaveOrder.DueDate, toSaveOrder.Customer);
                SaleOrder newSaleOrder = null;

                if (attemptedOrder != null)
                {
                    toSaveOrder = this.MergeSaleOrders(toSaveOrder, attemptedOrder);
                }
                else
                {
                    toSaveOrder.Released = this.Released;
                }


                newSaleOrder = sDBM.SaveSaleOrderFixed(toSaveOrder);

                return newSaleOrder;
            }
            catch (Exception e)
            {
                throw e;
            }
        }

        /// <summary>
        /// Starts from a copy of the stored order and takes only operational data from the imported
        /// one: final customer, due and delivery dates, final customer PO number, standing-order
        /// day and link, and line contents. Every other header field keeps its stored value.
        /// </summary>
        protected SaleOrder MergeSaleOrders(SaleOrder importedSaleOrder, SaleOrder savedSaleOrder)
        {
            try
            {
                SaleOrder mergedSaleOrder = (SaleOrder)savedSaleOrder.DeepClone();


                //Operational Information Only
                mergedSaleOrder.FinalCustomerId = importedSaleOrder.FinalCustomerId;
                mergedSaleOrder.DueDate = importedSaleOrder.DueDate;
                mergedSaleOrder.DeliveryDate = importedSaleOrder.DeliveryDate;
                mergedSaleOrder.FinalCustomerPONumber = importedSaleOrder.FinalCustomerPONumber;
                mergedSaleOrder.StandingOrderDayOfWeek = importedSaleOrder.StandingOrderDayOfWeek;
                mergedSaleOrder.SaleStandingOrderId = importedSaleOrder.SaleStandingOrderId;

                SaleOrderLine ssol = null;

                // Lines are matched by ExternalSequenceNumber; unmatched imported lines are
                // appended, and stored lines with no imported counterpart stay unchanged.
                foreach (SaleOrderLine sol in importedSaleOrder.Lines)
                {
                    ssol = FindSaleOrderLine(mergedSaleOrder.Lines, sol);
                    if (ssol != null)
                    {
                        // The stored product and pack are replaced only when the stored line has
                        // no product, or its product has ParentId -1 or is its own parent. For a
                        // stored product with another parent, the pack is updated only when it is
                        // not a combo. For example, a stored product with Id 10 and ParentId 10
                        // takes the imported product and pack, while one with ParentId 5 keeps its
                        // product.
                        if (ssol.Product == null || ssol.Product.ParentId == -1 || ssol.Product.ParentId == ssol.Product.Id)
                        {
                            ssol.Product = sol.Product;
                            ssol.Pack = sol.Pack;
                        }
                        else
                        {
                            if (!ssol.Product.IsCombo)
                            {
                                ssol.Pack = sol.Pack;
                            }
                        }


                        // All remaining fields (labels, codes, comments and prices) always take
                        // the imported values.
                        ssol.PackUnit = sol.PackUnit;

                        ssol.SKU = sol.SKU.ToString();
                        ssol.BoxCode = sol.BoxCode;
                        ssol.Boxes = sol.Boxes;
                        ssol.Comments = sol.Comments;
                        ssol.UPCLabelType = sol.UPCLabelType;
                        ssol.SleeveCode = sol.SleeveCode;
                        ssol.MiscCode = sol.MiscCode;

                        ssol.UPCBox = sol.UPCBox;
                        ssol.UPCText1 = sol.UPCText1;

                        ssol.FoodCode = sol.FoodCode;
                        ssol.ProductName = sol.ProductName;
                        ssol.VendorCode = sol.VendorCode;
                        ssol.Price = sol.Price;
                        ssol.CustomerUnitOfMeasure = sol.CustomerUnitOfMeasure;
                        ssol.CustomerPrice = sol.CustomerPrice;
                        ssol.CostUnit = sol.CostUnit;

                        ssol.UPCProducts = sol.UPCProducts;
                    }
                    else
                    {
                        mergedSaleOrder.Lines.Add(sol);
                    }
                }

                return mergedSaleOrder;
            }
            catch (Exception e)
            {
                throw e;
            }
        }

        /// <summary>
        /// Linear search that returns the first line with the same ExternalSequenceNumber, or null;
        /// when numbers repeat, later lines are never matched.
        /// </summary>
        protected SaleOrderLine FindSaleOrderLine(List<SaleOrderLine> saleOrderLines, SaleOrderLine saleOrderLineToFind)
        {
            try
            {
                foreach (SaleOrderLine sol in saleOrderLines)
                {
                    if (sol.ExternalSequenceNumber == saleOrderLineToFind.ExternalSequenceNumber)
                    {
                        return sol;
                    }
                }

                return null;

            }
            catch (Exception e)
            {
                throw e;
            }


        }

        /// <summary>
        /// Writes one entry to the JalriNo event log, creating a new manager and looking up the
        /// recipient by EventLogRecipientName on each call. Exceptions are rethrown, so a logging
        /// failure also escapes from the catch blocks that call this method.
        /// </summary>
        protected void SaveEventLogItem(JalriNo.Common.BusinessEntities.EventLogType eventType, string category, string source, string message)
        {
            try
            {
                DBManagerCommon dbmc = new DBManagerCommon(jalriNoConnectionString);

                JalriNo.Common.BusinessEntities.EventLogItem EventLog = new JalriNo.Common.BusinessEntities.EventLogItem();
                EventLog.Category = category;
                EventLog.CreatedBy = userFullName;
                // Both timestamps use local time, unlike LastDateModified on lines, which uses
                // UTC.
                EventLog.CreationDate = DateTime.Now;
                EventLog.LogDateTime = DateTime.Now;
                EventLog.EventLogRecipient = dbmc.GetEventLogRecipientByName(this.EventLogRecipientName);
                EventLog.EventType = eventType;
                EventLog.Message = message;
                EventLog.Source = source;
                EventLog.User = userFullName;

                dbmc.SaveEventLogItem(EventLog);
            }
            catch (Exception e)
            {
                throw e;
            }

        }


        /// <summary>
        /// Reads the product settings row. When the row has no ActiveProductModel column, the
        /// standard product model is assumed; otherwise the column's value is converted to an int.
        /// </summary>
        protected int GetActiveProductModel()
        {
            DBManagerSettings settingsTool = new DBManagerSettings(jalriNoConnectionString);
            DataRow dr = settingsTool.GetProductsSettings();

            int apm = 0;

            if (!dr.Table.Columns.Contains("ActiveProductModel"))
            {
                apm = (int)JalriNo.Common.BusinessEntities.ProductModelType.StandardProducts;
            }
            else
            {
                apm = Convert.ToInt32(dr["ActiveProductModel"]);
            }

            return apm;
        }

        #endregion

        #region Event/Delegate Methods

        /// <summary>
        /// Logs sales data layer errors under the Order Builder category, with the product and
        /// flower codes as the source, and forwards the message to ExecutionEvent.
        /// </summary>
        protected void JalreRiaOrdersImporter_ExecutionError(string ProductCode, string FlowerCode, string message)
        {
            SaveEventLogItem(JalriNo.Common.BusinessEntities.EventLogType.Error, "Order Builder", ProductCode + "-" + FlowerCode, message);
            ExecutionEvent(message);

        }

        /// <summary>
        /// Information messages use a fixed source name, since this callback carries no codes.
        /// </summary>
        protected void JalreRiaOrdersImporter_ExecutionInformation(string Message)
        {
            SaveEventLogItem(JalriNo.Common.BusinessEntities.EventLogType.Information, "Order Builder", "TV Orders Builder", Message);
            ExecutionEvent(Message);
        }

        /// <summary>
        /// Progress from the file reader is logged in the same shape as errors, but at Information
        /// level.
        /// </summary>
        protected void JalreRiaOrdersImporter_ExecutionEvent(string ProductCode, string FlowerCode, string message)
        {
            SaveEventLogItem(JalriNo.Common.BusinessEntities.EventLogType.Information, "Order Builder", ProductCode + "-" + FlowerCode, message);
            ExecutionEvent(message);
        }

        #endregion

    }
}
