/*
 * Builds printable HTML delivery (remission) documents for output orders, fills label printer
 * templates, lists inventory by zone and saves a handwork production unit inside one transaction.
 * Rendering starts at RenderRemisionDocumenteOutputOrders, which walks a comma-separated list of
 * ids and asks GetRemissionDocumentOutputOrders for one sheet at a time. Each sheet joins a header
 * from GetRemissionHeaderDocumentOutputOrders, one row per order line from
 * GetHTMLRemissionDocumentOutputOrders and a signature block from
 * GetHTMLStandardTablesOutputOrders. The sheet calls share a line cursor passed by ref, so each
 * call picks up where the previous sheet stopped. The label methods read a stored template once
 * and fill one copy per data row, and the save method passes a single command, with its
 * transaction, to every write it makes.
 */
#region NameSpaces

using System;
using System.Data;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Text;
using JalriNo.PostHarvest.BusinessEntities;
using JalriNo.Common.BusinessEntities;
using JalriNo.Enums;
using JalriNo.DataAccess;
using JalriNo.DataAccess.Datasets;
using JalriNo.BusinessEntities;
using JalriNo.Hardgoods.BusinessEntities;

#endregion

namespace JalriNo.PostHarvest.DataAccess
{
    /// <summary>
    /// Represents an instance of the JalriNo.PostHarvest's model.
    /// </summary>
    /// <remarks>
    /// This class provides data access methods for entities in
    /// the Data Model application.
    /// </remarks>
    public partial class DBManagerPostHarvest : JalriNo.Common.DataAccess.DBManagerCommon
    {

        #region Methods

        #region RenderRemisionDocumenteOutputOrders

        /// <summary>
        /// Renders the remision docu output orders.
        /// </summary>
        /// <param name="remissionDocumentOutputOrderIds">The remission document output order ids.</param>
        /// <param name="companyCode">The company code.</param>
        /// <param name="companyName">Name of the company.</param>
        /// <param name="documentType">Type of the document.</param>
        /// <returns>String Containing the Document</returns>
        public string RenderRemisionDocumenteOutputOrders(string remissionDocumentOutputOrderIds,
                                                          string companyCode, string companyName, DocumentType documentType)
        {
            #region Declarations

            // Despite its name, this ends up holding how many sheet calls are tried for the
            // current order, not how many lines fit on one sheet.
            int numberOfArticlesPerPage = 0;
            // Cursor into the current order's lines. GetRemissionDocumentOutputOrders advances it
            // by ref, so it carries the position from one sheet call to the next.
            int auxiliarItemsCounter = 0;
            int numberOfArticles;
            int totalNumberOfPages = 0;
            int totalBoxes = 0;
            int SubTotalBoxes = 0;
            decimal totalStems = 0;
            decimal data = 0;
            string[] OutputOrderIds = null;
            StringBuilder sb = new StringBuilder();
            StringBuilder documents = new StringBuilder();

            #endregion

            #region Initializations

            OutputOrderIds = null;
            OutputOrder outputOrder = new OutputOrder();
            DBManagerProcurement dbManagerProcurement =
                new DBManagerProcurement(connectionString);
            // The id list must end with exactly one separator, which is cut off before splitting:
            // "12,15," becomes "12,15" and then the ids 12 and 15. Without the trailing comma the
            // last character of the last id is lost, so "12,15" would yield 12 and 1, and an empty
            // string makes Substring throw.
            remissionDocumentOutputOrderIds =
                remissionDocumentOutputOrderIds.Substring(0,
                                                          remissionDocumentOutputOrderIds.Length - 1);

            // Each piece is parsed later with Convert.ToInt32, so a blank piece (as from ",,") or
            // a non-numeric one throws FormatException and stops the whole render.
            OutputOrderIds = remissionDocumentOutputOrderIds.Split(',');

            #endregion

            for (int i = 0; i <= OutputOrderIds.Length - 1; i++)
            {
                // The break separates consecutive documents. It is appended for every id after the
                // first before that order is loaded, so it is written even when the order then
                // produces no markup.
                if (i > 0)
                {
                    documents.Append(
                        "<br style='page-break-after:always'>");
                }
                // Each id is loaded on its own, one GetOutputOrder call per id, and the loaded
                // order replaces the previous one.
                outputOrder = this.GetOutputOrder(Convert.ToInt32(OutputOrderIds[i]));

                // An order whose loaded Id is -1 produces no markup at all, and the loop moves on
                // to the next id.
                if (outputOrder.Id != -1)
                {
                    // When a voided document is requested, an order with no VoidedBy is skipped.
                    // The ids after it are still rendered.
                    if (documentType == DocumentType.Void)
                    {
                        if (outputOrder.VoidedBy == null)
                            continue;
                    }

                    // Line count of this order, the only input to how many sheet calls are made.
                    int rows = outputOrder.OutputOrderLines.Count;

                    int totalBoxesPerSheet = 0;
                    // Restart the shared cursor so this order's sheets begin at its first line
                    // rather than where the previous order stopped.
                    auxiliarItemsCounter = 0;

                    totalBoxesPerSheet = outputOrder.OutputOrderLines.Select(item => item.StemsPerBunch).Sum();


                    data = Convert.ToDecimal(rows / 7);
                    data = Math.Truncate(Math.Round((data - Math.Truncate(data)) * 100, 2));

                    // rows / 7 is integer division, and the test below subtracts that same value
                    // from itself, so the difference is never above zero and one is always added.
                    // Sheet calls = rows / 7 + 1: 10 lines give 1 + 1 = 2, 0 lines give 1, 15
                    // lines give 3.
                    numberOfArticlesPerPage = Convert.ToInt32(rows / 7);

                    if (!((numberOfArticlesPerPage - (rows / 7)) > 0))
                    {
                        numberOfArticlesPerPage = numberOfArticlesPerPage + 1;
                    }

                    // Each sheet call uses up eight line positions, because its counter runs from
                    // 0 to 7. With 10 lines the first call covers positions 0 to 7 and leaves the
                    // cursor at 8.
                    for (int j = 0; j <= numberOfArticlesPerPage - 1; j++)
                    {
                        if (!(auxiliarItemsCounter > outputOrder.OutputOrderLines.Count))
                        {
                            sb.Append(GetRemissionDocumentOutputOrders(outputOrder, ref auxiliarItemsCounter,
                                                                       totalBoxesPerSheet, companyCode, companyName,
                                                                       documentType));
                        }
                    }
                    // This order's sheets go into the combined output and the buffer is replaced,
                    // so one order's markup is never repeated with the next order's.
                    documents.Append(sb);
                    sb =
                        new StringBuilder();
                }
            }



            // Trim removes only whitespace at the two ends of the joined markup. A single id that
            // renders nothing gives an empty string.
            return documents.ToString().Trim();
        }

        /// <summary>
        /// Gets the remission document output orders.
        /// </summary>
        /// <param name="outputOrder">The output order.</param>
        /// <param name="index">The index.</param>
        /// <param name="totalBoxes">The total boxes.</param>
        /// <param name="companyCode">The company code.</param>
        /// <param name="companyName">Name of the company.</param>
        /// <param name="documentType">Type of the document.</param>
        /// <returns>String Containing the Remission Document</returns>
        public string GetRemissionDocumentOutputOrders(OutputOrder outputOrder,
                                                       ref int index, int totalBoxes, string companyCode,
                                                       string companyName, DocumentType documentType)
        {
            #region Initializations

            // The loop below runs while counter is at most this value, so counter takes 0 through
            // 7 and one sheet has up to eight line slots, although the limit reads 7.
            int maxItemsByPage = 7;
            int counter = 0;
            int subTotalBoxes = 0;

            decimal subTotal = 0;

            string htmlTables = null;
            string pageBody = null;

            StringBuilder documentHTML =
                new StringBuilder("");

            #endregion

            // A voided sheet begins with a cancel image placed above the header.
            if (documentType == DocumentType.Void)
            {
                documentHTML.Append(
                    "<table  style='left:10px;border: 0px gray' cellspacing='0'>");
                documentHTML.Append("<tr>");
                documentHTML.Append("<td><img src='..\\Images\\Cancel.png'></td>");
                documentHTML.Append("</tr>");
                documentHTML.Append("</table>");
            }

            // The signature and observation block is built once here and then emitted twice at the
            // end of the sheet.
            htmlTables =
                GetHTMLStandardTablesOutputOrders(outputOrder.OutputOrderTypeId);

            documentHTML.Append(GetRemissionHeaderDocumentOutputOrders(outputOrder, companyCode, companyName));

            #region Fixed Table

            // The column header row defines 11 columns. Each line row from
            // GetHTMLRemissionDocumentOutputOrders and the footer also add up to 11 cells, which
            // keeps the grid aligned.
            documentHTML.Append(
                "<table id='tblx' style='margin-top: 1px; width:650px;left:10px;background-color: gray; border: 1px gray' cellspacing='0'>");
            documentHTML.Append("<tr style='height:015px'>");
            documentHTML.Append(
                "<td style='text-align:center; background-color: rgb(245,245,245); width:095px;'>Flor Color</td>");
            documentHTML.Append(
                "<td style='text-align:center; background-color: rgb(245,245,245); width:095px;'>Descripcion</td>");
            documentHTML.Append(
                "<td style='text-align:center; background-color: rgb(245,245,245); width:040px;'>Piezas</td>");
            documentHTML.Append(
                "<td style='text-align:center; background-color: rgb(245,245,245); width:040px;'>Tipo<br>Pieza</td>");
            documentHTML.Append(
                "<td style='text-align:center; background-color: rgb(245,245,245); width:045px;'>Ram X<br>Pieza</td>");
            documentHTML.Append(
                "<td style='text-align:center; background-color: rgb(245,245,245); width:045px;'>Tallos<br>Ramo</td>");
            documentHTML.Append(
                "<td style='text-align:center; background-color: rgb(245,245,245); width:045px;'>Cantidad</td>");
            documentHTML.Append(
                "<td style='text-align:center; background-color: rgb(245,245,245); width:045px;'>Unidad</td>");
            documentHTML.Append(
                "<td style='text-align:center; background-color: rgb(245,245,245); width:045px;'>Precio</td>");
            documentHTML.Append(
                "<td style='text-align:center; background-color: rgb(245,245,245); width:070px;'>Verificacion<br>OTT Recibe</td>");
            documentHTML.Append(
                "<td style='text-align:center; background-color: rgb(245,245,245); width:070px;'>Verificacion<br>UP Recibe</td>");
            documentHTML.Append("</tr>");
            

            #endregion

            #region Draw Document Body

            // Each pass reads the line at the shared index. The counter and the index both advance
            // on every pass, whether or not a row was drawn.
            while (!(counter > maxItemsByPage))
            {
                FlowerPurchaseOrderLine purchaseOrderLine = new FlowerPurchaseOrderLine();

                // Every exception in this block is swallowed. This is how positions past the last
                // line are handled: OutputOrderLines[index] throws and that slot adds no row. A
                // failure inside the row builder also drops the whole row and its amount, because
                // Append receives only a finished string.
                try
                {
                    // Voided documents list every line. Other documents draw only lines with
                    // StemsPerBunch above zero, and a skipped line still uses up one of the eight
                    // slots.
                    if (documentType == DocumentType.Void)
                    {
                        documentHTML.Append(GetHTMLRemissionDocumentOutputOrders(outputOrder.OutputOrderLines[index],
                                                                                 outputOrder.OutputOrderTypeId,
                                                                                 ref subTotalBoxes));
                        // subTotal adds TotalAmount only for the lines drawn on this sheet, so
                        // each sheet's footer shows that sheet's amount, not the order's.
                        subTotal += outputOrder.OutputOrderLines[index].TotalAmount;
                    }
                    else
                    {
                        if (outputOrder.OutputOrderLines[index].StemsPerBunch > 0)
                        {
                            documentHTML.Append(GetHTMLRemissionDocumentOutputOrders(outputOrder.OutputOrderLines[index],
                                                                                     outputOrder.OutputOrderTypeId,
                                                                                     ref subTotalBoxes));
                            subTotal += outputOrder.OutputOrderLines[index].TotalAmount;
                        }
                    }
                }
                catch (Exception)
                {
                }
                counter++;
                // Because index is a ref parameter, this increment is the caller's cursor too.
                // After one call it has moved by exactly eight.
                index = index + 1;
            }

            #endregion

            #region Draw document foot

            // Footer cells span 3 + 3 + 2 + 1 + 2 = 11, the same as the header. Both unit cells
            // print this sheet's subTotalBoxes. The amount uses the C0 format, which is the
            // current culture's currency with no decimals, so 12500.6 prints as 12,501 plus the
            // symbol in a culture that groups with commas.
            documentHTML.Append("<tr style='height:15px'>");
            documentHTML.Append("<td colspan='3' style='text-align:center; background-color:white;'>SUBTOTAL DE UNIDADES: " + subTotalBoxes.ToString() + "</td>");
            documentHTML.Append("<td colspan='3' style='text-align:center; background-color:white;'>TOTAL UNIDADES: " + subTotalBoxes.ToString() + "</td>");
            documentHTML.Append("<td colspan='2' style='text-align:center; background-color:white;'>TOTAL</td><td style='text-align:right; background-color:white;'>" + string.Format("{0:C0}", subTotal) + "</td>");
            documentHTML.Append("<td colspan='2' style='text-align:center; background-color:white;'></td>");

            documentHTML.Append("</tr>");

            documentHTML.Append("</table>");
            documentHTML.Append("</br>");
            // The page body is captured here, so it holds everything rendered so far on this
            // sheet.
            pageBody = documentHTML.ToString();

            // The returned sheet is the captured body, then the block, then the same body and
            // block again, so each sheet prints as two identical copies. Each copy ends with the
            // pageBreak div at the end of the block.
            documentHTML.Append(
                htmlTables);
            documentHTML.Append(
                pageBody);
            documentHTML.Append(
                htmlTables);

            #endregion

            return documentHTML.ToString();
        }

        /// <summary>
        /// Gets the HTML remission document output orders.
        /// </summary>
        /// <param name="outputOrderLine">The output order line.</param>
        /// <param name="OutputOrderTypeId">The output order type id.</param>
        /// <param name="SubTotalBoxes">The sub total boxes.</param>
        /// <returns>String Containing the HTML Remission Doc.</returns>
        public string GetHTMLRemissionDocumentOutputOrders(OutputOrderLine outputOrderLine, int OutputOrderTypeId, ref int SubTotalBoxes)
        {
            #region Declarations

            int totalUnits = 0;
            List<int> totalPrices = new List<int>();
            string packUnit = null;
            StringBuilder detailHTML =
                new StringBuilder("");
            DataTable dtOrLPro = new DataTable();
            DataManagerProducts dtmanager = new DataManagerProducts(connectionString);

            #endregion
            // Builds one 11-cell row for a line. Names are trimmed and HTML-encoded. A missing
            // Flower, Type or Color throws here, and the calling sheet loop catches that and
            // leaves the row out.
            detailHTML.Append("<tr style='height:15px'>");
            detailHTML.Append("<td style='text-align:left; background-color:white; width:095px;'>" + WebUtility.HtmlEncode(outputOrderLine.Flower.Type.Name.Trim()) + " " + WebUtility.HtmlEncode(outputOrderLine.Flower.Color.Name.Trim()) + "</td>");
            detailHTML.Append("<td style='text-align:left; background-color:white; width:095px;'>" + WebUtility.HtmlEncode(outputOrderLine.Flower.CompleteName.ToString()) + "</td>");
            // The three piece columns (count, piece type, bunches per piece) always print as
            // dashes.
            detailHTML.Append("<td style='text-align:right; background-color:white; width:040px;'>-</td>");
            detailHTML.Append("<td style='text-align:center; background-color:white; width:040px;'>-</td>");
            detailHTML.Append("<td style='text-align:right; background-color:white; width:045px;'>-</td>");
            // PackUnit 0 counts the line in bunches, labelled Ramos and taken from Units. Any
            // other value counts it in stems, labelled Tallos and taken from TotalStems.
            if (outputOrderLine.PackUnit == 0)
            {
                packUnit = "Ramos";
                totalUnits = outputOrderLine.Units;
            }
            else
            {
                packUnit = "Tallos";
                totalUnits = outputOrderLine.TotalStems;
            }
            // The stems-per-bunch column is printed as stored, whichever pack unit applies.
            detailHTML.Append("<td style='text-align:right; background-color:white; width:045px;'>" + outputOrderLine.StemsPerBunch.ToString() + "</td>");
            detailHTML.Append("<td style='text-align:right; background-color:white; width:045px;'>" + totalUnits.ToString() + "</td>");

            detailHTML.Append("<td style='text-align:left; background-color:white; width:045px;'>" + packUnit + "</td>");

            // Only types 0 and 12 show the line's TotalAmount in the price column, and every other
            // type prints a dash. The caller's footer total still adds TotalAmount for each drawn
            // line whatever the type.
            if (OutputOrderTypeId == 0 || OutputOrderTypeId == 12)
            { detailHTML.Append("<td style='text-align:right; background-color:white; width:055px;'>" + String.Format("{0:C0}", outputOrderLine.TotalAmount) + "</td>"); }
            else
                detailHTML.Append("<td style='text-align:right; background-color:white; width:055px;'>-</td>");

            detailHTML.Append("<td style='text-align:center; background-color:white; width:070px;'></td>");
            detailHTML.Append("<td style='text-align:center; background-color:white; width:070px;'></td>");
            detailHTML.Append("</tr>");

            // The running total adds whatever unit each line uses. A sheet with a 10-bunch line
            // and a 250-stem line reports 260.
            SubTotalBoxes = SubTotalBoxes + totalUnits;

            return detailHTML.ToString();
        }

        /// <summary>
        /// Gets the remission header document output orders.
        /// </summary>
        /// <param name="outputOrder">The output order.</param>
        /// <param name="companyCode">The company code.</param>
        /// <param name="companyName">Name of the company.</param>
        /// <returns></returns>
        public string GetRemissionHeaderDocumentOutputOrders(OutputOrder outputOrder, string companyCode, string companyName)
        {

            #region Declarations

            StringBuilder headerTableHTML =
                new StringBuilder("");
            ThinEmployee employee = new ThinEmployee();
            Customer customer = new Customer();
            string outputType = "";
            string city = "";
            string nitCC = "";

            #endregion

            #region Initialization

            // Both manager objects are created on every call, even when the order has neither an
            // employee nor a customer.
            DBManagerCustomers dbManagerCustomer = new DBManagerCustomers(connectionString);
            DBManagerHumanResources dbManagerEmployee = new DBManagerHumanResources(connectionString);

            #endregion

            // The type label in the first row is the text GetOutputOrderType returns for this
            // order's type id.
            outputType = GetOutputOrderType(outputOrder.OutputOrderTypeId);

            #region Draw Remission Header

            headerTableHTML.Append("<table style='margin-top:1px; width:650px; left:10px;background-color: gray; border: 1px gray' cellspacing='0'>");
            headerTableHTML.Append("<tr style='height:15px'>");
            headerTableHTML.Append("<td style='width:080px; background-color: white; font-size:25'><b>" + WebUtility.HtmlEncode(companyCode) + "</b></td>");
            headerTableHTML.Append("<td colspan='2' style='font-size:25; background-color: white;'><b>" + WebUtility.HtmlEncode(companyName) + "</b></td>");
            headerTableHTML.Append("<td style='width:080px; background-color: white; font-size:25'><b>Tipo</b></td>");
            headerTableHTML.Append("<td colspan='2' style='font-size:25; background-color: white;'>" + WebUtility.HtmlEncode(outputType) + "</td>");
            headerTableHTML.Append("</tr>");
            headerTableHTML.Append("<tr style='height:015px'>");
            headerTableHTML.Append("<td style='width:045px; background-color: white;'><b>Fecha</b></td>");
            // The output date is written as two-digit day, two-digit month and four-digit year,
            // separated by slashes.
            headerTableHTML.Append("<td style='width:060px; background-color: white;'>" + outputOrder.OutputDate.ToString("dd/MM/yyyy") + "</td>");
            headerTableHTML.Append("<td style='width:123px; background-color: white;'><b>Cliente</b></td>");

            // The client cell follows a precedence: an employee id wins over a customer id, which
            // wins over a non-empty Reference. Employees supply City and SocialSecurity, and
            // customers supply Location.City and AccountNumber. A reference supplies neither, so
            // city and NIT stay empty. When none applies, no client cell is appended.
            if (outputOrder.EmployeeId.HasValue)
            {
                employee = dbManagerEmployee.GetThinEmployee(outputOrder.EmployeeId.Value);

                city = employee.City;
                nitCC = employee.SocialSecurity.Trim();

                headerTableHTML.Append("<td style='width:120px; background-color: white;'>" + WebUtility.HtmlEncode(employee.Name.ToString()) + "</td>");
            }
            else if (outputOrder.CustomerId.HasValue)
            {
                customer = dbManagerCustomer.GetCustomer(outputOrder.CustomerId.Value);

                nitCC = customer.AccountNumber.Trim();
                city = customer.Location.City.Trim();

                headerTableHTML.Append("<td style='width:120px; background-color: white;'>" + WebUtility.HtmlEncode(customer.Name.ToString()) + "</td>");
            }
            else if (outputOrder.Reference != "")
            {
                headerTableHTML.Append("<td style='width:120px; background-color: white;'>" + WebUtility.HtmlEncode(outputOrder.Reference.ToString()) + "</td>");
            }
            
            headerTableHTML.Append("<td style='width:094px; background-color: white;'><b>REMISION No.</b></td>");
            // The "#00000" format pads the id to at least five digits: 42 prints as 00042, and
            // 123456 stays 123456.
            headerTableHTML.Append("<td style='width:060px; background-color: white;'>" + outputOrder.Id.ToString("#00000") + "</td>");
            headerTableHTML.Append("</tr>");
            headerTableHTML.Append("<tr style='height:015px'>");
            headerTableHTML.Append("<td style='width:045px;background-color: white;'><b>Ciudad</b></td>");
            // The city is trimmed here as well, because the employee branch stores it untrimmed.
            headerTableHTML.Append("<td style='width:120px;background-color: white;'>" + WebUtility.HtmlEncode(city.Trim()) + "</td>");
            headerTableHTML.Append("<td style='width:045px;background-color: white;'><b>NIT</b></td>");
            headerTableHTML.Append("<td style='width:208px;background-color: white;'>" + WebUtility.HtmlEncode(nitCC.Trim()) + "</td>");
            headerTableHTML.Append("<td style='background-color: white'></td>");
            headerTableHTML.Append("<td style='background-color: white'></td>");
            headerTableHTML.Append("</tr>");
            headerTableHTML.Append("</table>");

            #endregion

            return headerTableHTML.ToString();
        }

        /// <summary>
        /// Gets the HTML standard tables for Output Orders.
        /// </summary>
        /// <returns>String with HTML format</returns>
        public string GetHTMLStandardTablesOutputOrders(int outputTypeId)
        {
            #region Declarations

            StringBuilder headerTableHTML =
                new StringBuilder("");
            string authorizedByDrawer = "";
            string deliveredByDrawer = "";
            string receivedByDrawer = "";

            #endregion

            if (outputTypeId == 0 || outputTypeId == 12)
            {
                authorizedByDrawer = "";
                deliveredByDrawer = "";
                receivedByDrawer = "";
            }

            #region Draw HTML Structure

            
            // The first table holds three side-by-side panels, for authorizing, dispatching and
            // receiving. Each panel has label cells and empty cells for signature, name and
            // identity number.
            headerTableHTML.Append("<table id='tbl1' style='width:650px; left:10px;background-color: gray; border: 1px gray' cellspacing='0'>");
            headerTableHTML.Append("<tr style='height:060px'>");
            headerTableHTML.Append("<td style='text-align:center; background-color: rgb(245,245,245); width:235px;'>");
            headerTableHTML.Append("<table style='background-color: gray;'>");
            headerTableHTML.Append("<tr style='height:015px'>");
            headerTableHTML.Append("<td Colspan='2' style='text-align:left; background-color: white'><b>Autorizado Por:</b></td>");
            headerTableHTML.Append("</tr>");
            headerTableHTML.Append("<tr style='height:015px'>");
            headerTableHTML.Append("<td style='text-align:left; background-color: white; width:075px;'><b>Firma:</b></td>");
            headerTableHTML.Append("<td style='text-align:center; background-color: white; width:150px;'></td>");
            headerTableHTML.Append("</tr>");
            headerTableHTML.Append("<tr style='height:015px'>");
            headerTableHTML.Append("<td style='text-align:left; background-color: white; width:075px;'><b>Nombre:</b></td>");
            headerTableHTML.Append("<td style='text-align:center; background-color: white; width:150px;'></td>");
            headerTableHTML.Append("</tr>");
            headerTableHTML.Append("<tr style='height:015px'>");
            headerTableHTML.Append("<td style='text-align:left; background-color: white; width:075px;'><b>Cedula:</b></td>");
            headerTableHTML.Append("<td style='text-align:center; background-color: white; width:150px;'></td>");
            headerTableHTML.Append("</tr>");
            headerTableHTML.Append("</table>");
            headerTableHTML.Append("</td>");
            headerTableHTML.Append("<td style='text-align:center; background-color: rgb(245,245,245); width:235px;'>");
            headerTableHTML.Append("<table  style='background-color: gray;'>");
            headerTableHTML.Append("<tr style='height:015px'>");
            headerTableHTML.Append("<td Colspan='2' style='text-align:left; background-color: white'><b>Despachado Por:</b></td>");
            headerTableHTML.Append("</tr>");
            headerTableHTML.Append("<tr style='height:015px'>");
            headerTableHTML.Append("<td style='text-align:left; background-color: white; width:075px;'><b>Firma:</b></td>");
            headerTableHTML.Append("<td style='text-align:center; background-color: white; width:150px;'>" + authorizedByDrawer + "</td>");
            headerTableHTML.Append("</tr>");
            headerTableHTML.Append("<tr style='height:015px'>");
            headerTableHTML.Append("<td style='text-align:left; background-color: white; width:075px;'><b>Nombre:</b></td>");
            headerTableHTML.Append("<td style='text-align:center; background-color: white; width:150px;'>" + deliveredByDrawer + "</td>");
            headerTableHTML.Append("</tr>");
            headerTableHTML.Append("<tr style='height:015px'>");
            headerTableHTML.Append("<td style='text-align:left; background-color: white; width:075px;'><b>Cedula:</b></td>");
            headerTableHTML.Append("<td style='text-align:center; background-color: white; width:150px;'>" + receivedByDrawer + "</td>");
            headerTableHTML.Append("</tr>");
            headerTableHTML.Append("</table>");
            headerTableHTML.Append("</td>");
            headerTableHTML.Append("<td style='text-align:center; background-color: rgb(245,245,245); width:235px;'>");
            headerTableHTML.Append("<table  style='background-color: gray;'>");
            headerTableHTML.Append("<tr style='height:015px'>");
            headerTableHTML.Append("<td Colspan='2' style='text-align:left; background-color: white'><b>Recibido Por:</b></td>");
            headerTableHTML.Append("</tr>");
            headerTableHTML.Append("<tr style='height:015px'>");
            headerTableHTML.Append("<td style='text-align:left; background-color: white; width:074px;'><b>Firma:</b></td>");
            headerTableHTML.Append("<td style='text-align:center; background-color: white; width:150px;'></td>");
            headerTableHTML.Append("</tr>");
            headerTableHTML.Append("<tr style='height:015px'>");
            headerTableHTML.Append("<td style='text-align:left; background-color: white; width:074px;'><b>Nombre:</b></td>");
            headerTableHTML.Append("<td style='text-align:center; background-color: white; width:150px;'></td>");
            headerTableHTML.Append("</tr>");
            headerTableHTML.Append("<tr style='height:015px'>");
            headerTableHTML.Append("<td style='text-align:left; background-color: white; width:074px;'><b>Cedula:</b></td>");
            headerTableHTML.Append("<td style='text-align:center; background-color: white; width:150px;'></td>");
            headerTableHTML.Append("</tr>");
            headerTableHTML.Append("</table>");
            headerTableHTML.Append("</td>");
            headerTableHTML.Append("</tr>");
            headerTableHTML.Append("</table>");

            // A second table holds the observations area and empty cells for gate entry time,
            // vehicle type and plate, loading and unloading start, and dispatch and received
            // temperatures.
            headerTableHTML.Append(" <table id='tbl3' style='width:650px;margin-top:1px;left:10px;background-color: gray; border: 1px gray' cellspacing='0' style='width:719px'>");
            headerTableHTML.Append("<tr style='height:15px'>");
            headerTableHTML.Append("<td colspan='5' style='text-align:left; background-color: white; width:719px;'>Observaciones:");
            headerTableHTML.Append("</td>");
            headerTableHTML.Append("</tr>");
            headerTableHTML.Append("<tr style='height:15px'>");
            headerTableHTML.Append("<td  colspan='5' style='text-align:left; background-color: white; width:658px;'></td>");
            headerTableHTML.Append("</tr>");
            headerTableHTML.Append("<tr style='height:15px'>");
            headerTableHTML.Append("<td style=' width:110px; background-color: white;'><i>Hora Entrada Portería:</i></td>");
            headerTableHTML.Append("<td style=' width:077px; background-color: white'></td>");
            headerTableHTML.Append("<td style=' width:080px; background-color: white;'><i>Tipo y Placa Vehículo:</i></td>");
            headerTableHTML.Append("<td style=' width:080px; background-color: white;'><i>Hora Entrada Portería:</i></td>");
            headerTableHTML.Append("<td style=' width:074px; background-color: white;'></td>");
            headerTableHTML.Append("</tr>");
            headerTableHTML.Append("<tr style='height:15px'>");
            headerTableHTML.Append("<td style=' width:080px; background-color: white;' ><i>Hora Inicio Cargue:</i></td>");
            headerTableHTML.Append("<td style=' width:077px; background-color: white;'></td>");
            headerTableHTML.Append("<td style=' width:080px; background-color: white;'></td>");
            headerTableHTML.Append("<td style=' width:080px; background-color: white;'><i>Hora Inicio Descargue:</i></td>");
            headerTableHTML.Append("<td style='width:074px; background-color: white;'></td>");
            headerTableHTML.Append("</tr>");
            headerTableHTML.Append("<tr style='height:15px'>");
            headerTableHTML.Append("<td style=' width:080px; background-color: white;' ><i>Temp Despacho:</i></td>");
            headerTableHTML.Append("<td style=' width:077px; background-color: white;'></td>");
            headerTableHTML.Append("<td style=' width:080px; background-color: white;'></td>");
            headerTableHTML.Append("<td style=' width:080px; background-color: white;'><i>Temp Recibido:</i></td>");
            headerTableHTML.Append("<td style=' width:074px; background-color: white;'></td>");
            headerTableHTML.Append("</tr>");
            headerTableHTML.Append("</table>");

            // The block ends with a div of class pageBreak. Whether that div starts a new printed
            // page depends on the stylesheet rules for that class in the page that shows the
            // markup.
            headerTableHTML.Append("<div class='pageBreak'></div>");

            #endregion

            return headerTableHTML.ToString();
        }


        #endregion


        /// <summary>
        /// Gets the print label post harvest, one for each bucket, bunch or box.
        /// </summary>
        /// <param name="postHarvestReceptionLabelPrinterModelScriptId">The post harvest reception label printer model script id.</param>
        /// <param name="dt">The dt.</param>
        /// <returns>String Containing the PostHarvest Printer Label</returns>
        public string GetPrintLabelPostHarvest(int postHarvestReceptionLabelPrinterModelScriptId, DataTable dt)
        {
            #region variables
            // scriptFinal collects the filled copies, and scriptByRegister is the working copy for
            // one row.
            string script;
            string scriptFinal = "";
            string scriptByRegister = "";
            #endregion

            //obtaining the script
            script = GetPostHarvestPrinterScriptTemplate(postHarvestReceptionLabelPrinterModelScriptId);

            // Each row yields one filled copy of the template, and the copies are concatenated in
            // row order. An empty table gives an empty string, and so does an id with no stored
            // script, since replacing inside an empty template leaves it empty.
            foreach (DataRow row in dt.Rows)
            {
                // Starting each row from the unfilled template keeps one row's values from showing
                // up in the next row's copy.
                scriptByRegister = script;
                // Placeholder names and column names differ: <CompanyCode> takes CompanyCode1, and
                // each <BOXIDn> takes BarCoden. Every listed column must exist in the table or the
                // row indexer throws. DBNull values become empty text, and Replace is
                // case-sensitive and replaces every occurrence.
                scriptByRegister = scriptByRegister.Replace("<CompanyCode>", row["CompanyCode1"].ToString());
                scriptByRegister = scriptByRegister.Replace("<NemonicoQuality1>", row["NemonicoQuality1"].ToString());
                scriptByRegister = scriptByRegister.Replace("<Table1>", row["Table1"].ToString());
                scriptByRegister = scriptByRegister.Replace("<BOXID1>", row["BarCode1"].ToString());
                scriptByRegister = scriptByRegister.Replace("<BOXCODETEXT1>", row["BOXCODETEXT1"].ToString());
                // One row carries three box codes with their texts, so a single filled copy covers
                // three boxes.
                scriptByRegister = scriptByRegister.Replace("<BOXID2>", row["BarCode2"].ToString());
                scriptByRegister = scriptByRegister.Replace("<BOXCODETEXT2>", row["BOXCODETEXT2"].ToString());
                scriptByRegister = scriptByRegister.Replace("<BOXID3>", row["BarCode3"].ToString());
                scriptByRegister = scriptByRegister.Replace("<BOXCODETEXT3>", row["BOXCODETEXT3"].ToString());
                scriptFinal = scriptFinal + scriptByRegister;
            }
            return scriptFinal;
        }

        /// <summary>
        /// Gets the PostHarvest printer script template.  
        /// Use this method for Selection, Packing, Sleeving and Packing Areas
        /// All these modules use the same training format
        /// </summary>
        /// <param name="postHarvestReceptionLabelPrinterModelScriptId">The post harvest reception label printer model script id.</param>
        /// <returns>String Containing the PostHarvest Printer Script</returns>
        public string GetPostHarvestPrinterScriptTemplate(int postHarvestReceptionLabelPrinterModelScriptId)
        {
            #region variables
            string finalScript = "";
            string query;
            DataTable ScriptModelTable = new DataTable();
            #endregion
            // The id is an int, so the text joined into the query is only digits and possibly a
            // minus sign.
            query = "SELECT Script FROM tblPostHarvestLabelPrinterModelScripts WHERE PostHarvestReceptionLabelPrinterModelScriptId = " +
                postHarvestReceptionLabelPrinterModelScriptId.ToString();
            ScriptModelTable = GetDataTable(query);
            // Only the first row's Script is used. No matching row yields an empty string, and a
            // NULL Script also converts to empty text.
            if (ScriptModelTable.Rows.Count > 0)
                finalScript = ScriptModelTable.Rows[0]["Script"].ToString();
            else
                finalScript = "";
            return finalScript;
        }

        /// <summary>
        /// Gets the inventory details by zone id.
        /// </summary>
        /// <param name="zoneId">The zone id.</param>
        /// <returns>Retrieves a list of InventoryDetails</returns>
        public List<InventoryDetail> GetInventoryDetailsByZoneId(int zoneId)
        {
            List<InventoryDetail> inventoryDetails =
                new List<InventoryDetail>();

            // The zone match converts IntegrationCode to int on the server, so a code stored as
            // '007' matches zone 7. The text columns come back right-trimmed.
            string strQuery =
                @"SELECT RTRIM(FlowerType) AS FlowerType, RTRIM(PrimaryColor) AS FlowerColor, RTRIM(Variety) AS FlowerVariety, IntegrationCode, FlowerId
FROM dbo.qryFarmHarvestZone
WHERE Convert(int,IntegrationCode) =  " + zoneId;

            DataTable dt = GetDataTable(strQuery);

            dt.Columns.Add("UnitsPerBox", Type.GetType("System.Int32"));

            // Each zone row costs a separate scalar query that sums UnitsPerBox over the packing
            // rows for that flower id, so the number of round trips grows with the number of rows.
            foreach (DataRow dr in dt.Rows)
            {
                string strQuery1 =
                    @"SELECT SUM(UnitsPerBox) AS TotalUnitsPerBox
					FROM dbo.tblFarmHarvestReceptionProductPacking
					WHERE FlowerVarietyId =  " + dr["FlowerId"];

                // ZoneId is parsed from the text of IntegrationCode, so '007' gives 7. UnitsPerBox
                // starts at 0 and keeps that value when no sum is found.
                InventoryDetail inventoryDetail =
                    new InventoryDetail()
                    {
                        FlowerColor = dr["FlowerColor"].ToString(),
                        FlowerType = dr["FlowerType"].ToString(),
                        FlowerVariety = dr["FlowerVariety"].ToString(),
                        ZoneId = int.Parse(dr["IntegrationCode"].ToString()),
                        UnitsPerBox = 0
                    };

                // A null or NULL sum, as when the flower has no packing rows, leaves UnitsPerBox
                // at 0. The cast below requires the sum to arrive as a boxed Int32.
                object value = ExecuteScalar(strQuery1);

                if (value != null && value != DBNull.Value)
                {
                    int unitsPerBox = (int)value;

                    dr["UnitsPerBox"] = unitsPerBox;
                    inventoryDetail.UnitsPerBox = unitsPerBox;
                }
                inventoryDetails.Add(inventoryDetail);
            }
            return inventoryDetails;
        }

        /// <summary>
        /// Gets the inventory details by zones.
        /// </summary>
        /// <param name="zoneIds">The zone ids.</param>
        /// <returns>List of Strings with Inventory Details</returns>
        public List<InventoryDetail> GetInventoryDetailsByZones(List<int> zoneIds)
        {
            List<InventoryDetail> inventoryDetails =
                new List<InventoryDetail>();

            // Results are appended zone by zone in list order. A repeated zone id repeats its
            // rows, an empty list returns an empty list, and a null list throws when the loop
            // starts.
            foreach (int item in zoneIds)
            {
                List<InventoryDetail> inventoryDetail = GetInventoryDetailsByZoneId(item);
                inventoryDetails.AddRange(inventoryDetail);
            }

            return inventoryDetails;
        }

        /// <summary>
        /// Saves the production unit tracking handwork.
        /// </summary>
        /// <param name="useReasonId">The use reason id.</param>
        /// <param name="flowerTypeId">The flower type id.</param>
        /// <param name="flowerGradeId">The flower grade id.</param>
        /// <param name="flowerVarietyId">The flower variety id.</param>
        /// <param name="stemsPerBunch">The stems per bunch.</param>
        /// <param name="totalBunches">The total bunches.</param>
        /// <param name="orderLineProductId">The order line product id.</param>
        /// <param name="Composition">The composition.</param>
        /// <param name="manufacturing">The manufacturing.</param>
        /// <param name="ProductionPlanningOrderLineId">The production planning order line id.</param>
        /// <param name="hardgoods">The hardgoods.</param>
        /// <param name="PrimaryStemsPerBuch"/>
        /// <param name="ClassificationPrimaryFlowerId">The ClassificationPrimaryFlowerId.</param>
        /// <returns>String with boxes created number</returns>
        public List<int> SaveProductionUnitTrackingHandwork(int useReasonId, int flowerTypeId, int? flowerGradeId, int? flowerVarietyId, int stemsPerBunch,
                                                            int totalBunches, int? orderLineProductId, string Composition, string hardgoodsSleeves, string hardgoodsNonSleeves,
                                                            string manufacturing, int ProductionPlanningOrderLineId, string SerialNumber, string hardgoods,
                                                            int? PrimaryStemsPerBuch, int? ClassificationPrimaryFlowerId, int MadeByEmployee,int MadeByEmployeeRoleCode, 
                                                            DateTime DateProduction)
        {

            #region Variables
            IDbCommand command = null;
            int? orderLineId = null;
            int? recipeId = null;
            int flowerColorId = -1;

            // Starts at -1 and is overwritten by the id each tracking save returns. The value from
            // the second save is the first value returned.
            int productionUnitTrackingId = -1;
            // The order line product's produced count as read before this save.
            // UpdatetblOrderLinesProducts receives it together with totalBunches.
            int quantityProduced = 0;
            // Total Units over all tracking rows created today, returned as the second value.
            int totalQuantityProduced = 0;
            DataTable dt;
            // The tracking rows are written by PostHarvestDataAccess (JalriNo.PostHarvest.SLDataAccess), on this method's command.
            var tracking = new JalriNo.PostHarvest.SLDataAccess.PostHarvestDataAccess("dbo", connectionString);

            // On success the list always holds two items: the tracking id, then today's total
            // units.
            List<int> returnValues = new List<int>();
            #endregion
            try
            {
                // The command's connection is opened if it is closed, and a transaction is begun
                // on it. The commit or rollback below decides the outcome of every write sent
                // through this command.
                command = CreateCommand();
                if (command.Connection.State == ConnectionState.Closed) command.Connection.Open();
                command.Transaction = command.Connection.BeginTransaction();

                #region obtencion de la linea del pedido

                // Only when an order line product is given, its line id, recipe id and produced
                // count are read, and the planning line's QuantityProduced is raised by
                // totalBunches. Each cast needs its query to return a non-null int.
                if (orderLineProductId != null)
                {
                    orderLineId = (int)ExecuteScalar("SELECT LineId FROM [dbo].[tblOrderLinesProducts] WHERE OrderLineProductId = " + ValueToSqlCommandText(orderLineProductId));

                    recipeId = (int)ExecuteScalar("SELECT RecipeId FROM [dbo].[tblOrderLinesProducts] WHERE OrderLineProductId = " + ValueToSqlCommandText(orderLineProductId));

                    quantityProduced = (int)ExecuteScalar("SELECT QuantityProduced FROM [dbo].[tblOrderLinesProducts] WHERE OrderLineProductId = " + ValueToSqlCommandText(orderLineProductId));

                    command.CommandType = CommandType.Text;
                    // ISNULL makes a NULL count start from 0. NULL plus 12 bunches stores 12, and
                    // 30 plus 12 stores 42.
                    command.CommandText =
                        " UPDATE tblProductionPlanningOrderLines  SET QuantityProduced=ISNULL(QuantityProduced,0) + "
                        + totalBunches.ToString()
                        + " WHERE  ProductionPlanningOrderLineId = " + ProductionPlanningOrderLineId.ToString();

                    command.ExecuteNonQuery();
                }

                #endregion

                // A null variety becomes -1. The value -2 selects the planning line's primary
                // flowers below instead of a single variety.
                int flowerVarietyid = flowerVarietyId ?? -1;

                // For any value other than -2, the color is the variety's PrimaryColorId, and the
                // cast needs that lookup to return a non-null int. With -2 the color stays -1 for
                // the tracking save.
                if (flowerVarietyid != -2)
                    flowerColorId = (int)ExecuteScalar("SELECT PrimaryColorId FROM [dbo].[tblFlowers] WHERE FlowerId = " + ValueToSqlCommandText(flowerVarietyId));
                else
                    flowerColorId = -1;

                #region Guardar la atribucion propia del desktop y pasarsela al procudure

                // The timestamp is taken once and passed to every flower row saved below, so all
                // of them carry the same time.
                DateTime dateGreeenhouse = DateTime.Now;
                //Si el primerStemsPerBunch viene en -1 le asignamos el valor del stemsPerBunch
                if (PrimaryStemsPerBuch == -1)
                    PrimaryStemsPerBuch = stemsPerBunch;
                
                #endregion

                // The first save passes -1 as its id and keeps the id it returns. The flower rows,
                // the second save and the hardgoods rows all link to that id.
                productionUnitTrackingId = tracking.SaveProductionUnitTrackingHandwork(command, -1, orderLineId,
                                                                              recipeId, orderLineProductId, totalBunches,
                                                                              useReasonId, SerialNumber, Composition,
                                                                              hardgoods, ProductionPlanningOrderLineId,
                                                                              flowerTypeId, flowerColorId, PrimaryStemsPerBuch,
                                                                              ClassificationPrimaryFlowerId, flowerGradeId,
                                                                              MadeByEmployee,MadeByEmployeeRoleCode,
                                                                              DateProduction);

                
                
                // With -2, one flower row is saved for each primary flower of the planning line,
                // each with its own color, variety and stem count. Nothing is saved on this path
                // when ProductionPlanningOrderLineId is -1.
                if (flowerVarietyid == -2)
                {
                    if (ProductionPlanningOrderLineId != -1)
                    {
                        dt = GetDataTable("SELECT * FROM tblProductionPlanningOrderLinesFlowers WHERE isPrimary=1 AND ProductionPlanningOrderLineId=" + ProductionPlanningOrderLineId);
                        if (dt != null)
                        {
                            foreach (DataRow row in dt.Rows)
                            {
                                int flowercolor;
                                int flowervariety;
                                int stems;
                                // These casts need FlowerColorId, FlowerVarietyId and Stems to be
                                // non-null ints in every primary row, or the whole save rolls
                                // back.
                                flowercolor = (int)row["FlowerColorId"];
                                flowervariety = (int)row["FlowerVarietyId"];
                                stems = (int)row["Stems"];

                                tracking.SaveProductionUnitsTrackingFlowers(command, productionUnitTrackingId, flowerTypeId, flowerGradeId, flowercolor, flowervariety, stems, dateGreeenhouse, Composition, hardgoodsSleeves, hardgoodsNonSleeves, manufacturing, ClassificationPrimaryFlowerId);
                            }
                        }
                    }
                }
                else
                    tracking.SaveProductionUnitsTrackingFlowers(command, productionUnitTrackingId, flowerTypeId, flowerGradeId, flowerColorId, flowerVarietyId, stemsPerBunch, dateGreeenhouse, Composition, hardgoodsSleeves, hardgoodsNonSleeves, manufacturing,ClassificationPrimaryFlowerId);
                
                // The order line product update gets the count read at the start together with
                // this save's totalBunches.
                if (orderLineProductId != null)
                {
                    tracking.UpdatetblOrderLinesProducts(command, quantityProduced,
                                                totalBunches, orderLineProductId);
                }

                #region New
                // The second save passes the id just created, with the same grades as the first.
                productionUnitTrackingId = tracking.SaveProductionUnitTrackingHandwork(command, productionUnitTrackingId,
                                                                              orderLineId,
                                                                              recipeId, orderLineProductId, totalBunches,
                                                                              useReasonId, SerialNumber, Composition,
                                                                              hardgoods, ProductionPlanningOrderLineId,
                                                                              flowerTypeId, flowerColorId,
                                                                              PrimaryStemsPerBuch, ClassificationPrimaryFlowerId,
                                                                              flowerGradeId,
                                                                              MadeByEmployee,
                                                                              MadeByEmployeeRoleCode,
                                                                              DateProduction);
                #endregion
                
                // Hardgoods rows are saved only when the string is not empty, and they are tied to
                // the id returned by the second save.
                if (!string.IsNullOrEmpty(hardgoods))
                {
                    tracking.SaveProductionUnitsTrackingHardgoods(command, -1, productionUnitTrackingId, hardgoods);
                }

                // With a null orderLineId the lifted comparison is false, so the boxes update runs
                // only for a known line id of 0 or more.
                if (orderLineId >= 0)
                {
                    UpdateOrderLineBoxesProduced(orderLineId.Value, command);
                }

                #region Obtener el numero de cajuillas creadas en determinado dia

                // The day's total is read through the same command and transaction. The date-only
                // comparison counts rows whose DateCreated falls on the database server's current
                // date, and ISNULL returns 0 for a day with no rows.
                command.CommandType = CommandType.Text;
                totalQuantityProduced = (int)ExecuteScalar(
                    @"SELECT ISNULL(SUM(UNITS),0) " +
                    @" FROM [dbo].[tblProductionUnitsTracking]" +
                    @" WHERE CONVERT(Date,DateCreated,103) = CONVERT(Date,Getdate(),103)"
                    , command);
                #endregion


                // The commit comes only after the total has been read, so a failure at any earlier
                // step leaves none of these writes committed.
                command.Transaction.Commit();

            }
            catch (Exception e)
            {
                // Any failure rolls back the transaction begun above and passes the exception on
                // to the caller.
                command.Transaction.Rollback();
                throw e;
            }
            finally
            {
                // The command is closed in every case, after either the commit or the rollback.
                CloseCommand(command);
            }

            // The id comes first and today's total second, the order the caller reads them in.
            returnValues.Add(productionUnitTrackingId);
            returnValues.Add(totalQuantityProduced);
            return returnValues;
        }

        #endregion
    }
}
