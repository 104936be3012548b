/*
 * Turns serial-file rows into shipment serial numbers and new standing sale orders. It matches
 * serial rows against existing sale order lines and looks up or creates products for the rows that
 * stay unmatched. It also merges candidate order lines into option lists and numbers order lines.
 * For shipment files, CreateCostShipmentFiles reads each file, AddBoxCostToFile fills a Costo
 * column, and CreateFileFreeTable writes the result back as a FoxPro free table.
 * SendRealShipmentFiles calls SendRealShipmentFile per shipment, which uses AddKeyKey_despacho to
 * link the two tables and sends them as XML to stored procedures on a second database.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using JalriNo.Common.DataAccess;
using JalriNo.DataAccess;
using System.Data;
using JalriNo.ExternalInterfaces.JalreRia;
using JalriNo.BusinessEntities;
using System.Xml.Serialization;
using System.Configuration;
using GrDLC = JalriNo.ExternalInterfaces.JalreRia;
using System.Data.SqlClient;
using System.Data.Common;
using System.IO;
using WFTools = JalriNo.Tools;
using WFTes = JalriNo.Tools.SystemData;
using WFBusinessEntities = JalriNo.BusinessEntities;
using SystemDataTOs = JalriNo.Tools.SystemData.DataTOs;
using JalriNo.Enums;

namespace JalriNo.Shipping.Controller
{
    public partial class ShippingController : DBManagerCommon
    {
        /// <summary>
        /// Copies one serial-file row into a new serial-number entity. Id and OrderShipmentLineId
        /// start at -1, so the entity is not yet linked to any shipment line. linea and ncajas must
        /// hold integers and equ_full a number in the current culture, or Convert throws. Every
        /// text field is trimmed, and a blank tipo gives an empty SerialNumberItem.
        /// </summary>
        private JalriNo.BusinessEntities.ThinOrderShipmentLinesSerialNumber CreateNewShipmentSerialNumbers(System.Data.DataRow drSerialFile)
        {
            JalriNo.BusinessEntities.ThinOrderShipmentLinesSerialNumber serialsNumber = new ThinOrderShipmentLinesSerialNumber();

            serialsNumber.Id = -1;
            serialsNumber.OrderShipmentLineId = -1;
            serialsNumber.SerialNumber = drSerialFile["serialcaj"].ToString().Trim();
            serialsNumber.Consecutive = drSerialFile["consecu"].ToString().Trim();
            serialsNumber.LineNumber = Convert.ToInt32(drSerialFile["linea"].ToString().Trim());
            serialsNumber.ExtraSerialNumber = drSerialFile["item"].ToString().Trim();
            serialsNumber.Boxes = Convert.ToInt32(drSerialFile["ncajas"].ToString().Trim());
            serialsNumber.FullBoxes = Convert.ToDouble(drSerialFile["equ_full"].ToString().Trim());
            serialsNumber.AWBNumber = drSerialFile["awb"].ToString().Trim();
            if ((drSerialFile["tipo"] != null) && (drSerialFile["tipo"].ToString().Trim() != ""))
                serialsNumber.SerialNumberItem = drSerialFile["tipo"].ToString().Trim();
            else serialsNumber.SerialNumberItem = "";
            serialsNumber.AirwaybillArrivalOrder = drSerialFile["aao"].ToString().Trim();
            serialsNumber.MasterAWBNumber = drSerialFile["guiam"].ToString().Trim();
            serialsNumber.HomeAWBNumber = drSerialFile["guia"].ToString().Trim();
                      
            return serialsNumber;
            
        }

        /// <summary>
        /// Builds an unsaved, released standing order with a single line for the customer whose
        /// account is in comercia. It returns null when GetThinCustomer finds no customer, before
        /// any date work is done.
        /// </summary>
        private SaleOrder CreateNewSaleOrder(System.Data.DataRow drSerialFile)
        {
            DBManagerSales oManagerSales = new DBManagerSales(ConnectionString);
            DBManagerCustomers oManagerCustomer = new DBManagerCustomers(ConnectionString);
            DBManagerSettings oManagerSettings = new DBManagerSettings(connectionString);
            DataRow drSetting;
            DateTime shipmentDate = DateTime.Now.Date;
            SaleOrder saleOrder = new SaleOrder();
            ThinCustomer customer = new ThinCustomer();
            SaleOrderLine line = new SaleOrderLine();

            drSetting = DBManagerSettings.GetProductionSettings();
            string accountNumber;
            // The number of days the fulfillment date is placed before the computed shipment date,
            // read from the production settings row.
            int daysBeforeFulfillmentDate = Convert.ToInt32 (drSetting["DaysBeforeFulfillmentDate"].ToString().Trim());
            int day = 1;
            int saleOrderId = -1;
                  
            drSetting = DBManagerSettings.GetProductionSettings();

            accountNumber = drSerialFile["comercia"].ToString().Trim();
            customer = oManagerCustomer.GetThinCustomer(accountNumber);

            saleOrder.Released = true;
            if (customer == null) return null;
            else
            {
                saleOrder.Customer = new ThinCustomer();
                saleOrder.Customer = customer;

                // The PO number is "P", then the account number, then the two-digit day, two-digit
                // month and last two digits of the current year. For example, account 123 on day 5
                // of month 3 gives P1230503 followed by the year digits.
                saleOrder.PONumber = "P" + customer.AccountNumber + DateTime.Now.Day.ToString("#00") + DateTime.Now.Month.ToString("#00") + DateTime.Now.Year.ToString().Substring(2, 2);
                saleOrder.SalesProgram = SalesProgram.StandingOrder;
                saleOrder.CutoffTime = "00:00";
                // DayOfWeek counts Sunday as 0, so subtracting its value steps back to the Sunday
                // that starts the current week. For example, on a Wednesday (3) it steps back
                // three days. On a Sunday the initial value, today's date, is kept.
                if ((DateTime.Now.DayOfWeek) != DayOfWeek.Sunday)
                {
                    //calcular el domingo de la semana
                    shipmentDate = DateTime.Now.AddDays(Convert.ToInt32(DateTime.Now.DayOfWeek) * -1);
                }
                // dia is an offset from that Sunday, and 7 is mapped to 0, so both 0 and 7 mean
                // the Sunday itself. From the Sunday, dia 2 gives the Tuesday of the same week.
                day = Convert.ToInt32(drSerialFile["dia"].ToString().Trim());
                shipmentDate = shipmentDate.AddDays(day == 7 ? 0 : day);
                // AddDays on DateTime.Now keeps the time of day, so the time is cut off here
                // before the fulfillment and delivery dates are derived.
                shipmentDate = shipmentDate.Date;
                // The fechafin text is compared with the string form of 12/30/1899 midnight. That
                // value is treated as an empty date, and DueDate then falls back to today.
                if (drSerialFile["fechafin"].ToString().Trim() != "12/30/1899 12:00:00 AM")
                {
                    // The date is rebuilt from its year, month and day parts, so any time part in
                    // fechafin is dropped.
                    saleOrder.DueDate = Convert.ToDateTime(string.Format("{0:yyyy}", drSerialFile["fechafin"]) + "-" + string.Format("{0:MM}",drSerialFile["fechafin"]) + "-" + string.Format("{0:dd}",drSerialFile["fechafin"]));
                }
                else
                    saleOrder.DueDate = DateTime.Now.Date;
                // With a setting of 2 and a Tuesday shipment date, the fulfillment date is the
                // Sunday before.
                saleOrder.FulFillmentDate = shipmentDate.AddDays(daysBeforeFulfillmentDate * -1);
                saleOrder.DeliveryDate = shipmentDate;
                // This is fixed at 1 whatever value dia held.
                saleOrder.StandingOrderDayOfWeek = 1;
                saleOrder.Carrier = new ThinCarrier();
                saleOrder.CreatedBy = UserFullName;
                saleOrder.Id = saleOrderId;
                // The line is created with the order's Id, which is still -1 because the order has
                // not been saved.
                line = CreateThinSaleOrderLine(saleOrder.Id, drSerialFile);
                saleOrder.Lines.Add(line);
                return saleOrder;
            }
           
        }

        /// <summary>
        /// Works in two passes over dtSerialFiles. The first pass removes every row that matches an
        /// existing sale order line, chosen by the sales program the sopo value implies. The second
        /// pass sorts the remaining rows, gets or creates a product for each, appends one row per
        /// product to dtProductsCreate and returns the products in the same order.
        /// </summary>
        private List<JalriNo.Products.BusinessEntities.ThinProduct> GetThinProductsNotMatch(ref DataTable dtProductsCreate, DataTable dtSerialFiles, List<SaleOrder> saleOrdersOM)
        {
            int pack;
            string customer;
            DateTime dueDate;
            DBManagerShipping managerShipping = new DBManagerShipping(ConnectionString);
            JalriNo.Products.DataAccess.DBManagerProducts managerProduct = new JalriNo.Products.DataAccess.DBManagerProducts(ConnectionString);
            object obj;
            System.Data.DataRow drSerialFile;
            System.Data.DataRow drProductCreate = null;
            List<int> saleOrderIds;
            List<JalriNo.Products.BusinessEntities.ThinProduct> lstProducts = new List<JalriNo.Products.BusinessEntities.ThinProduct>();
            JalriNo.Products.BusinessEntities.ThinProduct thinProduct;
            SalesProgram salesProgram = SalesProgram.BasicProgram;
            DateTime date, dateFrom, dateTo;
            DayOfWeek weeDay;
            string whereStr, flower, variety, pUBoxSizeCode, operation, code, boxType, container, sleeve, food, clrLabel, label;
            int productId, id, purchaseorder, updated, lineInOrder;
            string whereSqlString;
            string pathFileProduct = ConfigurationManager.AppSettings["bridezoFilePath"];
            
            // The loop bound is re-read on every pass because matched rows are removed from the
            // table inside the loop.
            for (int i = 0; i <= dtSerialFiles.Rows.Count - 1; i++ )
            {
                drSerialFile = dtSerialFiles.Rows[i];
                
                // Check if the saleOrderLine exists
                updated = -1;

                whereStr = drSerialFile["sopo"].ToString().Trim();
                boxType = drSerialFile["tipcaja"].ToString().Trim();
                customer = drSerialFile["comercia"].ToString().Trim();
                pUBoxSizeCode = drSerialFile["codcaja"].ToString().Trim();
                pack = Convert.ToInt32(drSerialFile["unitporcaj"].ToString().Trim());
                purchaseorder = Convert.ToInt32(drSerialFile["ncajas"].ToString().Trim());

                // Item holds the line's ExternalSequenceNumber in the order. A blank Item matches
                // line number 0.
                if (drSerialFile["Item"].ToString().Trim() != "")
                {
                    id = Convert.ToInt32(drSerialFile["Item"].ToString().Trim());
                    lineInOrder =  id;
                }
                else lineInOrder = 0;

                // FechaVue gives the year for basic-program matches and the week for week-program
                // matches. A fechafin that fails to convert falls back to FechaVue for the
                // standing-order day match.
                date = Convert.ToDateTime(drSerialFile["FechaVue"].ToString().Trim());
                try
                {
                    dueDate = Convert.ToDateTime(drSerialFile["fechafin"].ToString());
                }
                catch
                {
                    dueDate = Convert.ToDateTime(drSerialFile["FechaVue"].ToString().Trim());
                }
                // operation holds the flight date's year as text, for example "2024", and is
                // compared with the year of the order's DueDate.
                id = date.Year;
                operation = id.ToString().Trim();

                // The first letter of sopo picks the program: empty means standing order, S or D
                // means week program, and P means basic program. Any other first letter gets the
                // initial value of salesProgram, the basic program, on every row.
                if (whereStr == "") salesProgram = SalesProgram.StandingOrder;  // standing orders
                else
                    if (whereStr.Substring(0, 1) == "S" | whereStr.Substring(0, 1) == "D") salesProgram = SalesProgram.WeekProgram;  //week program 
                    else
                        if (whereStr.Substring(0, 1) == "P") salesProgram = SalesProgram.BasicProgram;  // other orders with ponumbers
                        else salesProgram = SalesProgram.BasicProgram;
                switch (salesProgram)
                {
                    case SalesProgram.BasicProgram:

                        // Single quotes in the PO number and account are doubled so they stay
                        // inside the SQL string literals. Only orders with SalesProgram 0 are
                        // matched here.
                        whereSqlString = "tblOrders.SalesProgram=0 " +
                                        "AND tblOrders.PONumber = '" + whereStr.Replace("'", "''") +
                                        "' AND tblOrderLines.ExternalSequenceNumber = " + lineInOrder +
                                        " AND tblCustomers.AccountNumber = '" + customer.Replace("'", "''") +
                                        "' AND Year(tblOrders.DueDate) = '" + operation.Trim() + "'";

                        // The row counts as matched whenever the returned id is anything other
                        // than -1.
                        updated = managerShipping.GetSaleOrderLine(whereSqlString.Trim());
                        break;

                    case SalesProgram.WeekProgram:
                        
                        // dateFrom is the Sunday and dateTo the Saturday of the week containing
                        // FechaVue. For a Wednesday (3), that is 3 days back and 3 days ahead. The
                        // dates are written into the SQL with the current culture's short date
                        // format.
                        weeDay = date.DayOfWeek;
                        dateFrom = date.AddDays(((int)weeDay) * -1);
                        dateTo = date.AddDays(6 - ((int)weeDay));
                        
                        whereSqlString = "tblOrders.PONumber = '" + whereStr.Replace("'", "''") + 
                                        "' AND tblOrderLines.ExternalSequenceNumber = " + lineInOrder + "  AND tblOrders.DueDate >= '" +
                                        dateFrom.ToShortDateString() + " 00:00'";
                        whereSqlString = whereSqlString + " AND tblOrders.DueDate <= '" + dateTo.ToShortDateString() + " 23:59'" + 
                                        " AND tblCustomers.AccountNumber = '" + customer.Replace("'", "''") + "'";
                        
                        updated = managerShipping.GetSaleOrderLine(whereSqlString.Trim());
                        break;

                    case SalesProgram.StandingOrder:
                        
                        // Standing-order rows are matched in memory against the given saleOrdersOM
                        // list rather than by a database query.
                        saleOrderIds = new List<int>();

                        foreach (SaleOrder saleOrderOM in saleOrdersOM) 
                        {
                            // Only open-market orders (SalesProgram 2) are matched. Lines
                            // match on pack, customer and a DueDate within the same calendar day
                            // as dueDate.
                            List<SaleOrderLine> lines = saleOrderOM.Lines.Where(orderline => orderline.Pack == pack
                                                                                        && Convert.ToInt32(saleOrderOM.SalesProgram) == (int)SalesProgram.OpenMarket
                                                                                        && saleOrderOM.Customer.AccountNumber == customer
                                                                                        && saleOrderOM.DueDate >= Convert.ToDateTime(dueDate.ToShortDateString () + " 00:00") 
                                                                                        && saleOrderOM.DueDate <= Convert.ToDateTime(dueDate.ToShortDateString () + " 23:59")).ToList();

                            if (lines.Count() > 0)
                            {
                                for (int l = 0; l <= lines.Count() - 1; l++)
                                {
                                    // The box size code is looked up through the products manager
                                    // once for every candidate line, and compared after trimming.
                                    if (boxType.Trim() == managerProduct.GetBoxSizeCode(lines[l].BoxCode).Trim())
                                        saleOrderIds.Add(lines[l].Id);              
                                }
                            }  
                        }

                        // The first collected line id that is not -1 becomes the match. With no
                        // ids collected, updated stays -1 and the row is kept.
                        if (saleOrderIds.Count > 0) {
                            foreach (int fksaleOderLine in saleOrderIds) {
                                updated = fksaleOderLine;
                                if (updated != -1)
                                    break;
                            }
                        }

                        break;
                }

                if (updated != -1)
                {
                    // AcceptChanges removes the deleted row for good, which shifts later rows down
                    // by one. i-- makes the next pass read the row that moved into this index.
                    dtSerialFiles.Rows[i].Delete();
                    dtSerialFiles.AcceptChanges();
                    i--;
                }
            }
                
            code = pathFileProduct;
            // With no bridezo path set, the method returns null rather than an empty list. The
            // matched rows have already been deleted from the caller's table by this point.
            if (code == "") return null;
            // Get the bridezo Folder
            dtSerialFiles = WFTes.Data.SortDataTable(dtSerialFiles, "Comercia, vuelo, Cliente, Sopo, Flor, Variedad, ccod, Tipcaja, Item ASC");

            // The same bridezo path is passed for both path arguments of the interface.
            JalreRiaProductsExternalInterface externalInterfaceProduct = new JalreRiaProductsExternalInterface(UserFullName, ConnectionString,
                                                                    pathFileProduct, pathFileProduct);
            // Check if the product exists else create it
            if (dtSerialFiles.Rows.Count > 0)
            {
                // The list is recreated only when rows remain. If none remain, the empty list made
                // at the start is returned.
                lstProducts = new List<Products.BusinessEntities.ThinProduct>();

                for (int j = 0; j <= dtSerialFiles.Rows.Count - 1; j++)
                {
                    drSerialFile = dtSerialFiles.Rows[j];
                    // flower is codcaja alone, or codcaja and ccod joined by a hyphen. For
                    // example, ROS and 12 give ROS-12.
                    flower = drSerialFile["codcaja"].ToString().Trim();

                    if (drSerialFile["ccod"].ToString().Trim() != "") 
                    {
                        flower = flower + "-" + drSerialFile["ccod"].ToString().Trim();
                    }
                    #region Data Vintage
                    // Any exception from GetProduct is swallowed, and the product with id 0 is
                    // used in its place.
                    try
                    {
                        thinProduct = new Products.BusinessEntities.ThinProduct();
                        thinProduct = externalInterfaceProduct.GetProduct(drSerialFile["codcaja"].ToString().Trim(),
                            drSerialFile["ccod"].ToString().Trim(), flower, drSerialFile["sleeve"].ToString().Trim(),
                            drSerialFile["food"].ToString().Trim(), drSerialFile["miscellane"].ToString().Trim(),
                            drSerialFile["tiplabel"].ToString().Trim(), JalriNo.Common.BusinessEntities.ProductLifeCycle.Available);
                        
                    }
                    catch
                    {
                        thinProduct = externalInterfaceProduct.GetThinProduct(0);
                    }
                    
                    // Each pass adds exactly one row here and one product to lstProducts, so the
                    // two stay in step and row RecipeId equals that product's Id.
                    drProductCreate = dtProductsCreate.NewRow();
                    
                    drProductCreate["ShipmentName"] = drSerialFile["vuelo"];
                    drProductCreate["Customer"] = drSerialFile["comercia"].ToString().Trim();
                    drProductCreate["PONumber"] = drSerialFile["sopo"].ToString().Trim();
                    drProductCreate["Item"] = drSerialFile["item"].ToString().Trim(); 
                    drProductCreate["RecipeId"] = thinProduct.Id;
                    drProductCreate["Consecutive"] = drSerialFile["consecu"].ToString().Trim();
                    dtProductsCreate.Rows.Add(drProductCreate);

                    lstProducts.Add(thinProduct);
                    
                    #endregion
                    
                }
                
            }
            return lstProducts;
        }

        // Se valida que las cajas que aparecen en planta aun esten disponibles
        private bool AvailableBoxes(int saleOrderLineId, string shipmentIds)
        {
            // Returns whatever IsAvailableBoxes reports for the line and the given shipment ids.
            bool availableBoxes = true;
            DBManagerShipping managerShipping = new DBManagerShipping(ConnectionString); 
            
            if (!managerShipping.IsAvailableBoxes(saleOrderLineId, shipmentIds))
                availableBoxes = false;
            return availableBoxes;
        }

        // Opcionales
        private void GetOpcionalOrderLineIds(string whereSqlString, ref List<JalriNo.Common.BusinessEntities.MultiValue<string>> opcionalSolutions, string shipmentIds)
        {
            // Fetches one candidate entry for the where clause and merges it into
            // opcionalSolutions. Every existing entry with an equal Entity receives the
            // candidate's keys it does not already hold, and existing keys keep their values. The
            // candidate is appended only when no entry shares its Entity. A null candidate changes
            // nothing.
            DBManagerShipping managerShipping = new DBManagerShipping(ConnectionString); 
            JalriNo.Common.BusinessEntities.MultiValue<string> possibleOrderLine = new JalriNo.Common.BusinessEntities.MultiValue<string>();
            bool added = false;

            possibleOrderLine = managerShipping.GetOpcionalOrderLineIdsValidatShipments(whereSqlString.Trim(), shipmentIds);
                       
            if (opcionalSolutions.Count > 0 && possibleOrderLine != null)
            {
                foreach (JalriNo.Common.BusinessEntities.MultiValue<string> orderLine in opcionalSolutions)
                {
                    if (orderLine.Entity == possibleOrderLine.Entity)
                    {
                        foreach (KeyValuePair<string, object> orderling in possibleOrderLine.Values)
                        {
                            if (!orderLine.Values.ContainsKey(orderling.Key))
                                orderLine.Values.Add(orderling.Key, orderling.Value);
                        }
                        added = true;
                    }
                }
                if (!added)
                    opcionalSolutions.Add(possibleOrderLine);
            }
            else
            {
                if (possibleOrderLine != null)
                    opcionalSolutions.Add(possibleOrderLine);
            }
            
        }

        // Los siguientes de forma que si sólo resulta una sola posibilidad se añade a la lista de opcionales.
        private bool GetOpcionalStandingOrderLineIds(string whereSqlString, ref List<JalriNo.Common.BusinessEntities.MultiValue<string>> opcionalSolutions, ref int saleOrderLineId, string shipmentIds)
        {
            // Unlike the open variant, this merges or appends the candidate only when it holds
            // exactly one value, and then returns true. A null candidate or one with several
            // values returns false and leaves the list unchanged. Merging follows the same rule:
            // missing keys are added to each entry with the same Entity.
            DBManagerShipping managerShipping = new DBManagerShipping(ConnectionString); 
            JalriNo.Common.BusinessEntities.MultiValue<string> possibleOrderLine = new JalriNo.Common.BusinessEntities.MultiValue<string>();
            bool added = false;

            possibleOrderLine = managerShipping.GetOrderLineIdsValidatShipments(whereSqlString.Trim(), shipmentIds);
            
            if (possibleOrderLine != null)
            {
                if (possibleOrderLine.Values.Count() == 1)
                {
                    
                    foreach (JalriNo.Common.BusinessEntities.MultiValue<string> orderLine in opcionalSolutions)
                    {
                        if (orderLine.Entity == possibleOrderLine.Entity)
                        {
                            foreach (KeyValuePair<string, object> orderling in possibleOrderLine.Values)
                            {
                                if (!orderLine.Values.ContainsKey(orderling.Key))
                                    orderLine.Values.Add(orderling.Key, orderling.Value);
                            }
                            added = true;
                        }
                    }
                    if (!added)
                        opcionalSolutions.Add(possibleOrderLine);

                    return true;
                }
                else return false;
                
            }
            
            return false; 
        }

        private void FillExternalSequenceNumbers(ref SaleOrder saleOrder)
        {
            int externalSequenceNumber = 0;
            externalSequenceNumber = saleOrder.Lines.Select(lines => lines.ExternalSequenceNumber).Max();

            // When every line is 0 or negative, the search starts from a ceiling of 1, so the
            // first free number found is 1.
            if (externalSequenceNumber <= 0)
                externalSequenceNumber = 1;
            
            foreach (var line in saleOrder.Lines)
            {
                if (line.ExternalSequenceNumber == -1)
                {
                    // Searching up to one past the highest number always finds a free slot.
                    // Raising the ceiling after each assignment keeps this true for later lines.
                    for (int i = 1; i <= externalSequenceNumber + 1; i ++)
                    {
                        var existingLines= from lines in saleOrder.Lines
                            where lines.ExternalSequenceNumber == i
                            select line;
                        
                        if (existingLines.ToList().Count <= 0)
                        {
                            line.ExternalSequenceNumber = i;
                            if (i > externalSequenceNumber)
                                externalSequenceNumber = i;
                            break;
                        }
                    }
                }
            }
        }
        
        // ******************* For CreateCostsForShipmentFiles
        private List<JalriNo.BusinessEntities.ThinOrderShipment> GetAllShipmentsByshipmentDate(DataRow drSerialFile)
        {
            // Searches order shipments from and to the same fechadesp value, which covers a single
            // dispatch date, sorted by OrderShipmentId ascending, with CarrierId -1.
            List<WFBusinessEntities.ThinOrderShipment> lstOrderShipment = new List<WFBusinessEntities.ThinOrderShipment>();
            JalriNo.DataAccess.DBManagerShipping managerShipping = new DBManagerShipping(this.connectionString);
            DBManagerShipping.SearchOrderShipmentParam searchOrderShipmentParam = new DBManagerShipping.SearchOrderShipmentParam();

            searchOrderShipmentParam.DateFrom = DateTime.Parse(drSerialFile["fechadesp"].ToString().Trim());
            searchOrderShipmentParam.DateTo = DateTime.Parse(drSerialFile["fechadesp"].ToString().Trim());
            searchOrderShipmentParam.SortBy = "OrderShipmentId";
            searchOrderShipmentParam.SortMode = "ASC";
            searchOrderShipmentParam.CarrierId = -1;

            lstOrderShipment = managerShipping.GetOrderShipments(searchOrderShipmentParam);

            return lstOrderShipment;
        }
        
        /// <summary>
        /// pathFiles and filesNames are paired by index. A file whose costing fails is skipped, and
        /// the loop moves on. A failed table write returns false at once, so later files are left
        /// unprocessed. Any exception is rethrown to the caller.
        /// </summary>
        public bool CreateCostShipmentFiles(List<string> pathFiles, List<string> filesNames)
        {
            JalreRiaShipmentsExternalInterface externalInterfaceShipment = new JalreRiaShipmentsExternalInterface(UserFullName, ConnectionString);
            DataTable dtFileSerialNumbers = new DataTable();
            string fileName = "";
            int i = 0;
            char punto = '.';

            try
            {
                foreach (string path in pathFiles)
                {
                    dtFileSerialNumbers = externalInterfaceShipment.GetRealFileSerialsNumbers(path, filesNames[i]);
                   
                    if (AddBoxCostToFile(dtFileSerialNumbers))
                    {
                        fileName = filesNames[i];
                        // The new name keeps the text before the first dot, replaces its last
                        // character with d, and keeps the text after the first dot as the
                        // extension. For example, shipa.dbf becomes shipd.dbf. A name with no dot
                        // throws at the extension step.
                        fileName = filesNames[i].Split(new char[] { punto })[0];
                        fileName = fileName.Substring(0, fileName.Length - 1);
                        fileName = fileName.ToString() + "d";
                        fileName = fileName + "." + filesNames[i].Split(new char[] { punto })[1];

                        if (!CreateFileFreeTable(dtFileSerialNumbers, path, fileName))
                        {
                            return false;
                        }

                        // The original file is deleted once the new table has been written.
                        if (!string.Equals(fileName, filesNames[i], StringComparison.OrdinalIgnoreCase) && File.Exists(path.ToString () + "\\" + filesNames[i]))
                        {
                            File.Delete(path.ToString() + "\\" + filesNames[i]);
                        }
                    }
                    
                    i++;
                }
            }
            catch (Exception ex)
            {
                // Exceptions are passed on to the caller.
                throw ex;
            }

            return true;
        }

        /// <summary>
        /// Adds a decimal Costo column if the table lacks one. For each row it finds the order
        /// shipment by flight, flight date and consecutive, takes the first result's
        /// OrderShipmentId and stores that shipment's box cost for the consecutive. Any failure,
        /// such as no matching shipment or an unparsable date, returns false. Rows costed before
        /// the failure keep their values.
        /// </summary>
        private bool AddBoxCostToFile(DataTable dtFileSerialNumbers)
        {
            DBManagerShipping managerShipping = new DBManagerShipping(ConnectionString);
            if (dtFileSerialNumbers.Columns.IndexOf("Costo") == -1)
            {
                dtFileSerialNumbers.Columns.Add("Costo", System.Type.GetType("System.Decimal"));
            }
            int orderShipmentsId;
            try
            {
                decimal boxCost;
                string consecutive;
                string shipment;
                DateTime dateArrival;

                DataTable dtFileShipmentSerials;
                //obtengo la boleta de cada row
                foreach (DataRow dataRow in dtFileSerialNumbers.Rows)
                {
                    consecutive = dataRow["consecu"].ToString().Trim();
                    shipment = dataRow["vuelo"].ToString().Trim();
                    dateArrival = Convert.ToDateTime (dataRow["fechavue"].ToString().Trim());
                    dtFileShipmentSerials = managerShipping.GetDataTableOrderShipmentSerials(shipment, dateArrival, consecutive);

                    orderShipmentsId = int.Parse(dtFileShipmentSerials.Rows[0]["OrderShipmentId"].ToString().Trim());

                    boxCost = managerShipping.GetBoxCost(orderShipmentsId, consecutive);
                    
                    dataRow["Costo"] = boxCost;
                }
          
                
            }
            catch
            {
                return false;
            }
        
            return true;
        }

        private bool CreateFileFreeTable(DataTable dtFileSerialNumbers, string pathFile, string fileName)
        {
            // Writes the table as a FoxPro free table into an existing directory, passing both the
            // base name with .dbf and the base name with the given extension. Any exception,
            // including a missing directory, returns false.
            WFTools.Data.FoxproTools freeTables = new WFTools.Data.FoxproTools();
            string newFileName;
            string[] dbfName;
            char[] punto = { '.' };
            try
            {
                if (!Directory.Exists(pathFile))
                {
                    throw new Exception("Foxpro directory data source does not exist. " + pathFile.ToString() );
                }

                dbfName = fileName.Split(punto);
                fileName = dbfName[0] + ".dbf";
                newFileName = dbfName[0] + "." + dbfName[1];

                WFTools.Data.FoxproTools.CreateFoxproDBFreeTable(dtFileSerialNumbers, pathFile, fileName, newFileName);
            }
            catch
            {
                return false;
            }
            return true;
        }





		//  **************** For send Real Shipment File


		public bool SendRealShipmentFiles(List<int> orderShipmentIds, string BDUConnectionString)
		{
			// se guarda la informacion
			foreach (int oShipmentId in orderShipmentIds)
			{
				// Each shipment is sent on its own. Both exceptions and false results are ignored,
				// so one failing shipment does not stop the rest, and the method returns true in
				// every case.
				try
				{
					SendRealShipmentFile(oShipmentId, BDUConnectionString);
				}
				catch (Exception )
				{
				}
			}
			return true;
		}

		
		
		/// <summary>
		/// Loads the real-shipment and variety tables for one shipment from the local database,
		/// then opens the connection given by BDUConnectionString. Nothing is sent unless both
		/// tables have rows. Exceptions inside the try return false, while failures while loading
		/// or opening the connection reach the caller.
		/// </summary>
		public bool SendRealShipmentFile(int orderShipmentId, string BDUConnectionString)
        {
			DataTable dtRealShipmentFile = new DataTable(); 
			DataTable dtRealShipmentFileVariety = new DataTable();
			DataTable dtvalidation = new DataTable();
			JalriNo.DataAccess.DBManagerShipping managerShipping = new DBManagerShipping(ConnectionString);
			SqlCommand cmd = new SqlCommand();
			SqlConnection oConnection = new SqlConnection(BDUConnectionString);
			SqlDataAdapter da = new SqlDataAdapter();

			dtRealShipmentFile = managerShipping.GetRealShipmentFile(orderShipmentId);
			dtRealShipmentFileVariety = managerShipping.GetRealShipmentFileVariety(orderShipmentId);

			// The connection is opened before the try, and the finally block closes it on both
			// success and failure paths.
			oConnection.Open();

			cmd.Connection = oConnection;
			cmd.CommandTimeout = 600;

			// The table names become the element names in the XML sent to the stored procedures.
			dtRealShipmentFile.TableName = "DespachosReales";
			dtRealShipmentFileVariety.TableName = "DepachosRealesVariedad";

			// With attribute mapping, each row is written as a single element that carries its
			// column values as attributes.
			foreach (System.Data.DataColumn mapping_loopVariable in dtRealShipmentFile.Columns)
			{
				mapping_loopVariable.ColumnMapping = System.Data.MappingType.Attribute;
			}
			foreach (System.Data.DataColumn mapping_loopVariable in dtRealShipmentFileVariety.Columns)
			{
				mapping_loopVariable.ColumnMapping = System.Data.MappingType.Attribute;
			}

			// Each variety row gets the Key_despacho of the file row with the same OrderLineId
			// before the variety table is serialized.
			dtRealShipmentFileVariety = AddKeyKey_despacho(dtRealShipmentFileVariety, dtRealShipmentFile);

			try
			{
				if (dtRealShipmentFile.Rows.Count > 0 && dtRealShipmentFileVariety.Rows.Count > 0)
				{
					cmd.Parameters.Clear();

					System.Text.StringBuilder sb = new StringBuilder("");
					System.IO.StringWriter sw = new System.IO.StringWriter(sb);
					// WriteSchema puts the table schema inline ahead of the data in the same
					// string.
					dtRealShipmentFile.WriteXml(sw, XmlWriteMode.WriteSchema);

					cmd.CommandType = CommandType.StoredProcedure;
					cmd.CommandText = "GS_GuardarDespachosReales";
					DbParameter dataset = cmd.CreateParameter();
					dataset.ParameterName = "@dataset";
					dataset.DbType = DbType.String;
					dataset.Value = sb.ToString();
					cmd.Parameters.Add(dataset);

					cmd.ExecuteNonQuery();

					// The parameters are cleared so the second procedure call does not carry the
					// first @dataset value.
					cmd.Parameters.Clear();

					System.Text.StringBuilder sbvar = new StringBuilder("");
					sbvar = new StringBuilder("");
					sw = new System.IO.StringWriter(sbvar);
					dtRealShipmentFileVariety.WriteXml(sw, XmlWriteMode.WriteSchema);

					cmd.CommandType = CommandType.StoredProcedure;
					cmd.CommandText = "GS_GuardarDespachosRealesVariedad";
					DbParameter dataset2 = cmd.CreateParameter();
					dataset2.ParameterName = "@dataset";
					dataset2.DbType = DbType.String;
					dataset2.Value = sbvar.ToString();
					DbParameter dataset3 = cmd.CreateParameter();
					dataset3.ParameterName = "@datasetShipment";
					dataset3.DbType = DbType.String;
					dataset3.Value = sb.ToString();
					cmd.Parameters.Add(dataset2);

                    // Fill runs the variety procedure and loads any rows it returns into
                    // dtvalidation. Because the connection is already open, Fill leaves it open
                    // for the finally block to close.
                    da.SelectCommand = cmd;
					da.Fill(dtvalidation);

				}
			}
			catch (Exception )
			{
				return false;
			}
			finally
			{
				oConnection.Close();
				cmd.Dispose();
			}
			return true;
		}
		
		/// <summary>
		/// Compares every file row with every variety row by the text of OrderLineId. When several
		/// file rows share an OrderLineId, the last one's Key_despacho wins. The variety table is
		/// changed in place and returned as the same object.
		/// </summary>
		private DataTable AddKeyKey_despacho(DataTable dtRealShipmentFileVariety, DataTable dtRealShipmentFiles)
        {
			foreach (DataRow rowFile in dtRealShipmentFiles.Rows) {
				foreach (DataRow rowVar in dtRealShipmentFileVariety.Rows) {
					if (rowFile ["OrderLineId"].ToString () == rowVar ["OrderLineId"].ToString ())
						rowVar ["Key_despacho"] = rowFile ["Key_despacho"].ToString ();
				}
			}
			
			return dtRealShipmentFileVariety;
		}
	}
}
