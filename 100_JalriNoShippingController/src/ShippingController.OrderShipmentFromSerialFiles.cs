/*
 * Builds one order shipment from a table of serial-file rows, linking each row to a sale order
 * line, with every database call going through the one supplied command. Rows are first matched
 * against existing orders. Standing and weekly rows are matched by a database lookup that an
 * optional resolution table can override, and open-market rows by searching the supplied
 * open-market orders; each matched row is merged into the shipment and removed from the table.
 * Rows still unmatched are then grouped by customer into new or updated sale orders, and each of
 * their lines also gets a shipment line. The shipment is saved last, followed by its air waybills,
 * which need the saved shipment's Id.
 */
using System;
using System.Configuration;
using System.Collections.Generic;
using System.Linq;
using System.Data;
using System.Data.SqlClient;

using JalriNo.Enums;
using JalriNo.BusinessEntities;
using JalriNo.DataAccess;
using JalriNo.Flowers.BusinessEntities;
using JalriNo.Flowers.DataAccess;
using JalriNo.Products.DataAccess;
using JalriNo.Products.BusinessEntities;
using JalriNo.Common.DataAccess;
using JalriNo.Common.BusinessEntities;
using JalriNo.Tools.SystemData;
using JalriNo.ExternalInterfaces.JalreRia;

namespace JalriNo.Shipping.Controller
{
    public partial class ShippingController : DBManagerCommon
    {
        #region Public Methods

        /// <summary>
        /// Returns false when the table is null or the configured path is the empty string, and
        /// true once the shipment and its air waybills are saved; any exception goes back to the
        /// caller. The caller's dtSerialFiles loses every matched row and may have sopo values
        /// cleared, and entries of saleOrdersOM may be replaced by the updated orders the database
        /// returns.
        /// </summary>
        public bool CrearOrderShimpmentFromSerialFiles(DataTable dtSerialFiles,
            string orderShipmentIds, List<JalriNo.BusinessEntities.SaleOrder> saleOrdersOM, string userFullName, DataTable dtProductCreate,
            List<ThinProduct> productsNotMatch, SqlCommand command, DataTable dtOpcionalSolution, List<ThinOrderShipment> orderShipments)
        {

            int SaleOrderLineId;
            DBManagerSales dbSales = new DBManagerSales(ConnectionString);
            DBManagerProducts dbProds = new DBManagerProducts(ConnectionString);
            DBManagerShipping dbShipping = new DBManagerShipping(ConnectionString);
            DBManagerCustomers dbCust;
            ThinProduct productToCreate;
            List<JalriNo.BusinessEntities.SaleOrderLine> listOrdersLine;
            ThinOrderShipment orderShipment;
            DataTable dtAux = new DataTable();
            SalesProgram flagSalesProgram = SalesProgram.OrderRF;
            // Line number for the next shipment line created in the matching loop; it starts at 1
            // and rises only when a new line is added, not when boxes merge into an existing line.
            int PosiionDetailFile = 1;
            DateTime dateInitWeek, dateEndWeek, vuelo, fechaFin;
            DayOfWeek diaSemana;
            // Value read from the resolution table: -1 keeps the database lookup, and 0 means
            // different things in the standing and weekly branches, as described there.
            int resolvedOrderLineId = 0;
            string vueloString, vueloInnerText, caja, cliente, sopo, flor, codCaja, innerText, code;
            int stems, cajas, iteminner, boxes;
            // Boxes already shipped for the candidate order line, used in the over-order check of
            // the open-market branch.
            int cajasRestantes = 0;

            if (dtSerialFiles != null)
            {
                try
                {
                    // The shipment header comes from the first row only, so an empty table throws
                    // here and the exception reaches the caller through the catch below.
                    orderShipment = new ThinOrderShipment();
                    orderShipment = CreateOrderShipment(dtSerialFiles.Rows[0], userFullName);

                    // dtAux is a copy of the incoming rows taken before any are deleted, with
                    // columns recreated by name; it feeds the air waybill save at the end.
                    foreach (DataColumn col in dtSerialFiles.Columns)
                        dtAux.Columns.Add(new DataColumn(col.ColumnName));
                    foreach (DataRow dr in dtSerialFiles.Rows)
                        dtAux.ImportRow(dr);

                    // Only an empty string stops the method with false. The value is passed as
                    // both paths of the product interface, which is used only for unmatched rows
                    // in the second phase.
                    string path = ConfigurationManager.AppSettings["bridezoFilePath"];
                    if (path == "")
                        return false;

                    JalriNo.ExternalInterfaces.JalreRia.JalreRiaProductsExternalInterface extInterface = 
                        new JalriNo.ExternalInterfaces.JalreRia.JalreRiaProductsExternalInterface(UserFullName, ConnectionString, path,path);

                    flagSalesProgram = SalesProgram.OrderRF;

                    // First phase: each row is matched to an existing sale order line. The index
                    // is moved back whenever a row is deleted or rewritten, so Rows.Count is read
                    // on every pass and the same slot is visited again.
                    for (int index = 0; index < dtSerialFiles.Rows.Count; index++)
                        {
                            DataRow drSerialFile = dtSerialFiles.Rows[index];

                            SaleOrderLineId = -1;
                            // sopo is the order reference whose first letter picks the branch
                            // below; cliente is the customer account every branch compares.
                            sopo = drSerialFile["sopo"].ToString().Trim();
                            caja = drSerialFile["tipcaja"].ToString().Trim();
                            cliente = drSerialFile["comercia"].ToString().Trim();
                            codCaja = drSerialFile["codcaja"].ToString().Trim();
                            // flor is flower plus variety, but a non-empty ccod replaces it with a
                            // dash and that code; the open-market branch takes its first four
                            // characters, so there it must be at least four long.
                            flor = drSerialFile["flor"].ToString().Trim() + drSerialFile["variedad"].ToString().Trim();
                            // Stems per box, compared with an order line's stem count when the row
                            // has no item number; Convert.ToInt32 throws on empty or non-numeric
                            // text.
                            stems = Convert.ToInt32(drSerialFile["unitporcaj"].ToString().Trim());

                            if (drSerialFile["ccod"].ToString().Trim() != "")
                                flor = "-" + drSerialFile["ccod"].ToString().Trim();

                            cajas = Convert.ToInt32(drSerialFile["ncajas"].ToString().Trim());

                            // The item is parsed and printed again so that leading zeros drop,
                            // e.g. 007 becomes 7, before it is compared with
                            // ExternalSequenceNumber. An empty item leaves vueloInnerText empty,
                            // which the open-market branch reads as match by stems instead.
                            if (drSerialFile["Item"].ToString().Trim() != "")
                            {
                                iteminner = Convert.ToInt32(drSerialFile["Item"].ToString().Trim());
                                vueloInnerText = iteminner.ToString().Trim();
                            }
                            else
                            {
                                vueloInnerText = "";
                            }

                            // Only the flight year goes into the standing filter; the full flight
                            // date sets the week window for weekly orders.
                            vuelo = Convert.ToDateTime(drSerialFile["FechaVue"].ToString().Trim());
                            fechaFin = Convert.ToDateTime(string.Format("{0:yyyy}", drSerialFile["fechafin"]) + "-" + string.Format("{0:MM}", drSerialFile["fechafin"]) + "-" + string.Format("{0:dd}", drSerialFile["fechafin"]));
                            vueloString = vuelo.Year.ToString().Trim();

                            // The first letter of sopo picks the program: empty means domestic, S
                            // or D means weekly, P means standing. Any other letter gets the
                            // initial value of flagSalesProgram, standing, on every row.
                            if (sopo == "")
                                flagSalesProgram = SalesProgram.OrderMain;
                            else if ((sopo.Substring(0, 1) == "S") || (sopo.Substring(0, 1) == "D"))
                                flagSalesProgram = SalesProgram.OrderTO;
                            else if (sopo.Substring(0, 1) == "P")
                                flagSalesProgram = SalesProgram.OrderRF;
                            else
                                flagSalesProgram = SalesProgram.OrderRF;

                            switch (flagSalesProgram)
                            {
                                case SalesProgram.OrderRF:
                                    // Standing orders: the filter matches SalesProgram 0, the PO
                                    // number, the item as external sequence number, the customer
                                    // account and the due-date year. Single quotes in sopo and
                                    // cliente are doubled for SQL string literals, and the item
                                    // goes in unquoted as a number.
                                    innerText = "tblOrders.SalesProgram=0 AND tblOrders.PONumber = '" + sopo.Replace("'", "''") + "' AND tblOrderLines.ExternalSequenceNumber = "
                                       + vueloInnerText + " AND tblCustomers.AccountNumber = '" + cliente.Replace("'", "''")
                                       + "' AND Year(tblOrders.DueDate) = '" + vueloString.Trim() + "'";
                                    // The result is an order line id; the code after the switch
                                    // treats -1 as no match.
                                    SaleOrderLineId = dbShipping.GetSaleOrderLine(innerText.Trim(),command);


                                    // The resolution table is used only when it has the
                                    // OrderLineIdResolved column. Its first row for this customer,
                                    // sopo and item is taken, so a missing row throws.
                                    if (dtOpcionalSolution.Columns.IndexOf("OrderLineIdResolved") != -1)
                                    {
                                        resolvedOrderLineId = Convert.ToInt32(dtOpcionalSolution.Select("comercia = '" + cliente.Trim() + "' AND sopo = '" + sopo.Trim() + "' AND item = '" + drSerialFile["Item"].ToString().Trim() + "'")[0]["OrderLineIdResolved"].ToString());
                                        // Any value other than -1 and 0 overrides the lookup; -1
                                        // keeps it.
                                        if ((resolvedOrderLineId != -1) && (resolvedOrderLineId != 0))
                                        {
                                            SaleOrderLineId = resolvedOrderLineId;
                                        }
                                        else if (resolvedOrderLineId == 0)
                                        {
                                            // Zero turns the row into an open-market row: its sopo
                                            // is blanked in the table and the index moved back, so
                                            // the next pass reads the same row and the empty sopo
                                            // selects the open-market branch. The flag set here is
                                            // overwritten on that pass.
                                            flagSalesProgram = SalesProgram.OrderMain;
                                            dtSerialFiles.Rows[index]["sopo"] = "";
                                            index--;
                                        }
                                    }
                                    break;
                                case SalesProgram.OrderTO:
                                    // Weekly orders match any due date in the Sunday-to-Saturday
                                    // week of the flight. DayOfWeek counts Sunday as 0, so a
                                    // Wednesday flight (3) gives a start three days earlier and an
                                    // end three days later.
                                    diaSemana = vuelo.DayOfWeek;
                                    dateInitWeek = vuelo.AddDays((int)diaSemana * (-1));
                                    dateEndWeek = vuelo.AddDays(6 - (int)diaSemana);

                                    // The week bounds are written with ToShortDateString, so their
                                    // text follows the current culture; they run from 00:00 on
                                    // Sunday to 23:59 on Saturday.
                                    innerText = "tblOrders.PONumber = '" + sopo.Replace("'", "''") + "' AND tblOrderLines.ExternalSequenceNumber = " + vueloInnerText + "  AND tblOrders.DueDate >= '" + dateInitWeek.ToShortDateString() + " 00:00'";
                                    innerText += " AND tblOrders.DueDate <= '" + dateEndWeek.ToShortDateString() + " 23:59' AND tblCustomers.AccountNumber = '" + cliente.Replace("'", "''") + "'";

                                    SaleOrderLineId = dbShipping.GetSaleOrderLine(innerText.Trim(), command);


                                    if (dtOpcionalSolution.Columns.IndexOf("OrderLineIdResolved") != -1)
                                    {
                                        resolvedOrderLineId = Convert.ToInt32(dtOpcionalSolution.Select("comercia = '" + cliente.Trim() + "' AND sopo = '" + sopo.Trim() + "' AND item = '" + drSerialFile["Item"].ToString().Trim() + "'")[0]["OrderLineIdResolved"].ToString());
                                        // Here any value other than -1, including 0, replaces the
                                        // lookup result, and the code after the switch then treats
                                        // that value as a match.
                                        if (resolvedOrderLineId != -1)
                                        {
                                            SaleOrderLineId = resolvedOrderLineId;
                                        }
                                    }
                                    break;
                                case SalesProgram.OrderMain:
                                    // Open-market rows are matched against the supplied orders,
                                    // not the database. Candidate line ids from every order are
                                    // collected first, then the first one found in an order is
                                    // used.
                                    List<int> listOrdersLinesId = new List<int>();

                                    foreach (var order in saleOrdersOM)
                                    {
                                        listOrdersLine = new List<JalriNo.BusinessEntities.SaleOrderLine>();
                                        decimal unit;
                                        foreach (JalriNo.BusinessEntities.SaleOrderLine line in order.Lines)
                                        {
                                            // unit is the line's stem count for comparison with
                                            // the row's stems: Pack itself when the pack unit is
                                            // S, otherwise Pack times StemsPerBunch, e.g. 10
                                            // bunches of 25 stems gives 250.
                                            if (line.PackUnit == EnumPackUnits.S)
                                            {
                                                unit = (decimal)line.Pack;
                                            }
                                            else
                                            {
                                                unit = (decimal)line.Pack * decimal.Parse(line.StemsPerBunch.ToString());
                                            }
                                            // With an item number the line must carry that
                                            // external sequence number; without one, its stem
                                            // count must equal the row's. Both paths also require
                                            // an open-market order, the same customer account, and
                                            // the same first four characters in flor and in the
                                            // line's vendor code.
                                            if (vueloInnerText != "")
                                            {
                                                if (vueloInnerText == line.ExternalSequenceNumber.ToString() && Convert.ToInt32(order.SalesProgram) == (int)SalesProgram.OpenMarket &&
                                                    order.Customer.AccountNumber == cliente && flor.Trim().Substring(0, 4) == line.VendorCode.Trim().Substring(0, 4))
                                                    listOrdersLine.Add(line);
                                            }
                                            else
                                            {
                                                if (unit == stems && Convert.ToInt32(order.SalesProgram) == (int)SalesProgram.OpenMarket &&
                                                    order.Customer.AccountNumber == cliente && flor.Trim().Substring(0, 4) == line.VendorCode.Trim().Substring(0, 4))
                                                    listOrdersLine.Add(line);
                                            }
                                        }
                                        // Candidates are narrowed by box size: the size code
                                        // looked up for the line's box code must equal the row's
                                        // tipcaja, at one database call per candidate line.
                                        if (listOrdersLine.Count() > 0)
                                        {
                                            for (int indexForFilter = 0; indexForFilter <= listOrdersLine.Count() - 1; indexForFilter++)
                                            {
                                                if (caja.Trim() == dbProds.GetBoxSizeCode(listOrdersLine[indexForFilter].BoxCode, command).Trim())
                                                    listOrdersLinesId.Add(listOrdersLine[indexForFilter].Id);
                                            }
                                        }
                                    }

                                    if (listOrdersLinesId.Count > 0)
                                    {
                                        foreach (var listSaleOrderLineId in listOrdersLinesId)
                                        {
                                            // indexFlagInner tracks the position of order in
                                            // saleOrdersOM, so that the updated order returned by
                                            // the database can replace it in the list.
                                            int indexFlagInner = -1;
                                            foreach (var order in saleOrdersOM)
                                            {
                                                indexFlagInner++;
                            listOrdersLine = order.Lines.Where(line => line.Id == listSaleOrderLineId).ToList();
                               // Three box counts for this line id: boxes ordered on the line in
                               // this order, boxes already shipped for it in the earlier shipments
                               // passed in, and boxes already on this shipment; the last two are
                               // summed as boxes done so far.
                               int saleOrded_OldPandings = order.Lines.Where(line => line.Id == listSaleOrderLineId).Select(line => line.Boxes).Sum();
                                                int cajas_OldShipping = orderShipments.SelectMany(shipment => shipment.Lines, (shipment, line) => new { shipment,line }).Where(i=> i.line.OrderLineId == listSaleOrderLineId).Select(i => i.line.Boxes).Sum(); //se definen las cajas ya hechas en la anterior
                              
                                                int cajasHechas = orderShipment.Lines.Where(line => line.OrderLineId == listSaleOrderLineId).Select(line => line.Boxes).Sum(); //se definen las cajas hechas de este envio

                                                cajasHechas = cajas_OldShipping + cajasHechas; //acumulador de las cajas echas hasta ahora

                                                // When more boxes are done than ordered, the order
                                                // line is raised to the done count and the order
                                                // saved, e.g. ordered 10 and done 12 gives a line of
                                                // 12.
                                                if (cajasHechas > saleOrded_OldPandings && listOrdersLine.Count>0)
                                                {
                                                    listOrdersLine[0].Boxes = cajasHechas;
                                                    saleOrdersOM[indexFlagInner] = dbSales.UpdateSaleOrderFixedShipmentOM(order, command);
                                                }
                                             
                                                // This order holds the candidate line, so the row is
                                                // placed here and the search stops; cajasRestantes
                                                // takes the done count, or 0 when that count is zero
                                                // or negative.
                                                if(listOrdersLine.Count()>0) // si existe en el arreglo de encontrados una posicion cero, entonces 
                                                {
                                                    if (cajasHechas > 0)
                                                        cajasRestantes = cajasHechas;
                                                    else
                                                        cajasRestantes = 0;

                                                    int boxesByOrder = listOrdersLine[0].Boxes;

                                                    // If done plus the row's boxes exceeds the line, the
                                                    // line grows by the row's whole box count and the
                                                    // order is saved again. Example: line of 10, 8 done,
                                                    // row of 5 gives 13 > 10, so the line becomes 15;
                                                    // otherwise the line is unchanged.
                                                    if (cajasRestantes + cajas > boxesByOrder)
                                                    {
                                                        //adicioanr la cantidad de la caja al pedido
                                                        listOrdersLine[0].Boxes = listOrdersLine[0].Boxes + cajas;
                                        
                                                       //se setean a la orden de venta

                                                       saleOrdersOM[indexFlagInner] = dbSales.UpdateSaleOrderFixedShipmentOM(order, command);

                                                       SaleOrderLineId = listOrdersLine[0].Id;

                                                        // Leaving right after a list element is replaced
                                                        // keeps the foreach over saleOrdersOM from going on
                                                        // after the change.
                                                        break;
                                                    }
                                                    
                                                    //se establece el id de la orden de venta
                                                    SaleOrderLineId = listOrdersLine[0].Id;
                                                    break;
                                                }
                                            }
                                            // Only the first candidate id found in an order is
                                            // used; the rest are not tried.
                                            if (SaleOrderLineId != -1)
                                            {
                                                break;
                                            }
                                        }
                                    }
                                    break;
                            }

                            // A matched row is merged into this shipment. An existing shipment
                            // line for the same order line gains the row's boxes and serial
                            // numbers, with full boxes recomputed from tipcaja and the new total;
                            // otherwise a new line is created with the next line number.
                            if (SaleOrderLineId != -1)
                            {
                                List<ThinOrderShipmentLine> lines = orderShipment.Lines.Where(line => line.OrderLineId == SaleOrderLineId).ToList();
                                if (lines.Count > 0)
                                {
                                    code = drSerialFile["tipcaja"].ToString().Trim();
                                    boxes = Convert.ToInt32(drSerialFile["ncajas"].ToString().Trim());
                                    // Unlike a newly created line, boxes added here are not capped
                                    // at the pending count.
                                    lines[0].Boxes = lines[0].Boxes + boxes;
                                    lines[0].FullBoxes = (decimal)dbShipping.GetEquivalentFullBoxes(code.Trim(), lines[0].Boxes, command);
                                    lines[0].OrderShipmentSerialNumbers.Add(CreateNewShipmentSerialNumbers(drSerialFile));
                                }
                                else
                                {
                                    orderShipment.Lines.Add(CreateNewOrderShipmentLine(PosiionDetailFile, SaleOrderLineId, orderShipmentIds, drSerialFile, command));
                                    PosiionDetailFile = PosiionDetailFile + 1;
                                }
                                // Deleting the row and accepting the change removes it from the
                                // table at once, so the rows after it shift down by one. The index
                                // is moved back so that the loop reads the row now in this slot;
                                // only unmatched rows remain for the second phase.
                                dtSerialFiles.Rows[index].Delete();
                                dtSerialFiles.AcceptChanges();
                                index--;
                            }

                        }

                    // Second phase: unmatched rows become lines of new or updated sale orders, one
                    // order per run of rows with the same comercia. order_New_OldFormat is the
                    // current customer's order and stays null until the first row.
                    List<JalriNo.BusinessEntities.SaleOrder> saleOrders_New = new List<JalriNo.BusinessEntities.SaleOrder>();
                    List<JalriNo.BusinessEntities.SaleOrder> saleOrders_Old = new List<JalriNo.BusinessEntities.SaleOrder>();
                    JalriNo.BusinessEntities.SaleOrder order_New_OldFormat = new JalriNo.BusinessEntities.SaleOrder();
                    order_New_OldFormat = null;
                    cliente = "";

                    // Sorting puts each customer's rows next to each other; a new order starts
                    // only when comercia differs from that of the previous row.
                    dtSerialFiles = dtSerialFiles.SortDataTable("Comercia, vuelo, Cliente, Sopo, Flor, Variedad, ccod, Tipcaja, Item ASC");
                    if (dtSerialFiles.Rows.Count > 0)
                    {
                        // cliente starts as the first row's customer, so that row takes the
                        // null-order branch below and not the customer-change branch.
                        cliente = dtSerialFiles.Rows[0]["comercia"].ToString().Trim();
                        dbCust = new DBManagerCustomers(ConnectionString);
                        foreach (DataRow drSerialFile in dtSerialFiles.Rows)
                        {
                            sopo = "";
                            // A change of customer closes the current order and opens a new one
                            // built from this row.
                            if (cliente != drSerialFile["comercia"].ToString().Trim())
                            {
                                if (order_New_OldFormat != null)
                                    saleOrders_New.Add(order_New_OldFormat);
                                
                                order_New_OldFormat = new JalriNo.BusinessEntities.SaleOrder();
                                order_New_OldFormat.Lines = new List<JalriNo.BusinessEntities.SaleOrderLine>();
                                order_New_OldFormat = CreateNewSaleOrder(drSerialFile); //se crea una nueva orden de venta en el sistema nuevo

                                // A row without sopo takes the PONumber of the order built from
                                // it.
                                if (drSerialFile["sopo"].ToString().Trim() == "") drSerialFile["sopo"] = order_New_OldFormat.PONumber;

                                FillExternalSequenceNumbers(ref order_New_OldFormat);


                                // Id -1 marks an order not yet in the database, which is inserted;
                                // any other Id is updated. The returned order replaces the local
                                // one, and the shipment line then links to its last line, taken as
                                // the one built from this row.
                                if (order_New_OldFormat.Id == -1)
                                    order_New_OldFormat = dbSales.InsertSaleOrderFixed(order_New_OldFormat, command);
                                else
                                    order_New_OldFormat = dbSales.UpdateSaleOrderFixedShipmentOM(order_New_OldFormat, command);

                                // se crea el enlace para las líneas de envios. con la orden de venta recien creada
                                orderShipment.Lines.Add(CreateNewOrderShipmentLine(PosiionDetailFile, order_New_OldFormat.Lines[order_New_OldFormat.Lines.Count() - 1].Id, orderShipmentIds, drSerialFile, command)); //se inserta la línea de envio a la orden de venta

                                cliente = drSerialFile["comercia"].ToString().Trim();
                                // The PO number becomes OM followed by the order id, e.g. Id 512
                                // gives OM512, and is copied to the object only when the update
                                // reports success.
                                if (dbSales.UpdatePONumber(order_New_OldFormat.Id, "OM" + order_New_OldFormat.Id, command))order_New_OldFormat.PONumber = "OM" + order_New_OldFormat.Id;
                            }
                            else
                            {
                                // Same steps as a customer change, for the first row; cliente
                                // already holds this customer, so it is not reassigned here.
                                if (order_New_OldFormat == null)
                                {
                                    order_New_OldFormat = new JalriNo.BusinessEntities.SaleOrder();
                                    order_New_OldFormat.Lines = new List<JalriNo.BusinessEntities.SaleOrderLine>();
                                    order_New_OldFormat = CreateNewSaleOrder(drSerialFile); //se crea una nueva orden de venta en el sistema nuevo

                                    if (drSerialFile["sopo"].ToString().Trim() == "") drSerialFile["sopo"] = order_New_OldFormat.PONumber;

                                    FillExternalSequenceNumbers(ref order_New_OldFormat);

                                    if (order_New_OldFormat.Id == -1)
                                        order_New_OldFormat = dbSales.InsertSaleOrderFixed(order_New_OldFormat, command);
                                    else
                                        order_New_OldFormat = dbSales.UpdateSaleOrderFixedShipmentOM(order_New_OldFormat, command);

                                    // se crea el enlace para las líneas de envios. con la orden de venta recien creada
                                    orderShipment.Lines.Add(CreateNewOrderShipmentLine(PosiionDetailFile, order_New_OldFormat.Lines[order_New_OldFormat.Lines.Count() - 1].Id, orderShipmentIds, drSerialFile, command)); //se inserta la línea de envio a la orden de venta
                                   if (dbSales.UpdatePONumber(order_New_OldFormat.Id, "OM" + order_New_OldFormat.Id, command)) order_New_OldFormat.PONumber = "OM" + order_New_OldFormat.Id;
                                }
                                else
                                {
                                    // Later rows of the same customer: the product is looked up
                                    // from the box code, ccod and packing fields, and codCaja is
                                    // the combined code, the box code, then a dash and ccod when
                                    // ccod is present.
                                    codCaja = drSerialFile["codcaja"].ToString().Trim();

                                    if (drSerialFile["ccod"].ToString().Trim() != "") codCaja = codCaja + "-" + drSerialFile["ccod"].ToString().Trim();

                                    // Any failure in GetProduct falls back to GetThinProduct(0),
                                    // so all rows that fail are matched to that one product below.
                                    try
                                    {
                                        productToCreate = extInterface.GetProduct(drSerialFile["codcaja"].ToString().Trim(), drSerialFile["ccod"].ToString().Trim(), codCaja, drSerialFile["sleeve"].ToString().Trim(),
                                                                                 drSerialFile["food"].ToString().Trim(), drSerialFile["miscellane"].ToString().Trim(), 
                                                                                 drSerialFile["tiplabel"].ToString().Trim(),  JalriNo.Common.BusinessEntities.ProductLifeCycle.Disabled);
                                    }
                                    catch
                                    {
                                        productToCreate = extInterface.GetThinProduct(0);
                                    }

                                    //verificar si la línea de venta se encuenta insertada en la orden

                                    List<JalriNo.BusinessEntities.SaleOrderLine> saleOrderLine = order_New_OldFormat.Lines.Where(line => line.Product.Id == productToCreate.Id).ToList();

                                    // A line for the same product already in the order gains the
                                    // row's boxes, as does its shipment line; only Boxes changes,
                                    // and the order is not saved in this branch.
                                    if (saleOrderLine.Count() > 0)
                                    {
                                        saleOrderLine[0].Boxes = saleOrderLine[0].Boxes + Convert.ToInt32(drSerialFile["ncajas"].ToString().Trim());

                                        // se actualiza la linea de envios a la orden de venta
                                        List<ThinOrderShipmentLine> line = orderShipment.Lines.Where(shipLine => shipLine.OrderLineId == saleOrderLine[0].Id).ToList();

                                        if (line.Count() > 0)
                                        {
                                            line[0].Boxes = line[0].Boxes + Convert.ToInt32(drSerialFile["ncajas"].ToString().Trim());
                                        }
                                    }
                                    else
                                    {
                                        // Otherwise the row becomes a new order line; the order is
                                        // saved, and the new shipment line links to the last line
                                        // of the returned order, taken as the one just added.
                                        order_New_OldFormat.Lines.Add(CreateThinSaleOrderLine(order_New_OldFormat.Id, drSerialFile));
                                        FillExternalSequenceNumbers(ref order_New_OldFormat);

                                        if (order_New_OldFormat.Id == -1)
                                            order_New_OldFormat = dbSales.InsertSaleOrderFixed(order_New_OldFormat, command);
                                        else
                                        {
                                            order_New_OldFormat = dbSales.UpdateSaleOrderFixedShipmentOM(order_New_OldFormat, command);
                                        }

                                        // se crea el enlace para las líneas de envios. con la orden de venta recien creada
                                        orderShipment.Lines.Add(CreateNewOrderShipmentLine(PosiionDetailFile, order_New_OldFormat.Lines[order_New_OldFormat.Lines.Count() - 1].Id, orderShipmentIds, drSerialFile, command)); //se inserta la línea de envio a la orden de venta
                                    
                                        // After every save of a new line, the PO number is set
                                        // again to OM plus the order id.
                                        if (dbSales.UpdatePONumber(order_New_OldFormat.Id, "OM" + order_New_OldFormat.Id, command))
                                            order_New_OldFormat.PONumber = "OM" + order_New_OldFormat.Id;
                                         
                                    }
                                }
                            }
                        }
                    }

                    // The shipment is saved only after both phases; the returned shipment carries
                    // the Id the air waybill save needs.
                    orderShipment = dbShipping.SaveOrderShipment(orderShipment, command);

                    List<string> columns = new List<string>();

                    columns.Add("comercia");

                    // The air waybill rows are the copied input rows, passed through
                    // SelectDistinctRows on the comercia column.
                    dtAux = dtAux.SelectDistinctRows(columns);

                    dbShipping.SaveOrderShipmentAirWaybills(dtAux, orderShipment.Id, command);
    
                  }//end try
                catch (Exception ex)
                {
                    // Exceptions go back to the caller; no rollback happens here, so writes made
                    // through command are left to whoever owns it.
                    throw ex;
                }
                finally
                {
                    
                }//end try ... catch...
                
                return true;
            }//end if

            return false;
        }

        /// <summary>
        /// Builds the unsaved shipment header from one row: name from vuelo, shipment date parsed
        /// from fechadesp, master air waybill from guia, the user as partial closer at the current
        /// time, and an empty line list that both phases add to. DateTime.Parse throws on
        /// unreadable dates.
        /// </summary>
        private JalriNo.BusinessEntities.ThinOrderShipment CreateOrderShipment(DataRow drSerialFile, string userFullName)
        {
            ThinOrderShipment orderShipment = new ThinOrderShipment();
            orderShipment.Name = drSerialFile["vuelo"].ToString().Trim();
            orderShipment.ShipmentDate = DateTime.Parse(drSerialFile["fechadesp"].ToString().Trim());
            orderShipment.PartialClosedBy = userFullName.Trim();
            orderShipment.PartialDateClosed = DateTime.Now;
            orderShipment.MasterAWBNumber = drSerialFile["guia"].ToString().Trim();
            orderShipment.Lines = new List<ThinOrderShipmentLine>();
            return orderShipment;
        }
       
        
        /// <summary>
        /// Builds one shipment line. For an order line id of 0 or more, boxes are capped at the
        /// absolute pending count for that line and shipment ids, e.g. 12 in the row with 8 pending
        /// gives 8, and 0 pending gives 0; a negative id keeps the row's count. Full boxes use
        /// tipcaja and the final count, and the serial list starts with this row's entry.
        /// </summary>
        private ThinOrderShipmentLine CreateNewOrderShipmentLine(int lineNumber, int saleOrderLineId, string shipmentIds, DataRow drSerialFile, SqlCommand command)
        {
            DBManagerShipping dbShipping = new DBManagerShipping(ConnectionString);
            ThinOrderShipmentLine orderShipmentLine = new ThinOrderShipmentLine();
            int boxes;
            int boxesByPending = 0;
            string code = drSerialFile["tipcaja"].ToString().Trim();
            boxes = Convert.ToInt32(drSerialFile["ncajas"].ToString().Trim());

            if (saleOrderLineId >= 0)
            {
                boxesByPending = Math.Abs(dbShipping.GetBoxesPendig(saleOrderLineId, shipmentIds, command)); 

                orderShipmentLine.OrderLineId = saleOrderLineId;
                if (boxes <= boxesByPending)
                    orderShipmentLine.Boxes = boxes;
                else
                {
                    boxes = boxesByPending;
                    orderShipmentLine.Boxes = boxes;
                }
            }
            else
            {
                orderShipmentLine.Boxes = boxes;
                orderShipmentLine.OrderLineId = saleOrderLineId;
            }

            orderShipmentLine.FullBoxes = (decimal)dbShipping.GetEquivalentFullBoxes(code.Trim(), boxes, command);
            orderShipmentLine.LineNumber = lineNumber;
            orderShipmentLine.OrderShipmentSerialNumbers = new List<ThinOrderShipmentLinesSerialNumber>();
            orderShipmentLine.OrderShipmentSerialNumbers.Add(CreateNewShipmentSerialNumbers(drSerialFile));
            return orderShipmentLine;
        }
        #endregion
    }
}
