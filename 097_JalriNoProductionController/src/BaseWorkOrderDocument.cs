/*
 * Renders one production work order as a single printable HTML string: a work order header, then,
 * for every work order line, a detail grid, its numbered specifications and its flower and
 * hardgood recipes. Sale orders and recipe component lists are fetched once up front through
 * SalesController and ProductsController and cached in hashtables keyed by order id and product
 * id, so the per-line loop only reads from them. Pagination is simulated by counting printed rows
 * in a running counter against a budget of CountLinesPerPage rows per page.
 * GetProductionWorkOrderPagesDocument inserts a CSS page break and a small page header whenever
 * that budget is reached. Every header carries a <CountPages> token that is replaced with the page
 * total only after all content has been built, so the total comes from the final row count.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Text;
using JalriNo.Flowers.BusinessEntities;
using JalriNo.Products.BusinessEntities;
using JalriNo.Hardgoods.BusinessEntities;
using JalriNo.Sales.Controller;
using JalriNo.BusinessEntities;
using JalriNo.Products.Controller;
using JalriNo.Customers.Controller;
using GenCode128;

namespace JalriNo.Production.Controller
{
    /// <summary>
    /// All pagination counters are locals of GetProductionWorkOrderDocument, so one instance can
    /// render several work orders in turn. The only instance state is the controllers and the page
    /// size, and SalesController and ProductsController must be assigned before any rendering call.
    /// </summary>
    public class BaseWorkOrderDocument : IWorkOrderDocument
    {
        /// <summary>
        /// Loads one ThinSaleOrder per distinct order id referenced by the work order lines; that
        /// order's customer, PO number and comments are printed for each line.
        /// </summary>
        public SalesController SalesController { get; set; }
        /// <summary>
        /// Supplies the recipe component list for each distinct product, called with the product's
        /// IsCombo flag.
        /// </summary>
        public ProductsController ProductsController { get; set; }
        public CustomersController CustomersController { get; set; }
        /// <summary>
        /// Row budget per printed page. Page n covers counted rows from (n-1)*50 up to n*50, so
        /// every check compares the running count with CountLinesPerPage * currentPage; on page 3,
        /// for example, a break is due once the count reaches 150.
        /// </summary>
        private int CountLinesPerPage = 50;

        /// <summary>
        /// Interface entry point that returns the finished document with every &lt;CountPages&gt;
        /// token already resolved. blViewPayment decides whether each line's payment amount is
        /// printed or shown as "-".
        /// </summary>
        public string GetHTMLWorkOrderDocument(ProductionWorkOrder productionWorkOrder, bool blViewPayment)
        {
            return GetProductionWorkOrderDocument(productionWorkOrder, blViewPayment);
        }

        /// <summary>
        /// Builds the header block that opens the first page of every work order line.
        /// thinSaleOrder supplies the order comments, and currentPage is printed beside the
        /// unresolved page total. The caller counts this block as 5 rows.
        /// </summary>
        public string GetProductionWorkOrderHeadDocument(ProductionWorkOrder productionWorkOrder, ThinSaleOrder thinSaleOrder, int currentPage)
        {
            var sb = new StringBuilder("");
            // The div id and name both embed the work order id, so each rendered header can be
            // told apart by work order.
            sb.Append("<div id='divProductionWorkOrderHead" + productionWorkOrder.Id + "' name='divProductionWorkOrderHead" + productionWorkOrder.Id + "' >");
            sb.Append("<table class='tableClass' border='0' cellspacing='1'>");
            sb.Append("<tr align='center'>");
            sb.Append("<td colspan='2' class='recipeHeader'>Work Order Info</td>");
            sb.Append("<td colspan='2' class='recipeHeader'>General Info</td>");
            sb.Append("<td class='recipeHeader'>Tasks</td>");
            // The barcode cell encodes the work order id as a Code 128 image returned in base64
            // form, used directly as the img source. The caption pads the id to at least six
            // digits, so 42 prints as 000042.
            sb.Append("<td width='070px' class='Not' rowspan='3'><img src='" + Code128Rendering.MakeBarcodeImageBase64(productionWorkOrder.Id.ToString()) + "' height='60px' width='144px' /><div>" + productionWorkOrder.Id.ToString("#000000") + "</div></td>");
            // The <CountPages> token is left in the markup on purpose.
            // GetProductionWorkOrderDocument replaces every occurrence once the total is known, so
            // its spelling must match that Replace call exactly.
            sb.Append("<td width='100px' class='Not' align='left' ><b>Page No." + currentPage.ToString() + " of <CountPages></b></td>");
            sb.Append("</tr>");
            sb.Append("<tr>");
            sb.Append("<td class='title'>Employee</td>");
            // When either name is present, EmployeeId picks which one to show: any id other than
            // -1 shows Employee, and -1 shows ProductionGroup. When both are null the cell shows
            // "-". The chosen value is trimmed and then HTML-encoded.
            if (productionWorkOrder.Employee != null || productionWorkOrder.ProductionGroup != null)
            {
                if (productionWorkOrder.EmployeeId != -1)
                {
                    sb.Append("<td width='077'>" + WebUtility.HtmlEncode(productionWorkOrder.Employee.Trim()) + "</td>");
                }
                else
                {
                    sb.Append("<td width='077'>" + WebUtility.HtmlEncode(productionWorkOrder.ProductionGroup.Trim()) + "</td>");
                }
            }
            else
            {
                sb.Append("<td width='077'>" + "-" + "</td>");
            }
            sb.Append("<td width='100' class='title'>Date</td>");
            // EstimatedDateAssignment is nullable and is read through Value, so the work order
            // must have a date here; otherwise InvalidOperationException is thrown. The format is
            // month first with a 24-hour clock.
            sb.Append("<td width='122'>" + productionWorkOrder.EstimatedDateAssignment.Value.ToString("MM/dd/yyyy HH:mm") + "</td>");
            if (productionWorkOrder.MainTask != null)
            {
                sb.Append("<td>" + WebUtility.HtmlEncode(productionWorkOrder.MainTask.Name.Trim()) + "</td>");
            }
            else
            {
                sb.Append("<td>" + "-" + "</td>");
            }
            // This cell spans two rows and prints the raw id, without the six-digit padding used
            // under the barcode.
            sb.Append("<td rowspan='2' style='vertical-align:top'>" + "<b>WO #:</b>" + productionWorkOrder.Id + "</td>");
            sb.Append("</tr>");
            sb.Append("<tr>");
            sb.Append("<td class='title'>N° Employees</td>");
            sb.Append("<td>" + productionWorkOrder.NumberOfEmployees.ToString() + "</td>");
            sb.Append("<td class='title'>Boxes to Produce</td>");
            sb.Append("<td>" + productionWorkOrder.BoxesToProduce.ToString().Trim() + "</td>");
            sb.Append("<td>" + "-" + "</td>");
            sb.Append("</tr>");
            sb.Append("<tr>");
            sb.Append("<td colspan='7' class='title'>W.O Comments</td>");
            sb.Append("</tr>");
            sb.Append("<tr>");
            // Null work order comments still produce a cell of the same 40px height, so the header
            // layout does not shift.
            if (productionWorkOrder.Comments != null)
            {
                sb.Append("<td colspan='7' height='040px'>" + WebUtility.HtmlEncode(productionWorkOrder.Comments.Trim()) + "</td>");
            }
            else
            {
                sb.Append("<td colspan='7' height='040px'>" + "" + "</td>");
            }
            sb.Append("</tr>");
            sb.Append("<tr>");
            sb.Append("<td colspan='7' class='title'>Order Comments</td>");
            sb.Append("</tr>");
            sb.Append("<tr>");
            // Only an exactly empty string shows "-"; any other text, including whitespace, is
            // encoded and printed as is.
            if (thinSaleOrder.Comments != "")
            {
                sb.Append("<td colspan='7'>" + WebUtility.HtmlEncode(thinSaleOrder.Comments.ToString()) + "</td>");
            }
            else
            {
                sb.Append("<td colspan='7'>" + "-" + "</td>");
            }
            sb.Append("</tr>");
            sb.Append("</table>");
            sb.Append("</div>");
            // Trimming only removes surrounding whitespace from the finished markup; the caller
            // appends the result directly after any page break it has already written.
            return sb.ToString().Trim();
        }

        /// <summary>
        /// Produces the whole document in three phases: preload sale orders and recipes, render
        /// each work order line starting on its own page, then compute the page count and resolve
        /// the placeholders. With no lines the loop never runs, lineNumber stays 0, countPages
        /// becomes 0 and an empty string is returned.
        /// </summary>
        public string GetProductionWorkOrderDocument(ProductionWorkOrder productionWorkOrder, bool blViewPayment)
        {
            var sb = new StringBuilder("");
            var lst = new List<int>();
            string[] lines;
            ThinSaleOrder order = new ThinSaleOrder();
            bool hasSpecification = false;
            int productionWorkOrderId;
            string productName;
            char[] delimiters = new[] { '\n' };

            var date = DateTime.Now.ToString("MM/dd/yyyy HH:mm");

            // Running row count for the whole document, not reset per page. Page n is full once it
            // reaches n * CountLinesPerPage.
            int lineNumber = 0;
            // False only before the first line is rendered, so no page break is written ahead of
            // the first header.
            bool bl = false;
            int countPages = 1;
            int currentPage = 1;
            int combo = 0;
            // Stem and hardgood totals accumulate across components and are reset to zero after
            // each totals row is written.
            int totalStems = 0;
            decimal totalHardgoods = new decimal(0.0);

            if (productionWorkOrder.Id == -1)
                productionWorkOrderId = -1;
            else
                productionWorkOrderId = productionWorkOrder.Id;


            // Each distinct order id is fetched exactly once. Distinct also keeps Hashtable.Add
            // from throwing ArgumentException on a repeated key.
            var orderIds = productionWorkOrder.Lines.Select(dbo => dbo.SaleOrderLine.OrderId).Distinct();
            var SaleOrders = new Hashtable();

            foreach(var id in orderIds)
            {
                SaleOrders.Add(id, SalesController.GetThinSaleOrder(id));
            }
            

            // Groups the lines by product id and keeps, for each product, the line with the
            // highest line Id. From that line it takes the product id and IsCombo flag, yielding
            // one entry per product.
            var productRecipes = productionWorkOrder.Lines.GroupBy(s => s.SaleOrderLine.Product.Id).Select(thread => thread.OrderByDescending(t => t.Id).First()).Select(recent => new
                                                                                                                                                     {
                                                                                                                                                         id = recent.SaleOrderLine.Product.Id,
                                                                                                                                                         isCombo = recent.SaleOrderLine.Product.IsCombo
                                                                                                                                                     });
            var recipes = new Hashtable();
            // One GetRecipeComponents call per product. The ContainsKey guard keeps Add from
            // throwing, and lines sharing a product read the same cached list.
            foreach (var pr in productRecipes)
            {
                if (!recipes.ContainsKey(pr.id))
                {
                    recipes.Add(pr.id, ProductsController.GetRecipeComponents(pr.id, pr.isCombo));
                }
            }
            // Each work order line becomes its own section: header, detail grid, specifications
            // and recipes, in that order.
            foreach (var productionWorkOrderLine in productionWorkOrder.Lines)
            {
                int currentProductId = 0;
                int totalPackBoxes = 0;
                int currentProductId2 = productionWorkOrderLine.SaleOrderLine.Product.Id;
                int currentPack = productionWorkOrderLine.SaleOrderLine.Pack;
                string currentBoxCode = productionWorkOrderLine.SaleOrderLine.BoxCode;

                // Hashtable returns object, hence the cast. The key is always present because the
                // table was built from the same set of lines.
                order = (ThinSaleOrder)SaleOrders[productionWorkOrderLine.SaleOrderLine.OrderId];

                // From the second line on, the counter jumps to the end of the current page's
                // budget and the page number advances, so every line starts a fresh page. Example:
                // on page 1 at lineNumber 37, the counter becomes 50 and the page becomes 2; the
                // header then brings it to 55, and the next break is due at 100.
                if (bl)
                {
                    lineNumber = (currentPage * CountLinesPerPage);

                    currentPage++;
                    sb.Append("<div style='page-break-after:always'>&nbsp;</div>");
                }
                bl = true;

                // The header receives this line's sale order, so the order comments printed match
                // the line being rendered.
                sb.Append(GetProductionWorkOrderHeadDocument(productionWorkOrder, order, currentPage));
                lineNumber += 5;

                // Builds the product code from the type code and a zero-padded five-digit id; for
                // example, id 123 gives the type code followed by "-00123".
                productName = productionWorkOrderLine.SaleOrderLine.Product.ProductType.Code + "-" + productionWorkOrderLine.SaleOrderLine.Product.Id.ToString("#00000");

                foreach (ProductionWorkOrderLine orderLine in productionWorkOrder.Lines)
                {
                    if (currentProductId2 == orderLine.SaleOrderLine.Product.Id && orderLine.SaleOrderLine.Pack == currentPack && orderLine.SaleOrderLine.BoxCode == currentBoxCode)
                    {
                        totalPackBoxes += orderLine.BoxesToProduce;
                    }
                }
                

                sb.Append("<br>");
                // The detail grid is two label/value pairs wide. Each row pair is followed by a
                // row count and a budget check.
                sb.Append("<table class='tableClass' cellspacing='1'>");
                sb.Append("<tr>");
                sb.Append("<td style='width:129px' class='title'>Name</td>");
                sb.Append("<td style='width:200px'><b>" + WebUtility.HtmlEncode(productionWorkOrderLine.SaleOrderLine.ProductName.Trim()) + "</b></td>");
                sb.Append("<td style='width:129px' class='title'>Product</td>");
                sb.Append("<td style='width:200px'>" + WebUtility.HtmlEncode(productName.Trim()) + "</td>");
                sb.Append("</tr>");
                sb.Append("<tr>");
                sb.Append("<td class='title'>Order</td>");
                // The sale order id is zero-padded to ten digits.
                sb.Append("<td>" + productionWorkOrderLine.SaleOrderLine.OrderId.ToString("#0000000000") + "</td>");
                sb.Append("<td class='title'>PO #</td>");
                sb.Append("<td>" + WebUtility.HtmlEncode(order.PONumber.Trim()) + "</td>");
                sb.Append("</tr>");

                // After each group of rows the count grows by the rows just written, and the
                // budget is checked. When the page is full, the open table is closed, the page
                // header is inserted and a fresh table is opened, so the HTML stays properly
                // nested across the break.
                lineNumber += 3;
                if (lineNumber >=  (CountLinesPerPage * currentPage))
                {
                    sb.Append("</table>");
                    sb.Append(GetProductionWorkOrderPagesDocument(ref lineNumber, ref currentPage, productionWorkOrderId));
                    sb.Append("<table class='tableClass' cellspacing='1px' >");
                }
                sb.Append("<tr>");
                sb.Append("<td class='title'>Customer</td>");
                sb.Append("<td>" + WebUtility.HtmlEncode(order.Customer.Name.Trim()) + "</td>");
                sb.Append("<td class='title'>Pack</td>");
                sb.Append("<td>" + productionWorkOrderLine.SaleOrderLine.Pack.ToString().Trim() + "</td>");
                sb.Append("</tr>");
                sb.Append("<tr>");
                sb.Append("<td class='title'>Payment</td>");
                // With blViewPayment true, the amount is formatted with group separators and two
                // decimals; for example, 1234.5 prints as $1,234.50, with separators taken from
                // the current culture.
                sb.Append("<td>" + (blViewPayment ? productionWorkOrderLine.PaymentAmount.ToString("$#,###,###,###0.00") : "-") + "</td>");
                sb.Append("<td class='title'>Retail Price</td>");
                sb.Append("<td>" + WebUtility.HtmlEncode(productionWorkOrderLine.SaleOrderLine.UPCBox.RetailPrice.ToString()) + "</td>");
                sb.Append("</tr>");

                lineNumber += 2;
                if (lineNumber >= (CountLinesPerPage * currentPage))
                {
                    sb.Append("</table>");
                    sb.Append(GetProductionWorkOrderPagesDocument(ref lineNumber, ref currentPage, productionWorkOrderId));
                    sb.Append("<table class='tableClass' cellspacing='1px' >");
                }
                sb.Append("<tr>");
                sb.Append("<td class='title'>Length</td>");
                // A null Length prints "-"; any other value is trimmed and encoded.
                if (productionWorkOrderLine.Length != null)
                {
                    sb.Append("<td>" + WebUtility.HtmlEncode(productionWorkOrderLine.Length.Trim()) + "</td>");
                }
                else
                {
                    sb.Append("<td>" + "-" + "</td>");
                }
                sb.Append("<td class='title'>Slot</td>");
                sb.Append("<td>" + WebUtility.HtmlEncode(productionWorkOrderLine.SaleOrderLine.SKU.Trim()) + "</td>");
                sb.Append("</tr>");
                sb.Append("<tr>");
                sb.Append("<td class='title'>Box</td>");
                sb.Append("<td>" + WebUtility.HtmlEncode(productionWorkOrderLine.SaleOrderLine.BoxCode.Trim()) + "</td>");
                sb.Append("<td class='title'>Boxes To Produce</td>");
                sb.Append("<td>" + productionWorkOrderLine.BoxesToProduce + "</td>");
                sb.Append("</tr>");

                lineNumber += 2;
                if (lineNumber >= (CountLinesPerPage * currentPage))
                {
                    sb.Append("</table>");
                    sb.Append(GetProductionWorkOrderPagesDocument(ref lineNumber, ref currentPage, productionWorkOrderId));
                    sb.Append("<table class='tableClass' cellspacing='1px' >");
                }
                sb.Append("<tr>");
                sb.Append("<td class='title'>Code</td>");
                sb.Append("<td>" + WebUtility.HtmlEncode(productionWorkOrderLine.SaleOrderLine.VendorCode.ToString()) + "</td>");
                sb.Append("<td class='title'>Item</td>");
                sb.Append("<td>" + "-" + "</td>");
                sb.Append("</tr>");
                sb.Append("<tr>");
                sb.Append("<td class='title'>Pull Date</td>");
                sb.Append("<td>" + WebUtility.HtmlEncode(productionWorkOrderLine.SaleOrderLine.UPCBox.PullDate.Trim()) + "</td>");
                sb.Append("<td class='title'>UPC</td>");
                sb.Append("<td>" + WebUtility.HtmlEncode(productionWorkOrderLine.SaleOrderLine.UPCBox.Number.Trim()) + "</td>");
                sb.Append("</tr>");

                lineNumber += 2;
                if (lineNumber >= (CountLinesPerPage * currentPage))
                {
                    sb.Append("</table>");
                    sb.Append(GetProductionWorkOrderPagesDocument(ref lineNumber, ref currentPage, productionWorkOrderId));
                    sb.Append("<table class='tableClass' cellspacing='1px' >");
                }
                sb.Append("<tr>");
                sb.Append("<td class='title'>Units To Produce</td>");
                // Units to produce is Pack times BoxesToProduce; for example, a pack of 12 with 5
                // boxes gives 60.
                sb.Append("<td colspan='3'>" + productionWorkOrderLine.SaleOrderLine.Pack * productionWorkOrderLine.BoxesToProduce + "</td>");
                sb.Append("</tr>");
                sb.Append("<tr>");
                sb.Append("<td colspan='4' class='title'>Specifications </td>");
                sb.Append("</tr>");

                lineNumber += 2;
                if (lineNumber >= (CountLinesPerPage * currentPage))
                {
                    sb.Append("</table>");
                    sb.Append(GetProductionWorkOrderPagesDocument(ref lineNumber, ref currentPage, productionWorkOrderId));
                    sb.Append("<table class='tableClass' cellspacing='1px' >");
                }

                sb.Append("<tr>");
                sb.Append("<td colspan='4'>");
                hasSpecification = false;
                // Specifications are split on '\n' only. Each non-blank piece becomes one numbered
                // item and counts as one row.
                lines = productionWorkOrderLine.SaleOrderLine.Product.Specifications.Split(delimiters);
                int index = 0;

                if (lines.Length > 0)
                {
                    foreach (var fl in lines)
                    {
                        if (fl.Trim().Length > 0)
                        {
                            // A break in the middle of the list closes the cell, row and table
                            // before the page header, then reopens the same structure, so the
                            // remaining items continue inside a single cell on the next page.
                            if (lineNumber >= (CountLinesPerPage * currentPage))
                            {
                                sb.Append("</td>");
                                sb.Append("</tr>");
                                sb.Append("</table>");
                                sb.Append(GetProductionWorkOrderPagesDocument(ref lineNumber, ref currentPage, productionWorkOrderId));
                                sb.Append("<table class='tableClass' cellspacing='1px' >");
                                sb.Append("<tr>");
                                sb.Append("<td colspan='4'>");
                            }
                            // index advances only on non-blank lines, so numbering runs 01, 02, 03
                            // without gaps even when blank lines sit between items.
                            sb.Append((index + 1).ToString("00") + " - " + WebUtility.HtmlEncode(fl) + "<br />");
                            hasSpecification = true;
                            lineNumber += 1;
                            index++;
                        }
                    }
                }
                // When no non-blank specification line was found, the cell holds "-" so it is not
                // left empty.
                if (!hasSpecification)
                {
                    sb.Append("-");
                }

                sb.Append("</td>");
                sb.Append("</tr>");
                sb.Append("</table>");
                
                // One more row is counted for the closing of the specifications table. The
                // following call writes a break only if the budget is reached and returns an empty
                // string otherwise, so it can be appended unconditionally.
                lineNumber += 1;
                sb.Append(GetProductionWorkOrderPagesDocument(ref lineNumber, ref currentPage, productionWorkOrder.Id));
                
                var productComponents = new List<ThinRecipeComponent>();
                // Non-combo products get one UPC block taken from the line's UPCBox, followed by a
                // single flower list and a single hardgood list covering all recipe components.
                if (!productionWorkOrderLine.SaleOrderLine.Product.IsCombo)
                {
                    sb.Append("<br>");
                    sb.Append("<table class='tableClass' width='412px' cellspacing='1'>");
                    sb.Append("<tr>");
                    sb.Append("<td colspan='6' class='header'>UPC Information</td>");
                    sb.Append("</tr>");
                    sb.Append("<tr>");
                    sb.Append("<td width='040px' class='title'><b>No.</b></td>");
                    sb.Append("<td width='095px' >" + WebUtility.HtmlEncode(productionWorkOrderLine.SaleOrderLine.UPCBox.Number.Trim()) + "</td>");
                    sb.Append("<td width='040px' class='title'><b>Date</b></td>");
                    sb.Append("<td width='080px'>" + WebUtility.HtmlEncode(productionWorkOrderLine.SaleOrderLine.UPCBox.PullDate.Trim()) + "</td>");
                    sb.Append("<td width='037px' class='title'><b>Price</b></td>");
                    sb.Append("<td width='116px'>" + WebUtility.HtmlEncode(productionWorkOrderLine.SaleOrderLine.UPCBox.RetailPrice.Trim()) + "</td>");
                    sb.Append("</tr>");
                    sb.Append("</table>");
                    lineNumber += 3;
                    sb.Append(GetProductionWorkOrderPagesDocument(ref lineNumber, ref currentPage, productionWorkOrder.Id));

                    bool isCombo = productionWorkOrderLine.SaleOrderLine.Product.IsCombo;
                    // Reads the preloaded component list for this product instead of calling
                    // ProductsController again.
                    productComponents = (List<ThinRecipeComponent>)recipes[currentProductId2];

                    // Look-ahead for the 3-row recipe header: if it would not fit, 3 is added so
                    // the next call is certain to break. That call resets the count to the start
                    // of the next page plus 4, discarding the added 3. Example: page 1 at 48 gives
                    // 51, which breaks, so the count becomes 50 and then 54.
                    if ((lineNumber + 3) >= (currentPage * CountLinesPerPage))
                    {
                        lineNumber += 3;
                        sb.Append(GetProductionWorkOrderPagesDocument(ref lineNumber, ref currentPage, productionWorkOrder.Id));
                    }

                    sb.Append("<table class='tableClass' width='412px' cellspacing='1'>");
                    sb.Append("<tr>");
                    sb.Append("<td colspan='2' class='header'>Flowers Recipe</td>");
                    sb.Append("</tr>");
                    sb.Append("<tr>");
                    sb.Append("<td style='width:295px;' class='title'><b>Description</b></td>");
                    sb.Append("<td align='center' class='title'><b>Stems</b></td>");
                    sb.Append("</tr>");
                    sb.Append("</table>");

                    lineNumber += 2;

                    // Flower rows from every recipe component are printed as one continuous list,
                    // and totalStems sums quantities across all of them.
                    foreach (ThinRecipeComponent flower in productComponents)
                    {
                        int productId = 0;
                        int componentId = 0;
                        

                        foreach (ThinFlowerComponent component in flower.Recipe.FlowerRecipe.FlowerComponents)
                        {
                            productId = component.Flower.Type.Id;
                            productId = component.Flower.Color.Id;
                            productId = component.Flower.Grade.Id;
                            componentId = component.Flower.Variety.Id;
                            totalStems += component.Quantity;
                            // Before each row, a full page triggers the page header and a repeat
                            // of the column heading, so the continued list still has titles on the
                            // new page.
                            if (lineNumber >= (currentPage * CountLinesPerPage))
                            {
                                sb.Append(GetProductionWorkOrderPagesDocument(ref lineNumber, ref currentPage, productionWorkOrder.Id));
                                
                                sb.Append("<table class='tableClass' width='412px' cellspacing='1'>");
                                sb.Append("<tr>");
                                sb.Append("<td colspan='2' class='header'>Flowers Recipe</td>");
                                sb.Append("</tr>");
                                sb.Append("<tr>");
                                sb.Append("<td style='width:295px;' class='title'><b>Description</b></td>");
                                sb.Append("<td align='center' class='title'><b>Stems</b></td>");
                                sb.Append("</tr>");
                                sb.Append("</table>");

                                lineNumber += 2;
                            }

                            sb.Append("<table class='tableClass' width='412px' cellspacing='1'>");
                            sb.Append("<tr>");
                            sb.Append("<td style='width:295px;'>" + WebUtility.HtmlEncode(component.Flower.CompleteName.Trim()) + "</td>");
                            sb.Append("<td align='center'>" + component.Quantity.ToString().Trim() + "</td>");
                            sb.Append("</tr>");
                            sb.Append("</table>");

                            lineNumber += 1;
                        }
                        // The totals row is written once, after the flowers of the final component
                        // in the list, so it shows the sum over all components. Matching uses
                        // Equals on the list's Last element.
                        if (productComponents.Last().Equals(flower))
                        {
                            sb.Append("<table class='tableClass' width='412px' cellspacing='1px'><tr><td style='width:295px'><b>Total Stems</b></td><td align='center' ><b>" + totalStems.ToString() + "</b></td></b></tr></table>");
                        }
                    }
                    
                    // Resetting here keeps the next work order line's stem total from starting
                    // with this line's stems.
                    totalStems = 0;
                   
                    // A break check after the flower list, before deciding whether the hardgood
                    // header fits.
                    sb.Append(GetProductionWorkOrderPagesDocument(ref lineNumber, ref currentPage, productionWorkOrder.Id));

                    // The same 3-row look-ahead as for the flower header: when the hardgood header
                    // would not fit, the count is pushed over the budget so the following call
                    // forces a break.
                    if ((lineNumber + 3) >= (currentPage * CountLinesPerPage))
                    {
                        lineNumber += 3;
                        sb.Append(GetProductionWorkOrderPagesDocument(ref lineNumber, ref currentPage, productionWorkOrder.Id));
                    }

                    sb.Append("<table class='tableClass' width='412px' cellspacing='0'>");
                    sb.Append("<tr>");
                    sb.Append("<td colspan='6' class='header'>Hardgoods Recipe</td>");
                    sb.Append("</tr>");
                    sb.Append("<tr>");
                    sb.Append("<td style='width:295px;' class='title'><b>Description</b></td>");
                    sb.Append("<td align='center' class='title'><b>Qty</b></td>");
                    sb.Append("</tr>");
                    sb.Append("</table>");

                    lineNumber += 2;

                    // Hardgood rows follow the same pattern as flowers: a page check with header
                    // repeat before each row, then one total after the last component. The
                    // quantities are summed as decimals.
                    foreach (ThinRecipeComponent hardgood in productComponents)
                    {
                        foreach (ThinHardgoodComponent component in hardgood.Recipe.HardgoodRecipe.HardgoodComponents)
                        {
                            totalHardgoods += component.Quantity; 
                            if (lineNumber >= (currentPage * CountLinesPerPage))
                            {
                                sb.Append(GetProductionWorkOrderPagesDocument(ref lineNumber, ref currentPage, productionWorkOrder.Id));
                                
                                sb.Append("<table class='tableClass' width='412px' cellspacing='0'>");
                                sb.Append("<tr>");
                                sb.Append("<td colspan='6' class='header'>Hardgoods Recipe</td>");
                                sb.Append("</tr>");
                                sb.Append("<tr>");
                                sb.Append("<td style='width:295px;' class='title'><b>Description</b></td>");
                                sb.Append("<td align='center' class='title'><b>Qty</b></td>");
                                sb.Append("</tr>");
                                sb.Append("</table>");

                                lineNumber += 2;
                            }

                            sb.Append("<table class='tableClass' width='412px' cellspacing='1px'>");
                            sb.Append("<tr>");
                            sb.Append("<td style='width:295px;'>" + WebUtility.HtmlEncode(component.Hardgood.Name.Trim()) + "</td>");
                            sb.Append("<td align='center'>" + component.Quantity.ToString().Trim() + "</td>");
                            sb.Append("</tr>");
                            sb.Append("</table>");

                            lineNumber += 1;
                        }
                        if (productComponents.Last().Equals(hardgood))
                        {
                            sb.Append("<table class='tableClass' width='412px' cellspacing='1px'><tr><td style='width:295px'><b>Total Hardgoods</b></td><td align='center'><b>" + totalHardgoods.ToString() + "</b></td></tr></table>");
                        }
                        
                    }
                    // Reset so the next line's hardgood total starts from zero.
                    totalHardgoods = new Decimal(0.0);
                    
                }
                else // Si es combo
                {
                    // Combo products render each recipe component as its own sub-product, with its
                    // own UPC data, flower list, hardgood list and per-component totals.
                    sb.Append(GetProductionWorkOrderPagesDocument(ref lineNumber, ref currentPage, productionWorkOrder.Id));

                    currentProductId2 = productionWorkOrderLine.SaleOrderLine.Product.Id;
                    bool isCombo = productionWorkOrderLine.SaleOrderLine.Product.IsCombo;
                    productComponents = (List<ThinRecipeComponent>)recipes[currentProductId2];
                    combo = 0;

                    foreach (ThinRecipeComponent recipeComponent in productComponents)
                    {
                        string upcLabelNumber = "";
                        var recID = recipeComponent.Recipe.Id;
                        var UPCs = productionWorkOrderLine.SaleOrderLine.UPCProducts;
                        // Finds the line's UPC products whose product id equals the recipe id. The
                        // first match supplies the label name and UPC details; with no match, the
                        // label cell is blank and the UPC data row is omitted.
                        var lis = UPCs.Where(UPCProduct => UPCProduct.Product.Id == recID);
                        if (lis != null && lis.ToList().Count > 0)
                        {
                            upcLabelNumber = lis.ToList()[0].UPCLabel.Name.ToString().Trim();
                        }
                        sb.Append("<br>");
                        sb.Append("<table class='tableClass' cellspacing='1px'>");
                        sb.Append("<tr>");
                        // The sub-product code joins the parent product's type code with the
                        // recipe id padded to five digits.
                        sb.Append("<td style='width:070px;'>" + "<b>" + WebUtility.HtmlEncode(productionWorkOrderLine.SaleOrderLine.Product.ProductType.Code.ToString()) + "-" + recipeComponent.Recipe.Id.ToString("#00000") + "</b>" + "</td>");
                        sb.Append("<td style='width:218px;'>" + "<b>" + WebUtility.HtmlEncode(upcLabelNumber.Trim()) + "</b>" + "</td>");
                        sb.Append("<td style='width:102px;'>" + "<b>Bunches = " + recipeComponent.Quantity.ToString().Trim() + "</b>" + "</td>");
                        // Units to produce per sub-product is bunches times boxes; for example, 3
                        // bunches with 10 boxes gives 30.
                        sb.Append("<td style='width:126px;'>" + "<b>Unit Produce = " + recipeComponent.Quantity * productionWorkOrderLine.BoxesToProduce + "</b>" + "</td>");
                        sb.Append("</tr>");
                        sb.Append("</table>");

                        lineNumber += 2;
                        sb.Append(GetProductionWorkOrderPagesDocument(ref lineNumber, ref currentPage, productionWorkOrder.Id));
                       
                        sb.Append("<table class='tableClass' width='412px' cellspacing='1'>");
                        sb.Append("<tr>");
                        sb.Append("<td colspan='6' class='header'>UPC Information</td>");
                        sb.Append("</tr>");

                        lineNumber += 1;

                        // The UPC data row is written, and counted, only when a matching UPC
                        // product was found; otherwise the UPC table holds just its title row.
                        if (lis != null && lis.ToList().Count > 0)
                        {
                            sb.Append("<tr>");
                            sb.Append("<td width='040px' class='title'><b>No.</b></td>");
                            sb.Append("<td width='095px' >" + WebUtility.HtmlEncode(lis.ToList()[0].UPCLabel.Number.ToString().Trim()) + "</td>");
                            sb.Append("<td width='040px' class='title'><b>Date</b></td>");
                            sb.Append("<td width='080px'>" + WebUtility.HtmlEncode(lis.ToList()[0].UPCLabel.PullDate.ToString().Trim()) + "</td>");
                            sb.Append("<td width='037px' class='title'><b>Price</b></td>");
                            sb.Append("<td width='116px'>" + WebUtility.HtmlEncode(lis.ToList()[0].UPCLabel.RetailPrice.ToString().Trim()) + "</td>");
                            sb.Append("</tr>");

                            lineNumber += 1;
                        }
                       
                        sb.Append("</table>");
                        sb.Append(GetProductionWorkOrderPagesDocument(ref lineNumber, ref currentPage, productionWorkOrder.Id));
                        
                        sb.Append("<table class='tableClass' width='412px' cellspacing='0' >");
                        sb.Append("<tr>");
                        sb.Append("<td class='header'>Flowers Recipe</td>");
                        sb.Append("</tr>");
                        sb.Append("</table>");

                        lineNumber += 1;

                        // A 2-row look-ahead for the Name/Stems heading, so the heading is not
                        // left alone at the foot of a page.
                        if ((lineNumber + 2) >= (currentPage * CountLinesPerPage))
                        {
                            lineNumber += 2;
                            sb.Append(GetProductionWorkOrderPagesDocument(ref lineNumber, ref currentPage, productionWorkOrder.Id));
                        }

                        sb.Append("<table class='tableClass' width='412px' cellspacing='1px' >");
                        sb.Append("<tr align='middle'>");
                        sb.Append("<td style='width:295px;' class='title'><b>Name</b></td>");
                        sb.Append("<td class='title'><b>Stems</b></td>");
                        sb.Append("</tr>");
                        sb.Append("</table>");

                        lineNumber += 1;

                        foreach (ThinFlowerComponent component in recipeComponent.Recipe.FlowerRecipe.FlowerComponents)
                        {
                            int flowerTypeId = 0;
                            int flowerColorId = 0;
                            int flowerGradeId = 0;
                            int flowerVarietyId = 0;

                            flowerTypeId = component.Flower.Type.Id;
                            flowerColorId = component.Flower.Color.Id;
                            flowerGradeId = component.Flower.Grade.Id;
                            flowerVarietyId = component.Flower.Variety.Id;
                            totalStems += component.Quantity;

                            // A continuation page repeats only the Name/Stems heading, counted as
                            // one row, not the Flowers Recipe title.
                            if (lineNumber >= (currentPage * CountLinesPerPage))
                            {
                                sb.Append(GetProductionWorkOrderPagesDocument(ref lineNumber, ref currentPage, productionWorkOrder.Id));
                               
                                sb.Append("<table class='tableClass' width='412px' cellspacing='1px' >");
                                sb.Append("<tr align='middle'>");
                                sb.Append("<td style='width:295px;' class='title'><b>Name</b></td>");
                                sb.Append("<td class='title'><b>Stems</b></td>");
                                sb.Append("</tr>");
                                sb.Append("</table>");

                                lineNumber += 1;
                            }

                            sb.Append("<table class='tableClass' width='412px' cellspacing='1px' >");
                            sb.Append("<tr>");
                            sb.Append("<td style='width:295px;'>" + WebUtility.HtmlEncode(component.Flower.CompleteName.Trim()) + "</td>");
                            sb.Append("<td align='center'>" + component.Quantity.ToString().Trim() + "</td>");
                            sb.Append("</tr>");
                            sb.Append("</table>");

                            lineNumber += 1;

                            // The stem total for this sub-recipe is written right after its last
                            // flower component and counted as one row.
                            if (recipeComponent.Recipe.FlowerRecipe.FlowerComponents.Last().Equals(component))
                            {
                                sb.Append("<table class='tableClass' width='412px' cellspacing='1px'><tr><td style='width:295px'><b>Total Stems</b></td><td align='center' ><b>" + totalStems.ToString() + "</b></td></b></tr></table>");
                                lineNumber += 1;
                            }
                           
                        }
                        sb.Append(GetProductionWorkOrderPagesDocument(ref lineNumber, ref currentPage, productionWorkOrder.Id));
                        // Reset after every sub-recipe, so each combo component shows only its own
                        // stem total.
                        totalStems = 0;

                        // Before the 2-row hardgood heading, the same look-ahead forces a break
                        // when there are fewer than three counted rows left on the page.
                        if ((lineNumber + 3) >= (currentPage * CountLinesPerPage))
                        {
                            lineNumber += 3;
                            sb.Append(GetProductionWorkOrderPagesDocument(ref lineNumber, ref currentPage, productionWorkOrder.Id));
                        }

                        sb.Append("<table class='tableClass' width='412px' cellspacing='1px' >");
                        sb.Append("<tr>");
                        sb.Append("<td class='header'>Hardgoods Recipe</td>");
                        sb.Append("</tr>");
                        sb.Append("<tr align='middle'>");
                        sb.Append("<td style='width:295px;' class='title'><b>Description</b></td>");
                        sb.Append("<td class='title'><b>Qty</b></td>");
                        sb.Append("</tr>");
                        sb.Append("</table>");

                        lineNumber += 2;

                        // Hardgoods are listed per sub-recipe. The page check comes before each
                        // row, so a continuation page starts with the repeated heading.
                        foreach (var component in recipeComponent.Recipe.HardgoodRecipe.HardgoodComponents)
                        {
                            if (lineNumber >= (currentPage * CountLinesPerPage))
                            {
                                sb.Append(GetProductionWorkOrderPagesDocument(ref lineNumber, ref currentPage, productionWorkOrder.Id));
                                
                                sb.Append("<table class='tableClass' width='412px' cellspacing='1px' >");
                                sb.Append("<tr>");
                                sb.Append("<td class='header'>Hardgoods Recipe</td>");
                                sb.Append("</tr>");
                                sb.Append("<tr align='middle'>");
                                sb.Append("<td style='width:295px;' class='title'><b>Description</b></td>");
                                sb.Append("<td class='title'><b>Qty</b></td>");
                                sb.Append("</tr>");
                                sb.Append("</table>");

                                lineNumber += 2;
                            }

                            totalHardgoods += component.Quantity; 

                            sb.Append("<table class='tableClass' width='412px' cellspacing='1px'>");
                            sb.Append("<tr>");
                            sb.Append("<td style='width:295px;'>" + WebUtility.HtmlEncode(component.Hardgood.Name.Trim()) + "</td>");
                            sb.Append("<td align='center'>" + component.Quantity.ToString().Trim() + "</td>");
                            sb.Append("</tr>");
                            sb.Append("</table>");

                            lineNumber += 1;

                            // The hardgood total for this sub-recipe follows its last hardgood
                            // component.
                            if (recipeComponent.Recipe.HardgoodRecipe.HardgoodComponents.Last().Equals(component))
                            {
                                sb.Append("<table class='tableClass' width='412px' cellspacing='1px'><tr><td style='width:295px'><b>Total Hardgoods</b></td><td align='center'><b>" + totalHardgoods.ToString() + "</b></td></tr></table>");
                            }
                        }
                        // Resetting per component keeps each sub-recipe's hardgood total separate.
                        totalHardgoods = new Decimal(0.0);
                        combo += 1;
                    }
                }
                currentProductId++;
            }

            // The page count is the ceiling of lineNumber divided by the budget; for example, 137
            // gives 2 + 1 = 3, and exactly 150 gives 3.
            if (lineNumber % CountLinesPerPage == 0)
                countPages = (lineNumber / CountLinesPerPage);
            else
                countPages = (lineNumber / CountLinesPerPage) + 1;

            // Replaces every <CountPages> token, both in work order headers and in page-break
            // headers, with the same total.
            sb.Replace("<CountPages>", countPages.ToString());
            return sb.ToString();
        }

        /// <summary>
        /// When the count has reached the current page's budget, the overshoot is discarded by
        /// clamping the count to the start of the next page. The page number then advances, a page
        /// break with a small header showing the page and work order number is written, and 4 rows
        /// are counted for that header. Example: 52 on page 1 becomes 50, then page 2, then 54.
        /// Below the budget it returns an empty string and leaves both ref values untouched.
        /// </summary>
        public string GetProductionWorkOrderPagesDocument(ref int lines, ref int currentPage, int productionWorkOrderId)
        {
            var sb = new StringBuilder("");

            if (lines >= (CountLinesPerPage * currentPage))
            {
                lines = (CountLinesPerPage * currentPage);
                currentPage++;
                sb.Append("<div style='page-break-after:always'>&nbsp;</div>");
                sb.Append("<br>");
                sb.Append("<table style='font-family:verdana; font-size:8pt;' background-color:gray;  border='0'>");
                // The page total stays as the placeholder here and is resolved by the caller after
                // rendering ends.
                sb.Append("<tr><td style='width:480px'></td><td><b>Page No.</b> " + currentPage.ToString() + " of <CountPages></td></tr>");
                sb.Append("<tr><td style='width:480px'></td><td><b>WO #:</b>" + productionWorkOrderId.ToString() + "</td></tr>");
                sb.Append("</table>");
                sb.Append("<br>");
                
                // The 4 rows account for the spacing and the two-row page header, so content on
                // the new page starts counting after them.
                lines += 4;
            }

            return sb.ToString().Trim();
        }

    }
}
