/*
 * Builds one HTML string holding every printable page of a production work order.
 * GetProductionWorkOrderDocument drives the work. It fetches each sale order and each product's
 * flower and hardgood explosion tables, and has GetDictionary total stems and hardgoods for the
 * whole work order into instance fields. It then writes a summary page and a detail section for
 * each work order line. Page breaks come from counting estimated printed lines against a budget of
 * countLinesPerPage per page, with currentPage shared and advanced by the rendering methods
 * through GetProductionWorkOrderPagesDocument. Page headers print a <CountPages> placeholder,
 * which is replaced with the final page count only after all content has been written.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Data;
using System.Net;
using GenCode128;
using JalriNo.Tools.SystemData;
using JalriNo.Common.BusinessEntities;
using JalriNo.Products.BusinessEntities;
using JalriNo.BusinessEntities;
using JalriNo.Sales.Controller;
using JalriNo.Products.Controller;
using JalriNo.Customers.Controller;

namespace JalriNo.Production.Controller
{
    /// <summary>
    /// Implements IWorkOrderDocument. The summary fields and currentPage live on the instance and
    /// are changed while a document is rendered. No method here resets them, so a fresh instance
    /// starts with empty totals and page 1.
    /// </summary>
    internal class DesignWorkOrderDocument : IWorkOrderDocument
    {
        /// <summary>
        /// Supplies GetThinSaleOrder, which is called once for each distinct sale order id among
        /// the work order lines.
        /// </summary>
        public SalesController SalesController { get; set; }
        /// <summary>
        /// Supplies GetProductExplosion and GetHardgoodsExplosion, each called once per distinct
        /// product id. Their DataTables feed both the work-order totals and the recipe sections of
        /// each detail page.
        /// </summary>
        public ProductsController ProductsController { get; set; }
        /// <summary>
        /// Used only to look up the final customer's name when a sale order's FinalCustomerId is
        /// not -1.
        /// </summary>
        public CustomersController CustomersController { get; set; }

        /// <summary>
        /// Total stems per flower description across the whole work order. The key is the joined
        /// type, color, grade and variety text built in GetDictionary.
        /// </summary>
        public Dictionary<string, int> FlowersSummary = new Dictionary<string, int>();
        /// <summary>
        /// Keys of FlowersSummary in first-seen order. RenderFlowersAndHardgoosSummary sorts this
        /// list in place and walks it to print the flower rows alphabetically.
        /// </summary>
        public List<string> FlowerNames = new List<string>();

        public Dictionary<string, int> HargoodsSummary = new Dictionary<string, int>();
        public List<string> HargoodNames = new List<string>();
        /// <summary>
        /// Hardgood totals keyed by the HardgoodId text. Each list holds one MultiValue with Name,
        /// Code, IntegrationCode and Count entries, and only element 0 is ever read or updated.
        /// </summary>
        Dictionary<string, List<MultiValue<string>>> dicHargoodsSummary = new Dictionary<string, List<MultiValue<string>>>();
        /// <summary>
        /// Estimated printable lines per page. Page N ends once the running line count reaches N
        /// times this value, so the thresholds are 50, 100, 150 and so on.
        /// </summary>
        private int countLinesPerPage = 50;
        /// <summary>
        /// Page number shared by the rendering methods. They pass it by ref to
        /// GetProductionWorkOrderPagesDocument, which increments it at each break, and the per-line
        /// loop also increments it directly.
        /// </summary>
        private int currentPage = 1;

        private bool count = false;

        /// <summary>
        /// Interface entry point; it returns exactly what GetProductionWorkOrderDocument builds for
        /// the same arguments.
        /// </summary>
        public string GetHTMLWorkOrderDocument(ProductionWorkOrder productionWorkOrder, bool blViewPayment)
        {
            return GetProductionWorkOrderDocument(productionWorkOrder, blViewPayment);
        }

        /// <summary>
        /// Loads the data, fills the summary totals, writes the summary page and one detail section
        /// per work order line, then substitutes the total page count. Each block adds its expected
        /// row count to countLines and compares it with countLinesPerPage * currentPage to decide
        /// where a page break goes.
        /// </summary>
        public string GetProductionWorkOrderDocument(ProductionWorkOrder productionWorkOrder, bool blViewPayment)
        {
            StringBuilder productionWorkOrderDocument = new StringBuilder("");
            List<int> saleOrders = new List<int>();
            string[] lines = null;
            // Starts as an empty instance, which is what the summary page's head receives. Inside
            // the loop it is replaced by each line's own sale order.
            ThinSaleOrder thinSaleOrder = new ThinSaleOrder();
            ThinCustomer thinCustomer = new ThinCustomer();
            bool countComment = false;
            int countRecipesX = 0;
            string productCode = null;

            int productionWorkOrderId = 0;
            // Both branches leave productionWorkOrderId equal to productionWorkOrder.Id. It is the
            // number printed in the WO # field of the small continuation headers.
            if (productionWorkOrder.Id == -1)
            {
                productionWorkOrderId = -1;
            }
            else
            {
                productionWorkOrderId = productionWorkOrder.Id;
            }

            int countLines = 0;
            int pagCount = 1;
            // Running Total Stems for the recipe table being written. It is reset after each
            // flowers table, so totals never carry from one product or component to the next.
            int countFlowerLine = 0;
            int countHardgoodLine = 0;
            // Running Total Hardgoods for the table being written. It is a decimal because
            // Quantity is read through Convert.ToDecimal.
            decimal countHardgoods = 0;
            DateTime date = DateTime.Now;
            string documentDate = date.ToString("MM/dd/yyyy HH:mm");

            // Selects distinct sale order ids, so each sale order is fetched once even when
            // several work order lines share it. The Hashtable is keyed by the int id and read
            // back later with each line's OrderId.
            var condition = productionWorkOrder.Lines.Select(dbo => dbo.SaleOrderLine.OrderId).Distinct();
            Hashtable saleOrderThinHash = new Hashtable();
            foreach (int ConditionId in condition)
                saleOrderThinHash.Add(ConditionId, SalesController.GetThinSaleOrder(ConditionId));

            // Reduces the lines to one entry per product id. idName is built by appending the
            // IsCombo text to the id, so product 42 that is not a combo gets the key "42False".
            // The same key format is rebuilt wherever the tables are read back.
            var ds = productionWorkOrder.Lines.Select(s => new { s.SaleOrderLine.Product.IsCombo, id = s.SaleOrderLine.Product.Id, idName = s.SaleOrderLine.Product.Id.ToString() + s.SaleOrderLine.Product.IsCombo.ToString() })
                          .GroupBy(s => s.id)
                          .Select(thread => thread.OrderByDescending(t => t.id).First())
                          .Select(recent => new { recent.IsCombo, recent.id, recent.idName });

            // Holds the flower explosion table for each product under its idName key. Because ds
            // has one entry per id, each key is added only once.
            Hashtable recipesDataSet = new Hashtable();
            foreach (var idItem in ds)
            {
                if (!recipesDataSet.ContainsKey(idItem.id))
                    recipesDataSet.Add(idItem.idName, ProductsController.GetProductExplosion(idItem.id, idItem.IsCombo));
            }

            // Holds the hardgood explosion table for each product, under the same idName keys as
            // recipesDataSet.
            Hashtable hardgoodDataSet = new Hashtable();

            foreach (var idItem in ds)
            {
                if (!hardgoodDataSet.ContainsKey(idItem.id))
                    hardgoodDataSet.Add(idItem.idName, ProductsController.GetHardgoodsExplosion(idItem.id, idItem.IsCombo));
            }

            // Must run before the summary is rendered, because it fills FlowersSummary,
            // FlowerNames and dicHargoodsSummary, which RenderFlowersAndHardgoosSummary reads.
            // Every product key it looks up was added just above.
            GetDictionary(productionWorkOrder, ref saleOrderThinHash, ref recipesDataSet, ref hardgoodDataSet);

            // The summary page reuses the head block, so it shows the current page number (1 on a
            // fresh instance) together with the <CountPages> placeholder.
            productionWorkOrderDocument.Append(GetProductionWorkOrderDocumentSummary(productionWorkOrder, thinSaleOrder, currentPage));
            // Estimates the summary table as 10 fixed lines for the head and column titles plus
            // one line per work order line. With 4 lines, countLines is 14 before the flower
            // summary adds its own rows.
            countLines += 10;
            countLines += productionWorkOrder.Lines.Count();
            // Advances countLines by ref with the summary rows and may insert page breaks of its
            // own, using the shared currentPage field.
            productionWorkOrderDocument.Append(RenderFlowersAndHardgoosSummary(ref countLines, productionWorkOrderId));

            // Each work order line gets its own detail section, and each section begins on a new
            // page.
            foreach (ProductionWorkOrderLine workOrderDetail in productionWorkOrder.Lines)
            {
                countFlowerLine = 0;
                countHardgoodLine = 0;

                int productId = workOrderDetail.SaleOrderLine.Product.Id;
                int productPackOrder = workOrderDetail.SaleOrderLine.Pack;
                string upcOrder = workOrderDetail.SaleOrderLine.BoxCode;

                // Takes the line's own sale order from the hashtable filled earlier. It supplies
                // the PO number, customer, due date, cut-off time and order comments.
                thinSaleOrder = (ThinSaleOrder)saleOrderThinHash[workOrderDetail.SaleOrderLine.OrderId];
                // Jumps the count to the end of the current page before forcing a break. Example:
                // on page 1 with 50 lines per page, countLines becomes 50 and currentPage becomes
                // 2. The head then adds 5, giving 55 against the next threshold of 100.
                countLines = currentPage * countLinesPerPage;

                currentPage += 1;

                // Forces a printed page break. Here the full head block follows, not the small
                // continuation header that GetProductionWorkOrderPagesDocument writes.
                productionWorkOrderDocument.Append("<div style='page-break-after:always'>&nbsp;</div>");
                // Passes the already incremented currentPage, so the head shows the number of the
                // page this section starts on.
                productionWorkOrderDocument.Append(GetProductionWorkOrderHeadDocument(productionWorkOrder, thinSaleOrder, currentPage));
                countLines += 5;

                // The product code is the type code, a dash and the id padded to at least five
                // digits. Type code FL with id 42 gives FL-00042.
                productCode = workOrderDetail.SaleOrderLine.Product.ProductType.Code + "-" + workOrderDetail.SaleOrderLine.Product.Id.ToString("#00000");

                foreach (ProductionWorkOrderLine orderLines in productionWorkOrder.Lines)
                {
                    if (productId == orderLines.SaleOrderLine.Product.Id)
                        if (productPackOrder == orderLines.SaleOrderLine.Pack)
                            if (upcOrder == orderLines.SaleOrderLine.BoxCode)
                                countHardgoodLine += orderLines.BoxesToProduce;
                }

                productionWorkOrderDocument.Append("<br>");
                productionWorkOrderDocument.Append("<table class='tableClass' cellspacing='1' style='width:745px'>");
                productionWorkOrderDocument.Append("<tr>");
                productionWorkOrderDocument.Append("<td style='width:129px' class='title'>Name</td>");
                // The product name is trimmed and HTML-encoded. The product code is built from the
                // type code and formatted digits and is printed as it is.
                productionWorkOrderDocument.Append("<td style='width:200px'><b>" + HtmlText(workOrderDetail.SaleOrderLine.Product.Name.Trim()) + "</b></td>");
                productionWorkOrderDocument.Append("<td style='width:129px' class='title'>Product</td>");
                productionWorkOrderDocument.Append("<td style='width:200px'>" + productCode.Trim() + "</td>");
                productionWorkOrderDocument.Append("</tr>");

                productionWorkOrderDocument.Append("<tr>");
                productionWorkOrderDocument.Append("<td class='title'>Order</td>");
                // The order id is padded to ten digits, so 1234 prints as 0000001234.
                productionWorkOrderDocument.Append("<td>" + workOrderDetail.SaleOrderLine.OrderId.ToString("#0000000000") + "</td>");
                productionWorkOrderDocument.Append("<td class='title'>PO #</td>");
                productionWorkOrderDocument.Append("<td>" + HtmlText(thinSaleOrder.PONumber.Trim()) + "</td>");
                productionWorkOrderDocument.Append("</tr>");

                countLines += 3;

                // Each block of rows adds its estimated height to countLines. If the page budget
                // is reached, the code closes the table, inserts a continuation header and reopens
                // a table with the same styling, so the remaining rows start on the new page. The
                // same pattern follows each pair of rows below.
                if (countLines >= countLinesPerPage * currentPage)
                {
                    productionWorkOrderDocument.Append("</table>");
                    productionWorkOrderDocument.Append(GetProductionWorkOrderPagesDocument(ref countLines, ref currentPage, productionWorkOrderId));
                    productionWorkOrderDocument.Append("<table class='tableClass' cellspacing='1px' style='width:745px'>");
                }

                productionWorkOrderDocument.Append("<tr>");
                productionWorkOrderDocument.Append("<td class='title'>Customer</td>");
                productionWorkOrderDocument.Append("<td>" + HtmlText(thinSaleOrder.Customer.Name.Trim()) + "</td>");
                productionWorkOrderDocument.Append("<td class='title'>Final Customer</td>");

                // A FinalCustomerId of -1 means the sale order has no final customer. Otherwise
                // the name is fetched from CustomersController each time a detail section is
                // written for that order.
                if (thinSaleOrder.FinalCustomerId == -1)
                    productionWorkOrderDocument.Append("<td>-</td>");
                else
                {
                    thinCustomer = CustomersController.GetFinalCustomer(thinSaleOrder.FinalCustomerId);
                    productionWorkOrderDocument.Append("<td>" + HtmlText(thinCustomer.Name.ToString()) + "</td>");
                }
                productionWorkOrderDocument.Append("</tr>");

                productionWorkOrderDocument.Append("<tr>");
                productionWorkOrderDocument.Append("<td class='title'>Pack</td>");
                productionWorkOrderDocument.Append("<td>" + workOrderDetail.SaleOrderLine.Pack.ToString().Trim() + "</td>");
                productionWorkOrderDocument.Append("<td class='title'>Payment</td>");
                // Payment is shown only when blViewPayment is true. The format gives thousands
                // separators and two decimals, so 1234.5 prints as $1,234.50.
                productionWorkOrderDocument.Append("<td>" + (blViewPayment ? workOrderDetail.PaymentAmount.ToString("$#,###,###,###0.00") : "-") + "</td>");
                productionWorkOrderDocument.Append("</tr>");

                countLines += 2;

                if (countLines >= countLinesPerPage * currentPage)
                {
                    productionWorkOrderDocument.Append("</table>");
                    productionWorkOrderDocument.Append(GetProductionWorkOrderPagesDocument(ref countLines, ref currentPage, productionWorkOrderId));
                    productionWorkOrderDocument.Append("<table class='tableClass' cellspacing='1px' style='width:745px'>");
                }

                productionWorkOrderDocument.Append("<tr>");
                productionWorkOrderDocument.Append("<td class='title'>Retail Price</td>");
                productionWorkOrderDocument.Append("<td>" + workOrderDetail.SaleOrderLine.UPCBox.RetailPrice.ToString() + "</td>");
                productionWorkOrderDocument.Append("<td class='title'>Length</td>");

                // When Length is null, a dash is printed instead.
                if (workOrderDetail.Length != null)
                    productionWorkOrderDocument.Append("<td>" + workOrderDetail.Length.Trim() + "</td>");
                else
                    productionWorkOrderDocument.Append("<td>-</td>");

                productionWorkOrderDocument.Append("</tr>");

                productionWorkOrderDocument.Append("<tr>");
                productionWorkOrderDocument.Append("<td class='title'>Slot</td>");
                productionWorkOrderDocument.Append("<td>" + HtmlText(workOrderDetail.SaleOrderLine.SKU.Trim()) + "</td>");
                productionWorkOrderDocument.Append("<td class='title'>Box</td>");
                productionWorkOrderDocument.Append("<td>" + HtmlText(workOrderDetail.SaleOrderLine.BoxCode.Trim()) + "</td>");
                productionWorkOrderDocument.Append("</tr>");

                countLines += 2;

                if (countLines >= countLinesPerPage * currentPage)
                {
                    productionWorkOrderDocument.Append("</table>");
                    productionWorkOrderDocument.Append(GetProductionWorkOrderPagesDocument(ref countLines, ref currentPage, productionWorkOrderId));
                    productionWorkOrderDocument.Append("<table class='tableClass' cellspacing='1px' style='width:745px'>");
                }

                productionWorkOrderDocument.Append("<tr>");
                productionWorkOrderDocument.Append("<td class='title'>Boxes To Produce</td>");
                productionWorkOrderDocument.Append("<td>" + workOrderDetail.BoxesToProduce.ToString() + "</td>");
                productionWorkOrderDocument.Append("<td class='title'>Code</td>");
                productionWorkOrderDocument.Append("<td>" + HtmlText(workOrderDetail.SaleOrderLine.VendorCode.ToString()) + "</td>");
                productionWorkOrderDocument.Append("</tr>");

                productionWorkOrderDocument.Append("<tr>");
                productionWorkOrderDocument.Append("<td class='title'>Item</td>");

                // An ExternalSequenceNumber of zero or less is shown as a dash.
                if (workOrderDetail.SaleOrderLine.ExternalSequenceNumber > 0)
                    productionWorkOrderDocument.Append("<td>" + workOrderDetail.SaleOrderLine.ExternalSequenceNumber.ToString() + "</td>");
                else
                    productionWorkOrderDocument.Append("<td>-</td>");

                productionWorkOrderDocument.Append("<td class='title'>Pull Date</td>");
                productionWorkOrderDocument.Append("<td>" + workOrderDetail.SaleOrderLine.UPCBox.PullDate.Trim() + "</td>");
                productionWorkOrderDocument.Append("</tr>");

                countLines += 2;

                if (countLines >= countLinesPerPage * currentPage)
                {
                    productionWorkOrderDocument.Append("</table>");
                    productionWorkOrderDocument.Append(GetProductionWorkOrderPagesDocument(ref countLines, ref currentPage, productionWorkOrderId));
                    productionWorkOrderDocument.Append("<table class='tableClass' cellspacing='1px' style='width:745px'>");
                }

                productionWorkOrderDocument.Append("<tr>");
                productionWorkOrderDocument.Append("<td class='title'>UPC</td>");
                productionWorkOrderDocument.Append("<td>" + workOrderDetail.SaleOrderLine.UPCBox.Number.Trim() + "</td>");
                productionWorkOrderDocument.Append("<td class='title'>Units To Produce</td>");
                // Units to produce are the pack times the boxes to produce; a pack of 12 with 5
                // boxes gives 60.
                productionWorkOrderDocument.Append("<td>" + (workOrderDetail.SaleOrderLine.Pack * workOrderDetail.BoxesToProduce).ToString() + "</td>");
                productionWorkOrderDocument.Append("</tr>");

                productionWorkOrderDocument.Append("<tr>");
                productionWorkOrderDocument.Append("<td class='title'>Due Date</td>");
                productionWorkOrderDocument.Append("<td>" + thinSaleOrder.DueDate + "</td>");
                productionWorkOrderDocument.Append("<td class='title'>Cut Off</td>");
                productionWorkOrderDocument.Append("<td>" + thinSaleOrder.CutoffTime.ToString() + "</td>");
                productionWorkOrderDocument.Append("</tr>");

                countLines += 2;

                if (countLines >= countLinesPerPage * currentPage)
                {
                    productionWorkOrderDocument.Append("</table>");
                    productionWorkOrderDocument.Append(GetProductionWorkOrderPagesDocument(ref countLines, ref currentPage, productionWorkOrderId));
                    productionWorkOrderDocument.Append("<table class='tableClass' cellspacing='1px' style='width:745px'>");
                }

                productionWorkOrderDocument.Append("<tr>");
                productionWorkOrderDocument.Append("<td class='title'>Upc Name</td>");
                productionWorkOrderDocument.Append("<td>" + HtmlText(workOrderDetail.SaleOrderLine.UPCBox.Name.Trim()) + "</td>");
                productionWorkOrderDocument.Append("<td class='title'>Upc Text</td>");
                productionWorkOrderDocument.Append("<td>" + HtmlText(workOrderDetail.SaleOrderLine.UPCText1.Trim()) + "</td>");
                productionWorkOrderDocument.Append("</tr>");
                
                productionWorkOrderDocument.Append("<tr>");
                productionWorkOrderDocument.Append("<td colspan='4' class='title'>Comments And Specifications </td>");
                productionWorkOrderDocument.Append("</tr>");

                countLines += 2;

                if (countLines >= countLinesPerPage * currentPage)
                {
                    productionWorkOrderDocument.Append("</table>");
                    productionWorkOrderDocument.Append(GetProductionWorkOrderPagesDocument(ref countLines, ref currentPage, productionWorkOrderId));
                    productionWorkOrderDocument.Append("<table class='tableClass' cellspacing='1px' style='width:745px'>");
                }

                productionWorkOrderDocument.Append("<tr>");
                productionWorkOrderDocument.Append("<td colspan='4'>");

                // countComment records whether any specification line was written, and it decides
                // the dash placeholder below.
                countComment = false;
                char[] delimiterChars = { '\n' };
                // Specifications are split on newline characters only. Blank and whitespace-only
                // lines are skipped, and the remaining lines are numbered 01, 02 and so on, each
                // counting as one printed line.
                lines = workOrderDetail.SaleOrderLine.Product.Specifications.Split(delimiterChars);
                int countSpecifications = 0;

                if (lines.Length > 0)
                {
                    foreach (string line in lines)
                    {
                        if (line.Trim().Length > 0)
                        {
                            // A page break inside the comments cell must close the open td, tr and
                            // table first, then reopen them after the continuation header, so the
                            // HTML stays balanced across pages.
                            if (countLines >= countLinesPerPage * currentPage)
                            {
                                productionWorkOrderDocument.Append("</td>");
                                productionWorkOrderDocument.Append("</tr>");
                                productionWorkOrderDocument.Append("</table>");
                                productionWorkOrderDocument.Append(GetProductionWorkOrderPagesDocument(ref countLines, ref currentPage, productionWorkOrderId));
                                productionWorkOrderDocument.Append("<table class='tableClass' cellspacing='1px' style='width:745px'>");
                                productionWorkOrderDocument.Append("<tr>");
                                productionWorkOrderDocument.Append("<td colspan='4'>");
                            }
                            // The number comes from countSpecifications, which counts only printed
                            // lines. Skipped blank lines therefore leave no gaps in the numbering.
                            productionWorkOrderDocument.Append((countSpecifications + 1).ToString("00") + " - " + HtmlText(line) + "<br />");
                            countComment = true;
                            countLines += 1;
                            countSpecifications += 1;
                        }
                    }
                }

                // The sale order line comments are appended straight after the specifications,
                // with no line break and without adding to countLines.
                if (!string.IsNullOrEmpty(workOrderDetail.SaleOrderLine.Comments.ToString()))
                        productionWorkOrderDocument.Append(HtmlText(workOrderDetail.SaleOrderLine.Comments.Trim()));

                // The sale order comments end with a line break and count as one printed line.
                if (!string.IsNullOrEmpty(thinSaleOrder.Comments.ToString()))
                {
                    productionWorkOrderDocument.Append(HtmlText(thinSaleOrder.Comments.Trim()) + "<br/>");
                    countLines += 1;
                }

                // The dash is written whenever no specification line was printed, even if comments
                // were appended above.
                if (!countComment)
                    productionWorkOrderDocument.Append("-");

                productionWorkOrderDocument.Append("</td>");
                productionWorkOrderDocument.Append("</tr>");
                productionWorkOrderDocument.Append("</table>");

                // Counts the closing row, then lets GetProductionWorkOrderPagesDocument break the
                // page if the budget is reached. When there is still room it returns an empty
                // string.
                countLines += 1;
                productionWorkOrderDocument.Append(GetProductionWorkOrderPagesDocument(ref countLines, ref currentPage, productionWorkOrder.Id));

                // A single product prints one UPC table, one flowers recipe and one hardgoods
                // recipe, taken straight from the product's explosion tables.
                if (!workOrderDetail.SaleOrderLine.Product.IsCombo) //Flowers
                {
                    productionWorkOrderDocument.Append("<br>"); //UPC Information
                    countLines += 1;
                    productionWorkOrderDocument.Append("<table class='tableClass' width='412px' cellspacing='1'>");
                    productionWorkOrderDocument.Append("<tr>");
                    productionWorkOrderDocument.Append("<td colspan='6' class='header'>UPC Information</td>");
                    productionWorkOrderDocument.Append("</tr>");
                    productionWorkOrderDocument.Append("<tr>");

                    productionWorkOrderDocument.Append("<td width='040px' class='title'><b>No.</b></td>");
                    productionWorkOrderDocument.Append("<td width='095px' >" + workOrderDetail.SaleOrderLine.UPCBox.Number.Trim() + "</td>");
                    productionWorkOrderDocument.Append("<td width='040px' class='title'><b>Date</b></td>");
                    productionWorkOrderDocument.Append("<td width='080px'>" + workOrderDetail.SaleOrderLine.UPCBox.PullDate.Trim() + "</td>");
                    productionWorkOrderDocument.Append("<td width='037px' class='title'><b>Price</b></td>");
                    productionWorkOrderDocument.Append("<td width='116px'>" + workOrderDetail.SaleOrderLine.UPCBox.RetailPrice.Trim() + "</td>");
                    productionWorkOrderDocument.Append("</tr>");
                    productionWorkOrderDocument.Append("</table>");

                    countLines += 2;

                    productionWorkOrderDocument.Append(GetProductionWorkOrderPagesDocument(ref countLines, ref currentPage, productionWorkOrder.Id));

                    // Reads the table back with the same id-plus-IsCombo key that was built for
                    // recipesDataSet.
                    System.Data.DataTable recipes = (DataTable)recipesDataSet[productId.ToString() + workOrderDetail.SaleOrderLine.Product.IsCombo.ToString()];
                    // Reserves room for the title, the column headings and at least one row. If
                    // fewer than three lines remain, adding 3 reaches the threshold and forces a
                    // break. Example: with a threshold of 100 and countLines at 98, the count
                    // becomes 101. The header then starts page 3 with countLines at 104.
                    if (countLines + 3 >= currentPage * countLinesPerPage)
                    {
                        countLines += 3;
                        productionWorkOrderDocument.Append(GetProductionWorkOrderPagesDocument(ref countLines, ref currentPage, productionWorkOrder.Id));
                    }

                    productionWorkOrderDocument.Append("<table class='tableClass' width='412px' cellspacing='1'>");
                    productionWorkOrderDocument.Append("<tr>");
                    productionWorkOrderDocument.Append("<td colspan='2' class='header'>Flowers Recipe</td>");
                    productionWorkOrderDocument.Append("</tr>");
                    productionWorkOrderDocument.Append("<tr>");
                    productionWorkOrderDocument.Append("<td style='width:295px;text-align:center' class='title'><b>Description</b></td>");
                    productionWorkOrderDocument.Append("<td align='center' class='title'><b>Stems</b></td>");
                    productionWorkOrderDocument.Append("</tr>");
                    productionWorkOrderDocument.Append("</table>");
                    countLines += 2;

                    // Rows print in the explosion table's order. Each row is its own one-row
                    // table, so a break between rows needs no closing tags, only repeated
                    // headings.
                    foreach (DataRow recipe in recipes.Rows)
                    {
                        // When a page fills partway through the table, the column headings are
                        // repeated on the new page before the next row.
                        if (countLines >= currentPage * countLinesPerPage)
                        {
                            productionWorkOrderDocument.Append(GetProductionWorkOrderPagesDocument(ref countLines, ref currentPage, productionWorkOrder.Id));
                            productionWorkOrderDocument.Append("<table class='tableClass' width='412px' cellspacing='1'>");
                            productionWorkOrderDocument.Append("<tr>");
                            productionWorkOrderDocument.Append("<td style='width:295px;text-align:center' class='title'><b>Description</b></td>");
                            productionWorkOrderDocument.Append("<td align='center' class='title'><b>Stems</b></td>");
                            productionWorkOrderDocument.Append("</tr>");
                            productionWorkOrderDocument.Append("</table>");
                            countLines += 1;
                        }

                        var typeId = recipe.IsNull("TypeId") ? 0 : int.Parse(recipe["TypeId"].ToString());
                        var colorId = recipe.IsNull("ColorId") ? 0 : int.Parse(recipe["ColorId"].ToString());
                        var gradeId = recipe.IsNull("GradeId") ? 0 : int.Parse(recipe["GradeId"].ToString());
                        var varietyId = recipe.IsNull("VarietyId") ? 0 : int.Parse(recipe["VarietyId"].ToString());

                        // Adds up the stems per box for this recipe from the Stems column,
                        // counting a null as zero. Unlike the work-order totals in GetDictionary,
                        // this total is not multiplied by pack or boxes.
                        countFlowerLine += recipe.IsNull("Stems") ? 0 : int.Parse(recipe["Stems"].ToString());

                        productionWorkOrderDocument.Append("<table class='tableClass' width='412px' cellspacing='1'>");
                        productionWorkOrderDocument.Append("<tr>");

                        // The description uses the same four parts as the summary key in
                        // GetDictionary, but here it is HTML-encoded for display.
                        productionWorkOrderDocument.Append("<td style='width:295px;'>" + HtmlText(recipe["FlowerType"].ToString().Trim() + " "
                            + recipe["FlowerColor"].ToString().Trim() + " " + recipe["FlowerGrade"].ToString().Trim() + " "
                            + recipe["FlowerVariety"].ToString().Trim()) + "</td>");

                        productionWorkOrderDocument.Append("<td align='center'>" + recipe["Stems"].ToString().Trim() + "</td>");
                        productionWorkOrderDocument.Append("</tr>");
                        productionWorkOrderDocument.Append("</table>");
                        countLines += 1;

                        // The Total Stems row follows the last recipe row, which is found by
                        // comparing the row's index with the row count. An empty recipe table
                        // prints no total row.
                        if (recipes.Rows.IndexOf(recipe) == recipes.Rows.Count - 1)
                        {
                            productionWorkOrderDocument.Append("<table class='tableClass' width='412px' cellspacing='1px'><tr><td style='width:295px'><b>Total Stems</b></td><td align='center' ><b>" + countFlowerLine.ToString() + "</b></td></b></tr></table>");
                            countLines += 1;
                        }
                    }

                    // Reset so that the next product's flowers table starts counting from zero.
                    countFlowerLine = 0;

                    // Applies the same three-line reservation before the hardgoods title, so the
                    // title and headings never sit alone at the bottom of a page.
                    if (countLines + 3 >= currentPage * countLinesPerPage)
                    {
                        countLines += 3;
                        productionWorkOrderDocument.Append(GetProductionWorkOrderPagesDocument(ref countLines, ref currentPage, productionWorkOrder.Id));
                    }
                    productionWorkOrderDocument.Append("<table class='tableClass' cellspacing='1'>");
                    productionWorkOrderDocument.Append("<tr>");
                    productionWorkOrderDocument.Append("<td colspan='3' class='header'>Hardgoods Recipe</td>");
                    productionWorkOrderDocument.Append("</tr>");
                    productionWorkOrderDocument.Append("<tr>");
                    productionWorkOrderDocument.Append("<td style='width:295px;text-align:center' class='title'><b>Description</b></td>");
                    productionWorkOrderDocument.Append("<td style='width:060px;align:center' class='title'><b>Code</b></td>");
                    productionWorkOrderDocument.Append("<td style='width:035px;align:center' class='title'><b>Qty</b></td>");
                    productionWorkOrderDocument.Append("</tr>");
                    productionWorkOrderDocument.Append("</table>");

                    countLines += 2;

                    System.Data.DataTable hardgoods = (DataTable)hardgoodDataSet[productId.ToString() + workOrderDetail.SaleOrderLine.Product.IsCombo.ToString()];

                    // Like the flower rows, each hardgood row is a separate table, so a break
                    // between rows only needs the title and headings repeated.
                    foreach (DataRow hardgood in hardgoods.Rows)
                    {
                        // The running total is updated before any page break, so a break never
                        // affects the sum. A null quantity adds zero.
                        countHardgoods += hardgood.IsNull("Quantity") ? 0 : Convert.ToDecimal(hardgood["Quantity"]);

                        if (countLines >= currentPage * countLinesPerPage)
                        {
                            productionWorkOrderDocument.Append(GetProductionWorkOrderPagesDocument(ref countLines, ref currentPage, productionWorkOrder.Id));
                            productionWorkOrderDocument.Append("<table class='tableClass' cellspacing='1'>");
                            productionWorkOrderDocument.Append("<tr>");
                            productionWorkOrderDocument.Append("<td colspan='3' class='header'>Hardgoods Recipe</td>");
                            productionWorkOrderDocument.Append("</tr>");
                            productionWorkOrderDocument.Append("<tr>");
                            productionWorkOrderDocument.Append("<td style='width:295px;text-align:center' class='title'><b>Description</b></td>");
                            productionWorkOrderDocument.Append("<td style='width:060px;align:center' class='title'><b>Code</b></td>");
                            productionWorkOrderDocument.Append("<td style='width:035px;align:center' class='title'><b>Qty</b></td>");
                            productionWorkOrderDocument.Append("</tr>");
                            productionWorkOrderDocument.Append("</table>");
                            countLines += 2;
                        }

                        productionWorkOrderDocument.Append("<table class='tableClass' cellspacing='1px'>");
                        productionWorkOrderDocument.Append("<tr>");
                        productionWorkOrderDocument.Append("<td style='width:295px;'>" + HtmlText(hardgood["HardgoodName"].ToString().Trim()) + "</td>");
                        productionWorkOrderDocument.Append("<td style='width:060px;'>" + HtmlText(hardgood["HardgoodTypeCode"].ToString().Trim()) + "</td>");
                        // The quantity is printed as a decimal value, or zero when it is null.
                        productionWorkOrderDocument.Append("<td style='width:035px;text-align:center'>" + (hardgood.IsNull("Quantity") ? 0 : Convert.ToDecimal(hardgood["Quantity"])) + "</td>");
                        productionWorkOrderDocument.Append("</tr>");
                        productionWorkOrderDocument.Append("</table>");
                        countLines += 1;

                        // Total Hardgoods follows the last hardgood row. An empty table prints
                        // neither rows nor a total.
                        if (hardgoods.Rows.IndexOf(hardgood) == hardgoods.Rows.Count - 1)
                        {
                            productionWorkOrderDocument.Append("<table class='tableClass' width='412px' cellspacing='1px'><tr><td style='width:362px'><b>Total Hardgoods</b></td><td align='center'><b>" + countHardgoods.ToString() + "</b></td></tr></table>");
                            countLines += 1;
                        }
                    }

                    // Reset so that the next product's hardgoods total starts from zero.
                    countHardgoods = 0;
                }
                else //Combo
                {
                    // A combo is printed one component recipe at a time. Each component gets its
                    // own heading, UPC table, flowers recipe and hardgoods recipe.
                    productId = workOrderDetail.SaleOrderLine.Product.Id;
                    bool iscombo = workOrderDetail.SaleOrderLine.Product.IsCombo;

                    // This branch calls the page helper many times. Each call adds a page only
                    // when countLines has already reached the current threshold, so the calls
                    // change nothing when there is room.
                    productionWorkOrderDocument.Append(GetProductionWorkOrderPagesDocument(ref countLines, ref currentPage, productionWorkOrder.Id));

                    System.Data.DataTable recipes = (DataTable)recipesDataSet[productId.ToString() + workOrderDetail.SaleOrderLine.Product.IsCombo.ToString()];
                    // Builds the list of component recipes from the combo's explosion table. The
                    // loop reads each row's RecipeId, RecipeName and BunchesPerBox.
                    DataTable recipesComponent = JalriNo.Tools.SystemData.Data.SelectTableDistinctRows(recipes, "RecipeId", null);
                    countRecipesX = 0;

                    foreach (DataRow recipeComponent in recipesComponent.Rows)
                    {
                        var recipeName = recipeComponent["RecipeName"].ToString();

                        productionWorkOrderDocument.Append(GetProductionWorkOrderPagesDocument(ref countLines, ref currentPage, productionWorkOrder.Id));

                        // Product line -----------------------------------------//
                        productionWorkOrderDocument.Append("<br>");
                        productionWorkOrderDocument.Append("<table class='tableClass' cellspacing='1px'>");
                        productionWorkOrderDocument.Append("<tr>");
                        // The component code combines the combo's product type code with the
                        // component's RecipeId padded to five digits.
                        productionWorkOrderDocument.Append("<td style='width:070px;'><b>" + workOrderDetail.SaleOrderLine.Product.ProductType.Code.ToString() + "-" + Convert.ToInt32(recipeComponent["RecipeId"]).ToString("#00000") + "</b></td>");
                        productionWorkOrderDocument.Append("<td style='width:218px;'><b>" + HtmlText(recipeName.Trim()) + "</b></td>");
                        productionWorkOrderDocument.Append("<td style='width:102px;'><b>Bunches = " + Convert.ToInt32(recipeComponent["BunchesPerBox"]).ToString() + "</b></td>");
                        // Units to produce for a component are its bunches per box times the boxes
                        // to produce; 6 bunches and 10 boxes give 60.
                        productionWorkOrderDocument.Append("<td style='width:126px;'><b>Unit Produce = " + (Convert.ToInt32(recipeComponent["BunchesPerBox"]) * workOrderDetail.BoxesToProduce).ToString() + "</b></td>");
                        productionWorkOrderDocument.Append("</tr>");
                        productionWorkOrderDocument.Append("</table>");

                        countLines += 2;
                        productionWorkOrderDocument.Append(GetProductionWorkOrderPagesDocument(ref countLines, ref currentPage, productionWorkOrder.Id));

                        productionWorkOrderDocument.Append("<table class='tableClass' width='412px' cellspacing='1'>");  //UPC Information (UPC linked to a recipe)
                        productionWorkOrderDocument.Append("<tr>");
                        productionWorkOrderDocument.Append("<td colspan='6' class='header'>UPC Information</td>");
                        productionWorkOrderDocument.Append("</tr>");
                        countLines += 1;

                        // UPC labels attached to the sale order line are matched to this component
                        // when their product id equals the RecipeId. Only the first match is
                        // printed. With no match, the table keeps only its title row.
                        List<ProductSpecification> upcProduct = workOrderDetail.SaleOrderLine.UPCProducts;
                        var upcs = upcProduct.Where(UPCProduct => UPCProduct.Product.Id == Convert.ToInt32(recipeComponent["RecipeId"]));

                        if (upcs != null)
                            if (upcs.ToList().Count > 0)
                            {
                                productionWorkOrderDocument.Append("<tr>");
                                productionWorkOrderDocument.Append("<td width='040px' class='title'><b>No.</b></td>");
                                productionWorkOrderDocument.Append("<td width='095px' >" + upcs.ToList()[0].UPCLabel.Number.ToString().Trim() + "</td>");
                                productionWorkOrderDocument.Append("<td width='040px' class='title'><b>Date</b></td>");
                                productionWorkOrderDocument.Append("<td width='080px'>" + upcs.ToList()[0].UPCLabel.PullDate.ToString().Trim() + "</td>");
                                productionWorkOrderDocument.Append("<td width='037px' class='title'><b>Price</b></td>");
                                productionWorkOrderDocument.Append("<td width='116px'>" + upcs.ToList()[0].UPCLabel.RetailPrice.ToString().Trim() + "</td>");
                                productionWorkOrderDocument.Append("</tr>");
                                countLines += 1;
                            }
                        // The UPC table is closed whether or not a UPC row was found.
                        productionWorkOrderDocument.Append("</table>");
                        upcs = null;

                        productionWorkOrderDocument.Append(GetProductionWorkOrderPagesDocument(ref countLines, ref currentPage, productionWorkOrder.Id));

                        // Reserves three lines before the component's flowers title, following the
                        // same rule as for single products.
                        if (countLines + 3 >= currentPage * countLinesPerPage)
                        {
                            countLines += 3;
                            productionWorkOrderDocument.Append(GetProductionWorkOrderPagesDocument(ref countLines, ref currentPage, productionWorkOrder.Id));
                        }

                        productionWorkOrderDocument.Append("<table class='tableClass' width='412px' cellspacing='1' >");
                        productionWorkOrderDocument.Append("<tr>");
                        productionWorkOrderDocument.Append("<td colspan='2' class='header'>Flowers Recipe</td>");
                        productionWorkOrderDocument.Append("</tr>");
                        productionWorkOrderDocument.Append("<tr align='middle'>");
                        productionWorkOrderDocument.Append("<td style='width:295px;' class='title'><b>Name</b></td>");
                        productionWorkOrderDocument.Append("<td class='title'><b>Stems</b></td>");
                        productionWorkOrderDocument.Append("</tr>");
                        productionWorkOrderDocument.Append("</table>");
                        countLines += 2;

                        // DataTable.Select with a RecipeId filter picks this component's flower
                        // rows out of the combo's full explosion table. The id is inserted as text
                        // into the filter expression.
                        var recipeComponentRows = recipes.Select("RecipeId = " + recipeComponent["RecipeId"].ToString());
                        // The rows are copied into their own table so that IndexOf and Rows.Count
                        // below refer only to this component's rows.
                        System.Data.DataTable recipeFlowers = recipeComponentRows.CopyToDataTable<DataRow>();

                        foreach (DataRow recipe in recipeFlowers.Rows)
                        {
                            if (countLines >= currentPage * countLinesPerPage)
                            {
                                productionWorkOrderDocument.Append(GetProductionWorkOrderPagesDocument(ref countLines, ref currentPage, productionWorkOrder.Id));
                                productionWorkOrderDocument.Append("<table class='tableClass' width='412px' cellspacing='1px' >");
                                productionWorkOrderDocument.Append("<tr align='middle'>");
                                productionWorkOrderDocument.Append("<td style='width:295px;' class='title'><b>Name</b></td>");
                                productionWorkOrderDocument.Append("<td class='title'><b>Stems</b></td>");
                                productionWorkOrderDocument.Append("</tr>");
                                productionWorkOrderDocument.Append("</table>");
                                countLines += 1;
                            }

                            var typeId = recipe.IsNull("TypeId") ? 0 : int.Parse(recipe["TypeId"].ToString());
                            var colorId = recipe.IsNull("ColorId") ? 0 : int.Parse(recipe["ColorId"].ToString());
                            var gradeId = recipe.IsNull("GradeId") ? 0 : int.Parse(recipe["GradeId"].ToString());
                            var varietyId = recipe.IsNull("VarietyId") ? 0 : int.Parse(recipe["VarietyId"].ToString());

                            countFlowerLine += recipe.IsNull("Stems") ? 0 : int.Parse(recipe["Stems"].ToString());

                            productionWorkOrderDocument.Append("<table class='tableClass' width='412px' cellspacing='1px' >");

                            productionWorkOrderDocument.Append("<tr>");
                            productionWorkOrderDocument.Append("<td style='width:295px;'>" + HtmlText(recipe["FlowerType"].ToString().Trim() + " "
                                + recipe["FlowerColor"].ToString().Trim() + " " + recipe["FlowerGrade"].ToString().Trim() + " "
                                + recipe["FlowerVariety"].ToString().Trim()) + "</td>");

                            productionWorkOrderDocument.Append("<td align='center'>" + recipe["Stems"].ToString() + "</td>");
                            productionWorkOrderDocument.Append("</tr>");

                            // The Total Stems row is written inside the same table as the last
                            // flower row and adds one more line.
                            if (recipeFlowers.Rows.IndexOf(recipe) == recipeFlowers.Rows.Count - 1)
                            {
                                productionWorkOrderDocument.Append("<tr><td style='width:295px'><b>Total Stems</b></td><td align='center'><b>" + countFlowerLine.ToString() + "</b></td></tr>");
                                countLines += 1;
                            }

                            productionWorkOrderDocument.Append("</table>");
                            countLines += 1;
                        }

                        productionWorkOrderDocument.Append(GetProductionWorkOrderPagesDocument(ref countLines, ref currentPage, productionWorkOrder.Id));

                        // Reset so that each component's Total Stems counts only its own flowers.
                        countFlowerLine = 0;

                        // Applies the three-line reservation again before this component's
                        // hardgoods title.
                        if (countLines + 3 >= currentPage * countLinesPerPage)
                        {
                            countLines += 3;
                            productionWorkOrderDocument.Append(GetProductionWorkOrderPagesDocument(ref countLines, ref currentPage, productionWorkOrder.Id));
                        }

                        productionWorkOrderDocument.Append("<table class='tableClass' cellspacing='1px' >");
                        productionWorkOrderDocument.Append("<tr>");
                        productionWorkOrderDocument.Append("<td class='header'>Hardgoods Recipe</td>");
                        productionWorkOrderDocument.Append("</tr>");
                        productionWorkOrderDocument.Append("<tr align='middle'>");
                        productionWorkOrderDocument.Append("<td style='width:295px;' class='title'><b>Description</b></td>");
                        productionWorkOrderDocument.Append("<td style='width:060px;align:center' class='title'><b>Code</b></td>");
                        productionWorkOrderDocument.Append("<td style='width:035px;align:center' class='title'><b>Qty</b></td>");
                        productionWorkOrderDocument.Append("</tr>");
                        productionWorkOrderDocument.Append("</table>");
                        countLines += 2;

                        // The filter runs against the hardgood table for the same product. If a
                        // component has no hardgood rows, an empty table is used.
                        recipeComponentRows = ((DataTable)hardgoodDataSet[productId.ToString() + workOrderDetail.SaleOrderLine.Product.IsCombo.ToString()]).Select("RecipeId = " + recipeComponent["RecipeId"].ToString());
                        // CopyToDataTable throws InvalidOperationException on an empty sequence,
                        // so the empty case is handled before it is called.
                        System.Data.DataTable recipeHardgoods = recipeComponentRows.Length > 0 ? recipeComponentRows.CopyToDataTable<DataRow>() : new DataTable();

                        foreach (DataRow hardgood in recipeHardgoods.Rows)
                        {
                            // The quantity is added before the page check, and a null Quantity
                            // adds zero.
                            countHardgoods += hardgood.IsNull("Quantity") ? 0 : Convert.ToDecimal(hardgood["Quantity"]);

                            if (countLines >= currentPage * countLinesPerPage)
                            {
                                productionWorkOrderDocument.Append(GetProductionWorkOrderPagesDocument(ref countLines, ref currentPage, productionWorkOrder.Id));
                                productionWorkOrderDocument.Append("<table class='tableClass' cellspacing='1px' >");
                                productionWorkOrderDocument.Append("<tr>");
                                productionWorkOrderDocument.Append("<td class='header'>Hardgoods Recipe</td>");
                                productionWorkOrderDocument.Append("</tr>");
                                productionWorkOrderDocument.Append("<tr align='middle'>");
                                productionWorkOrderDocument.Append("<td style='width:295px;' class='title'><b>Description</b></td>");
                                productionWorkOrderDocument.Append("<td style='width:060px;align:center' class='title'><b>Code</b></td>");
                                productionWorkOrderDocument.Append("<td style='width:035px;align:center' class='title'><b>Qty</b></td>");
                                productionWorkOrderDocument.Append("</tr>");
                                productionWorkOrderDocument.Append("</table>");
                                countLines += 2;
                            }

                            productionWorkOrderDocument.Append("<table class='tableClass' cellspacing='1px'>");
                            productionWorkOrderDocument.Append("<tr>");
                            productionWorkOrderDocument.Append("<td style='width:295px;'>" + HtmlText(hardgood["HardgoodName"].ToString().Trim()) + "</td>");
                            productionWorkOrderDocument.Append("<td style='width:060px;'>" + HtmlText(hardgood["HardgoodTypeCode"].ToString().Trim()) + "</td>");
                            // Here the quantity is printed as the column's raw text, HTML-encoded.
                            productionWorkOrderDocument.Append("<td style='width:035px;text-align:center'>" + HtmlText(hardgood["Quantity"].ToString().Trim()) + "</td>");
                            productionWorkOrderDocument.Append("</tr>");
                            countLines += 1;

                            // Total Hardgoods goes into the same table as the last hardgood row,
                            // before that table is closed.
                            if (recipeHardgoods.Rows.IndexOf(hardgood) == recipeHardgoods.Rows.Count - 1)
                            {
                                productionWorkOrderDocument.Append("<tr><td style='width:355px' colspan='2'><b>Total Hardgoods</b></td><td align='center'><b>" + countHardgoods.ToString() + "</b></td></tr>");
                            }

                            productionWorkOrderDocument.Append("</table>");
                        }

                        // Reset so that each component's hardgoods total counts only its own rows.
                        countHardgoods = 0;

                        countRecipesX += 1;
                    }
                }
            }

            // Converts the final line count into pages, rounding up. 150 lines give exactly 3
            // pages. 137 lines give 137 / 50 = 2 by integer division, plus 1, so 3.
            if (countLines % countLinesPerPage == 0)
                pagCount = countLines / countLinesPerPage;
            else
            {                
                // The division is integer division done before the cast, so Math.Floor leaves the
                // value unchanged.
                decimal p1 = (decimal)((countLines / countLinesPerPage) + 1);
                pagCount = Convert.ToInt32(Math.Floor(p1));
            }

            // Replaces every <CountPages> placeholder written by the head blocks and the
            // continuation headers. This step has to come last, because the total is known only
            // now.
            productionWorkOrderDocument.Replace("<CountPages>", pagCount.ToString());

            return productionWorkOrderDocument.ToString();
        }

        /// <summary>
        /// Builds the head block shown at the top of the summary page and of each detail section:
        /// work order info, general info, task, a barcode of the work order id and the page number.
        /// Its currentPage parameter hides the field, so the block prints whatever page number the
        /// caller passes.
        /// </summary>
        public string GetProductionWorkOrderHeadDocument(ProductionWorkOrder productionWorkOrder, ThinSaleOrder thinSaleOrder, int currentPage)
        {
            StringBuilder productionWorkOrderHeadDocument = new StringBuilder("");
            productionWorkOrderHeadDocument.Append("<div id='divProductionWorkOrderHead" + productionWorkOrder.Id + "' name='divProductionWorkOrderHead" + productionWorkOrder.Id + "' >");
            count = true;
            productionWorkOrderHeadDocument.Append("<table class='tableClass' border='0' cellspacing='1'>");

            productionWorkOrderHeadDocument.Append("<tr align='center'>");
            productionWorkOrderHeadDocument.Append("<td colspan='2' class='recipeHeader'>Work Order Info</td>");
            productionWorkOrderHeadDocument.Append("<td colspan='2' class='recipeHeader'>General Info</td>");
            productionWorkOrderHeadDocument.Append("<td class='recipeHeader'>Tasks</td>");
            // The barcode is made from the work order id text through GenCode128, and the result
            // is used directly as the img src. Below it, the id is padded to six digits, so 345
            // prints as 000345.
            productionWorkOrderHeadDocument.Append("<td width='070px' class='Not' rowspan='3'><img src='" + GenCode128.Code128Rendering.MakeBarcodeImageBase64(productionWorkOrder.Id.ToString()) + "' height='60px' width='144px' /><div>" + productionWorkOrder.Id.ToString("#000000") + "</div></td>");
            // The total page count is not known yet, so the <CountPages> placeholder is written
            // here and filled in by GetProductionWorkOrderDocument.
            productionWorkOrderHeadDocument.Append("<td width='100px' class='Not' align='left' ><b>Page No." + currentPage.ToString() + " of <CountPages></b></td>");
            productionWorkOrderHeadDocument.Append("</tr>");

            productionWorkOrderHeadDocument.Append("<tr>");
            productionWorkOrderHeadDocument.Append("<td class='title'>Employee</td>");

            // If at least one of Employee and ProductionGroup is set, the cell shows the employee
            // when EmployeeId is not -1 and the production group otherwise. When both are null, a
            // dash is printed.
            if (productionWorkOrder.Employee != null || productionWorkOrder.ProductionGroup != null)
            {
                if (productionWorkOrder.EmployeeId != -1)
                {
                    productionWorkOrderHeadDocument.Append("<td width='077'>" + HtmlText(productionWorkOrder.Employee.Trim()) + "</td>");
                }
                else
                {
                    productionWorkOrderHeadDocument.Append("<td width='077'>" + HtmlText(productionWorkOrder.ProductionGroup.Trim()) + "</td>");
                }
            }
            else
            {
                productionWorkOrderHeadDocument.Append("<td width='077'>-</td>");
            }
            productionWorkOrderHeadDocument.Append("<td width='100' class='title'>Date</td>");
            // The assignment date is read through .Value and formatted as month/day/year with
            // 24-hour time.
            productionWorkOrderHeadDocument.Append("<td width='106'>" + productionWorkOrder.EstimatedDateAssignment.Value.ToString("MM/dd/yyyy HH:mm") + "</td>");
            if (productionWorkOrder.MainTask != null)
                productionWorkOrderHeadDocument.Append("<td>" + HtmlText(productionWorkOrder.MainTask.Name.Trim()) + "</td>");
            else
                productionWorkOrderHeadDocument.Append("<td>-</td>");

            productionWorkOrderHeadDocument.Append("<td rowspan='2' style='vertical-align:top'><b>WO #:</b>" + productionWorkOrder.Id.ToString() + "</td>");
            productionWorkOrderHeadDocument.Append("</tr>");

            productionWorkOrderHeadDocument.Append("<tr>");
            productionWorkOrderHeadDocument.Append("<td class='title'>N° Employees</td>");
            productionWorkOrderHeadDocument.Append("<td>" + productionWorkOrder.Employees.Count.ToString() + "</td>");
            productionWorkOrderHeadDocument.Append("<td class='title'>Boxes to Produce</td>");
            productionWorkOrderHeadDocument.Append("<td>" + productionWorkOrder.BoxesToProduce.ToString().Trim() + "</td>");
            productionWorkOrderHeadDocument.Append("<td>-</td>");

            productionWorkOrderHeadDocument.Append("</tr>");

            productionWorkOrderHeadDocument.Append("<tr>");
            productionWorkOrderHeadDocument.Append("<td colspan='7' class='title'>W.O Comments</td>");
            productionWorkOrderHeadDocument.Append("</tr>");

            productionWorkOrderHeadDocument.Append("<tr>");
            // A null work order comment leaves an empty cell of fixed height.
            if (productionWorkOrder.Comments != null)
                productionWorkOrderHeadDocument.Append("<td colspan='7' height='040px'>" + HtmlText(productionWorkOrder.Comments.Trim()) + "</td>");
            else
                productionWorkOrderHeadDocument.Append("<td colspan='7' height='040px'></td>");

            productionWorkOrderHeadDocument.Append("</tr>");

            productionWorkOrderHeadDocument.Append("</table>");
            productionWorkOrderHeadDocument.Append("</div>");
            return productionWorkOrderHeadDocument.ToString().Trim();
        }

        /// <summary>
        /// Writes the flower and hardgood summaries for the whole work order from the totals
        /// GetDictionary stored on the instance, followed by the signature lines. lines is the
        /// caller's running count, advanced by ref. Page breaks use the currentPage field.
        /// </summary>
        public string RenderFlowersAndHardgoosSummary(ref int lines, int productionWorkOrderId)
        {
            //Build the flowers and hardgoods summary of the W.O.
            Dictionary<string, int> flowersAndHargoods = new Dictionary<string, int>();
            StringBuilder productionWorkOrderDocument = new StringBuilder();

            int countTotalStemsxWO = 0;

            int countTotalHardgoodsxWO = 0;

            // Follows the same reservation rule as the detail sections. If the title and headings
            // would not fit, the count is pushed past the threshold so the section starts on a new
            // page.
            if ((lines + 3) >= (currentPage * countLinesPerPage))
            {
                lines += 3;
                productionWorkOrderDocument.Append(GetProductionWorkOrderPagesDocument(ref lines, ref currentPage, productionWorkOrderId));
            }

            productionWorkOrderDocument.Append("<div>");
            productionWorkOrderDocument.Append("<table cellspacing='0' style='border:1px gray solid;background-color:gray;color:white;width:210px'>");
            productionWorkOrderDocument.Append("<tr height='20'>");
            productionWorkOrderDocument.Append("<td class='recipeHeader'><b>FLOWERS SUMMARY</b></td>");
            productionWorkOrderDocument.Append("</tr>");
            productionWorkOrderDocument.Append("</table>");

            productionWorkOrderDocument.Append("<table cellspacing='1px' bgcolor='gray'>");
            productionWorkOrderDocument.Append("<tr align='middle' bgcolor='silver' style='color:black;'>");
            productionWorkOrderDocument.Append("<td class='title' style='width:250px'><b>Name</b></td>");
            productionWorkOrderDocument.Append("<td class='title' style='width:100px'><b>Stems / W.O</b></td>");
            productionWorkOrderDocument.Append("</tr>");
            productionWorkOrderDocument.Append("</table>");

            // Sorting in place changes FlowerNames itself. List<string>.Sort uses the default
            // string comparer, which is culture-sensitive.
            FlowerNames.Sort();
            lines += 2;
            foreach (string flowerName in FlowerNames)
            {
                productionWorkOrderDocument.Append("<table cellspacing='1px' bgcolor='gray'>");
                productionWorkOrderDocument.Append("<tr>");
                productionWorkOrderDocument.Append("<td style='width:250px'>" + HtmlText(flowerName.ToString()) + "</td>");
                productionWorkOrderDocument.Append("<td style='width:100px' align='right'>" + FlowersSummary[flowerName].ToString() + "</td>");
                productionWorkOrderDocument.Append("</tr>");
                productionWorkOrderDocument.Append("</table>");

                lines += 1;
                // The page check runs after every row, so a long list breaks across pages with
                // only the small continuation header. The column headings are not repeated.
                productionWorkOrderDocument.Append(GetProductionWorkOrderPagesDocument(ref lines, ref currentPage, productionWorkOrderId));

                // Adds up the stems of every listed flower. The total therefore equals the sum of
                // all FlowersSummary values, because FlowerNames holds each key once.
                countTotalStemsxWO = countTotalStemsxWO + FlowersSummary[flowerName];
            }

            productionWorkOrderDocument.Append("<table cellspacing='1px' bgcolor='gray'>");
            productionWorkOrderDocument.Append("<tr>");
            productionWorkOrderDocument.Append("<td style='width:250px'><b>Total Stems / Work Order</b></td>");
            // The total is printed with thousands separators and no decimals, so 12345 gives
            // 12,345 and 0 gives 0.
            productionWorkOrderDocument.Append("<td style='width:100px' align='right'><b>" + countTotalStemsxWO.ToString("#,###,###,##0") + "</b></td>");
            productionWorkOrderDocument.Append("</tr>");
            productionWorkOrderDocument.Append("</table>");

            lines += 1;
            productionWorkOrderDocument.Append("</div>");

            productionWorkOrderDocument.Append(GetProductionWorkOrderPagesDocument(ref lines, ref currentPage, productionWorkOrderId));

            ///H A R D G O O S  S U M M A R Y ////////////////////////////

            productionWorkOrderDocument.Append("<div>");

            // Reserves room for the hardgoods title and headings in the same way as for flowers.
            if ((lines + 3) >= (currentPage * countLinesPerPage))
            {
                lines += 3;
                productionWorkOrderDocument.Append(GetProductionWorkOrderPagesDocument(ref lines, ref currentPage, productionWorkOrderId));
            }

            productionWorkOrderDocument.Append("<table cellspacing='0' style='border:1px gray solid;background-color:gray;color:white;' width='210'>");
            productionWorkOrderDocument.Append("<tr height='20' align='center'>");
            productionWorkOrderDocument.Append("<td class='recipeHeader'><b>HARDGOOS SUMMARY</b></td>");
            productionWorkOrderDocument.Append("</tr>");
            productionWorkOrderDocument.Append("</table>");

            productionWorkOrderDocument.Append("<table cellspacing='1px' bgcolor='gray'>");
            productionWorkOrderDocument.Append("<tr align='middle' bgcolor='silver' style='color:black;'>");
            productionWorkOrderDocument.Append("<td class='title' style='width:250px'><b>Name</b></td>");
            productionWorkOrderDocument.Append("<td class='title' style='width:050px'><b>Code</b></td>");
            productionWorkOrderDocument.Append("<td class='title' style='width:100px'><b>Integration Code</b></td>");
            productionWorkOrderDocument.Append("<td class='title' style='width:100px'><b>Hargoods / W.O</b></td>");
            productionWorkOrderDocument.Append("</tr>");
            productionWorkOrderDocument.Append("</table>");

            lines += 2;

            // Hardgoods are ordered by the Name stored in each entry's first MultiValue, not by
            // HardgoodId.
            var qry = from item in dicHargoodsSummary
                      orderby item.Value[0].Values["Name"].ToString()
                      select item.Value;

            foreach (List<MultiValue<string>> hargoodInfo in qry.ToList())
            {
                productionWorkOrderDocument.Append("<table cellspacing='1px' bgcolor='gray'>");
                productionWorkOrderDocument.Append("<tr>");
                productionWorkOrderDocument.Append("<td style='width:250px'>" + HtmlText(hargoodInfo[0].Values["Name"].ToString()) + "</td>");
                productionWorkOrderDocument.Append("<td style='width:050px'>" + HtmlText(hargoodInfo[0].Values["Code"].ToString()) + "</td>");
                productionWorkOrderDocument.Append("<td style='width:100px'>" + HtmlText(hargoodInfo[0].Values["IntegrationCode"].ToString()) + "</td>");
                productionWorkOrderDocument.Append("<td style='width:100px' align='right'>" + hargoodInfo[0].Values["Count"].ToString() + "</td>");
                productionWorkOrderDocument.Append("</tr>");
                productionWorkOrderDocument.Append("</table>");

                lines += 1;
                productionWorkOrderDocument.Append(GetProductionWorkOrderPagesDocument(ref lines, ref currentPage, productionWorkOrderId));

                // Count is written as a number when an entry is created and as its string form on
                // later updates. Reading it through ToString and Convert.ToInt32 handles either
                // form.
                countTotalHardgoodsxWO = countTotalHardgoodsxWO + System.Convert.ToInt32(hargoodInfo[0].Values["Count"].ToString());
            }

            productionWorkOrderDocument.Append("<table cellspacing='1px' bgcolor='gray'>");
            productionWorkOrderDocument.Append("<tr>");
            productionWorkOrderDocument.Append("<td style='width:414px' ><b>Total Hardgoos / Work Order</b></td>");
            productionWorkOrderDocument.Append("<td style='width:100px' align='right'><b>" + countTotalHardgoodsxWO.ToString("#,###,###,##0") + "</b></td>");
            productionWorkOrderDocument.Append("</tr>");
            productionWorkOrderDocument.Append("</table>");

            lines += 1;
            productionWorkOrderDocument.Append("<br>");
            productionWorkOrderDocument.Append("<b>");
            productionWorkOrderDocument.Append("<p>&nbsp;W.O. prepared by: ______________________&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;Substitution approved by: ______________________</p><br>");
            productionWorkOrderDocument.Append("</b>");
            productionWorkOrderDocument.Append("</div>");

            // The signature block counts as two lines. No page check follows here, so the caller's
            // next step decides any break.
            lines += 2;

            return productionWorkOrderDocument.ToString().Trim();
        }

        /// <summary>
        /// Builds the summary page: the head block, one row per work order line with product, UPC
        /// and quantity columns, then a totals row. It does not touch the line count; the caller
        /// estimates the space it takes.
        /// </summary>
        public string GetProductionWorkOrderDocumentSummary(ProductionWorkOrder productionWorkOrder, ThinSaleOrder thinSaleOrder, int currentPage)
        {
            int totalPack = 0;
            int totalTopPack = 0;
            int totalAll = 0;
            string[] description = null;

            StringBuilder productionWorkOrderDocument = new StringBuilder();

            // UPCBox.Name may hold several parts separated by this character. Only the first part
            // is shown in the UPC Name column.
            char[] delimiterChars = { '¦' };
            productionWorkOrderDocument.Append(GetProductionWorkOrderHeadDocument(productionWorkOrder, thinSaleOrder, currentPage));

            productionWorkOrderDocument.Append("<div>");
            productionWorkOrderDocument.Append("<table cellspacing='1px' bgcolor='gray' style='width:745px'>");

            productionWorkOrderDocument.Append("<tr>");
            productionWorkOrderDocument.Append("<td class='title' style='text-align:center;width:057px'>Code</td>");
            productionWorkOrderDocument.Append("<td class='title' style='text-align:center;width:080px'>Recipe Name</td>");
            productionWorkOrderDocument.Append("<td class='title' style='text-align:center;width:100px'>UPC</td>");
            productionWorkOrderDocument.Append("<td class='title' style='text-align:center;width:070px'>Pull Date</td>");
            productionWorkOrderDocument.Append("<td class='title' style='text-align:center;width:080px'>Retail Price</td>");
            productionWorkOrderDocument.Append("<td class='title' style='text-align:center;width:080px'>UPC Name</td>");
            productionWorkOrderDocument.Append("<td class='title' style='text-align:center;width:120px'>UPC Text</td>");
            productionWorkOrderDocument.Append("<td class='title' style='text-align:center;width:040px'>Pack</td>");
            productionWorkOrderDocument.Append("<td class='title' style='text-align:center;width:050px'>Bunches</td>");
            productionWorkOrderDocument.Append("<td class='title' style='text-align:center;width:054px'>B/W.O</td>");
            productionWorkOrderDocument.Append("</tr>");

            foreach (ProductionWorkOrderLine workOrderLine in productionWorkOrder.Lines)
            {
                productionWorkOrderDocument.Append("<tr>");
                productionWorkOrderDocument.Append("<td>" + workOrderLine.SaleOrderLine.Product.ProductType.Code.ToString() + "</td>");
                productionWorkOrderDocument.Append("<td>" + HtmlText(workOrderLine.SaleOrderLine.Product.Name.Trim()) + "-" + workOrderLine.SaleOrderLine.Product.Id.ToString("#00000") + "</td>");
                productionWorkOrderDocument.Append("<td style='text-align:center'>" + workOrderLine.SaleOrderLine.UPCBox.Number.ToString() + "</td>");
                productionWorkOrderDocument.Append("<td>" + workOrderLine.SaleOrderLine.UPCBox.PullDate.ToString() + "</td>");
                productionWorkOrderDocument.Append("<td style='text-align:right'>" + workOrderLine.SaleOrderLine.UPCBox.RetailPrice.ToString() + "</td>");

                if (!string.IsNullOrEmpty(workOrderLine.SaleOrderLine.UPCBox.Name.ToString()))
                {
                    // Any exception while splitting or encoding the name is caught, and a dash is
                    // shown instead.
                    try
                    {
                        description = workOrderLine.SaleOrderLine.UPCBox.Name.Trim().Split(delimiterChars);
                        productionWorkOrderDocument.Append("<td>" + HtmlText(description[0].ToString().Trim()) + "</td>");
                    }
                    catch
                    {
                        productionWorkOrderDocument.Append("<td>-</td>");
                    }
                }
                else
                    productionWorkOrderDocument.Append("<td>-</td>");

                // An empty UPCText1 is shown as a dash, so the column never collapses.
                if (!string.IsNullOrEmpty(workOrderLine.SaleOrderLine.UPCText1.ToString()))
                    productionWorkOrderDocument.Append("<td>" + HtmlText(workOrderLine.SaleOrderLine.UPCText1.Trim()) + "</td>");
                else
                    productionWorkOrderDocument.Append("<td>-</td>");

                productionWorkOrderDocument.Append("<td style='text-align:right'>" + workOrderLine.SaleOrderLine.Pack.ToString().Trim() + "</td>");
                productionWorkOrderDocument.Append("<td style='text-align:right'>" + workOrderLine.SaleOrderLine.Product.Quantity.ToString().Trim() + "</td>");
                // B/W.O is the product quantity times the boxes to produce; Quantity 12 with 5
                // boxes gives 60.
                productionWorkOrderDocument.Append("<td style='text-align:right'>" + (workOrderLine.SaleOrderLine.Product.Quantity * workOrderLine.BoxesToProduce).ToString() + " </td>");

                productionWorkOrderDocument.Append("</tr>");

                // For the totals row, Pack and Quantity are summed as they are and B/W.O is summed
                // from the products. Two lines with 12 × 5 boxes and 6 × 10 boxes total 120 in
                // B/W.O.
                totalPack = totalPack + workOrderLine.SaleOrderLine.Pack;
                totalTopPack = totalTopPack + workOrderLine.SaleOrderLine.Product.Quantity;
                totalAll = totalAll + (workOrderLine.SaleOrderLine.Product.Quantity * workOrderLine.BoxesToProduce);
            }

            productionWorkOrderDocument.Append("<tr>");
            productionWorkOrderDocument.Append("<td colspan='6'></td>");
            productionWorkOrderDocument.Append("<td><b>Total</b></td>");
            productionWorkOrderDocument.Append("<td style='text-align:right'><b>" + totalPack.ToString() + "</b></td>");
            productionWorkOrderDocument.Append("<td style='text-align:right'><b>" + totalTopPack.ToString() + "</b></td>");
            productionWorkOrderDocument.Append("<td style='text-align:right'><b>" + totalAll.ToString() + "</b></td>");
            productionWorkOrderDocument.Append("</tr>");

            productionWorkOrderDocument.Append("</table>");
            productionWorkOrderDocument.Append("</div>");
            productionWorkOrderDocument.Append("FlowerAndHrdgoosSummary");
            productionWorkOrderDocument.Append("<br>");

            return productionWorkOrderDocument.ToString().Trim();
        }

        /// <summary>
        /// Walks every work order line and adds its flowers to FlowersSummary and its hardgoods to
        /// dicHargoodsSummary. The explosion tables are read from the hashtables by the
        /// id-plus-IsCombo key, so every product in the lines must have an entry in both. The
        /// hashtables are only read, never changed.
        /// </summary>
        public void GetDictionary(ProductionWorkOrder productionWorkOrder, ref Hashtable saleOrders, ref Hashtable recipes, ref Hashtable hardgoods)
        {
            bool isCombo = false;
            decimal count = 0;
            int id = 0;

            System.Data.DataTable recipesRows = null;
            System.Data.DataTable hardgoodsRows = null;
            MultiValue<string> flowerQtd = new MultiValue<string>();

            foreach (ProductionWorkOrderLine workOrderDetail in productionWorkOrder.Lines)
            {
                id = workOrderDetail.SaleOrderLine.Product.Id;

                // A single product scales its per-box recipe quantities by pack and boxes. The
                // combo branch below uses each row's BunchesPerBox instead of the pack.
                if (!workOrderDetail.SaleOrderLine.Product.IsCombo)
                {
                    isCombo = workOrderDetail.SaleOrderLine.Product.IsCombo;
                    recipesRows = (DataTable)recipes[id.ToString() + isCombo.ToString()];

                    foreach (DataRow flower in recipesRows.Rows)
                    {
                        // The flower key is the trimmed type, color, grade and variety joined by
                        // single spaces. Identical flowers from different products therefore merge
                        // into one summary row.
                        string flowerName = flower["FlowerType"].ToString().Trim() + " " + flower["FlowerColor"].ToString().Trim() +
                                            " " + flower["FlowerGrade"].ToString().Trim() + " " + flower["FlowerVariety"].ToString().Trim();

                        // Example: 3 stems with pack 4 and 10 boxes add 120 stems. A second line
                        // with the same flower adds to that total instead of creating a new entry.
                        if (FlowersSummary.ContainsKey(flowerName))
                            FlowersSummary[flowerName] = (FlowersSummary[flowerName]) + Convert.ToInt32(flower["Stems"]) * workOrderDetail.SaleOrderLine.Pack * workOrderDetail.BoxesToProduce;
                        else
                        {
                            // A flower name is added to FlowerNames only when it first enters
                            // FlowersSummary, so the list never holds duplicates.
                            FlowerNames.Add(flowerName);
                            FlowersSummary.Add(flowerName, (Convert.ToInt32(flower["Stems"]) * workOrderDetail.SaleOrderLine.Pack * workOrderDetail.BoxesToProduce));
                        }
                    }

                    hardgoodsRows = (DataTable)hardgoods[id.ToString() + isCombo.ToString()];

                    foreach (DataRow hardgood in hardgoodsRows.Rows)
                    {
                        // Hardgoods are merged by HardgoodId. On a repeat only Count changes,
                        // while Name, Code and IntegrationCode keep the values from the first row
                        // seen.
                        if (dicHargoodsSummary.ContainsKey(hardgood["HardgoodId"].ToString()))
                        {
                            // The stored Count is read back, increased by quantity times pack
                            // times boxes, and written back as text. An existing 40 plus 2 × 4 ×
                            // 10 gives "120".
                            count = Convert.ToInt32(dicHargoodsSummary[hardgood["HardgoodId"].ToString()][0].Values["Count"]);
                            // Convert.ToInt32 rounds a fractional Quantity to the nearest integer,
                            // with ties going to the even number, before it is multiplied.
                            count += Convert.ToInt32(hardgood["Quantity"]) * workOrderDetail.SaleOrderLine.Pack * workOrderDetail.BoxesToProduce;
                            dicHargoodsSummary[hardgood["HardgoodId"].ToString()][0].Values["Count"] = count.ToString();
                        }
                        else
                        {
                            dicHargoodsSummary.Add(hardgood["HardgoodId"].ToString(), new List<MultiValue<string>>());
                            flowerQtd = new MultiValue<string>();
                            flowerQtd.Entity = "Info";
                            flowerQtd.Values.Add("Name", hardgood["HardgoodName"].ToString().Trim());
                            flowerQtd.Values.Add("Code", hardgood["HardgoodTypeCode"].ToString().Trim());

                            // A null IntegrationCode is stored as a dash, so the summary always
                            // has text for that column.
                            if (!hardgood.IsNull("IntegrationCode"))
                                flowerQtd.Values.Add("IntegrationCode", hardgood["IntegrationCode"].ToString().Trim());
                            else
                                flowerQtd.Values.Add("IntegrationCode", "-");

                            // The first Count for this hardgood is quantity times pack times
                            // boxes, stored as a number.
                            flowerQtd.Values.Add("Count", (Convert.ToInt32(hardgood["Quantity"]) * workOrderDetail.SaleOrderLine.Pack * workOrderDetail.BoxesToProduce));
                            dicHargoodsSummary[hardgood["HardgoodId"].ToString()].Add(flowerQtd);

                            HargoodNames.Add(hardgood["HardgoodName"].ToString().Trim());
                        }
                    }
                }
                else
                {
                    isCombo = workOrderDetail.SaleOrderLine.Product.IsCombo;
                    recipesRows = (DataTable)recipes[id.ToString() + isCombo.ToString()];

                    foreach (DataRow flower in recipesRows.Rows)
                    {
                        string flowerName = flower["FlowerType"].ToString().Trim() + " " + flower["FlowerColor"].ToString().Trim() +
                                            " " + flower["FlowerGrade"].ToString().Trim() + " " + flower["FlowerVariety"].ToString().Trim();

                        // Combo example: 5 stems with 6 bunches per box and 10 boxes add 300
                        // stems.
                        if (FlowersSummary.ContainsKey(flowerName))
                            FlowersSummary[flowerName] = (FlowersSummary[flowerName]) + Convert.ToInt32(flower["Stems"]) * Convert.ToInt32(flower["BunchesPerBox"]) * workOrderDetail.BoxesToProduce;
                        else
                        {
                            FlowerNames.Add(flowerName);
                            FlowersSummary.Add(flowerName, (Convert.ToInt32(flower["Stems"]) * Convert.ToInt32(flower["BunchesPerBox"]) * workOrderDetail.BoxesToProduce));
                        }
                    }

                    hardgoodsRows = (DataTable)hardgoods[id.ToString() + isCombo.ToString()];

                    foreach (DataRow hardgood in hardgoodsRows.Rows)
                    {
                        if (dicHargoodsSummary.ContainsKey(hardgood["HardgoodId"].ToString()))
                        {
                            count = Convert.ToInt32(dicHargoodsSummary[hardgood["HardgoodId"].ToString()][0].Values["Count"]);
                            // For a combo, each hardgood row's quantity is scaled by that row's
                            // BunchesPerBox and the boxes, so 1 × 6 × 10 adds 60.
                            count += Convert.ToInt32(hardgood["Quantity"]) * Convert.ToInt32(hardgood["BunchesPerBox"]) * workOrderDetail.BoxesToProduce;
                            dicHargoodsSummary[hardgood["HardgoodId"].ToString()][0].Values["Count"] = count.ToString();
                        }
                        else
                        {
                            dicHargoodsSummary.Add(hardgood["HardgoodId"].ToString(), new List<MultiValue<string>>());
                            flowerQtd = new MultiValue<string>();
                            flowerQtd.Entity = "Info";
                            flowerQtd.Values.Add("Name", hardgood["HardgoodName"].ToString().Trim());
                            flowerQtd.Values.Add("Code", hardgood["HardgoodTypeCode"].ToString().Trim());

                            if (!hardgood.IsNull("IntegrationCode"))
                                flowerQtd.Values.Add("IntegrationCode", hardgood["IntegrationCode"].ToString().Trim());
                            else
                                flowerQtd.Values.Add("IntegrationCode", "-");

                            flowerQtd.Values.Add("Count", (Convert.ToInt32(hardgood["Quantity"]) * Convert.ToInt32(hardgood["BunchesPerBox"]) * workOrderDetail.BoxesToProduce));
                            dicHargoodsSummary[hardgood["HardgoodId"].ToString()].Add(flowerQtd);
                            HargoodNames.Add(hardgood["HardgoodId"].ToString().Trim());
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Inserts a continuation page header when lines has reached the end of currentPage, and
        /// returns an empty string otherwise. Both counters are passed by ref so the caller's
        /// values move on. The currentPage parameter hides the field of the same name.
        /// </summary>
        public string GetProductionWorkOrderPagesDocument(ref int lines, ref int currentPage, int productionWorkOrderId)
        {
            if (lines >= (countLinesPerPage * currentPage))
            {
                StringBuilder productionWorkOrderDocument = new StringBuilder("");

                // Any overflow past the threshold is dropped, and the count restarts exactly at
                // the page boundary. Example: 103 lines on page 2 become 100, the page becomes 3,
                // and the header's four lines make 104.
                lines = countLinesPerPage * currentPage;


                currentPage += 1;

                productionWorkOrderDocument.Append("<div style='page-break-after:always'>&nbsp;</div>");
                productionWorkOrderDocument.Append("<br>");

                productionWorkOrderDocument.Append("<table style='font-family:verdana; font-size:8pt; background-color:gray;'  border='0'>");
                // The page number printed is the new one. <CountPages> is filled in at the end of
                // GetProductionWorkOrderDocument.
                productionWorkOrderDocument.Append("<tr><td style='width:480px'></td><td><b>Page No.</b> " + currentPage.ToString() + " of <CountPages></td></tr>");
                productionWorkOrderDocument.Append("<tr><td style='width:480px'></td><td><b>WO #:</b>" + productionWorkOrderId.ToString() + "</td></tr>");
                productionWorkOrderDocument.Append("</table>");

                productionWorkOrderDocument.Append("<br>");

                // The continuation header itself is estimated at four printed lines.
                lines += 4;

                return productionWorkOrderDocument.ToString().Trim();
            }
            // No break is needed, and appending the empty string leaves the document unchanged.
            return "";
        }

        /// <summary>
        /// HTML-encodes text with WebUtility.HtmlEncode, so characters such as &lt;, &gt; and &amp;
        /// in names and comments print as text instead of being read as markup.
        /// </summary>
        private static string HtmlText(string value)
        {
            return WebUtility.HtmlEncode(value);
        }
    }
}
