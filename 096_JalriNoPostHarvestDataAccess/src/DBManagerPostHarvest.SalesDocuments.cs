/*
 * Renders sale orders as printable HTML remission notes, void notes and return notes, and also
 * runs one query for farm harvest zone integration codes. getDocumentHtmlString picks a renderer
 * from the template name and the document type. Each renderer parses a comma-separated list of
 * order ids, loads each order through DBManagerSales, and splits the order's lines into pages
 * joined by page-break markup. A page method builds each page from a header, column headings, one
 * row per line and closing totals. It takes a line cursor by ref and advances it, so the next page
 * starts where the previous one stopped. The ActiveProductModel product setting is read from the
 * database and chooses the recipe lookup and whether PackUnit or CostUnit labels a line's unit.
 */
namespace JalriNo.PostHarvest.DataAccess
{
    using JalriNo.Common.DataAccess;
    using System.Data;
    using System.Text;
    using JalriNo.Enums;
    using JalriNo.BusinessEntities;
    using JalriNo.DataAccess;
    using JalriNo.Common.BusinessEntities;
    using System;
    using JalriNo.DataAccess.Datasets;
    using System.Collections.Generic;
    using System.Linq;



    public partial class DBManagerPostHarvest : DBManagerCommon
    {

        /// <summary>
        /// Returns the id and integration code of every row in tblFarmHarvestZones as one
        /// DataTable, with no filter, through the inherited GetDataTable.
        /// </summary>
        public DataTable GetFarmHarvestZonesIntegrationCodes()
        {
            string sqlCommand = "SELECT FarmHarvestZoneId, IntegrationCode FROM tblFarmHarvestZones";
            return this.GetDataTable(sqlCommand);
        }

        /// <summary>
        /// This method gets the Documents Templates in Html format.
        /// </summary>
        /// <param name="remissionDocumentIds"> string with the Ids of the documents.</param>
        /// <param name="companyCode">company Id that trasalates into company code.</param>
        /// <param name="companyName">company Name</param>
        /// <param name="documentType">Document Type</param>
        /// <param name="documentTemplete"></param>
        /// <returns>string with the documents Templates rendered in Html.</returns>
        public string getDocumentHtmlString(string remissionDocumentIds, string companyCode, string companyName,
                                            DocumentType documentType, string documentTemplete)
        {

            // Stays empty when the template name matches no case, or when "OutputOrder" is
            // requested with any type other than Sales, so callers get "" rather than an error.
            string documentTemplateHtml = "";

            // switch should be done this way because of the variable module that the switch should be using
            switch (documentTemplete)
            {
                    // Remission Sales Documents, depends on the document type, there will be a different render method to use.
                case "Sales":
                    // Sales and Cancel share the remission renderer, which adds the void stamp and
                    // skips unvoided orders itself; every other document type under this template
                    // is rendered as a return.
                    if ((documentType == DocumentType.Sales) || (documentType == DocumentType.Cancel))
                        documentTemplateHtml = RenderDocumentSalesRemission(remissionDocumentIds, companyCode, companyName, documentType);
                    else
                        documentTemplateHtml = RenderDocumentSalesReturn(remissionDocumentIds, companyCode, companyName);
                    break;

                    // Remission Procurement Documents, depends on the document type, there will be a different render method to use.
                case "Procurement":
                    // Same split as Sales: Sales and Cancel go to the remission renderer and every
                    // other type to the return renderer, and both are passed the document type.
                    if ((documentType == DocumentType.Sales) || (documentType == DocumentType.Cancel))
                        documentTemplateHtml = RenderRemisionDocumenteProcurement(remissionDocumentIds, companyCode, companyName,documentType);
                    else
                        documentTemplateHtml = RenderReturnDocumenteProcurement(remissionDocumentIds, companyCode, companyName, documentType);
                    break;

                case "OutputOrder":
                    if (documentType == DocumentType.Sales)
                        documentTemplateHtml = RenderRemisionDocumenteOutputOrders(remissionDocumentIds, companyCode, companyName, documentType);
                    break;
            }

            return documentTemplateHtml;
        }
  
    
        /// <summary>
        /// Render of Return Document
        /// </summary>
        /// <param name="remisionDocumentSaleOrderIds"></param>
        /// <param name="companyCode"></param>
        /// <param name="companyName"></param>
        /// <returns></returns>
        public string RenderDocumentSalesReturn(string remisionDocumentSaleOrderIds, string companyCode, string companyName)
        {
            // Cursor into SO.Lines. GetReturnDocumentSales advances it by ref across pages, and it
            // is reset to zero before each order is paged.
            int CountLinesReamainY = 0;

            int SaleOrderLines = 0;
            int PagesNeeded = 0;
            int totalStemsRetorned = 0;
            string[] getSaleOrderId;
            StringBuilder htmlDocuments = new StringBuilder();
            StringBuilder htmlTotal = new StringBuilder();
            
            getSaleOrderId = null;

            SaleOrder SO = null;

            DBManagerSales dbManagerSales = new DBManagerSales(this.connectionString);
            // The id list must end with exactly one separator, so "12,15," becomes "12,15" before
            // splitting. An empty string makes Substring throw, and any piece that Convert.ToInt32
            // cannot parse aborts the whole render.
            remisionDocumentSaleOrderIds = remisionDocumentSaleOrderIds.Substring(0, remisionDocumentSaleOrderIds.Length - 1);
            getSaleOrderId = remisionDocumentSaleOrderIds.Split(',');

            for (int i = 0; i <= ((getSaleOrderId.Length - 1)); i++)
            {
                // Every order after the first is preceded by a page break. The break is written
                // before the order is loaded, so it appears even when that id returns no order.
                if (i > 0)
                {
                    htmlTotal.Append("<br style='page-break-after:always'>");
                }


                SO = dbManagerSales.GetSaleOrder(Convert.ToInt32(getSaleOrderId[i]));

                // GetSaleOrder reports a missing order with Id -1. Such an id contributes nothing
                // beyond the page break already written.
                if (SO.Id != -1)
                {
                    SaleOrderLines = SO.Lines.Count;
                    totalStemsRetorned = 0;

                    CountLinesReamainY = 0;
                    PagesNeeded = 0;

                    // Order-wide total of returned stems. Every page prints this same figure next
                    // to its own page subtotal.
                    totalStemsRetorned = SO.Lines.Select(item => item.StemsReturned).Sum();

                    // Calculates the needed pages for the remission.
                    PagesNeeded = SaleOrderLines / 7;

                    // Adds an extra page for the remining lines.
                    if ((PagesNeeded - (SaleOrderLines / 7)) <= 0)
                    {
                        // PagesNeeded minus SaleOrderLines / 7 is zero at this point, so a page is
                        // always added and the count is lines / 7 + 1: 0 or 6 lines give 1 page, 7
                        // lines give 2, and 15 lines give 3.
                        PagesNeeded = PagesNeeded + 1;
                    }

                    int j = 0;
                    for (j = 0; j <= ((PagesNeeded - 1)); j++)
                    {
                        // The cursor can pass Lines.Count once the last line is printed, and this
                        // guard then stops further pages. It also ensures GetReturnDocumentSales
                        // never receives an index above Lines.Count, because its loop only breaks
                        // on an index equal to Count.
                        if (CountLinesReamainY <= SO.Lines.Count)
                        {
                            htmlDocuments.Append(this.GetReturnDocumentSales(SO, ref CountLinesReamainY, totalStemsRetorned, companyCode, companyName));
                            if (CountLinesReamainY != (PagesNeeded - 1))
                            {
                                htmlDocuments.Append("<br style='page-break-after:always'>");
                            }
                        }
                    }
                    // Each order's pages are collected in htmlDocuments, moved into htmlTotal, and
                    // replaced with a fresh builder so the next order does not repeat them.
                    htmlTotal.Append(htmlDocuments);
                    htmlDocuments = new StringBuilder();
                }
            }

            // Trim removes only leading and trailing whitespace; the page-break tags between pages
            // stay.
            return (htmlTotal.ToString()).Trim();

        }
        public string GetReturnDocumentSales(SaleOrder saleOrder, ref int index, int totalStemsRetorned, string companyCode, string companyName)
        {
            // The loop below runs while lineCount is at most 7, and lineCount rises only for lines
            // with returned stems. A page therefore holds up to eight printed rows, and lines with
            // zero StemsReturned are passed over without using a slot.
            int LinesPerDocument = 7;
            int lineCount = 0;
            int SubTotalStems = 0;

            string htmlTables = null;
            string pageBody = null;
            StringBuilder htmlDocuments = new StringBuilder("");


            // Get Html code to create the Grey border and display the tables
            htmlTables = GetHTMLStandardTables();

            // Creates the body of the document.
            htmlDocuments.Append(this.GetReturnHeaderDocumentSales(saleOrder, companyCode, companyName));
            htmlDocuments.Append("<table  style='margin-top: 1px; left:10px;background-color: gray; border: 1px gray' cellspacing='0'>");
            htmlDocuments.Append("<tr style='height:015px'>");
            htmlDocuments.Append("<td style='text-align:center; background-color: rgb(245,245,245); width:095px;'>Flor Color</td>");
            htmlDocuments.Append("<td style='text-align:center; background-color: rgb(245,245,245); width:142px;'>Descripcion</td>");
            htmlDocuments.Append("<td style='text-align:center; background-color: rgb(245,245,245); width:040px;'>Tipo<br>Pieza</td>");
            htmlDocuments.Append("<td style='text-align:center; background-color: rgb(245,245,245); width:045px;'>Ram X<br>Pieza</td>");
            htmlDocuments.Append("<td style='text-align:center; background-color: rgb(245,245,245); width:045px;'>Tallos<br>Ramo</td>");
            htmlDocuments.Append("<td style='text-align:center; background-color: rgb(245,245,245); width:045px;'>Cantidad</td>");
            htmlDocuments.Append("<td style='text-align:center; background-color: rgb(245,245,245); width:045px;'>Unidad</td>");
            htmlDocuments.Append("<td style='text-align:center; background-color: rgb(245,245,245); width:070px;'>Verificacion<br>OTT Recibe</td>");
            htmlDocuments.Append("<td style='text-align:center; background-color: rgb(245,245,245); width:070px;'>Verificacion<br>UP Recibe</td>");
            htmlDocuments.Append("</tr>");


            // Places the contents of the lines in the appropriate parts with the format.
            while ((lineCount <= LinesPerDocument))
            {
                SaleOrderLine SaleOrderLine = new SaleOrderLine();

                try
                {
                    // When index equals Lines.Count the lookup throws and the empty catch swallows
                    // it. GetHTMLReturnDocumentSales returns "" for lines with no returned stems,
                    // so only returned lines become rows, and it adds their stems to
                    // SubTotalStems.
                    htmlDocuments.Append(this.GetHTMLReturnDocumentSales(saleOrder.Lines[index], ref SubTotalStems));
                }
                catch { }

                // Only lines with returned stems count toward the page's row limit, matching the
                // rows GetHTMLReturnDocumentSales actually writes.
                if (index < saleOrder.Lines.Count)
                {
                    if (saleOrder.Lines[index].StemsReturned > 0)
                    {
                     lineCount =   lineCount + 1;
                    }
                }
                if (index == saleOrder.Lines.Count)
                {
                    index = index + 1;
                    break;
                }
                index = index + 1;
            }
            // Closing row: this page's subtotal beside the order-wide total supplied by the
            // caller.
            htmlDocuments.Append("<tr style='height:15px'>");
            // SubTotalStems is filled by GetHTMLReturnDocumentSales, which adds the returned stems
            // of each line on this page.
            htmlDocuments.Append("<td colspan='2' style='text-align:center; background-color:white;'><b>SUBTOTAL DE TALLOS: </b>" + SubTotalStems.ToString() + "</td>");
            htmlDocuments.Append("<td colspan='3' style='text-align:right; background-color:white;'><b>TOTAL TALLOS: </b></td>");
            htmlDocuments.Append("<td style='text-align:right; background-color:white;'>" + totalStemsRetorned.ToString() + "</td>");
            htmlDocuments.Append("<td colspan='3' style='text-align:center; background-color:white;'></td>");
            htmlDocuments.Append("</tr>");

            htmlDocuments.Append("</table>");
            htmlDocuments.Append("</br>");
            pageBody = htmlDocuments.ToString();


            htmlDocuments.Append(htmlTables);
            htmlDocuments.Append(pageBody);
            htmlDocuments.Append(htmlTables);

            return htmlDocuments.ToString();


        }
        public string GetHTMLReturnDocumentSales(SaleOrderLine saleOrderLine, ref int SubTotalBoxes)
        {
            // Builds one table row for a line with returned stems. For a line whose StemsReturned
            // is zero or less it returns "" and leaves the ref subtotal unchanged.
            int HeaderPackUnitValue = 0;
            string headerPackUnits = null;
            string descriptionFlower = null;
            string descriptionColor = null;
            List<int> Id = new List<int>();
            StringBuilder htmlDocuments = new StringBuilder("");

            DataTable dtRecipeFlowers = new DataTable();

            DataManagerProducts DmProducts = new DataManagerProducts(this.connectionString);

            // Gets the Product model from the System settings in order to acquire the Flower, flowercolor and product Object
            DBManagerSettings dbManagerSettings = new DBManagerSettings(this.connectionString);
            // The product settings row is read from the database on every call, so once per line.
            // A value of 1 selects the new product model and any other value the legacy one.
            int ActiveProductModel = Convert.ToInt32(dbManagerSettings.GetProductsSettings()["ActiveProductModel"]);

            // Gets the Flower and Flower color
            if (saleOrderLine.StemsReturned > 0)
            {
                // The recipe lookup takes a one-element id list; only its first row is used.
                Id.Add(saleOrderLine.Product.Id);
                if (ActiveProductModel == 1)
                    dtRecipeFlowers = DmProducts.GetRecipeFlowersByNewProductModel(Id);
                else
                    dtRecipeFlowers = DmProducts.GetRecipeFlowers(Id);

                // With no recipe row, flower and color stay null, so the first cell holds just the
                // separating space.
                if (dtRecipeFlowers.Rows.Count > 0)
                {
                    descriptionFlower = dtRecipeFlowers.Rows[0]["Flower"].ToString().Trim();
                    descriptionColor = dtRecipeFlowers.Rows[0]["Color"].ToString().Trim();
                }

                // Calculates the unit of the line.
                htmlDocuments.Append("<tr style='height:15px'>");
                htmlDocuments.Append("<td style='text-align:left; background-color:white; width:095px;'>" + descriptionFlower + " " + descriptionColor + "</td>");
                htmlDocuments.Append("<td style='text-align:left; background-color:white; width:142px;'>" + saleOrderLine.ProductName.ToString() + "</td>");
                htmlDocuments.Append("<td style='text-align:center; background-color:white; width:040px;'>" + saleOrderLine.BoxCode.ToString() + "</td>");
                htmlDocuments.Append("<td style='text-align:right; background-color:white; width:045px;'>" + Convert.ToInt32(saleOrderLine.Bunches).ToString() + "</td>");

                // The unit label depends on the model. The new model compares CostUnit with the
                // integer value of EnumPackUnits.Bunches, the legacy model compares PackUnit, and
                // anything other than Bunches is labelled "Tallos".
                if (ActiveProductModel == 1)
                {
                    if (saleOrderLine.CostUnit == (int)EnumPackUnits.Bunches)
                        headerPackUnits = "Ramos";
                    else
                        headerPackUnits = "Tallos";
                }
                else
                {
                    if (saleOrderLine.PackUnit == EnumPackUnits.Bunches)
                        headerPackUnits = "Ramos";
                    else
                        headerPackUnits = "Tallos";
                }
                // The quantity column always shows StemsReturned, whatever unit label was chosen
                // above.
                HeaderPackUnitValue = saleOrderLine.StemsReturned;
                htmlDocuments.Append("<td style='text-align:right; background-color:white; width:045px;'>" + saleOrderLine.StemsPerBunch.ToString() + "</td>");
                htmlDocuments.Append("<td style='text-align:right; background-color:white; width:045px;'>" + HeaderPackUnitValue.ToString() + "</td>");
                htmlDocuments.Append("<td style='text-align:left; background-color:white; width:045px;'>" + headerPackUnits + "</td>");
                htmlDocuments.Append("<td style='text-align:center; background-color:white; width:070px;'></td>");
                htmlDocuments.Append("<td style='text-align:center; background-color:white; width:070px;'></td>");
                htmlDocuments.Append("</tr>");
                // Adds this line's returned stems to the page subtotal owned by
                // GetReturnDocumentSales.
                SubTotalBoxes = SubTotalBoxes + saleOrderLine.StemsReturned;
            }

            return htmlDocuments.ToString();

        }
        public string GetReturnHeaderDocumentSales(SaleOrder saleOrder, string companyCode, string companyName)
        {
            StringBuilder htmlHeader = new StringBuilder("");
            string cutomerName = null;
            // A customer manager is created on each call, but it is queried only when the order
            // has a final customer.
            DBManagerCustomers dbManagerCustomers = new DBManagerCustomers(this.connectionString);

            htmlHeader.Append("<table style='margin-top:1px; left:10px;background-color: gray; border: 1px gray' cellspacing='0'>");
            htmlHeader.Append("<tr style='height:15px'>");
            htmlHeader.Append("<td style='width:080px; background-color: white; font-size:25'><b>" + companyCode + "</b></td>");
            htmlHeader.Append("<td colspan='6' style='font-size:25; background-color: white;'><b>" + companyName + "</b></td>");
            htmlHeader.Append("</tr>");
            htmlHeader.Append("<tr style='height:015px'>");
            htmlHeader.Append("<td style='width:045px; background-color: white;'><b>Fecha</b></td>");
            // The due date is printed day/month/year, with two-digit day and month.
            htmlHeader.Append("<td style='width:060px; background-color: white;'>" + saleOrder.DueDate.ToString("dd/MM/yyyy") + "</td>");
            htmlHeader.Append("<td style='width:060px; background-color: white;'><b>Cliente</b></td>");
            // A FinalCustomerId of -1 means none, and the order's own Customer.Name is printed;
            // any other id is looked up by its string form.
            if (saleOrder.FinalCustomerId != -1)
            {
                cutomerName = dbManagerCustomers.GetCustomerName(saleOrder.FinalCustomerId.ToString());
                htmlHeader.Append("<td style='width:120px; background-color: white;'>" + cutomerName.ToString() + "</td>");
            }
            else
            {
                htmlHeader.Append("<td style='width:120px; background-color: white;'>" + saleOrder.Customer.Name.ToString() + "</td>");
            }
            htmlHeader.Append("<td style='width:094px; background-color: white;'><b>DEVOLUCION No.</b></td>");
            // "#00000" pads the id to at least five digits: Id 42 prints "00042" and Id 123456
            // prints "123456".
            htmlHeader.Append("<td style='width:060px; background-color: white;'>" + saleOrder.Id.ToString("#00000") + "</td>");
            htmlHeader.Append("</tr>");
            htmlHeader.Append("<tr style='height:015px'>");
            htmlHeader.Append("<td style='width:045px;background-color: white;'><b>Ciudad</b></td>");
            // The Ciudad and NIT value cells are always left blank.
            htmlHeader.Append("<td style='width:120px;background-color: white;'></td>");
            htmlHeader.Append("<td style='width:045px;background-color: white;'><b>NIT</b></td>");
            htmlHeader.Append("<td style='width:208px;background-color: white;'></td>");
            htmlHeader.Append("<td style='background-color: white'></td>");
            htmlHeader.Append("<td style='background-color: white'></td>");
            htmlHeader.Append("</tr>");

            htmlHeader.Append("</table>");
            // Only the return header ends with this pageBreak div; the remission header returns
            // its table alone.
            htmlHeader.Append("<div class='pageBreak'></div>");
            return htmlHeader.ToString();
        }

        /// <summary>
        /// this Method Renders the Sales documents from the remisions currently requested.
        /// each remission must be summarized into its own page, with a small header and collumns accordingly,
        /// this method takes care of page break, header and the body of the document.
        /// </summary>
        /// <param name="remissionDocumentSaleOrderIds"></param>
        /// <param name="companyCode"></param>
        /// <param name="companyName"></param>
        /// <param name="documentType"></param>
        /// <returns></returns>
        public string RenderDocumentSalesRemission(string remissionDocumentSaleOrderIds, string companyCode, string companyName, DocumentType documentType)
        {
            // Line cursor that GetRemissionDocumentSales advances by ref, page after page, within
            // one order.
            int CountLinesReamainY = 0;

            int SaleOrderLines = 0;
            int PagesNeeded = 0;
            int totalBoxes = 0;
            string[] getSaleOrderId;


            getSaleOrderId = null;

            StringBuilder documentForHTML = new StringBuilder();
            StringBuilder htmlDocuments = new StringBuilder();

            SaleOrder SO = null;

            // Same input rule as the return renderer: the list must carry one trailing separator,
            // and every id must parse as an integer.
            remissionDocumentSaleOrderIds = remissionDocumentSaleOrderIds.Substring(0, remissionDocumentSaleOrderIds.Length - 1);
            getSaleOrderId = remissionDocumentSaleOrderIds.Split(',');

            DBManagerSales dbManagerSales = new DBManagerSales(this.connectionString);

            for (int i = 0; i <= ((getSaleOrderId.Length - 1)); i++)
            {
                if (i > 0)
                {
                    // The break is appended before the order is loaded and before the void check,
                    // so a missing or unvoided order still leaves a break behind.
                    documentForHTML.Append("<br style='page-break-after:always'>");
                }

                SO = dbManagerSales.GetSaleOrder(Convert.ToInt32(getSaleOrderId[i]));

                if (SO.Id != -1)
                {

                    if (documentType == DocumentType.Cancel)
                    {
                        // For void notes, an order with an empty VoidedBy is skipped and the
                        // remaining ids are still rendered.
                        if (SO.VoidedBy == "")
                        {
                            continue;
                        }
                    }

                    SaleOrderLines = SO.Lines.Count;
                    totalBoxes = 0;


                    CountLinesReamainY = 0;
                    PagesNeeded = 0;

                    // Order-wide piece count, printed on every page as TOTAL DE PIEZAS.
                    totalBoxes = SO.Lines.Select(item => item.Boxes).Sum();

                    // Calculates the needed pages for the remission.
                    PagesNeeded = SaleOrderLines / 7;

                    // Adds an extra page for the remining lines.
                    if ((PagesNeeded - (SaleOrderLines / 7)) <= 0)
                    {
                        // Always one extra page, so there are lines / 7 + 1 pages. Since each page
                        // below consumes eight line slots, this always covers the order: 20 lines
                        // give 3 pages, or 24 slots.
                        PagesNeeded = PagesNeeded + 1;
                    }

                    int j = 0;
                    for (j = 0; j <= ((PagesNeeded - 1)); j++)
                    {
                        // The guard skips pages once the cursor has passed the end. With 14 lines,
                        // two pages leave the cursor at 16, so the third page is dropped. With 16
                        // lines, the cursor equals Count, so a third page is rendered with a
                        // header and totals but no rows.
                        if (CountLinesReamainY <= SO.Lines.Count)
                        {
                            htmlDocuments.Append(this.GetRemissionDocumentSales(SO, ref CountLinesReamainY, totalBoxes, companyCode, companyName, documentType));
                            if (CountLinesReamainY != (PagesNeeded - 1))
                            {
                                htmlDocuments.Append("<br style='page-break-after:always' />");
                            }
                        }
                    }
                    // Moves this order's pages into the result, then starts a new builder so they
                    // are not appended twice.
                    documentForHTML.Append(htmlDocuments);
                    htmlDocuments = new StringBuilder();
                }
            }

            return (documentForHTML.ToString()).Trim();

        }

        /// <summary>
        /// This method returns the correctly formated column headers of the document and body accordingly for each type of packunit.
        /// </summary>
        /// <param name="saleOrder"> this is a reference to the shopping cart.</param>
        /// <param name="index"> this is the index of the SO record currently on the postion given by the cycle.</param>
        /// <param name="totalBoxes"> Sets the text of the page header.</param>
        /// <param name="companyCode">Sets the company Code</param>
        /// <param name="companyName"> Sets the company Name.</param>
        /// <param name="documentType">Sets the type of document, if the document has to render the signature logo.</param>
        /// <returns></returns>
        public string GetRemissionDocumentSales(SaleOrder saleOrder, ref int index, int totalBoxes, string companyCode, string companyName, DocumentType documentType)
        {
            int HeaderPackUnitValue = 0;
            int LinesPerDocument = 7; // Defines how many lines per paper page
            int lineCount = 0;
            int SubTotalBoxes = 0;
            int headerPackUnitStems = 0;
            int headerPackUnitStemBunch = 0;

            string pageBody = "";
            string htmlTables = null;
            string headerPackUnitName = null;


            DBManagerSettings dbMS = new DBManagerSettings(this.connectionString);
            DataRow rowSettings = dbMS.GetProductsSettings();
            // ActiveProductModel is kept in headerPackUnitStemBunch. Zero makes the page totals
            // below read PackUnit, and any other value makes them read CostUnit.
            headerPackUnitStemBunch = int.Parse(rowSettings["ActiveProductModel"].ToString());

            StringBuilder htmlDocuments = new StringBuilder("");



            // Void notes get the Cancel.png stamp above the header; the relative image path
            // resolves against wherever the HTML is displayed.
            if (documentType == DocumentType.Cancel)
            {
                htmlDocuments.Append("<table  style='left:10px;border: 0px gray' cellspacing='0'>");
                htmlDocuments.Append("<tr>");
                htmlDocuments.Append("<td><img src='..\\Images\\Cancel.png'></td>");
                htmlDocuments.Append("</tr>");
                htmlDocuments.Append("</table>");
            }


            // Get Html code to create the Grey border and display the tables
            htmlTables = this.GetHTMLStandardTables();

            // Creates the body of the document.
            htmlDocuments.Append(GetRemissionHeaderDocumentSales(saleOrder, companyCode, companyName));
            htmlDocuments.Append("<table  style='margin-top: 1px; left:10px;background-color: gray; border: 1px gray' cellspacing='0'>");
            htmlDocuments.Append("<tr style='height:015px'>");
            htmlDocuments.Append("<td style='text-align:center; background-color: rgb(245,245,245); width:095px;'>Flor Color</td>");
            htmlDocuments.Append("<td style='text-align:center; background-color: rgb(245,245,245); width:095px;'>Descripcion</td>");
            htmlDocuments.Append("<td style='text-align:center; background-color: rgb(245,245,245); width:040px;'>Piezas</td>");
            htmlDocuments.Append("<td style='text-align:center; background-color: rgb(245,245,245); width:040px;'>Tipo<br>Pieza</td>");
            htmlDocuments.Append("<td style='text-align:center; background-color: rgb(245,245,245); width:045px;'>Ram X<br>Pieza</td>");
            htmlDocuments.Append("<td style='text-align:center; background-color: rgb(245,245,245); width:045px;'>Tallos<br>Ramo</td>");
            htmlDocuments.Append("<td style='text-align:center; background-color: rgb(245,245,245); width:045px;'>Cantidad</td>");
            htmlDocuments.Append("<td style='text-align:center; background-color: rgb(245,245,245); width:045px;'>Unidad</td>");
            htmlDocuments.Append("<td style='text-align:center; background-color: rgb(245,245,245); width:070px;'>Verificacion<br>OTT Recibe</td>");
            htmlDocuments.Append("<td style='text-align:center; background-color: rgb(245,245,245); width:070px;'>Verificacion<br>UP Recibe</td>");
            htmlDocuments.Append("</tr>");


            // Places the contents of the lines in the appropriate parts with the format.
            while ((lineCount <= LinesPerDocument))
            {
                SaleOrderLine SaleOrderLine = new SaleOrderLine();

                try
                {

                    // Void notes print every line; other documents print only lines with Boxes >
                    // 0. An index past the end of Lines throws and the empty catch drops it.
                    if (documentType == DocumentType.Cancel)
                    {
                        htmlDocuments.Append(this.GetHTMLRemissionDocumentSales(saleOrder.Lines[index], ref SubTotalBoxes));

                    }
                    else
                    {
                        if (saleOrder.Lines[index].Boxes > 0)
                            htmlDocuments.Append(this.GetHTMLRemissionDocumentSales(saleOrder.Lines[index], ref SubTotalBoxes));
                    }
                }
                catch { }


                // lineCount rises on every pass, so each page consumes exactly eight slots, index
                // through index + 7, whether or not a row was printed. Zero-box lines still use a
                // slot.
                lineCount = lineCount + 1;
                // Page totals cover only the real lines in this page's eight slots, while TOTAL DE
                // PIEZAS uses the whole-order totalBoxes from the caller.
                if (index < saleOrder.Lines.Count)
                {
                    // header pack units
                    if (headerPackUnitStemBunch == 0)
                    {
                        if (saleOrder.Lines[index].PackUnit == EnumPackUnits.Bunches)
                        {
                            headerPackUnitName = "RAMOS";
                            // The bunch total grows by Pack × Boxes; for example, Pack 10 and
                            // Boxes 3 add 30.
                            headerPackUnitStems = headerPackUnitStems + (saleOrder.Lines[index].Pack * saleOrder.Lines[index].Boxes);
                        }
                        else
                        {
                            headerPackUnitName = "TALLOS";
                            // The stem total grows by Bunches × Boxes × StemsPerBunch, with both
                            // factors cast to int first; for example, 12 × 2 × 25 adds 600.
                            HeaderPackUnitValue = HeaderPackUnitValue + ((int)saleOrder.Lines[index].Bunches * saleOrder.Lines[index].Boxes * (int)(saleOrder.Lines[index].StemsPerBunch));
                        }
                    }
                    else
                    {
                        if (saleOrder.Lines[index].CostUnit == (int)EnumPackUnits.Bunches)
                        {
                            headerPackUnitName = "RAMOS";
                            headerPackUnitStems = headerPackUnitStems + (saleOrder.Lines[index].Pack * saleOrder.Lines[index].Boxes);
                        }
                        else
                        {
                            headerPackUnitName = "TALLOS";
                            HeaderPackUnitValue = HeaderPackUnitValue + ((int)saleOrder.Lines[index].Bunches * saleOrder.Lines[index].Boxes * (int)(saleOrder.Lines[index].StemsPerBunch));
                        }
                    }

                }


                // Advances the shared cursor; after this page the caller's variable points at the
                // first slot of the next page.
                index = index + 1;
            }
            htmlDocuments.Append("<tr style='height:15px'>");
            htmlDocuments.Append("<td colspan='2' rowspan='2' style='text-align:right; background-color:white;'><b>TOTAL DE PIEZAS: </b></td>");
            // Whole-order piece count, identical on every page of the order.
            htmlDocuments.Append("<td rowspan='2' style='text-align:right; background-color:white;'> " + totalBoxes.ToString() + " </td>");
            htmlDocuments.Append("<td colspan='3' style='text-align:right; background-color:white;'><b>TOTAL RAMOS: </b></td>");
            // headerPackUnitStems holds the bunch total and is shown under TOTAL RAMOS;
            // HeaderPackUnitValue holds the stem total and is shown under TOTAL TALLOS on the next
            // row.
            htmlDocuments.Append("<td style='text-align:right; background-color:white;'>" + headerPackUnitStems.ToString() + "</td>");
            htmlDocuments.Append("<td style='background-color:white;' rowspan=2 colspan=3></td>");
            htmlDocuments.Append("</tr>");
            htmlDocuments.Append("<tr style='height:15px'>");
            htmlDocuments.Append("<td colspan='3' style='text-align:right; background-color:white;'><b>TOTAL TALLOS:</b></td>");
            htmlDocuments.Append("<td style='text-align:right; background-color:white;'>" + HeaderPackUnitValue.ToString() + "</td>");
            htmlDocuments.Append("</tr>");
            htmlDocuments.Append("</table>");
            htmlDocuments.Append("</br>");
            pageBody = htmlDocuments.ToString();


            htmlDocuments.Append(htmlTables);
            htmlDocuments.Append(pageBody);
            htmlDocuments.Append(htmlTables);

            return htmlDocuments.ToString();


        }

        /// <summary>
        /// this method returnsthe formated body of the document, all the table and header html formating.
        /// </summary>
        /// <param name="saleOrderLine"></param>
        /// <param name="SubTotalBoxes"></param>
        /// <returns></returns>
        public string GetHTMLRemissionDocumentSales(SaleOrderLine saleOrderLine, ref int SubTotalBoxes)
        {
            int HeaderPackUnitValue = 0;
            string headerPackUnits = null;
            string descriptionFlower = null;
            string descriptionColor = null;
            List<int> Id = new List<int>();
            DataTable dtRecipeFlowers = new DataTable();
            DataRow rowSettings;
            StringBuilder htmlDocuments = new StringBuilder("");


            DataManagerProducts DmProducts = new DataManagerProducts(this.connectionString);


            DataManagerSettings DmSettings = new DataManagerSettings(this.connectionString);

            // Settings are read through static DataManagerSettings members. ConnString must be set
            // before GetProductSettings is called, and because it is static it is shared with
            // every other user of that class.
            DataManagerSettings.ConnString = this.connectionString;
            rowSettings = DataManagerSettings.GetProductSettings();

            ActiveProductModel activeProductModel;
            // Only a stored value equal to the integer of LEGACY selects LEGACY; any other value,
            // not just 1, selects NEW. Convert.ToBoolean below reads the enum's underlying value,
            // so zero chooses GetRecipeFlowers and non-zero chooses
            // GetRecipeFlowersByNewProductModel.
            if ((int.Parse(rowSettings["ActiveProductModel"].ToString())) == (int)ActiveProductModel.LEGACY) //0
            {
                //enum Flower Conv of a number 1 = New Model 0 = Legacy
                activeProductModel = ActiveProductModel.LEGACY;
            }
            else
            {
                activeProductModel = ActiveProductModel.NEW;
            }



            // Gets the Flower and Flower color
            Id.Add(saleOrderLine.Product.Id);

            //// Switch for defining if the product will be older product or the new product
            if (!Convert.ToBoolean(activeProductModel))
            {
                // Gets the Flower and Flower color from "Legacy Product"
                dtRecipeFlowers = DmProducts.GetRecipeFlowers(Id);
            }
            else
            {
                // Gets the Flower and Flower color from "New Product"
                dtRecipeFlowers = DmProducts.GetRecipeFlowersByNewProductModel(Id);
            }
            // Only the first recipe row is used. With none, flower and color stay null and the
            // cell holds a single space.
            if (dtRecipeFlowers.Rows.Count > 0)
            {
                descriptionFlower = dtRecipeFlowers.Rows[0]["Flower"].ToString().Trim();
                descriptionColor = dtRecipeFlowers.Rows[0]["Color"].ToString().Trim();
            }







            htmlDocuments.Append("<tr style='height:15px'>");
            htmlDocuments.Append("<td style='text-align:left; background-color:white; width:095px;'>" + descriptionFlower + " " + descriptionColor + "</td>");
            htmlDocuments.Append("<td style='text-align:left; background-color:white; width:095px;'>" + saleOrderLine.ProductName.ToString() + "</td>");
            // This row is written for every line passed in; the caller decides whether zero-box
            // lines are skipped.
            htmlDocuments.Append("<td style='text-align:right; background-color:white; width:040px;'>" + saleOrderLine.Boxes.ToString() + "</td>");  // Piezas
            htmlDocuments.Append("<td style='text-align:center; background-color:white; width:040px;'>" + saleOrderLine.BoxCode.ToString() + "</td>");
            htmlDocuments.Append("<td style='text-align:right; background-color:white; width:045px;'>" + Convert.ToInt32(saleOrderLine.Bunches).ToString() + "</td>"); // Ramos


            // Calculates the unit of the line.
            if (activeProductModel == 0)
            {
                // The legacy model, with underlying value zero, reads PackUnit and the new model
                // reads CostUnit; both branches use the same two formulas.
                if (saleOrderLine.PackUnit == EnumPackUnits.Bunches)
                {
                    headerPackUnits = "Ramos";
                    // In bunches: Pack × Boxes, so Pack 5 with Boxes 4 shows 20 Ramos.
                    HeaderPackUnitValue = saleOrderLine.Pack * saleOrderLine.Boxes;
                }
                else
                {
                    headerPackUnits = "Tallos";
                    // In stems: Bunches × Boxes × StemsPerBunch after int casts, so 10 × 4 × 20
                    // shows 800 Tallos.
                    HeaderPackUnitValue = (int)saleOrderLine.Bunches * saleOrderLine.Boxes * (int)(saleOrderLine.StemsPerBunch);
                }
            }
            else
            {

                if (saleOrderLine.CostUnit == (int)EnumPackUnits.Bunches)
                {
                    headerPackUnits = "Ramos";
                    HeaderPackUnitValue = saleOrderLine.Pack * saleOrderLine.Boxes;
                }
                else
                {
                    headerPackUnits = "Tallos";
                    HeaderPackUnitValue = (int)saleOrderLine.Bunches * saleOrderLine.Boxes * (int)(saleOrderLine.StemsPerBunch);
                }
            }
            htmlDocuments.Append("<td style='text-align:right; background-color:white; width:045px;'>" + saleOrderLine.StemsPerBunch.ToString() + "</td>"); //Tallos por ramo
            htmlDocuments.Append("<td style='text-align:right; background-color:white; width:045px;'>" + HeaderPackUnitValue.ToString() + "</td>");
            htmlDocuments.Append("<td style='text-align:left; background-color:white; width:045px;'>" + headerPackUnits + "</td>");
            htmlDocuments.Append("<td style='text-align:center; background-color:white; width:070px;'></td>");
            htmlDocuments.Append("<td style='text-align:center; background-color:white; width:070px;'></td>");
            htmlDocuments.Append("</tr>");
            // Adds this line's boxes to the caller's ref counter.
            SubTotalBoxes = SubTotalBoxes + saleOrderLine.Boxes;

            return htmlDocuments.ToString();
        }

        /// <summary>
        /// This method gets the enitre document header, this might not need to be modified ever.
        /// </summary>
        /// <param name="saleOrder"></param>
        /// <param name="companyCode"></param>
        /// <param name="companyName"></param>
        /// <returns></returns>
        public string GetRemissionHeaderDocumentSales(SaleOrder saleOrder, string companyCode, string companyName)
        {
            StringBuilder htmlHeader = new StringBuilder("");
            string cutomerName = null;
            DBManagerCustomers dbManagerCustomers = new DBManagerCustomers(connectionString);

            htmlHeader.Append("<table style='margin-top:1px; left:10px;background-color: gray; border: 1px gray' cellspacing='0'>");
            htmlHeader.Append("<tr style='height:15px'>");
            htmlHeader.Append("<td style='width:080px; background-color: white; font-size:25'><b>" + companyCode + "</b></td>");
            htmlHeader.Append("<td colspan='6' style='font-size:25; background-color: white;'><b>" + companyName + "</b></td>");
            htmlHeader.Append("</tr>");
            htmlHeader.Append("<tr style='height:015px'>");
            htmlHeader.Append("<td style='width:045px; background-color: white;'><b>Fecha</b></td>");
            htmlHeader.Append("<td style='width:060px; background-color: white;'>" + saleOrder.DueDate.ToString("dd/MM/yyyy") + "</td>");
            htmlHeader.Append("<td style='width:060px; background-color: white;'><b>Cliente</b></td>");
            // Same customer rule as the return header: a FinalCustomerId of -1 falls back to
            // Customer.Name, and any other id is looked up by name.
            if (saleOrder.FinalCustomerId != -1)
            {
                cutomerName = dbManagerCustomers.GetCustomerName(saleOrder.FinalCustomerId.ToString());
                htmlHeader.Append("<td style='width:120px; background-color: white;'>" + cutomerName.ToString() + "</td>");
            }
            else
            {
                htmlHeader.Append("<td style='width:120px; background-color: white;'>" + saleOrder.Customer.Name.ToString() + "</td>");
            }
            // Labelled REMISION instead of DEVOLUCION, with the same "#00000" padding, so 42
            // prints "00042".
            htmlHeader.Append("<td style='width:094px; background-color: white;'><b>REMISION No.</b></td>");
            htmlHeader.Append("<td style='width:060px; background-color: white;'>" + saleOrder.Id.ToString("#00000") + "</td>");
            htmlHeader.Append("</tr>");
            htmlHeader.Append("<tr style='height:015px'>");
            htmlHeader.Append("<td style='width:045px;background-color: white;'><b>Ciudad</b></td>");
            htmlHeader.Append("<td style='width:120px;background-color: white;'></td>");
            htmlHeader.Append("<td style='width:045px;background-color: white;'><b>NIT</b></td>");
            htmlHeader.Append("<td style='width:208px;background-color: white;'></td>");
            htmlHeader.Append("<td style='background-color: white'></td>");
            htmlHeader.Append("<td style='background-color: white'></td>");
            htmlHeader.Append("</tr>");

            htmlHeader.Append("</table>");
            return htmlHeader.ToString();
        }



    }
}
