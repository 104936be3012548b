/*
 * Builds printable HTML for purchase-order return (DEVOLUCION) and remission (REMISION) documents
 * from a comma-separated list of order ids. Each Render method loads every order through
 * DBManagerProcurement, sums its boxes, and calls its page builder once per page block, passing a
 * line cursor by ref that each call moves forward by eight. A page builder writes an optional
 * cancel image, a header that may fetch the vendor, a column header row, eight line slots filled
 * by the per-line row writer, and subtotal and total rows, then adds the signature and observation
 * tables from GetHTMLStandardTables. The row writers add the boxes of each row they write to a
 * subtotal owned by the page builder. Orders and pages are separated by page-break markup, and the
 * joined string is trimmed before it is returned.
 */
#region Using Directives

using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Text;
using JalriNo.Common.DataAccess;

#endregion Using Directives

namespace JalriNo.PostHarvest.DataAccess
{
    /// <summary>
    /// This class specializes in the management of PostHarvest
    /// </summary>
    public partial class DBManagerPostHarvest : DBManagerCommon
    {
        //Trae las Cajas Standart
        public string GetHTMLStandardTables()
        {
            // Takes no input and reads no data, so every call returns the same markup; each page
            // builder calls it once per page and places the result twice in its output.
            StringBuilder sb = new StringBuilder("");

            // The outer table has a single row of three equal cells, each holding a nested
            // signature table, with cellspacing 0 so the three boxes sit side by side.
            sb.Append("<table style='left:10px;background-color: gray; border: 1px gray' cellspacing='0'>");

            // Firmas Cajas
            sb.Append("<tr style='height:060px'>");
            // Left box: a title row and then Firma, Nombre and Cedula rows, each a bold label
            // beside an empty value cell of 130px.
            sb.Append("<td style='text-align:center; background-color: rgb(245,245,245); width:215px;'>");//Caja Izquierda
            sb.Append("<table style='background-color: gray;'>");
            sb.Append("<tr style='height:015px'>");
            // colspan 2 lets the box title cover both the label column and the value column below
            // it.
            sb.Append("<td Colspan='2' style='text-align:left; background-color: white'><b>Autorizado Por:</b></td>");
            sb.Append("</tr>");
            sb.Append("<tr style='height:015px'>");
            sb.Append("<td style='text-align:left; background-color: white; width:075px;'><b>Firma:</b></td>");
            sb.Append("<td style='text-align:center; background-color: white; width:130px;'></td>");
            sb.Append("</tr>");
            sb.Append("<tr style='height:015px'>");
            sb.Append("<td style='text-align:left; background-color: white; width:075px;'><b>Nombre:</b></td>");
            sb.Append("<td style='text-align:center; background-color: white; width:130px;'></td>");
            sb.Append("</tr>");
            sb.Append("<tr style='height:015px'>");
            sb.Append("<td style='text-align:left; background-color: white; width:075px;'><b>Cedula:</b></td>");
            sb.Append("<td style='text-align:center; background-color: white; width:130px;'></td>");
            sb.Append("</tr>");
            sb.Append("</table>");
            sb.Append("</td>");

            // Middle box, with the same layout as the left box and its own title.
            sb.Append("<td style='text-align:center; background-color: rgb(245,245,245); width:215px;'>");//Caja Medio
            sb.Append("<table  style='background-color: gray;'>");
            sb.Append("<tr style='height:015px'>");
            sb.Append("<td Colspan='2' style='text-align:left; background-color: white'><b>Despachado Por:</b></td>");
            sb.Append("</tr>");
            sb.Append("<tr style='height:015px'>");
            sb.Append("<td style='text-align:left; background-color: white; width:075px;'><b>Firma:</b></td>");
            sb.Append("<td style='text-align:center; background-color: white; width:130px;'></td>");
            sb.Append("</tr>");
            sb.Append("<tr style='height:015px'>");
            sb.Append("<td style='text-align:left; background-color: white; width:075px;'><b>Nombre:</b></td>");
            sb.Append("<td style='text-align:center; background-color: white; width:130px;'></td>");
            sb.Append("</tr>");
            sb.Append("<tr style='height:015px'>");
            sb.Append("<td style='text-align:left; background-color: white; width:075px;'><b>Cedula:</b></td>");
            sb.Append("<td style='text-align:center; background-color: white; width:130px;'></td>");
            sb.Append("</tr>");
            sb.Append("</table>");
            sb.Append("</td>");

            // Right box, with the same rows; only its label cells are set to 074px instead of
            // 075px.
            sb.Append("<td style='text-align:center; background-color: rgb(245,245,245); width:215px;'>");//Caja Der
            sb.Append("<table  style='background-color: gray;'>");
            sb.Append("<tr style='height:015px'>");
            sb.Append("<td Colspan='2' style='text-align:left; background-color: white'><b>Recibido Por:</b></td>");
            sb.Append("</tr>");
            sb.Append("<tr style='height:015px'>");
            sb.Append("<td style='text-align:left; background-color: white; width:074px;'><b>Firma:</b></td>");
            sb.Append("<td style='text-align:center; background-color: white; width:130px;'></td>");
            sb.Append("</tr>");
            sb.Append("<tr style='height:015px'>");
            sb.Append("<td style='text-align:left; background-color: white; width:074px;'><b>Nombre:</b></td>");
            sb.Append("<td style='text-align:center; background-color: white; width:130px;'></td>");
            sb.Append("</tr>");
            sb.Append("<tr style='height:015px'>");
            sb.Append("<td style='text-align:left; background-color: white; width:074px;'><b>Cedula:</b></td>");
            sb.Append("<td style='text-align:center; background-color: white; width:130px;'></td>");
            sb.Append("</tr>");
            sb.Append("</table>");
            sb.Append("</td>");
            // Closes the single row and the outer table, so the observations table below starts as
            // a separate table.
            sb.Append("</tr>");
            sb.Append("</table>");

            // Tabla para las Observaciones
            sb.Append(" <table style='left:10px;background-color: gray; border: 1px gray' cellspacing='0'>");
            sb.Append("<tr style='height:15px'>");
            // colspan 5 matches the five cells in each of the time and temperature rows that
            // follow.
            sb.Append("<td colspan='5' style='text-align:left; background-color: white; width:070px;'>Observaciones:");
            sb.Append("</td>");
            sb.Append("</tr>");
            sb.Append("<tr style='height:15px'>");
            // An empty full-width row where the observations text goes.
            sb.Append("<td  colspan='5' style='text-align:left; background-color: white; width:658px;'></td>");
            sb.Append("</tr>");

            // These rows keep a five-column grid: a left label with its empty value cell, a middle
            // cell, then a right label with its empty value cell; only this first row puts a label
            // in the middle cell.
            sb.Append("<tr style='height:15px'>");
            sb.Append("<td style=' width:080px; background-color: white;'><i>Hora Entrada Portería:</i></td>");
            sb.Append("<td style=' width:077px; background-color: white'></td>");
            sb.Append("<td style=' width:080px; background-color: white;'><i>Tipo y Placa Vehículo:</i></td>");
            sb.Append("<td style=' width:080px; background-color: white;'><i>Hora Entrada Portería:</i></td>");
            sb.Append("<td style=' width:074px; background-color: white;'></td>");
            sb.Append("</tr>");

            sb.Append("<tr style='height:15px'>");
            // Loading start time on the left, unloading start time on the right, with the middle
            // cell left empty.
            sb.Append("<td style=' width:080px; background-color: white;' ><i>Hora Inicio Cargue:</i></td>");
            sb.Append("<td style=' width:077px; background-color: white;'></td>");
            sb.Append("<td style=' width:080px; background-color: white;'></td>");
            sb.Append("<td style=' width:080px; background-color: white;'><i>Hora Inicio Descargue:</i></td>");
            sb.Append("<td style='width:074px; background-color: white;'></td>");
            sb.Append("</tr>");

            sb.Append("<tr style='height:15px'>");
            // Dispatch temperature on the left and received temperature on the right, each beside
            // an empty value cell.
            sb.Append("<td style=' width:080px; background-color: white;' ><i>Temp Despacho:</i></td>");
            sb.Append("<td style=' width:077px; background-color: white;'></td>");
            sb.Append("<td style=' width:080px; background-color: white;'></td>");
            sb.Append("<td style=' width:080px; background-color: white;'><i>Temp Recibido:</i></td>");
            sb.Append("<td style=' width:074px; background-color: white;'></td>");
            sb.Append("</tr>");


            sb.Append("</table>");
            // Adds a line break after the observations table so the next content starts below it.
            sb.Append("</br>");

            return sb.ToString();
        }

        //Trae los Documentos de devoluciones de compras
        public string RenderReturnDocumenteProcurement(string returnDocumentFlowerOrderIds, string companyCode, string companyName, JalriNo.Enums.DocumentType documentType)
        {
            int decimalNumber = 0;
            int lineIndex = 0;
            int x = 0;
            int y = 0;
            int PagesNeeded = 0;
            int totalLines = 0;
            int totalBoxes = 0;
            decimal remainderDivision = 0;
            string[] arrayReturnDocumentProcurement = null;

            // stringBuilder collects the pages of one order; after that order's page loop it is
            // copied into stringBuilderFinal and replaced with a new, empty builder.
            StringBuilder stringBuilder = new StringBuilder();
            StringBuilder stringBuilderFinal = new StringBuilder();

            JalriNo.BusinessEntities.FlowerPurchaseOrder flowerPurchaseOrder = new JalriNo.BusinessEntities.FlowerPurchaseOrder();
            // One DBManagerProcurement, built on this instance's connection string, serves every
            // id in the list.
            JalriNo.DataAccess.DBManagerProcurement dataAccessProcurement = new JalriNo.DataAccess.DBManagerProcurement(this.connectionString);

            // Drops the final character, so the list is expected to end with a separator: "12,15,"
            // becomes "12,15". An empty string makes Substring throw, because the length becomes
            // -1.
            returnDocumentFlowerOrderIds = returnDocumentFlowerOrderIds.Substring(0, returnDocumentFlowerOrderIds.Length - 1);

            // Split yields one string per id; two commas in a row give an empty element, and
            // Convert.ToInt32 then throws on it, which ends the whole render.
            arrayReturnDocumentProcurement = returnDocumentFlowerOrderIds.Split(',');

            for (int i = 0; i <= arrayReturnDocumentProcurement.Length - 1; i++)
            {

                // The break is written before the order is loaded, so it is still written when
                // that order is then skipped because its Id is -1 or it fails the void test.
                if (i > 0)
                {
                    stringBuilderFinal.Append("<br style='page-break-after:always'>");
                }

                // An Id of -1 is treated as no order: nothing is written for it and the loop moves
                // on to the next id.
                flowerPurchaseOrder = dataAccessProcurement.GetFlowerPurchaseOrder(Convert.ToInt32(arrayReturnDocumentProcurement[i]));
                if (flowerPurchaseOrder.Id != -1)
                {
                    // The VoidedBy test runs only for VoidInvoice; for every other document type
                    // the order is rendered whatever VoidedBy holds.
                    if (documentType == JalriNo.Enums.DocumentType.VoidInvoice)
                    {
                        // For voided documents, an order whose VoidedBy is empty is skipped and
                        // the ids after it are still rendered.
                        if (flowerPurchaseOrder.VoidedBy == "")
                            continue;
                    }

                    // totalLines counts every line of the order, including lines whose row the row
                    // writer leaves out, and it alone sets the number of page blocks.
                    totalLines = flowerPurchaseOrder.Lines.Count; //Fila dependiendo del documento
                    // These values are reset for each order so counts and the cursor from the
                    // previous order do not carry over.
                    totalBoxes = 0;
                    PagesNeeded = 0;
                    lineIndex = 0;

                    // totalBoxes adds up the boxes of every line, written or not, and is printed
                    // as TOTAL PIEZAS on each page of this order.
                    foreach (JalriNo.BusinessEntities.FlowerPurchaseOrderLine item in flowerPurchaseOrder.Lines)
                    {
                        totalBoxes += item.Boxes; // Conteo de Piezas
                    }

                    remainderDivision = Convert.ToDecimal(totalLines / 7);//Total de Lineas
                    remainderDivision = Math.Truncate(decimal.Round((remainderDivision - Math.Truncate(remainderDivision)) * 100, 2));// Sacar el restanto del ciclo

                    // PagesNeeded is the number of page blocks rendered for this order: the whole-number
                    // quotient of lines over 7, plus one. For example, 15 lines give 15/7 = 2,
                    // then 3 blocks.
                    PagesNeeded = totalLines / 7; //Total de Lineas
                    // Both sides use the same integer division, so the difference is zero and the
                    // increment runs for every order.
                    if((PagesNeeded - (totalLines / 7) <= 0))
                    {
                        PagesNeeded++;
                    }

                    // y only counts blocks; which lines a page shows comes from lineIndex. With 15
                    // lines there are 3 blocks and the cursor reads 0, then 8, then 16; since 16
                    // is greater than 15, the third block is skipped and two pages are written.
                    for (y = 0; y <= PagesNeeded - 1; y++)
                    {
                        // lineIndex is the line cursor shared with the page builder. It is passed
                        // by ref, so every call moves it forward past the lines that call
                        // consumed.
                        if (lineIndex <= (flowerPurchaseOrder.Lines.Count))
                        {
                            // Each call walks lineCount from 0 through 7 inclusive. That visits eight line
                            // slots and leaves lineIndex eight higher than before.
                            stringBuilder.Append(GetReturnDocumentProcurement(flowerPurchaseOrder, ref lineIndex, totalBoxes, companyCode, companyName, documentType));

                            // This compares the line cursor, now a multiple of eight, with
                            // PagesNeeded - 1; with 15 lines the cursor reads 8 and then 16,
                            // neither equal to 2, so a break follows both pages.
                            if (lineIndex != PagesNeeded - 1)
                                stringBuilder.Append("<br style='page-break-after:always'>");
                        }
                    }
                    // Copies this order's pages into the final output and starts a fresh builder
                    // for the next order.
                    stringBuilderFinal.Append(stringBuilder);
                    stringBuilder = new StringBuilder();
                }
            }

            // Trim removes only leading and trailing white space; any page-break tags at the ends
            // stay in the output.
            return stringBuilderFinal.ToString().Trim();
        }

        //Trae los Datos para las Devoluciones de las compras
        public string GetReturnDocumentProcurement(JalriNo.BusinessEntities.FlowerPurchaseOrder flowerPurchaseOrder, ref int index, int totalBoxes, string companyCode, string companyName, JalriNo.Enums.DocumentType documentType)
        {
            // LinesPerDocument is the upper bound of the inclusive while loop. Slots 0 through 7 are visited,
            // which is eight per call.
            int LinesPerDocument = 7;
            // lineCount counts the slots on this page, while index is the order-wide cursor
            // received from the caller and handed back through ref.
            int lineCount = 0;
            // SubTotalBoxes starts at zero on each page and is passed by ref to the row writer,
            // which adds to it.
            int SubTotalBoxes = 0;
            string htmlTables = null;
            string pageBody = null;

            StringBuilder stringBuilder = new StringBuilder("");


            //Metodo para sacar las cajas standar

            if (documentType == JalriNo.Enums.DocumentType.VoidInvoice)
            {
                // For VoidInvoice a one-cell table holding the cancel image is placed above the
                // header, so it appears at the top of each copy of the page.
                stringBuilder.Append("<table  style='left:10px;border: 0px gray' cellspacing='0'>");
                stringBuilder.Append("<tr>");
                stringBuilder.Append("<td><img src='..\\Images\\Cancel.png'></td>");
                stringBuilder.Append("</tr>");
                stringBuilder.Append("</table>");
            }

            // The signature and observation tables are built here but appended only after the page
            // body has been captured.
            htmlTables = GetHTMLStandardTables();

            //Metodo Retornar Tabla
            stringBuilder.Append(GetReturnHeaderDocumentProcurement(flowerPurchaseOrder, companyCode, companyName));

            // The ten header columns line up with the ten cells that
            // GetHTMLReturnDocumentProcurement writes for each row.
            stringBuilder.Append("<table  style='margin-top: 1px; left:10px;background-color: gray; border: 1px gray' cellspacing='0'>");
            stringBuilder.Append("<tr style='height:015px'>");
            stringBuilder.Append("<td style='text-align:center; background-color: rgb(245,245,245); width:095px;'>Flor Color</td>");
            stringBuilder.Append("<td style='text-align:center; background-color: rgb(245,245,245); width:095px;'>Descripcion</td>");
            stringBuilder.Append("<td style='text-align:center; background-color: rgb(245,245,245); width:040px;'>Piezas</td>");
            stringBuilder.Append("<td style='text-align:center; background-color: rgb(245,245,245); width:040px;'>Tipo<br>Pieza</td>");
            stringBuilder.Append("<td style='text-align:center; background-color: rgb(245,245,245); width:045px;'>Ram X<br>Pieza</td>");
            stringBuilder.Append("<td style='text-align:center; background-color: rgb(245,245,245); width:045px;'>Tallos<br>Ramo</td>");
            stringBuilder.Append("<td style='text-align:center; background-color: rgb(245,245,245); width:045px;'>Cantidad</td>");
            stringBuilder.Append("<td style='text-align:center; background-color: rgb(245,245,245); width:045px;'>Unidad</td>");
            stringBuilder.Append("<td style='text-align:center; background-color: rgb(245,245,245); width:070px;'>Verificacion<br>OTT Recibe</td>");
            stringBuilder.Append("<td style='text-align:center; background-color: rgb(245,245,245); width:070px;'>Verificacion<br>UP Recibe</td>");
            stringBuilder.Append("</tr>");

            // The loop runs while lineCount is at most LinesPerDocument, so it makes LinesPerDocument + 1 passes.
            while (!(lineCount > LinesPerDocument))
            {
                JalriNo.BusinessEntities.FlowerPurchaseOrderLine dataLines = new JalriNo.BusinessEntities.FlowerPurchaseOrderLine();

                try
                {
                    // Any exception raised while reading the line at index or building its row is
                    // caught and dropped, so that slot adds no row and no boxes and the loop goes
                    // on.
                    stringBuilder.Append(this.GetHTMLReturnDocumentProcurement(flowerPurchaseOrder.Lines[index], ref SubTotalBoxes));
                }
                catch (Exception Exception)
                {
                }

                // lineCount and index both advance on every pass, whether or not a row was written, so a
                // skipped line still uses up a slot.
                lineCount++;
                index = index + 1;
            }

            //Totales
            stringBuilder.Append("<tr style='height:15px'>");
            // SubTotalBoxes only sums the boxes of rows written on this page. totalBoxes covers every line of
            // the order. For example, a page showing lines of 3 and 5 boxes from a 20-box order
            // prints 8 and 20.
            stringBuilder.Append("<td colspan='6' style='text-align:center; background-color:white;'>SUBTOTAL DE PIEZAS: " + SubTotalBoxes.ToString() + "</td>");
            stringBuilder.Append("<td colspan='4' style='text-align:center; background-color:white;'>TOTAL PIEZAS: " + totalBoxes.ToString() + "</td>");
            stringBuilder.Append("</tr>");

            stringBuilder.Append("</table>");
            stringBuilder.Append("</br>");

            // Captures everything built so far: the optional cancel image, the header, the line
            // rows and the totals row.
            pageBody = stringBuilder.ToString();

            // Appending to the same builder leaves body, tables, body, tables, so each page
            // carries two full copies, each followed by the signature and observation tables.
            stringBuilder.Append(htmlTables);
            stringBuilder.Append(pageBody);
            stringBuilder.Append(htmlTables);

            // The returned string is appended by the caller, which then decides whether a page
            // break follows it.
            return stringBuilder.ToString();
        }

        //Traer Linea de Devoluciones
        public string GetHTMLReturnDocumentProcurement(JalriNo.BusinessEntities.FlowerPurchaseOrderLine flowerPurchaseOrderLine, ref int SubTotalBoxes)
        {
            int stems = 0;
            string type = null;
            List<int> s = new List<int>();
            System.Data.DataTable t = new System.Data.DataTable();

            StringBuilder sb = new StringBuilder("");

            var dataManager = new JalriNo.DataAccess.Datasets.DataManagerProducts(this.connectionString);
            var dbManagerSettings = new JalriNo.DataAccess.DBManagerSettings(this.connectionString);
            var productModel = Convert.ToInt32(dbManagerSettings.GetProductsSettings()["ActiveProductModel"]);

            // Only lines with returned stems produce a row; for zero or a negative StemsReturned
            // the method returns an empty string and SubTotalBoxes does not change.
            if (flowerPurchaseOrderLine.StemsReturned > 0)
            {
                sb.Append("<tr style='height:15px'>");
                // The type and color names are trimmed, joined by one space and HTML-encoded, so
                // markup characters in a name print as text.
                sb.Append("<td style='text-align:left; background-color:white; width:095px;'>" + WebUtility.HtmlEncode(flowerPurchaseOrderLine.Flower.Type.Name.Trim() + " " + flowerPurchaseOrderLine.Flower.Color.Name.Trim()) + "</td>");
                sb.Append("<td style='text-align:left; background-color:white; width:095px;'>" + WebUtility.HtmlEncode(flowerPurchaseOrderLine.Flower.CompleteName.ToString()) + "</td>");
                sb.Append("<td style='text-align:right; background-color:white; width:040px;'>" + flowerPurchaseOrderLine.Boxes.ToString() + "</td>");
                sb.Append("<td style='text-align:center; background-color:white; width:040px;'>" + WebUtility.HtmlEncode(flowerPurchaseOrderLine.BoxCode.ToString()) + "</td>");
                sb.Append("<td style='text-align:right; background-color:white; width:045px;'>" + Convert.ToInt32(flowerPurchaseOrderLine.Pack).ToString() + "</td>");

                // The unit label is "Ramos" when CostUnit equals the Bunches value and "Tallos"
                // for any other value.
                if (flowerPurchaseOrderLine.CostUnit == (int)JalriNo.Common.BusinessEntities.EnumPackUnits.Bunches)
                    type = "Ramos";
                else
                    type = "Tallos";

                stems = flowerPurchaseOrderLine.StemsReturned;

                // The Tallos Ramo column shows the line's Stems, and the Cantidad column shows
                // StemsReturned with the unit label beside it.
                sb.Append("<td style='text-align:right; background-color:white; width:045px;'>" + flowerPurchaseOrderLine.Stems.ToString() + "</td>");
                sb.Append("<td style='text-align:right; background-color:white; width:045px;'>" + stems.ToString() + "</td>");
                sb.Append("<td style='text-align:left; background-color:white; width:045px;'>" + type + "</td>");
                sb.Append("<td style='text-align:center; background-color:white; width:070px;'></td>");
                sb.Append("<td style='text-align:center; background-color:white; width:070px;'></td>");

                sb.Append("</tr>");

                // Boxes are added only when a row is written: rows of 3 and 5 boxes plus one
                // skipped 4-box line leave a subtotal of 8.
                SubTotalBoxes = SubTotalBoxes + flowerPurchaseOrderLine.Boxes;
            }

            return sb.ToString();
        }

        // Trae la Cabecera de las Devoluciones de las compras
        public string GetReturnHeaderDocumentProcurement(JalriNo.BusinessEntities.FlowerPurchaseOrder flowerPurchaseOrder, string companyCode, string companyName)
        {
            StringBuilder stringBuilder = new StringBuilder("");
            // This empty Vendor is replaced only when the order names a vendor.
            JalriNo.BusinessEntities.Vendor vendor = new JalriNo.BusinessEntities.Vendor();
            JalriNo.DataAccess.DBManagerVendors dataAccessVendor = new JalriNo.DataAccess.DBManagerVendors(this.connectionString);

            stringBuilder.Append("<table style='margin-top:1px; left:10px;background-color: gray; border: 1px gray' cellspacing='0'>");
            stringBuilder.Append("<tr style='height:15px'>");
            // Company code and name come from the caller and are HTML-encoded before they are
            // inserted.
            stringBuilder.Append("<td style='width:080px; background-color: white; font-size:25'><b>" + WebUtility.HtmlEncode(companyCode) + "</b></td>");
            stringBuilder.Append("<td colspan='6' style='font-size:25; background-color: white;'><b>" + WebUtility.HtmlEncode(companyName) + "</b></td>");
            stringBuilder.Append("</tr>");

            stringBuilder.Append("<tr style='height:015px'>");
            stringBuilder.Append("<td style='width:045px; background-color: white;'><b>Fecha</b></td>");
            // The custom format gives day, month, four-digit year; in a .NET custom format the "/"
            // is replaced by the current culture's date separator.
            stringBuilder.Append("<td style='width:060px; background-color: white;'>" + flowerPurchaseOrder.DueDate.ToString("dd/MM/yyyy") + "</td>");
            stringBuilder.Append("<td style='width:060px; background-color: white;'><b>Cliente</b></td>");
            // For VoidId -1 a dash is printed with no lookup; otherwise the vendor is fetched
            // again each time a header is built, which is once per page.
            if (flowerPurchaseOrder.VendorId != -1)
            {
                vendor = dataAccessVendor.GetVendor(flowerPurchaseOrder.VendorId);
                stringBuilder.Append("<td style='width:120px; background-color: white;'>" + WebUtility.HtmlEncode(vendor.Name.ToString()) + "</td>");
            }
            else
            {
                stringBuilder.Append("<td style='width:120px; background-color: white;'>-</td>");
            }
            stringBuilder.Append("<td style='width:094px; background-color: white;'><b>DEVOLUCION No.</b></td>");
            // "#00000" pads to at least five digits: Id 42 prints as 00042, while 123456 prints
            // unchanged.
            stringBuilder.Append("<td style='width:060px; background-color: white;'>" + flowerPurchaseOrder.Id.ToString("#00000") + "</td>");
            stringBuilder.Append("</tr>");

            stringBuilder.Append("<tr style='height:015px'>");
            stringBuilder.Append("<td style='width:045px;background-color: white;'><b>Ciudad</b></td>");
            // The Ciudad and NIT value cells are left empty.
            stringBuilder.Append("<td style='width:120px;background-color: white;'></td>");
            stringBuilder.Append("<td style='width:045px;background-color: white;'><b>NIT</b></td>");
            stringBuilder.Append("<td style='width:208px;background-color: white;'></td>");
            stringBuilder.Append("<td style='background-color: white'><b>REMISION</b></td>");
            // The order's Reference is printed, HTML-encoded, beside the REMISION label.
            stringBuilder.Append("<td style='background-color: white'>" + WebUtility.HtmlEncode(flowerPurchaseOrder.Reference.ToString()) + "</td>");
            stringBuilder.Append("</tr>");

            stringBuilder.Append("</table>");

            return stringBuilder.ToString();
        }

        // Trae los datos de los Documentos de Remisiones de Compras
        public string RenderRemisionDocumenteProcurement(string remissionDocumentFlowerOrderIds, string companyCode, string companyName, JalriNo.Enums.DocumentType documentType)
        {
            int decimalNumber = 0;
            int lineIndex = 0;
            int x = 0;
            int y = 0;
            int PagesNeeded = 0;
            int totalLines = 0;
            int totalBoxes = 0;
            decimal remainderDivision = 0;
            string[] arrayRemissionDocumentProcurement = null;


            // Contiene los Saltos de pagina
            StringBuilder stringBuilder = new StringBuilder();
            // Receives each finished order's pages, plus the page-break divs described below.
            StringBuilder stringBuilderFinal = new StringBuilder();

            JalriNo.BusinessEntities.FlowerPurchaseOrder flowerPurchaseOrder = new JalriNo.BusinessEntities.FlowerPurchaseOrder();
            JalriNo.DataAccess.DBManagerProcurement dataAccessProcurement = new JalriNo.DataAccess.DBManagerProcurement(this.connectionString);

            // Same trimming as in the return renderer: the id list must end with one extra
            // character, and an empty string throws.
            remissionDocumentFlowerOrderIds = remissionDocumentFlowerOrderIds.Substring(0, remissionDocumentFlowerOrderIds.Length - 1);

            // Each element must parse as an integer, or Convert.ToInt32 throws and the render
            // stops.
            arrayRemissionDocumentProcurement = remissionDocumentFlowerOrderIds.Split(',');

            // Separan Lineas de las ordenes de compras y se renderisan en 1 solo grupo de hojas
            for (int i = 0 ; i <= arrayRemissionDocumentProcurement.Length - 1 ; i++)
            {
                // Written before the order is loaded, so an order skipped afterwards still leaves
                // this break.
                if (i > 0)
                {
                    stringBuilderFinal.Append("<br style='page-break-after:always'>");
                }

                // As in the return renderer, an Id of -1 means nothing is written for this id.
                flowerPurchaseOrder = dataAccessProcurement.GetFlowerPurchaseOrder(Convert.ToInt32(arrayRemissionDocumentProcurement[i]));

                if (flowerPurchaseOrder.Id != -1)
                {
					// Unlike the return renderer, which tests for an empty string, this branch
					// tests for null, so an order whose VoidedBy is empty is rendered here.
					if (documentType == JalriNo.Enums.DocumentType.VoidInvoice)
					{
						// Here an order counts as not voided when VoidedBy is null. Such an order
						// is skipped and the ids after it are still rendered.
						if (flowerPurchaseOrder.VoidedBy == null)
							continue;
					}

					// totalLines sets the block count, and the per-order values below are reset so
					// nothing carries over between orders.
					totalLines = flowerPurchaseOrder.Lines.Count; //Fila dependiendo del documento
					totalBoxes = 0;
					PagesNeeded = 0;
					lineIndex = 0;

					// The box total covers every line, including lines with no boxes that are left
					// out of the page rows.
					foreach (JalriNo.BusinessEntities.FlowerPurchaseOrderLine item in flowerPurchaseOrder.Lines)
                    {
						totalBoxes += item.Boxes;
                    }

					remainderDivision = Convert.ToDecimal(totalLines / 7);//Total de Lineas
					remainderDivision = Math.Truncate(decimal.Round((remainderDivision - Math.Truncate(remainderDivision)) * 100, 2));// Sacar el restanto del ciclo

					// Integer division drops the remainder: 15 lines give 2.
					PagesNeeded = totalLines / 7; //Total de Lineas
					// The difference is zero, so the negated test is true and one block is added
					// for every order.
					if (!((PagesNeeded - (totalLines / 7)) > 0))
					{
						PagesNeeded++;
					}

					// As in the return renderer, 15 lines give 3 blocks with the cursor at 0, 8
					// and 16, and the third block is skipped because 16 exceeds 15.
					for (y = 0; y <= PagesNeeded - 1; y++)
					{
						if (lineIndex <= (flowerPurchaseOrder.Lines.Count))
						{
							// lineIndex is advanced by the page builder through ref, by eight per call.
							stringBuilder.Append(GetRemissionDocumentProcurement(flowerPurchaseOrder, ref lineIndex, totalBoxes, companyCode, companyName, documentType));

							// Compares the cursor, a multiple of eight after each call, with
							// PagesNeeded - 1; with 15 lines neither 8 nor 16 equals 2, so both
							// pages get breaks.
							if (lineIndex != PagesNeeded - 1)
							{
								stringBuilder.Append("<br style='page-break-after:always'>");
								// The div goes straight into stringBuilderFinal, while the pages
								// are copied in only after the loop, so with 15 lines two divs
								// come before this order's two pages.
								stringBuilderFinal.Append("<div style='page-break-after:always'></div>");
							}
						}
					}
					// Copies the order's pages, each followed by its br break, into the final
					// output and resets the builder.
					stringBuilderFinal.Append(stringBuilder);
					stringBuilder = new StringBuilder();
				}
            }

            // Only white space at the two ends is removed.
            return stringBuilderFinal.ToString().Trim();
        }

       // Trae los datos de las lineas y la cabecera de las Remisiones de las Compras
        public string GetRemissionDocumentProcurement(JalriNo.BusinessEntities.FlowerPurchaseOrder flowerPurchaseOrder, ref int index, int totalBoxes, string companyCode, string companyName, JalriNo.Enums.DocumentType documentType)
        {
            // Same slot scheme as the return page builder: the inclusive loop visits eight slots
            // per call.
            int LinesPerDocument = 7;
            int lineCount = 0;
            // Subtotal for this page only, filled by GetHTMLRemissionDocumentProcurement through
            // ref.
            int SubTotalBoxes = 0;
            string htmlTables = null;
            string pageBody = null;

            StringBuilder stringBuilder = new StringBuilder("");


            //Metodo para sacar las cajas standar

            if (documentType == JalriNo.Enums.DocumentType.VoidInvoice)
            {
                // For VoidInvoice the cancel image table goes first, above the remission header.
                stringBuilder.Append("<table  style='left:10px;border: 0px gray' cellspacing='0'>");
                stringBuilder.Append("<tr>");
                stringBuilder.Append("<td><img src='..\\Images\\Cancel.png'></td>");
                stringBuilder.Append("</tr>");
                stringBuilder.Append("</table>");
            }

            // Built now and appended only after the page body has been captured.
            htmlTables = GetHTMLStandardTables();

            //Metodo Retornar Tabla
            stringBuilder.Append(GetRemissionHeaderDocumentProcurement(flowerPurchaseOrder, companyCode, companyName));

            // Ten header columns, matching the ten cells of each remission row.
            stringBuilder.Append("<table  style='margin-top: 1px; left:10px;background-color: gray; border: 1px gray' cellspacing='0'>");
            stringBuilder.Append("<tr style='height:015px'>");
            stringBuilder.Append("<td style='text-align:center; background-color: rgb(245,245,245); width:095px;'>Flor Color</td>");
            stringBuilder.Append("<td style='text-align:center; background-color: rgb(245,245,245); width:095px;'>Descripcion</td>");
            stringBuilder.Append("<td style='text-align:center; background-color: rgb(245,245,245); width:040px;'>Piezas</td>");
            stringBuilder.Append("<td style='text-align:center; background-color: rgb(245,245,245); width:040px;'>Tipo<br>Pieza</td>");
            stringBuilder.Append("<td style='text-align:center; background-color: rgb(245,245,245); width:045px;'>Ram X<br>Pieza</td>");
            stringBuilder.Append("<td style='text-align:center; background-color: rgb(245,245,245); width:045px;'>Tallos<br>Ramo</td>");
            stringBuilder.Append("<td style='text-align:center; background-color: rgb(245,245,245); width:045px;'>Cantidad</td>");
            stringBuilder.Append("<td style='text-align:center; background-color: rgb(245,245,245); width:045px;'>Unidad</td>");
            stringBuilder.Append("<td style='text-align:center; background-color: rgb(245,245,245); width:070px;'>Verificacion<br>OTT Recibe</td>");
            stringBuilder.Append("<td style='text-align:center; background-color: rgb(245,245,245); width:070px;'>Verificacion<br>UP Recibe</td>");
            stringBuilder.Append("</tr>");

            // Eight passes per call; a slot whose line is out of range or fails is caught below
            // and adds nothing.
            while (!(lineCount > LinesPerDocument))
            {
                JalriNo.BusinessEntities.FlowerPurchaseOrderLine dataLines = new JalriNo.BusinessEntities.FlowerPurchaseOrderLine();

                try
                {
                    // For VoidInvoice every line in range gets a row, including zero-box lines;
                    // for other types only lines with Boxes above zero do, though a left-out line
                    // still uses a slot.
                    if (documentType == JalriNo.Enums.DocumentType.VoidInvoice)
                        stringBuilder.Append(this.GetHTMLRemissionDocumentProcurement(flowerPurchaseOrder.Lines[index], ref SubTotalBoxes));
                    else if (flowerPurchaseOrder.Lines[index].Boxes > 0)
                        stringBuilder.Append(this.GetHTMLRemissionDocumentProcurement(flowerPurchaseOrder.Lines[index], ref SubTotalBoxes));
                }
                catch (Exception Exception)
                {
                }

                // Both counters move on every pass, so the next call starts eight lines further on
                // whatever was written.
                lineCount++;
                index = index + 1;
            }

            //Totales
            stringBuilder.Append("<tr style='height:15px'>");
            // Only boxes of rows written on this page count: a page with rows of 2 and 6 boxes
            // prints 8 here.
            stringBuilder.Append("<td colspan='6' style='text-align:center; background-color:white;'>SUBTOTAL DE PIEZAS: " + SubTotalBoxes.ToString() + "</td>");
            stringBuilder.Append("<td colspan='4' style='text-align:center; background-color:white;'>TOTAL PIEZAS: " + totalBoxes.ToString() + "</td>");
            stringBuilder.Append("</tr>");

            stringBuilder.Append("</table>");
            stringBuilder.Append("</br>");

            // Snapshot of cancel image, header, line rows and totals for this page.
            pageBody = stringBuilder.ToString();

            // As in the return page builder, the result is body, tables, body, tables.
            stringBuilder.Append(htmlTables);
            stringBuilder.Append(pageBody);
            stringBuilder.Append(htmlTables);

            // Returned to RenderRemisionDocumenteProcurement, which appends its breaks after it.
            return stringBuilder.ToString();
        }

        // Traer Linea de Remisiones
        public string GetHTMLRemissionDocumentProcurement(JalriNo.BusinessEntities.FlowerPurchaseOrderLine flowerPurchaseOrderLine, ref int SubTotalBoxes)
        {
            int stems = 0;
            List<int> s = new List<int>();
            string type = null;
            StringBuilder sb = new StringBuilder("");
            System.Data.DataTable t = new System.Data.DataTable();
            var dataManager = new JalriNo.DataAccess.Datasets.DataManagerProducts(this.connectionString);

            // Unlike the return row writer, this one does no filtering and always writes a row;
            // the page builder decides which lines to pass in.
            sb.Append("<tr style='height:15px'>");
            sb.Append("<td style='text-align:left; background-color:white; width:095px;'>" + WebUtility.HtmlEncode(flowerPurchaseOrderLine.Flower.Type.Name.Trim() + " " + flowerPurchaseOrderLine.Flower.Color.Name.Trim()) + "</td>");
            sb.Append("<td style='text-align:left; background-color:white; width:095px;'>" + WebUtility.HtmlEncode(flowerPurchaseOrderLine.Flower.CompleteName.ToString()) + "</td>");
            sb.Append("<td style='text-align:right; background-color:white; width:040px;'>" + flowerPurchaseOrderLine.Boxes.ToString() + "</td>");
            sb.Append("<td style='text-align:center; background-color:white; width:040px;'>" + WebUtility.HtmlEncode(flowerPurchaseOrderLine.BoxCode.ToString()) + "</td>");
            sb.Append("<td style='text-align:right; background-color:white; width:045px;'>" + Convert.ToInt32(flowerPurchaseOrderLine.Pack).ToString() + "</td>");
            // The unit is fixed as "Tallos" because the Cantidad column below is a stem count.
            type = "Tallos";
            // Cantidad is pieces times bunches per piece times stems per bunch: Pack 10, Boxes 3
            // and Stems 25 give 750.
            stems = flowerPurchaseOrderLine.Pack * flowerPurchaseOrderLine.Boxes * flowerPurchaseOrderLine.Stems;
            sb.Append("<td style='text-align:right; background-color:white; width:045px;'>" + flowerPurchaseOrderLine.Stems.ToString() + "</td>");
            sb.Append("<td style='text-align:right; background-color:white; width:045px;'>" + stems.ToString() + "</td>");
            sb.Append("<td style='text-align:left; background-color:white; width:045px;'>" + type + "</td>");
            sb.Append("<td style='text-align:center; background-color:white; width:070px;'></td>");
            sb.Append("<td style='text-align:center; background-color:white; width:070px;'></td>");

            sb.Append("</tr>");

            // Every call adds the line's boxes, since every call writes a row.
            SubTotalBoxes = SubTotalBoxes + flowerPurchaseOrderLine.Boxes;

            return sb.ToString();
        }

        // Trae las cabeceras de Remisiones
        public string GetRemissionHeaderDocumentProcurement(JalriNo.BusinessEntities.FlowerPurchaseOrder flowerPurchaseOrder, string companyCode, string companyName)
        {
            StringBuilder stringBuilder = new StringBuilder("");
            // Replaced only when the order has a vendor id other than -1.
            JalriNo.BusinessEntities.Vendor vendor = new JalriNo.BusinessEntities.Vendor();
            JalriNo.DataAccess.DBManagerVendors dataAccessVendor = new JalriNo.DataAccess.DBManagerVendors(this.connectionString);

            stringBuilder.Append("<table style='margin-top:1px; left:10px;background-color: gray; border: 1px gray' cellspacing='0'>");
            stringBuilder.Append("<tr style='height:15px'>");
            // Company code and name are HTML-encoded before insertion.
            stringBuilder.Append("<td style='width:080px; background-color: white; font-size:25'><b>" + WebUtility.HtmlEncode(companyCode) + "</b></td>");
            stringBuilder.Append("<td colspan='6' style='font-size:25; background-color: white;'><b>" + WebUtility.HtmlEncode(companyName) + "</b></td>");
            stringBuilder.Append("</tr>");

            stringBuilder.Append("<tr style='height:015px'>");
            stringBuilder.Append("<td style='width:045px; background-color: white;'><b>Fecha</b></td>");
            // Day, month and four-digit year, with the current culture's date separator in place
            // of each "/".
            stringBuilder.Append("<td style='width:060px; background-color: white;'>" + flowerPurchaseOrder.DueDate.ToString("dd/MM/yyyy") + "</td>");
            stringBuilder.Append("<td style='width:060px; background-color: white;'><b>Cliente</b></td>");
            // For VendorId -1 a dash is printed; otherwise the vendor is looked up once per page,
            // since this header is rebuilt for every page.
            if (flowerPurchaseOrder.VendorId != -1)
            {
                vendor = dataAccessVendor.GetVendor(flowerPurchaseOrder.VendorId);
                stringBuilder.Append("<td style='width:120px; background-color: white;'>" + WebUtility.HtmlEncode(vendor.Name.ToString()) + "</td>");
            }
            else
            {
                stringBuilder.Append("<td style='width:120px; background-color: white;'>-</td>");
            }

            // Numbered with the order Id, padded to at least five digits by "#00000" (42 becomes
            // 00042).
            stringBuilder.Append("<td style='width:094px; background-color: white;'><b>REMISION No.</b></td>");
            stringBuilder.Append("<td style='width:060px; background-color: white;'>" + flowerPurchaseOrder.Id.ToString("#00000") + "</td>");
            stringBuilder.Append("</tr>");

            stringBuilder.Append("<tr style='height:015px'>");
            stringBuilder.Append("<td style='width:045px;background-color: white;'><b>Ciudad</b></td>");
            stringBuilder.Append("<td style='width:120px;background-color: white;'></td>");
            stringBuilder.Append("<td style='width:045px;background-color: white;'><b>NIT</b></td>");
            stringBuilder.Append("<td style='width:208px;background-color: white;'></td>");
            // These two cells hold the REMISION label and the Reference in the return header; here
            // both stay empty so the row keeps its six cells.
            stringBuilder.Append("<td style='background-color: white'></td>");
            stringBuilder.Append("<td style='background-color: white'></td>");
            stringBuilder.Append("</tr>");
            stringBuilder.Append("</table>");

            return stringBuilder.ToString();
        }
    }
}
