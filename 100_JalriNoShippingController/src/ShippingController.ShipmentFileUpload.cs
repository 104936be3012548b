/*
 * Checks a batch of shipment-file rows against sales orders before import, then writes the
 * shipment files inside one database transaction. UploadShipmentFiles requires all rows to share
 * one shipment date. It picks a sales program for each row from its PO prefix, resolves an order
 * line for that program and compares box counts, writing each problem to an error table returned
 * by ref. Any alternative order lines it finds along the way are collected and returned when
 * errors exist. GetError formats one error row and IsProductBulk tests product codes for it, while
 * EscapeSql doubles quotes in the hand-built WHERE clauses. CreateNewShipmentFiles loads
 * open-market sale orders, gathers unmatched products, zeroes the listed order shipments and
 * rebuilds them from each serial-line table, committing only if every step succeeds.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Linq;
using JalriNo.BusinessEntities;
using JalriNo.Common.BusinessEntities;
using JalriNo.Common.DataAccess;
using JalriNo.DataAccess;
using JalriNo.Enums;
using JalriNo.ExternalInterfaces.JalreRia;
using JalriNo.Flowers.DataAccess;
using JalriNo.Products.BusinessEntities;

namespace JalriNo.Shipping.Controller
{
    public partial class ShippingController : DBManagerCommon
    {
        #region Public methods
        /// <summary>
        /// Validates every serial-number row and returns the collected optional order-line
        /// candidates only when at least one error was recorded, otherwise null. dtErrorsList is
        /// always replaced by a new table, so whatever the caller passes in is discarded and the
        /// result is read from the ref parameter.
        /// </summary>
        public List<MultiValue<string>> UploadShipmentFiles(DataTable dtShipmentFiles, DataTable dtOrderShipmentFilesSerialNumbers, ref DataTable dtErrorsList)
        {
            DBManagerSales dbmSales = new DBManagerSales(ConnectionString);
            DBManagerFlowers dbmFlowers = new DBManagerFlowers(ConnectionString);
            DBManagerShipping dbmShipping = new DBManagerShipping(ConnectionString);

            Flowers.BusinessEntities.Flower ProductDB;
            SaleOrder saleOrder;
            ThinProduct VASESIZES = new ThinProduct();
            SalesProgram salesProgram = new SalesProgram();

            // The error table's column names (FileName, Customer, PONumber,
            // ExternalSequencesNumber, Boxes, RealBoxes, MessageError) are the ones GetError
            // writes to, so the two must change together.
            dtErrorsList = new DataTable();
            DataRow drErrorsList;
            DataRow[] sdr;

            List<int> lstsaleOrderIdOpenMarket = new List<int>();
            List<MultiValue<string>> lstOpcionalSolutions = new List<MultiValue<string>>();

            bool flowerCreate = false;

            int cBoxesShip = 0;
            int cBoxesDB = 0;
            int orderLineId = 0;
            int orderLineIdByAccountNumber = 0;

            string year = "";
            string coloumbiaCode = "";
            string accountNumber;
            string poNumber = "";
            string externalSequenceNumber;
            string orderShipmentIds = "";
            string messageError = "";
            string whereStatement;

            DayOfWeek dayOfWeek;
            
            List<String> lstOrderShipmentId= new List<string>();
            dtErrorsList.Columns.Add("FileName", Type.GetType("System.String"));
            dtErrorsList.Columns.Add("Customer", Type.GetType("System.String"));
            dtErrorsList.Columns.Add("PONumber", Type.GetType("System.String"));
            dtErrorsList.Columns.Add("ExternalSequencesNumber", Type.GetType("System.String"));
            dtErrorsList.Columns.Add("Boxes", Type.GetType("System.String"));
            dtErrorsList.Columns.Add("RealBoxes", Type.GetType("System.String"));
            dtErrorsList.Columns.Add("MessageError", Type.GetType("System.String"));

            drErrorsList = dtErrorsList.NewRow();

            // Collects each distinct trimmed OrderShipmentId once, both as a list and as a
            // comma-separated string that the database calls below take as their shipment filter.
            foreach (DataRow dr in dtShipmentFiles.Rows)
            { 
                    if (!lstOrderShipmentId.Contains(dr["OrderShipmentId"].ToString().Trim()))
                    {
                        lstOrderShipmentId.Add(dr["OrderShipmentId"].ToString().Trim());
                        orderShipmentIds = orderShipmentIds + dr["OrderShipmentId"].ToString().Trim() + ",";
                    }
            }
            
            // These columns are added to the caller's table, so passing the same table in a second
            // time makes Columns.Add throw a DuplicateNameException.
            dtShipmentFiles.Columns.Add("OpcionalOrderLineId", Type.GetType("System.String"));
            dtShipmentFiles.Columns.Add("OpcionalLineId", Type.GetType("System.String"));
            // Drops the trailing comma, for example "12,15," becomes "12,15". With no rows in
            // dtShipmentFiles the string is empty and Substring with length -1 throws.
            orderShipmentIds = orderShipmentIds.Substring(0, orderShipmentIds.Length-1);
            //validar que todas las fechas sean iguales
            var UniqueItems =                
                (from row in dtOrderShipmentFilesSerialNumbers.Rows.Cast<DataRow>()
                select row["fechaVue"]).Distinct();


            // The fechaVue values are compared as boxed objects, so two rows with the same date
            // pass while any second date stops the whole upload.
            if (UniqueItems.Count() > 1)
            {
                
                // Adds one identical error row per distinct date: two dates give two rows.
                // Customer is left unset on these rows.
                for (int j = 0; j <= UniqueItems.Count() - 1; j++)
                {
                    drErrorsList = dtErrorsList.NewRow();                    
                    drErrorsList["FileName"] = "";
                    drErrorsList["PONumber"] = "";
                    drErrorsList["ExternalSequencesNumber"] = "";
                    drErrorsList["Boxes"] = "";
                    drErrorsList["RealBoxes"] = "";
                    drErrorsList["MessageError"] = "Error. Shipment files contain different shipment dates." ;
                    dtErrorsList.Rows.Add(drErrorsList);                    
                }

                // Returns null even though errors were recorded, so callers must tell success from
                // this failure by the row count of dtErrorsList and not by the return value.
                return null;
            }
            else
                    {
                        // Each row is checked independently, and the counters and orderLineId are
                        // reset first so nothing carries over from the previous row.
                        foreach (DataRow drRealShipmentFiles in dtOrderShipmentFilesSerialNumbers.Rows)
                        {
                            cBoxesShip = 0;
                            cBoxesDB = 0;
                            // -1 is the "no order line found" sentinel that the error checks after
                            // the program blocks rely on.
                            orderLineId = -1;
                            poNumber = drRealShipmentFiles["sopo"].ToString().Trim();
                            accountNumber = drRealShipmentFiles["comercia"].ToString().Trim();
                            externalSequenceNumber = drRealShipmentFiles["item"].ToString().Trim();
                            DateTime DueDate;
                            // Convert.ToDateTime parses with the current culture and throws on an
                            // unparseable date, which aborts the whole validation.
                            DueDate = Convert.ToDateTime(drRealShipmentFiles["FechaVue"].ToString().Trim());
                            year = DueDate.Year.ToString();
                            year = year.Trim();
                            // The first letter of the PO picks the program: empty means Others, S
                            // or D means standing orders, P means stock orders. Any other first
                            // letter gets the initial value of salesProgram on every row.
                            if (poNumber == "")
                                salesProgram = SalesProgram.Others;
                            else if (poNumber.Substring(0, 1) == "S" || poNumber.Substring(0, 1) == "D")
                                salesProgram = SalesProgram.StandingOrder;
                            else if (poNumber.Substring(0, 1) == "P")
                                salesProgram = SalesProgram.StockOrders;
                            else
                                salesProgram = new SalesProgram();
                            
                            #region Programa Otros
                            // The Others program has no order line to match, so it only checks the
                            // product code here and the product lookup further down.
                            if (salesProgram == SalesProgram.Others)
                            {
                                // IsProductBulk returns false only for BR, BQ, BS, CB and BP, so
                                // this error is raised when a row has a non-empty ccod and its
                                // flor is one of those five codes.
                                if (drRealShipmentFiles["ccod"].ToString().Trim() != "" && !IsProductBulk(drRealShipmentFiles["flor"].ToString().Trim()))
                                {
                                    drErrorsList = dtErrorsList.NewRow();
                                    messageError = "The Product " + drRealShipmentFiles["flor"].ToString().Trim() + drRealShipmentFiles["variedad"].ToString().Trim();
                                    messageError = messageError + "-" + drRealShipmentFiles["ccod"].ToString().Trim();
                                    messageError += " not is Bulk";
                                    dtErrorsList.Rows.Add(GetError(drRealShipmentFiles, drErrorsList, messageError, null, null));
                                }
                            }
                            #endregion
                            #region Programa de pedidos continuos
                            else if (salesProgram == SalesProgram.StockOrders)
                            {
                                // Stock orders are looked up as SalesProgram 0 within the due-date
                                // year. Account and PO are quote-escaped, while the item goes
                                // through Convert.ToInt32, which throws FormatException on a
                                // non-numeric item.
                                whereStatement = @"tblOrders.SalesProgram=0 AND tblCustomers.AccountNumber = '" + EscapeSql(accountNumber) + "' AND tblOrders.PONumber = '" + EscapeSql(poNumber) + "' AND tblOrderLines.ExternalSequenceNumber = " + Convert.ToInt32(externalSequenceNumber) + " AND Year(tblOrders.DueDate) = '" + year.Trim() + "'";
                                orderLineId = dbmShipping.GetSaleOrderLine(whereStatement.Trim());
                                // The outer test already requires -1, so the inner condition is
                                // always true and the fallback below runs exactly when the year
                                // lookup found nothing.
                                if (orderLineId == -1)
                                    if (!AvailableBoxes(orderLineId, "") || orderLineId == -1)
                                    {
                                        // When an OrderLineIdResolved column is present, the first
                                        // row in the table matching account, PO and item supplies
                                        // the id, and that id replaces the -1 from the lookup.
                                        if (dtOrderShipmentFilesSerialNumbers.Columns.IndexOf("OrderLineIdResolved") != -1)
                                        {
                                            orderLineId = Convert.ToInt32(dtOrderShipmentFilesSerialNumbers.Select("comercia = '" + accountNumber + "' AND sopo = '" + poNumber + "' AND item = " + Convert.ToInt32(externalSequenceNumber))[0]["OrderLineIdResolved"].ToString());
                                        }
                                        // A resolved id of 0 turns the row into an Others row. It
                                        // then skips the "Not exist PO" error and goes to the bulk
                                        // and product checks instead.
                                        if (orderLineId == 0)
                                        {
                                            salesProgram = SalesProgram.Others;
                                            orderLineId = -1;
                                            if (drRealShipmentFiles["ccod"].ToString().Trim() != "" && !IsProductBulk(drRealShipmentFiles["flor"].ToString().Trim()))
                                            {
                                                drErrorsList = dtErrorsList.NewRow();
                                                messageError = "The Product " + drRealShipmentFiles["flor"].ToString().Trim() + drRealShipmentFiles["variedad"].ToString().Trim();
                                                messageError = messageError + "-" + drRealShipmentFiles["ccod"].ToString().Trim();
                                                messageError += " not is Bulk";
                                                dtErrorsList.Rows.Add(GetError(drRealShipmentFiles, drErrorsList, messageError, null, null));
                                            }
                                        }
                                        else
                                        {
                                            // Builds a window from the Sunday on or before DueDate
                                            // to the following Saturday. For a Wednesday (dow 3),
                                            // sunday is DueDate-3 and monday is DueDate+3.
                                            int currentDayOfWeek = (int)DueDate.DayOfWeek;
                                            DateTime sunday = DueDate.AddDays(-1 * currentDayOfWeek);
                                            DateTime monday = DueDate.AddDays(6 - currentDayOfWeek);
                                            dayOfWeek = DueDate.DayOfWeek;
                                            // Widens the window by a week on each side, so the
                                            // Wednesday example spans DueDate-10 to DueDate+10,
                                            // which is three Sunday-to-Saturday weeks.
                                            sunday = sunday.AddDays(-7);
                                            monday = monday.AddDays(7);
                                            whereStatement = @"tblOrders.SalesProgram=0 AND tblCustomers.AccountNumber = '" + EscapeSql(accountNumber) + "' AND tblOrders.PONumber = '" + EscapeSql(poNumber) + "' AND tblOrderLines.ExternalSequenceNumber = " + Convert.ToInt32(externalSequenceNumber);
                                            whereStatement = whereStatement + " AND tblOrders.DueDate >= '" + sunday.ToShortDateString() + " 00:00' AND tblOrders.DueDate <= '" + monday.ToShortDateString() + " 23:59'";
                                            // Only adds candidates to lstOpcionalSolutions and
                                            // leaves orderLineId unchanged, so a row still at -1
                                            // here gets the "Not exist PO" error below.
                                            GetOpcionalOrderLineIds(whereStatement, ref lstOpcionalSolutions, orderShipmentIds);
                                        }
                                    }
                            }
                            #endregion
                            #region Programa Programa Standing orders
                            else if (salesProgram == SalesProgram.StandingOrder)
                            {
                                    // Standing orders start unresolved on every row and try the
                                    // resolved column before any database lookup.
                                    orderLineId = -1;
                                    if (dtOrderShipmentFilesSerialNumbers.Columns.IndexOf("OrderLineIdResolved") != -1)
                                {
                                    orderLineIdByAccountNumber = Convert.ToInt32(dtOrderShipmentFilesSerialNumbers.Select("comercia = '" + accountNumber + "' AND sopo = '" + poNumber + "' AND item = " + Convert.ToInt32(externalSequenceNumber))[0]["OrderLineIdResolved"].ToString());
                                    if (orderLineIdByAccountNumber != -1)
                                    {
                                        orderLineId = orderLineIdByAccountNumber;
                                    }
                                }
                                // Runs only when no usable resolved id was found above.
                                if (orderLineId == -1)
                                    {
                                    // This filter uses the unprefixed CustomerCode, PONumber and
                                    // ExternalSequenceNumber columns that
                                    // GetOpcionalStandingOrderLineIds queries, not the joined
                                    // tblOrders names used elsewhere.
                                    whereStatement = @"CustomerCode = '" + EscapeSql(accountNumber) + "' AND PONumber = '" + EscapeSql(poNumber) + "' AND ExternalSequenceNumber = " + Convert.ToInt32(externalSequenceNumber);
                                    // GetOpcionalStandingOrderLineIds may set orderLineId through
                                    // ref and add candidates. A false result sends the row on to
                                    // the date-window lookup.
                                    if (!GetOpcionalStandingOrderLineIds(whereStatement, ref lstOpcionalSolutions, ref orderLineId, orderShipmentIds))
                                        {
                                        // Unlike the stock-order path, this window covers only
                                        // DueDate's own Sunday-to-Saturday week and does not
                                        // filter on SalesProgram.
                                        int currentDayOfWeek = (int)DueDate.DayOfWeek;
                                        DateTime sunday = DueDate.AddDays(-1 * currentDayOfWeek);
                                        DateTime monday = DueDate.AddDays(6 - currentDayOfWeek);                                        
                                        whereStatement = @"tblCustomers.AccountNumber = '" + EscapeSql(accountNumber) + "' AND tblOrders.PONumber = '" + EscapeSql(poNumber) + "' AND tblOrderLines.ExternalSequenceNumber = " + Convert.ToInt32(externalSequenceNumber);

                                        whereStatement = whereStatement + " AND tblOrders.DueDate >= '" + sunday.ToShortDateString() + " 00:00' AND tblOrders.DueDate <= '" + monday.ToShortDateString() + " 23:59'";
                                        orderLineId = dbmShipping.GetSaleOrderLine(whereStatement.Trim());
                                        // Falls back when no line was found or the found line has
                                        // no available boxes according to AvailableBoxes.
                                        if (!AvailableBoxes(orderLineId, "") || orderLineId == -1)
                                        {
                                            if (dtOrderShipmentFilesSerialNumbers.Columns.IndexOf("OrderLineIdResolved") != -1)
                                            {
                                                // Reaching this point means any resolved value for
                                                // this row was already -1 at the earlier check, so
                                                // orderLineId keeps what GetSaleOrderLine returned.
                                                orderLineIdByAccountNumber = Convert.ToInt32(dtOrderShipmentFilesSerialNumbers.Select("comercia = '" + accountNumber + "' AND sopo = '" + poNumber + "' AND item = " + Convert.ToInt32(externalSequenceNumber))[0]["OrderLineIdResolved"].ToString());
                                                if (orderLineIdByAccountNumber != -1)
                                                {
                                                    orderLineId = orderLineIdByAccountNumber;
                                                }
                                            }
                                            else
                                            {
                                                       // Reuses the variables declared above. monday still
                                                       // holds the Saturday of DueDate's week, so the
                                                       // AddDays(0) calls leave both ends as they were.
                                                       currentDayOfWeek = (int)DueDate.DayOfWeek;
                                                       sunday = DueDate.AddDays(-1 * currentDayOfWeek);
                                                       sunday = sunday.AddDays(0);
                                                       monday = monday.AddDays(0);
                                                       whereStatement = @"CustomerCode = '" + EscapeSql(accountNumber) + "' AND PONumber = '" + EscapeSql(poNumber) + "' AND ExternalSequenceNumber = " + Convert.ToInt32(externalSequenceNumber);
                                                       // Runs the same standing-order query as before. A
                                                       // true result may supply orderLineId through ref.
                                                       if (!GetOpcionalStandingOrderLineIds(whereStatement, ref lstOpcionalSolutions, ref orderLineId, orderShipmentIds))
                                                       {
                                                           currentDayOfWeek = (int)DueDate.DayOfWeek;
                                                           sunday = DueDate.AddDays(-1 * currentDayOfWeek);
                                                           // Widens to one week either side of DueDate's week,
                                                           // as in the stock-order path, and only gathers
                                                           // candidates without setting orderLineId.
                                                           sunday = sunday.AddDays(-7);
                                                           monday = monday.AddDays(7);
                                                           whereStatement = @"tblCustomers.AccountNumber = '" + EscapeSql(accountNumber) + "' AND tblOrders.PONumber = '" + EscapeSql(poNumber) + "' AND tblOrderLines.ExternalSequenceNumber = " + Convert.ToInt32(externalSequenceNumber);
                                                           whereStatement = whereStatement + " AND tblOrders.DueDate >= '" + sunday.ToShortDateString() + " 00:00' AND tblOrders.DueDate <= '" + monday.ToShortDateString() + " 23:59'";
                                                           GetOpcionalOrderLineIds(whereStatement, ref lstOpcionalSolutions, orderShipmentIds);
                                                       }
                                            }

                                        }
                                    }
                                }
                            }
                            #endregion


                            // Others rows never get this error because they have no order line to
                            // find.
                            if (orderLineId == -1 && salesProgram != SalesProgram.Others)
                            {
                                drErrorsList = dtErrorsList.NewRow();
                                messageError = "Not exist PO #: " + poNumber.Trim() + " item: " + externalSequenceNumber.ToString() + " Due Date: " + DueDate.ToShortDateString();
                                dtErrorsList.Rows.Add(GetError(drRealShipmentFiles, drErrorsList, messageError, null, null));
                            }
                            else if (orderLineId != -1)
                            {
                                // GetBoxesPendig returns the boxes still pending on the line for
                                // these shipments. Its absolute value is compared with the boxes
                                // the files claim.
                                cBoxesShip = Math.Abs(dbmShipping.GetBoxesPendig(orderLineId, orderShipmentIds));
                                // Sums ncajas over every file row for the same PO, item and
                                // account, so one order line split across several files is counted
                                // once in total.
                                DataRow[] boxesInShipmentFiles = dtOrderShipmentFilesSerialNumbers.Select("sopo = '" + poNumber.ToString() + "' AND Item = '" + externalSequenceNumber.ToString() + "' AND comercia = '" + accountNumber + "'");
                                cBoxesDB = 0;
                                if (boxesInShipmentFiles.Length > 0 && boxesInShipmentFiles != null)
                                {
                                    for (int i = 0; i <= boxesInShipmentFiles.Length - 1; i++)
                                        cBoxesDB += Convert.ToInt32(boxesInShipmentFiles[i]["ncajas"].ToString());
                                }
                                // Example: 10 pending boxes and 12 in the files gives an error
                                // showing Boxes 10 and RealBoxes 12. Equal or fewer boxes pass.
                                if (cBoxesShip < cBoxesDB || orderLineId == -1)
                                {
                                    drErrorsList = dtErrorsList.NewRow();
                                    if (orderLineId != -1)
                                        messageError = "The total amount of boxes surpasses the total amount of available boxes";
                                    else
                                        messageError =  "Not exist PO #:" + poNumber.Trim() + " item: " + externalSequenceNumber.ToString();
                                    dtErrorsList.Rows.Add(GetError(drRealShipmentFiles, drErrorsList, messageError, cBoxesShip, cBoxesDB));
                                }
                            }
                            // Rows that started as Others and stock rows turned into Others above
                            // must map flor+variedad to an existing flower.
                            if (salesProgram == SalesProgram.Others) {
                                coloumbiaCode = drRealShipmentFiles["flor"].ToString().Trim() + drRealShipmentFiles["variedad"].ToString().Trim();
                                ProductDB = new Flowers.BusinessEntities.Flower();
                                // The product is looked up by flor+variedad as its integration
                                // code. Concatenating, say, flor "RO" and variedad "FRE" gives
                                // "ROFRE".
                                ProductDB = dbmFlowers.GetFlowerFromJalreRiaIntegrationCode(coloumbiaCode, null);
                                if (ProductDB ==null  )
                            {
                                flowerCreate = false;
                                // When no flower exists, the row is still accepted if an
                                // open-market sale order tied to these shipments has a line whose
                                // VendorCode equals the same code.
                                lstsaleOrderIdOpenMarket = dbmShipping.GetSaleOrderIdOpenMarket(orderShipmentIds.Trim());
                                saleOrder = new SaleOrder();
                                if (lstsaleOrderIdOpenMarket != null)
                                {
                                    foreach (int saleOrderId in lstsaleOrderIdOpenMarket)
                                    {
                                        saleOrder = dbmSales.GetSaleOrder(saleOrderId);
                                        if (saleOrder != null)
                                        {
                                            // The first sale order with a matching line ends the
                                            // search.
                                            List<SaleOrderLine> lstSaleOrderLine = saleOrder.Lines.Where(line => line.VendorCode == coloumbiaCode).ToList();
                                            if (lstSaleOrderLine.Count > 0)
                                            {
                                                flowerCreate = true;
                                                break;
                                            }
                                        }

                                    }
                                }
                                if (ProductDB == null && !flowerCreate)
                                {
                                    drErrorsList = dtErrorsList.NewRow();
                                    messageError = "Unable to create Product  " + drRealShipmentFiles["flor"].ToString().Trim() + drRealShipmentFiles["variedad"].ToString().Trim();
                                    messageError = messageError + "-" + drRealShipmentFiles["ccod"].ToString().Trim() + ".";
                                    dtErrorsList.Rows.Add(GetError(drRealShipmentFiles, drErrorsList, messageError, null, null));                                    
                                }
                            }
                        }
                    }

                    // Errors produce the candidate list, which may be empty. No errors produce
                    // null.
                    if (dtErrorsList.Rows.Count > 0) return lstOpcionalSolutions;
                    else return null;
            }           
        }

        /// <summary>
        /// Fills drError from one file row and returns the same DataRow. The caller still has to
        /// add it to the error table.
        /// </summary>
        public DataRow GetError(DataRow drRealShipmentFiles, DataRow drError, string messageError, int? boxesPendig, int? realBoxes)
        {

            DateTime date;
            string Dueday;
            string duemonth;
            string poNumber = "", accountNumber = "";
            string realFileName = "";
            string lot = "", yearfile = "";
            string externalSequenceNumber = "";
            char[] delimiterChars = { '/' };

            poNumber = drRealShipmentFiles["sopo"].ToString().Trim();
            accountNumber = drRealShipmentFiles["comercia"].ToString().Trim();            
            lot = drRealShipmentFiles["vuelo"].ToString().Trim();
            // fechafin is read only through this conversion, and a null or unparseable value
            // throws here.
            date = Convert.ToDateTime(drRealShipmentFiles["fechafin"]);
            realFileName = drRealShipmentFiles["dimemp"].ToString().Trim();
            externalSequenceNumber = drRealShipmentFiles["item"].ToString().Trim();
            DateTime DueDate;
            DueDate = Convert.ToDateTime(drRealShipmentFiles["fechavue"].ToString());
            // Splitting the short date on '/' assumes a month/day/year culture pattern: dates[0]
            // is taken as the month and dates[1] as the day.
            string[] dates = DueDate.ToShortDateString().Split(delimiterChars);
            yearfile = DueDate.Year.ToString();
            // Keeps only the last digit of the year.
            yearfile = yearfile.Substring(yearfile.Length - 1, 1);
            // A numeric format such as {0:000} has no effect on a string argument, so duemonth is
            // the month text unchanged, for example "3" and not "003".
            duemonth = string.Format("{0:000}", dates[0].ToString());
            Dueday = string.Format("{0:000}", dates[1].ToString());
            // With year digit 5, month 3 and day 7 the name is dimemp + "537N.TO" + vuelo.
            drError["FileName"] = realFileName + yearfile + duemonth + dates[1].ToString() + "N.TO" + lot;
            drError["Customer"] = accountNumber;
            drError["PONumber"] = poNumber.Trim();
            drError["ExternalSequencesNumber"] = externalSequenceNumber.Trim();
            drError["MessageError"] = messageError.Trim();
            // Dashes fill both box columns when no counts are given, which is how every error
            // except the box-count error is built.
            if (!boxesPendig.HasValue && !realBoxes.HasValue)
            {
                drError["Boxes"] = "-";
                drError["RealBoxes"] = "-";
            }
            else
            {
                drError["Boxes"] = boxesPendig;
                drError["RealBoxes"] = realBoxes;
            }

            return drError;
        }

        /// <summary>
        /// Returns true for every code except the five listed, including an empty string.
        /// </summary>
        public bool IsProductBulk(string flor)
        {
            if (flor != "BR" && flor != "BQ" && flor != "BS" && flor != "CB" && flor != "BP")
                return true;
            else
                return false;
        }

        /// <summary>
        /// Writes every serial-line table in one transaction. Returns false when zeroing the order
        /// shipments fails, and rethrows any other failure after rolling back.
        /// </summary>
        public bool CreateNewShipmentFiles(List<DataTable> dtsSerialShipmentLines, String orderShipmentIds, String userFullName, DataTable dtOpcionalSulutions)
        {
            bool ShipmentFilesCreate = false;
            SqlConnection sqlConn = new SqlConnection(this.ConnectionString);
            SqlTransaction sqlTran = null;
            SqlCommand command = new SqlCommand();
            sqlConn = new SqlConnection(ConnectionString);
            command = new SqlCommand();
            // The connection is opened and the transaction started before the try block, so a
            // failure here propagates with nothing to roll back.
            sqlConn.Open();
            sqlTran = sqlConn.BeginTransaction();
            command.Connection = sqlConn;
            command.CommandType = CommandType.Text;

            try
                   {

                DBManagerSales dbmSales = new DBManagerSales(ConnectionString);
                DBManagerShipping dbmShipping = new DBManagerShipping(ConnectionString);

                List<SaleOrder> lstSaleOrders = new List<SaleOrder>();
                List<ThinProduct> lstThProduct = new List<ThinProduct>();
                List<int> lstsaleOrderIdOpenMarket = new List<int>();
                SaleOrder saleOrder = new SaleOrder();
                List<ThinOrderShipment> lstShipments = new List<ThinOrderShipment>();

                // These open-market sale orders are loaded once and shared by the product matching
                // and by every CrearOrderShimpmentFromSerialFiles call.
                lstsaleOrderIdOpenMarket = dbmShipping.GetSaleOrderIdOpenMarket(orderShipmentIds.Trim());
                if (lstsaleOrderIdOpenMarket != null)
                {
                    foreach (int saleOrderId in lstsaleOrderIdOpenMarket)
                    {
                        saleOrder = dbmSales.GetSaleOrder(saleOrderId);
                        if (saleOrder != null)
                            lstSaleOrders.Add(saleOrder);
                    }
                }

                // dtProductCreate is a class field that is rebuilt on each call, and
                // GetThinProductsNotMatch fills it through ref.
                dtProductCreate = new DataTable();
                dtProductCreate.Columns.Add("ShipmentName", Type.GetType("System.String"));
                dtProductCreate.Columns.Add("Customer", Type.GetType("System.String"));
                dtProductCreate.Columns.Add("PONumber", Type.GetType("System.String"));
                dtProductCreate.Columns.Add("Item", Type.GetType("System.String"));
                dtProductCreate.Columns.Add("RecipeId", Type.GetType("System.String"));
                dtProductCreate.Columns.Add("Consecutive", Type.GetType("System.String"));                
                        lstShipments = new List<ThinOrderShipment>();
                        //Se trae un listado con todos los vuelos para validar que no se suba dos veces la misma información
                        lstShipments = GetAllShipmentsByshipmentDate(dtsSerialShipmentLines[0].Rows[0]);

                        foreach (DataTable dtsSerialShipmentLine in dtsSerialShipmentLines)
                {
                    // Copies the table with untyped columns, which DataColumn(name) creates as
                    // strings, before passing it to GetThinProductsNotMatch.
                    DataTable dt = new System.Data.DataTable();
                    foreach (DataColumn column in dtsSerialShipmentLine.Columns)
                        dt.Columns.Add(new DataColumn(column.ColumnName));
                    foreach (System.Data.DataRow sdr in dtsSerialShipmentLine.Rows)
                        dt.ImportRow(sdr);
                    // Each table's unmatched products are appended to the productsNotMatch field,
                    // which is then handed to every per-table write below.
                    lstThProduct = GetThinProductsNotMatch(ref dtProductCreate, dt, lstSaleOrders);
                    if (lstThProduct != null)
                    {
                        foreach (ThinProduct thProduct in lstThProduct)
                            productsNotMatch.Add(thProduct);
                    }
                }
                        // The transaction is attached to command only here. The manager objects
                        // used above work from the connection string and not from this command.
                        command.Transaction = sqlTran;
                        // CommandTimeout is in seconds, so each command may run up to 800 seconds.
                        command.CommandTimeout = 800;
                        // Resets the listed order shipments before they are rebuilt. A failure
                        // rolls back, and the finally block still closes the connection.
                        if (!dbmShipping.UpdateOrderShipmentToZero(orderShipmentIds, command))
                {
                    sqlTran.Rollback();
                    return false;
                }
                        
                        foreach (DataTable dtsSerialShipmentLine in dtsSerialShipmentLines)
                {
                            // Turning a false result into an exception sends it through the catch
                            // block, so any single table failing undoes all of them.
                            if (!CrearOrderShimpmentFromSerialFiles(dtsSerialShipmentLine, orderShipmentIds, lstSaleOrders, userFullName, 
                                                                    dtProductCreate, productsNotMatch, command, dtOpcionalSulutions, lstShipments))
                    throw new Exception();
                }

                ShipmentFilesCreate = true;
                sqlTran.Commit();
            }
            catch (Exception ex)
            {
                sqlTran.Rollback();
                throw ex;
            }
            finally
            {
                // Runs on commit, on the early return and on an exception, so the connection is
                // always closed.
                command.Connection.Close();
                command.Connection.Dispose();
                command.Dispose();
            }

            return ShipmentFilesCreate;
        }

        #endregion

        /// <summary>
        /// Doubles single quotes so account and PO values stay inside their quoted SQL literals.
        /// Null is returned unchanged.
        /// </summary>
        private static string EscapeSql(string value)
        {
            return value == null ? null : value.Replace("'", "''");
        }

    }
}
