/*
 * Builds and saves a shipment from a table of shipped-box rows, all inside one SQL transaction.
 * Each row is first matched to an existing sale order line through GetSaleOrderLine, using
 * whichever of sopo, Item, comercia and the fechafin day it carries, with a retry narrowed by
 * product; matched rows become or add to shipment lines and are removed from the table. The rows
 * left over are sorted and grouped by comercia into sale orders, either a found order extended
 * with new lines or a new order, and each new line gets a negative placeholder id that its
 * shipment line also uses. After the shipments in orderShipmentIds are zeroed, the orders are
 * inserted, pending shipment lines are linked to the inserted lines by box count, and the shipment
 * is saved. A copy of the input, taken before any row is removed and partly updated with filled-in
 * item numbers, can then feed GetRealShipmentFile before the commit.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Data.SqlClient;
using System.Data;
using GalviNor.Core.Text;
using JalriNo.DataAccess;
using JalriNo.Flowers.DataAccess;
using JalriNo.Flowers.BusinessEntities;
using JalriNo.Enums;
using JalriNo.BusinessEntities;
using JalriNo.Tools;
using JalriNo.Common.BusinessEntities;
using JalriNo.ExternalInterfaces.JalreRia;
using System.Configuration;
using JalriNo.Products.DataAccess;
using JalriNo.Common.DataAccess;
using JalriNo.Products.BusinessEntities;

namespace JalriNo.Shipping.Controller
{
    public partial class ShippingController : DBManagerCommon
    {
        public ThinOrderShipment CreateShippingFromFile(DataTable DtRealShipmentLines, string orderShipmentIds)
        {
            #region Introduction
            SaleOrder saleOrder;
            DBManagerSales dbSales = new DBManagerSales(ConnectionString);
            DBManagerShipping dbOrderShipment = new DBManagerShipping(ConnectionString);
            ThinOrderShipment orderShipment = new ThinOrderShipment();
            DataRow[] filterDr = null, filterDrLine = null;            
            List<SaleOrder> orders = new List<SaleOrder>();
            ThinProduct product = new ThinProduct();
            string filter = null;
            string sopo = null, comercia = null, chainprodlist = null, sql = null, itmcode = "", tipbox = "", hlbr = "", filePath = "";
            int SaleOrderLineId = 0;
            int outSaleOrderId = 0;
            int idx = 0;
            int rowIndex = 0;
            // Holds every input row, because matched rows are later deleted from
            // DtRealShipmentLines; this copy is what the item and PO updates touch and what
            // GetRealShipmentFile receives at the end.
            DataTable dtOrderShipLn = new DataTable();

            foreach (DataColumn DcGRow in DtRealShipmentLines.Columns)
            {
                // Columns are created by name only, so every column in the copy has DataColumn's
                // default type, string.
                dtOrderShipLn.Columns.Add(new DataColumn(DcGRow.ColumnName));                
            }

            foreach (DataRow DrGRow in DtRealShipmentLines.Rows)
            {
                // The copy is made before the matching loop, so it still has rows that the loop
                // removes from the source table.
                dtOrderShipLn.ImportRow(DrGRow);
            }

            SqlConnection cn = new SqlConnection(ConnectionString);
            SqlTransaction sqlTran = null;
            SqlCommand cmd = new SqlCommand();

            cn = new SqlConnection(ConnectionString);
            cmd = new SqlCommand();

            // The connection stays open until the finally block, and every call given cmd after
            // the transaction is attached runs inside this one transaction.
            cn.Open();
            sqlTran = cn.BeginTransaction();
            cmd.Connection = cn;
            cmd.CommandType = CommandType.Text;
            cmd.CommandTimeout = 800; // 800 seconds
            #endregion
            
            try
            {
                if (DtRealShipmentLines.Rows.Count > 0)
                {
                    orderShipment = new ThinOrderShipment();
                    // The shipment name and date come from the first row only; DateTime.Parse uses
                    // the current culture, and a value it can't read throws into the outer catch,
                    // which rolls back.
                    orderShipment.Name = DtRealShipmentLines.Rows[0]["vuelo"].ToString().Trim();
                    orderShipment.ShipmentDate = DateTime.Parse(DtRealShipmentLines.Rows[0]["fechadesp"].ToString().Trim());
                    orderShipment.Lines = new List<ThinOrderShipmentLine>();

                    filePath = ConfigurationManager.AppSettings["bridezoFilePath"];

                    // Only an empty setting stops the run here; this return still passes through
                    // the finally block that closes the connection.
                    if (filePath == "")
                    {
                        return null;
                    }

                    JalreRiaProductsExternalInterface extrProdsInt = new JalreRiaProductsExternalInterface(UserFullName, ConnectionString, filePath, filePath);

                    // The bound is read again on every pass, so it follows the table as matched
                    // rows are deleted below.
                    for (int i = 0; i <= DtRealShipmentLines.Rows.Count - 1; i++)
                    {
                        sopo = "";
                        comercia = "";
                        chainprodlist = "";
                        itmcode = "";
                        // Picks one of three lookups from which of sopo and Item are filled; a row
                        // with sopo but no Item matches none of them and is left for the grouping
                        // phase.
                        if (!string.IsNullOrEmpty(DtRealShipmentLines.Rows[i]["sopo"].ToString().Trim()) & !string.IsNullOrEmpty(DtRealShipmentLines.Rows[i]["Item"].ToString().Trim()))
                        {
                            sopo = DtRealShipmentLines.Rows[i]["sopo"].ToString().Trim();
                            comercia= DtRealShipmentLines.Rows[i]["comercia"].ToString().Trim();
                            // The round trip through an int strips leading zeros, e.g. "007"
                            // becomes "7", so it can go unquoted into the SQL; a non-numeric Item
                            // throws and the whole run rolls back.
                            itmcode = Convert.ToInt32(DtRealShipmentLines.Rows[i]["Item"].ToString().Trim()).ToString().Trim();
                            chainprodlist = string.Format("{0:MM/dd/yyyy}", DtRealShipmentLines.Rows[i]["fechafin"]);
                            // Gives the fechafin day as yyyy-MM-dd, which the day-window clauses
                            // below put between " 00:00" and " 23:59".
                            chainprodlist = FormatShipmentDueDate(DtRealShipmentLines.Rows[i]["fechafin"]);
                            // Exact match on account, PO number and line sequence number; single
                            // quotes are doubled so that a value like a'b stays inside its SQL
                            // literal as a''b.
                            sql = "tblCustomers.AccountNumber = '" + comercia.Replace("'", "''") + "' AND tblOrders.PONumber = '" + sopo.Replace("'", "''") + "' AND tblOrderLines.ExternalSequenceNumber = " + itmcode;
                            SaleOrderLineId = dbOrderShipment.GetSaleOrderLine(sql.Trim());
                        }
                        else if (string.IsNullOrEmpty(DtRealShipmentLines.Rows[i]["sopo"].ToString().Trim()) & !string.IsNullOrEmpty(DtRealShipmentLines.Rows[i]["Item"].ToString().Trim()))
                        {
                            comercia = DtRealShipmentLines.Rows[i]["comercia"].ToString().Trim();
                            itmcode = Convert.ToInt32(DtRealShipmentLines.Rows[i]["Item"].ToString().Trim()).ToString().Trim();
                            chainprodlist = string.Format("{0:MM/dd/yyyy}", DtRealShipmentLines.Rows[i]["fechafin"]);
                            chainprodlist = FormatShipmentDueDate(DtRealShipmentLines.Rows[i]["fechafin"]);
                            // Without a PO the order is found by the fechafin day, SalesProgram 2,
                            // the account and the sequence number.
                            sql = " (tblOrders.DueDate >= '" + chainprodlist.Trim() + " 00:00' AND tblOrders.DueDate <= '" + chainprodlist.Trim() + " 23:59') AND tblOrders.SalesProgram = 2 AND tblCustomers.AccountNumber = '" + comercia.Replace("'", "''") + "' AND tblOrderLines.ExternalSequenceNumber = " + itmcode;
                            SaleOrderLineId = dbOrderShipment.GetSaleOrderLine(sql.Trim());
                        }
                        else if (string.IsNullOrEmpty(DtRealShipmentLines.Rows[i]["sopo"].ToString().Trim()) & string.IsNullOrEmpty(DtRealShipmentLines.Rows[i]["Item"].ToString().Trim()))
                        {
                            comercia = DtRealShipmentLines.Rows[i]["comercia"].ToString().Trim();
                            chainprodlist = string.Format("{0:MM/dd/yyyy}", DtRealShipmentLines.Rows[i]["fechafin"]);
                            chainprodlist = FormatShipmentDueDate(DtRealShipmentLines.Rows[i]["fechafin"]);
                            // With neither PO nor Item, only the day, SalesProgram 2 and the
                            // account narrow the search.
                            sql = " (tblOrders.DueDate >= '" + chainprodlist.Trim() + " 00:00' AND tblOrders.DueDate <= '" + chainprodlist.Trim() + " 23:59') AND tblOrders.SalesProgram = 2 AND tblCustomers.AccountNumber = '" + comercia.Replace("'", "''") + "'";
                            SaleOrderLineId = dbOrderShipment.GetSaleOrderLine(sql.Trim());
                        }
                        else
                        {
                            // The row stays in DtRealShipmentLines and is handled when orders are
                            // built.
                            continue;
                        }

                        // A result of -1 is taken as no match, so the lookup is retried with more
                        // conditions.
                        if (SaleOrderLineId == -1)
                        {
                            // Forms the product key as codcaja alone, or codcaja-ccod when ccod is
                            // set, e.g. "B12" and "7" give "B12-7".
                            hlbr = DtRealShipmentLines.Rows[i]["codcaja"].ToString().Trim();
                            if (DtRealShipmentLines.Rows[i]["ccod"].ToString().Trim() != "")
                            {
                                hlbr = hlbr + "-" + DtRealShipmentLines.Rows[i]["ccod"].ToString().Trim();
                            }

                            try
                            {
                                product = extrProdsInt.GetProduct(DtRealShipmentLines.Rows[i]["codcaja"].ToString().Trim(), DtRealShipmentLines.Rows[i]["ccod"].ToString().Trim(), hlbr, DtRealShipmentLines.Rows[i]["sleeve"].ToString().Trim(), DtRealShipmentLines.Rows[i]["food"].ToString().Trim(), DtRealShipmentLines.Rows[i]["miscellane"].ToString().Trim(), DtRealShipmentLines.Rows[i]["tiplabel"].ToString().Trim(),
                                                                          ProductLifeCycle.Active);
                            }
                            catch
                            {
                                // Any failure in the product lookup is treated as no product, so
                                // the retry falls back to the date condition alone.
                                product = null;
                            }

                            if (product == null)
                            {                                    
                                sql = sql + " AND (tblOrders.DueDate >= '" + chainprodlist.Trim() + " 00:00' AND tblOrders.DueDate <= '" + chainprodlist.Trim() + " 23:59')";
                            }
                            else
                            {
                                // The found product narrows the lines to that RecipeId, and the
                                // fechafin day window is added to whatever filter the row's case
                                // built.
                                sql = sql + " AND tblOrderLines.RecipeId= " + product.Id + " AND (tblOrders.DueDate >= '" + chainprodlist.Trim() + " 00:00' AND tblOrders.DueDate <= '" + chainprodlist.Trim() + " 23:59')";
                            }

                            SaleOrderLineId = dbOrderShipment.GetSaleOrderLine(sql.Trim());
                        }

                        if (SaleOrderLineId != -1)
                        {
                            // Several rows can point to the same sale order line; they are merged
                            // into one shipment line instead of added twice.
                            List<ThinOrderShipmentLine> DtFilter = orderShipment.Lines.Where(line => line.OrderLineId == SaleOrderLineId).ToList();
                            if (DtFilter.Count > 0)
                            {
                                tipbox = DtRealShipmentLines.Rows[i]["tipcaja"].ToString().Trim();
                                // Box counts add up, e.g. an existing 4 plus a row with ncajas 6
                                // gives 10, and FullBoxes is then recomputed from tipcaja for the
                                // new total.
                                DtFilter[0].Boxes = DtFilter[0].Boxes + Convert.ToInt32(DtRealShipmentLines.Rows[i]["ncajas"].ToString().Trim());
                                DtFilter[0].FullBoxes = (decimal)dbOrderShipment.GetEquivalentFullBoxes(tipbox.Trim(), DtFilter[0].Boxes, null);
                            }
                            else
                            {
                                orderShipment.Lines.Add(CreateOrderShipmentLine(idx, DtRealShipmentLines.Rows[i], SaleOrderLineId, orderShipmentIds));                                
                            }                         
                            // Delete followed by AcceptChanges takes the row out of Rows, so the
                            // rows that remain after this loop are exactly the unmatched ones.
                            DtRealShipmentLines.Rows[i].Delete();
                            DtRealShipmentLines.AcceptChanges();

                            idx++;
                            // Stepping the index back makes the next pass read the row that slid
                            // into this position after the deletion.
                            i -= 1;
                        }
                    }
                }

                ThinCustomer customer = new ThinCustomer();
                DBManagerCustomers dbCreateCustomer = new DBManagerCustomers(ConnectionString);

                // The transaction is attached only now, just before the first call that changes
                // data through cmd.
                cmd.Transaction = sqlTran;
                // Runs even when the table was empty; a false result rolls back everything and
                // returns null.
                if (!dbOrderShipment.UpdateOrderShipmentToZero(orderShipmentIds, cmd))
                {
                    sqlTran.Rollback();
                    return null;
                }
                
                int idp = 0;

                outSaleOrderId = -1;
                saleOrder = null;
                // Sorting puts every comercia's rows next to each other, which the loop below
                // needs, since a change of comercia from one row to the next starts a new sale
                // order.
                DtRealShipmentLines = JalriNo.Tools.SystemData.Data.SortDataTable(DtRealShipmentLines, "Comercia, vuelo, Cliente, Sopo, Flor, Variedad, ccod, Tipcaja, Item ASC");

                if (DtRealShipmentLines.Rows.Count > 0)
                    comercia = DtRealShipmentLines.Rows[0]["comercia"].ToString().Trim();
                
                // Every row in the grouping phase passes this same idx value to
                // CreateOrderShipmentLine.
                idx++;

                // Placeholder ids for new sale order lines count down from here, e.g. -3, -4, -5,
                // so each stays distinct and below -1; shipment lines store the same value as
                // their OrderLineId until the orders are inserted.
                idp = -2;
                if (DtRealShipmentLines.Rows.Count > 0)
                {
                    rowIndex = 0;
                    foreach (DataRow DrRealShipmentLine in DtRealShipmentLines.Rows)
                    {
                        
                        // A new comercia closes the current order and always starts a fresh one
                        // from CreateSaleOrder, without looking up an existing order.
                        if (comercia != DrRealShipmentLine["comercia"].ToString().Trim())
                        {
                            idp -= 1;
                            outSaleOrderId = -1;
                            comercia = DrRealShipmentLine["comercia"].ToString().Trim();
                            // Adds the finished order of the previous comercia; saleOrder is never
                            // null here, because the first row never takes this branch.
                            orders.Add(saleOrder); //add last SaleOrder

                            /*All products must be shipped although there aren't enough boxes in the SaleOrder -> so we create another SaleOrder*/
                            saleOrder = new SaleOrder();
                            saleOrder.Lines = new List<SaleOrderLine>();
                            saleOrder = CreateSaleOrder(DrRealShipmentLine, comercia, DtRealShipmentLines);
                            // Only the last line of the new order gets the fresh placeholder id.
                            saleOrder.Lines[saleOrder.Lines.Count - 1].Id = idp;
                            sopo = saleOrder.PONumber;

                            if (DrRealShipmentLine["sopo"].ToString().Trim() == "")
                            {
                                // A row without a PO takes the order's PONumber, which GetPoNumber
                                // also receives together with the copy table.
                                DrRealShipmentLine["sopo"] = saleOrder.PONumber;
                                GetPoNumber(ref dtOrderShipLn, DrRealShipmentLine, saleOrder.PONumber);
                            }

                            //Correct Item (description)
                            if (DrRealShipmentLine["item"].ToString().Trim() == "")
                            {
                                DrRealShipmentLine["item"] = GetExternalSequenceNumber(ref dtOrderShipLn, DtRealShipmentLines, DrRealShipmentLine, sopo, comercia);
                            }

                            // The sequence number is copied from the row only when CreateSaleOrder
                            // left the first line without a positive value.
                            if (!(saleOrder.Lines[0].ExternalSequenceNumber > 0))
                                saleOrder.Lines[0].ExternalSequenceNumber = Convert.ToInt32(DrRealShipmentLine["item"].ToString().Trim());

                            orderShipment.Lines.Add(CreateOrderShipmentLine(idx, DrRealShipmentLine, idp, orderShipmentIds));
                        }
                        else
                        {
                            // Only the first comercia group arrives here with no order, so only
                            // that group checks for an order that already exists.
                            if (saleOrder == null)
                            {
                                customer = dbCreateCustomer.GetThinCustomer(comercia);
                                saleOrder = new SaleOrder();
                                saleOrder.Lines = new List<SaleOrderLine>();

                                sopo = "";
                                // Reuses the first non-empty sopo among the remaining rows of the
                                // same comercia.
                                if (DtRealShipmentLines.Select("sopo <> '' AND comercia = '" + comercia.Trim() + "'").Count() > 0)
                                    sopo = DtRealShipmentLines.Select("sopo <> '' AND comercia = '" + comercia.Trim() + "'")[0]["sopo"].ToString().Trim();
                                if (sopo == "")
                                    sopo = "P" + customer.AccountNumber + string.Format("{0:#00}", DateTime.Now.Day) + string.Format("{0:#00}", DateTime.Now.Month) + string.Format("{0:#00}", DateTime.Now.Year).ToString().Substring(2, 2);

                                chainprodlist = string.Format("{0:MM/dd/yyyy}", DrRealShipmentLine["fechafin"]);
                                // Builds the same yyyy-MM-dd shape from fechafin that
                                // FormatShipmentDueDate returns.
                                chainprodlist = string.Format("{0:yyyy}", DrRealShipmentLine["fechafin"]) + "-" + string.Format("{0:MM}", DrRealShipmentLine["fechafin"]) + "-" + string.Format("{0:dd}", DrRealShipmentLine["fechafin"]);
                                comercia = DrRealShipmentLine["comercia"].ToString().Trim();
                                outSaleOrderId = -1;
                                // The lookup runs through cmd, inside the transaction opened
                                // above.
                                outSaleOrderId = dbSales.GetOrderId(sopo, comercia, chainprodlist, cmd);

                                // No existing order, so a new one is created and its line takes
                                // the next placeholder id.
                                if (!(outSaleOrderId > -1))
                                {
                                    saleOrder = CreateSaleOrder(DrRealShipmentLine, comercia, DtRealShipmentLines);
                                    idp -= 1;
                                    saleOrder.Lines[saleOrder.Lines.Count - 1].Id = idp;

                                    if (DrRealShipmentLine["sopo"].ToString().Trim() == "")
                                    {
                                        DrRealShipmentLine["sopo"] = saleOrder.PONumber;
                                        GetPoNumber(ref dtOrderShipLn, DrRealShipmentLine, sopo);
                                    }

                                    //Correct Item (description)
                                    if (DrRealShipmentLine["item"].ToString().Trim() == "")
                                    {
                                        DrRealShipmentLine["item"] = GetExternalSequenceNumber(ref dtOrderShipLn, DtRealShipmentLines, DrRealShipmentLine, sopo, comercia);
                                    }

                                    if (!(saleOrder.Lines[saleOrder.Lines.Count - 1].ExternalSequenceNumber > 0))
                                        saleOrder.Lines[saleOrder.Lines.Count - 1].ExternalSequenceNumber = Convert.ToInt32(DrRealShipmentLine["item"].ToString().Trim());
                                }
                                else
                                {
                                    // Lines read back from the database keep their own ids here;
                                    // the clean-up loop after grouping drops every line whose id
                                    // is not negative, so these lines are not inserted again.
                                    saleOrder = dbSales.GetSaleOrder(outSaleOrderId);
                                    List<int> sequenceNumbers = saleOrder.Lines.Select(line => line.ExternalSequenceNumber).ToList();
                                    if (sequenceNumbers.Count > 0)
                                    {
                                        // The row gets the next free sequence number, e.g. a
                                        // highest existing value of 7 gives itmcode "8" and item
                                        // "008"; the copy row with the same consecu gets the
                                        // padded value too.
                                        itmcode = (sequenceNumbers.Max() + 1).ToString();
                                        DrRealShipmentLine["item"] = string.Format("{0:000}", sequenceNumbers.Max() + 1);
                                        filterDrLine = dtOrderShipLn.Select("consecu='" + DrRealShipmentLine["consecu"].ToString().Trim() + "'");
                                        if (filterDrLine.Length > 0)
                                        {
                                            filterDrLine[0]["item"] = string.Format("{0:000}", sequenceNumbers.Max() + 1);
                                        }
                                    }

                                    if (DrRealShipmentLine["sopo"].ToString().Trim() == "")
                                    {
                                        DrRealShipmentLine["sopo"] = saleOrder.PONumber;
                                        GetPoNumber(ref dtOrderShipLn, DrRealShipmentLine, saleOrder.PONumber);
                                    }

                                    //Correct Item (description)
                                    if (DrRealShipmentLine["item"].ToString().Trim() == "")
                                    {
                                        DrRealShipmentLine["item"] = GetExternalSequenceNumber(ref dtOrderShipLn, DtRealShipmentLines, DrRealShipmentLine, sopo, comercia);
                                    }

                                    // The appended line takes the current idp without decrementing
                                    // it first, so it stays distinct from later lines, which
                                    // decrement before use.
                                    saleOrder.Lines.Add(CreateThinSaleOrderLine(saleOrder.Id, DrRealShipmentLine));
                                    saleOrder.Lines[saleOrder.Lines.Count - 1].Id = idp;
                                }

                                // The shipment line stores the same placeholder as the sale order
                                // line it belongs to.
                                orderShipment.Lines.Add(CreateOrderShipmentLine(idx, DrRealShipmentLine, idp, orderShipmentIds));
                            }
                            else
                            {
                                // From here on the row joins the order already open for its
                                // comercia.
                                if (DrRealShipmentLine["sopo"].ToString().Trim() == "")
                                {
                                    DrRealShipmentLine["sopo"] = saleOrder.PONumber;
                                    GetPoNumber(ref dtOrderShipLn, DrRealShipmentLine, saleOrder.PONumber);
                                }

                                //Correct Item (description)
                                if (DrRealShipmentLine["item"].ToString().Trim() == "")
                                {
                                    DrRealShipmentLine["item"] = GetExternalSequenceNumber(ref dtOrderShipLn, DtRealShipmentLines, DrRealShipmentLine, sopo, comercia);
                                    // The new item number is written back to the copy row that has
                                    // the same consecu.
                                    filterDrLine = dtOrderShipLn.Select("consecu='" + DrRealShipmentLine["consecu"].ToString().Trim() + "'");
                                    if (filterDrLine.Length > 0)
                                    {
                                        filterDrLine[0]["item"] = DrRealShipmentLine["item"];
                                    }
                                }
                                else
                                {
                                    // Looks for the copy row by sopo, item and comercia, and fills
                                    // its sopo only when it is empty.
                                    filterDrLine = dtOrderShipLn.Select("sopo='" + DrRealShipmentLine["sopo"].ToString().Trim() + "' AND item='" + DrRealShipmentLine["item"].ToString().Trim() + "' AND comercia='" + comercia.Trim() + "'");
                                    if (filterDrLine.Length > 0)
                                    {
                                        if (filterDrLine[0]["sopo"].ToString().Trim() == "")
                                            filterDrLine[0]["sopo"] = saleOrder.PONumber;
                                    }
                                }

                                // A line already in the order with the same item number and
                                // account is a candidate for merging.
                                List<SaleOrderLine> orderline = saleOrder.Lines.Where(line => line.ExternalSequenceNumber == Convert.ToInt32(DrRealShipmentLine["item"].ToString().Trim()) && saleOrder.Customer.AccountNumber.Trim() == DrRealShipmentLine["comercia"].ToString().Trim()).ToList();
                                if (orderline.Count > 0)
                                {
                                    ExternalInterfaces.JalreRia.JalreRiaProductsExternalInterface extrProdsInt = new ExternalInterfaces.JalreRia.JalreRiaProductsExternalInterface(UserFullName, ConnectionString, filePath, filePath);
                                    hlbr = DrRealShipmentLine["codcaja"].ToString().Trim();
                                    if (DrRealShipmentLine["ccod"].ToString().Trim() != "")
                                    {
                                        hlbr = hlbr + "-" + DrRealShipmentLine["ccod"].ToString().Trim();
                                    }
                                    try
                                    {
                                        product = extrProdsInt.GetProduct(DrRealShipmentLine["codcaja"].ToString().Trim(), DrRealShipmentLine["ccod"].ToString().Trim(), hlbr, DrRealShipmentLine["sleeve"].ToString().Trim(), DrRealShipmentLine["food"].ToString().Trim(), DrRealShipmentLine["miscellane"].ToString().Trim(), DrRealShipmentLine["tiplabel"].ToString().Trim(),
                                           ProductLifeCycle.Active);
                                    }
                                    catch
                                    {
                                        // On a lookup failure the product from GetThinProduct(0)
                                        // is used for the comparison below.
                                        product = extrProdsInt.GetThinProduct(0);
                                    }


                                    // Same item and same product: boxes are added to the order
                                    // line, and the shipment line holding that line's id is given
                                    // the new total.
                                    if (orderline[0].Product.Id == product.Id)
                                    {
                                        orderline[0].Boxes = orderline[0].Boxes + Convert.ToInt32(DrRealShipmentLine["ncajas"].ToString().Trim());
                                        List<ThinOrderShipmentLine> orderShippLine = orderShipment.Lines.Where(shipLine => shipLine.OrderLineId == orderline[0].Id).ToList();
                                        if (orderShippLine.Count > 0)
                                            orderShippLine[0].Boxes = orderline[0].Boxes;
                                    }
                                    else
                                    {
                                        // Same item but a different product: the row is given a
                                        // new item number from GetMaxExternalSequenceNumber and
                                        // becomes a line of its own.
                                        DrRealShipmentLine["item"] = "";
                                        DrRealShipmentLine["item"] = GetMaxExternalSequenceNumber(ref dtOrderShipLn, DtRealShipmentLines, DrRealShipmentLine, sopo, comercia);
                                        SaleOrderLine newSaleOrderLine = new SaleOrderLine();
                                        // outSaleOrderId is -1 when this group's order is new, and
                                        // the found order's id otherwise.
                                        newSaleOrderLine = CreateThinSaleOrderLine(outSaleOrderId, DrRealShipmentLine);
                                        idp -= 1;
                                        newSaleOrderLine.Id = idp;
                                        saleOrder.Lines.Add(newSaleOrderLine);
                                        orderShipment.Lines.Add(CreateOrderShipmentLine(idx, DrRealShipmentLine, idp, orderShipmentIds));
                                    }
                                }
                                else
                                {
                                    // No line with this item yet, so the row becomes a new line
                                    // with the next placeholder id.
                                    SaleOrderLine newSaleOrderLine2 = new SaleOrderLine();
                                    newSaleOrderLine2 = CreateThinSaleOrderLine(outSaleOrderId, DrRealShipmentLine);
                                    idp -= 1;
                                    newSaleOrderLine2.Id = idp;
                                    saleOrder.Lines.Add(newSaleOrderLine2);
                                    orderShipment.Lines.Add(CreateOrderShipmentLine(idx, DrRealShipmentLine, idp, orderShipmentIds));
                                }
                            }
                        }

 
                        // Checks the shipment line added last; a count of zero is recorded under
                        // the current sopo and raised after grouping.
                        if (orderShipment.Lines[orderShipment.Lines.Count - 1].Boxes == 0)
                        {
                            ErrorList.Add("Error The PO# " + sopo.Trim() + " boxes 0");
                        }

                        rowIndex++;
                        // After the last row the open order is added, so orders ends with one
                        // entry per comercia group.
                        if (!(rowIndex < DtRealShipmentLines.Rows.Count))
                            orders.Add(saleOrder); //add last saleOrder
                    }                                   

        
                }

                rowIndex = 0;
                int lineIndex = 0;
                // Leaves only the new lines in each order and marks them all with Id -1 for
                // insertion.
                foreach (SaleOrder ord in orders)
                {
                    for (lineIndex = 0; lineIndex <= ord.Lines.Count - 1; lineIndex++)
                    {
                        if (ord.Lines[lineIndex].Id > -1)
                        {
                            // Removing shifts later lines down, so the scan restarts from 0; e.g.
                            // ids 5, -3, 9, -4 end as -1, -1.
                            ord.Lines.Remove(ord.Lines[lineIndex]);
                            lineIndex = -1;
                        }
                        else
                        {
                            ord.Lines[lineIndex].Id = -1;
                        }
                    }
                }

                foreach (ThinOrderShipmentLine shipline in orderShipment.Lines)
                {
                    // Placeholder ids become -1, which marks the shipment lines still waiting for
                    // an inserted sale order line; lines matched in the first loop keep their real
                    // ids.
                    if (!(shipline.OrderLineId > -1))
                    {
                        shipline.OrderLineId = -1;
                    }
                }

                if (ErrorList.Count > 0)
                { 
                    string errors = "";
                    foreach (string error in ErrorList)
                    {
                        errors = errors + error.Trim() + "\r";
                    }
                    // All recorded errors are joined with "\r" and thrown together, so the catch
                    // below rolls back before anything is inserted.
                    throw new Exception(errors);
                }

                saleOrder = new SaleOrder();
                foreach (SaleOrder order in orders)
                {
                    saleOrder = new SaleOrder();
                    saleOrder = dbSales.InsertSaleOrderFixed(order, cmd);
                    // Recomputed for each order, so shipment lines linked by an earlier order are
                    // no longer pending.
                    List<ThinOrderShipmentLine> linefiltered = orderShipment.Lines.Where(Lines => Lines.OrderLineId == -1).ToList();
                    rowIndex = 0;
                    if (linefiltered.Count > 0)
                    {
                        // Links pending shipment lines to inserted lines in order, moving on only
                        // when box counts are equal; e.g. pending 4 and 6 against inserted 6 and 4
                        // links only the 4, and the 6 stays at -1 for the next order.
                        foreach (SaleOrderLine line in saleOrder.Lines)
                        {
                            if (linefiltered[rowIndex].Boxes == line.Boxes)
                            {
                                linefiltered[rowIndex].OrderLineId = line.Id;
                                linefiltered[rowIndex].Boxes = line.Boxes;
                                // FullBoxes is recomputed from the inserted line's BoxCode through
                                // cmd, inside the transaction.
                                linefiltered[rowIndex].FullBoxes = (decimal)dbOrderShipment.GetEquivalentFullBoxes(line.BoxCode.Trim(), linefiltered[rowIndex].Boxes, cmd);
                                rowIndex++;
                            }
                        }
                    }
                }

                // The saved shipment replaces the local object, and its Id is used below.
                orderShipment = dbOrderShipment.SaveOrderShipment(orderShipment, cmd);

                // Selects copy rows where consecu, awb, guiam and guia are all empty.
                filter = "consecu = '' AND awb = '' AND guiam = '' AND guia = ''";
                filterDr = dtOrderShipLn.Select(filter);
                // Only when the copy has no such rows are the saved lines and the copy passed to
                // GetRealShipmentFile.
                if (filterDr.Length == 0)
                {
                    DataTable dtOrderShipmentLines = dbOrderShipment.GetOrderShipmentLinesDataTable(orderShipment.Id, cmd);
                    dbOrderShipment.GetRealShipmentFile(dtOrderShipmentLines, dtOrderShipLn, orderShipment.Id, cmd);
                }

                // Nothing done through cmd is kept before this commit.
                sqlTran.Commit();                

            }
            catch (Exception ex)
            {
                // Any failure after the connection opens, whether parsing, lookups, listed errors
                // or inserts, undoes the transaction and is then rethrown to the caller.
                sqlTran.Rollback();
                throw ex;
            }
            finally
            {
                // Runs on every exit, including the early null returns inside the try.
                cn.Close();
                cn.Dispose();
                cmd.Dispose();                
            }
            return orderShipment;
        }

        /// <summary>
        /// Returns a value convertible by Convert.ToDateTime as "yyyy-MM-dd", with the dashes
        /// written literally; a string is parsed with the current culture, and null gives
        /// DateTime.MinValue.
        /// </summary>
        private static string FormatShipmentDueDate(object value)
        {
            DateTime dueDate = Convert.ToDateTime(value);
            return string.Format("{0:yyyy}-{0:MM}-{0:dd}", dueDate);
        }

    }
}
