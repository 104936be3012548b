/*
 * Builds a printable HTML production work order from a ProductionWorkOrder. It starts with a
 * header table holding the id, a barcode, any subtask or additional task, the employee or group,
 * the employee count, the boxes, and optionally the total payment. Below that it adds one row per
 * work-order line with customer, SKU, UPC, pack, box code, order and due date.
 * GetHTMLWorkOrderDocument passes straight to GetProductionWorkOrderDocument, which fetches each
 * line's sale order through SalesController, so that property must be set before the call.
 * Pagination keeps a running line count against CountLinesPerPage.
 * GetProductionWorkOrderPagesDocument inserts page breaks labelled "of <CountPages>", and that
 * placeholder is replaced with the final page total once every row is written.
 */
using System;
using System.Linq;
using JalriNo.BusinessEntities;
using JalriNo.Common.BusinessEntities;
using JalriNo.Flowers.BusinessEntities;
using JalriNo.Hardgoods.BusinessEntities;
using JalriNo.Products.BusinessEntities;
using System.Text;
using System.Net;
using JalriNo.DataAccess;
using JalriNo.Tools;
using GenCode128;
using JalriNo.Sales.Controller;
using JalriNo.Products.Controller;
using JalriNo.Customers.Controller;

namespace JalriNo.Production.Controller
{
    public class GeneralWorkOrderDocument : IWorkOrderDocument
    {
        #region Controllers.

        /// <summary>
        /// Set by the caller; in this class only SalesController is read, once per work-order line.
        /// </summary>
        public SalesController SalesController { get; set; }

        public ProductsController ProductsController { get; set; }

        public CustomersController CustomersController { get; set; }


        #endregion


        /// <summary>
        /// Page budget in counted lines: the header counts 9, the column-title row 2, each line row
        /// 1, each page label 4 and the closing table 1.
        /// </summary>
        int CountLinesPerPage = 50;




        #region IWorkOrderDocument Members

        /// <summary>
        /// Formato de la Orden General.
        /// </summary>
        public string GetHTMLWorkOrderDocument(JalriNo.BusinessEntities.ProductionWorkOrder productionWorkOrder, bool blViewPayment)
        {
            return GetProductionWorkOrderDocument(productionWorkOrder, blViewPayment);
        }

        #endregion

        /// <summary>
        /// Retorna el Encabezado de la Orden de Producción.
        /// </summary>
        public string GetProductionWorkOrderHeadDocument(JalriNo.BusinessEntities.ProductionWorkOrder productionWorkOrder, bool blViewPayment)
        {
            StringBuilder strHeader = new StringBuilder("");
            // The div id and name carry the work order id, so several orders rendered on one page
            // get distinct ids.
            strHeader.Append("<div id='divProductionWorkOrderHead" + productionWorkOrder.Id.ToString() + "' name='divProductionWorkOrderHead" + productionWorkOrder.Id.ToString() + "' >");
            strHeader.Append("<table class='tableClass' border='0' cellspacing='1'>");
            strHeader.Append("<tr align='center'>");
            strHeader.Append("<td class='recipeHeader'>Work Order #</td>");
            strHeader.Append("<td width='100px' class='Not'> " + productionWorkOrder.Id.ToString() + "</td>");
            // The barcode cell spans the header rows beside it, and its rowspan is one larger when
            // the Total Payment row is added. The caption pads the id to six digits, so id 42
            // prints as 000042.
            if (blViewPayment)
                strHeader.Append("<td width='100px' class='Not' rowspan='7'><img src='" + Code128Rendering.MakeBarcodeImageBase64(productionWorkOrder.Id.ToString()) + "' height='60px' width='144px' /><div>" + productionWorkOrder.Id.ToString("#000000") + "</div></td>");
            else
                strHeader.Append("<td width='100px' class='Not' rowspan='6'><img src='" + Code128Rendering.MakeBarcodeImageBase64(productionWorkOrder.Id.ToString()) + "' height='60px' width='144px' /><div>" + productionWorkOrder.Id.ToString("#000000") + "</div></td>");
            strHeader.Append("</tr>");

            // Subtask and Additional Task rows appear only when their values are non-null, so the
            // header height varies with them.
            if (productionWorkOrder.SubTask != null)
            {
                strHeader.Append("<tr align='center'>");
                strHeader.Append("<td class='recipeHeader'>Subtask</td>");
                strHeader.Append("<td width='100px' class='Not'> " + WebUtility.HtmlEncode(productionWorkOrder.SubTask.Name) + "</td>");
                strHeader.Append("</tr>");
            }


            if (productionWorkOrder.AdditionalTasksString != null)
            {
                strHeader.Append("<tr align='center'>");
                strHeader.Append("<td class='recipeHeader'>Additional Task</td>");
                strHeader.Append("<td width='100px' class='Not'> " + WebUtility.HtmlEncode(productionWorkOrder.AdditionalTasksString) + "</td>");
                strHeader.Append("</tr>");
            }



            strHeader.Append("<tr align='center'>");
            strHeader.Append("<td class='recipeHeader'>Employee</td>");
            // Prints the Employee name unless EmployeeId is -1, in which case it prints the
            // ProductionGroup instead. When both are null it prints "-".
            if (productionWorkOrder.Employee != null || productionWorkOrder.ProductionGroup != null)
            {
                if (productionWorkOrder.EmployeeId != -1)
                    strHeader.Append("<td width='100px' class='Not'>" + WebUtility.HtmlEncode(productionWorkOrder.Employee.Trim()) + "</td>");
                else
                    strHeader.Append("<td width='100px' class='Not'>" + WebUtility.HtmlEncode(productionWorkOrder.ProductionGroup.Trim()) + "</td>");
            }
            else strHeader.Append("<td width='100px' class='Not'>-</td>");
            strHeader.Append("</tr>");

            strHeader.Append("<tr align='center'>");
            strHeader.Append("<td class='recipeHeader'>N° Employees</td>");
            strHeader.Append("<td width='100px' class='Not'>" + productionWorkOrder.NumberOfEmployees.ToString() + "</td>");
            strHeader.Append("</tr>");

            strHeader.Append("<tr align='center'>");
            strHeader.Append("<td class='recipeHeader'>Total Boxes</td>");
            strHeader.Append("<td>" + productionWorkOrder.BoxesToProduce.ToString().Trim() + "</td>");
            strHeader.Append("</tr>");
            if (blViewPayment)
            {
                strHeader.Append("<tr align='center'>");
                strHeader.Append("<td class='recipeHeader'>Total Payment</td>");
                // The custom format adds a currency sign and the culture's group separators, so
                // 1234.5 renders as $1,234.50 under an en-US culture.
                strHeader.Append("<td>" + productionWorkOrder.TotalPaymentAmount.ToString("$#,###,###,###0.00").Trim() + "</td>");
                strHeader.Append("</tr>");
            }
            strHeader.Append("</table>");
            strHeader.Append("</div>");


            return strHeader.ToString().Trim();


        }//End Method.




        /// <summary>
        /// Genera el documento de la Work Order por Producto.
        /// </summary>
        public string GetProductionWorkOrderDocument(JalriNo.BusinessEntities.ProductionWorkOrder productionWorkOrder, bool blViewPayment)
        {
            StringBuilder strFormat = new StringBuilder("");

            ThinSaleOrder objSaleOrder = new ThinSaleOrder();
            String strSKU;

            int iCurrentLine;
            int iProductId;
            int iCurrentPack;
            string strCurrentBoxCode;


            int iPageNum = 0;
            int iCartBoxes = 0;




            iCurrentLine = 0;


            iPageNum = 1;


            strFormat.Append(GetProductionWorkOrderHeadDocument(productionWorkOrder, blViewPayment));
            // Counts the header as a fixed 9 lines whichever optional rows were written.
            iCurrentLine += 9;

            strFormat.Append("<br>");
            strFormat.Append("<table class='tableClass' border='0' cellspacing='1'>");
            strFormat.Append("<tr align='center'>");
            strFormat.Append("<td class='title'>Customer</td>");
            strFormat.Append("<td class='title'>Product</td>");
            strFormat.Append("<td class='title'>Name</td>");
            strFormat.Append("<td class='title'>Boxes To Produce</td>");
            strFormat.Append("<td class='title'>UPC</td>");
            strFormat.Append("<td class='title'>Pull Date</td>");
            strFormat.Append("<td class='title'>Pack</td>");
            strFormat.Append("<td class='title'>Box Code</td>");
            strFormat.Append("<td class='title'>Order</td>");
            strFormat.Append("<td class='title'>PO #</td>");
            strFormat.Append("<td class='title'>Due Date</td>");
            if (blViewPayment)
                strFormat.Append("<td class='title'>Payment</td>");
            strFormat.Append("</tr>");
            // The title row counts as 2 lines of the page budget.
            iCurrentLine += 2;


            foreach (ProductionWorkOrderLine objProductionWorkOrderLine in productionWorkOrder.Lines)
            {
                iCartBoxes = 0;

                iProductId = objProductionWorkOrderLine.SaleOrderLine.Product.Id;
                iCurrentPack = objProductionWorkOrderLine.SaleOrderLine.Pack;
                strCurrentBoxCode = objProductionWorkOrderLine.SaleOrderLine.BoxCode;
                
                // Issues one SalesController lookup per line, even when several lines share the
                // same OrderId.
                objSaleOrder = SalesController.GetThinSaleOrder(objProductionWorkOrderLine.SaleOrderLine.OrderId);


                // Adds a page break between two line tables once the running line count reaches
                // the end of the current page; each line row advances iCurrentLine by one.
                if (iCurrentLine >= iPageNum * CountLinesPerPage)
                {
                    strFormat.Append("</table>");
                    // The helper moves iCurrentLine to the page boundary plus 4 and advances
                    // iPageNum. With a budget of 50, the header (9) and titles (2) take 11 lines,
                    // so 39 rows fit on page 1. The break then sets the count to 54 on page 2, and
                    // the next break comes at 100.
                    strFormat.Append(GetProductionWorkOrderPagesDocument(ref iCurrentLine, ref iPageNum, productionWorkOrder.Id));
                    // The continuation table opens without repeating the column-title row.
                    strFormat.Append("<table class='tableClass' border='0' cellspacing='1'>");
                }




                // The SKU is the product type code, a dash, and the product id padded to five
                // digits, so type "FL" with id 123 gives "FL-00123".
                strSKU = objProductionWorkOrderLine.SaleOrderLine.Product.ProductType.Code + "-" + objProductionWorkOrderLine.SaleOrderLine.Product.Id.ToString("#00000");

                // Sums BoxesToProduce over every line in the order, including this one, that has
                // the same product, pack and box code. This rescans all lines for each line.
                foreach (ProductionWorkOrderLine objProductionWorkOrderLineAux in productionWorkOrder.Lines)
                {
                    if (iProductId == objProductionWorkOrderLineAux.SaleOrderLine.Product.Id && objProductionWorkOrderLineAux.SaleOrderLine.Pack == iCurrentPack && objProductionWorkOrderLineAux.SaleOrderLine.BoxCode == strCurrentBoxCode)
                    {
                        iCartBoxes += objProductionWorkOrderLineAux.BoxesToProduce;
                    }
                }


                strFormat.Append("<tr align='center'>");
                strFormat.Append("<td width='110'>" + WebUtility.HtmlEncode(objSaleOrder.Customer.Name.Trim()) + "</td>");
                strFormat.Append("<td width='80'>" + WebUtility.HtmlEncode(strSKU.Trim()) + "</td>");
                strFormat.Append("<td width='150'><b>" + WebUtility.HtmlEncode(objProductionWorkOrderLine.SaleOrderLine.ProductName.Trim()) + "</b></td>");
                strFormat.Append("<td width='75'>" + objProductionWorkOrderLine.BoxesToProduce + "</td>");
                strFormat.Append("<td width='110'>" + WebUtility.HtmlEncode(objProductionWorkOrderLine.SaleOrderLine.UPCBox.Number.Trim()) + "</td>");
                strFormat.Append("<td width='140'>" + WebUtility.HtmlEncode(objProductionWorkOrderLine.SaleOrderLine.UPCBox.PullDate.Trim()) + "</td>");
                strFormat.Append("<td width='40'>" + objProductionWorkOrderLine.SaleOrderLine.Pack.ToString().Trim() + "</td>");
                strFormat.Append("<td width='60'>" + WebUtility.HtmlEncode(objProductionWorkOrderLine.SaleOrderLine.BoxCode.Trim()) + "</td>");
                // The order id is zero-padded to ten digits.
                strFormat.Append("<td width='90'>" + objProductionWorkOrderLine.SaleOrderLine.OrderId.ToString("#0000000000") + "</td>");
                strFormat.Append("<td width='90'>" + WebUtility.HtmlEncode(objSaleOrder.PONumber.Trim()) + "</td>");
                // The date format comes from the current culture.
                strFormat.Append("<td width='80'>" + objSaleOrder.DueDate.ToShortDateString().Trim() + "</td>");
                if (blViewPayment)
                    strFormat.Append("<td width='60'>" + objProductionWorkOrderLine.PaymentAmount.ToString("$#,###,###,###0.00") + "</td>");
                strFormat.Append("</tr>");
                iCurrentLine++;
            }



            strFormat.Append("</table>");

            // Counts the closing table as one more line before the page total is taken.
            iCurrentLine++;


            // Rounds the page count up: 73 lines gives 73/50 = 1 with a remainder, so 2 pages,
            // while exactly 100 gives 2.
            if (iCurrentLine % CountLinesPerPage == 0)
                iPageNum = iCurrentLine / CountLinesPerPage;
            else
                iPageNum = (iCurrentLine / CountLinesPerPage) + 1;

            // Replaces every "<CountPages>" placeholder left by the page labels.
            strFormat.Replace("<CountPages>", iPageNum.ToString());



            return strFormat.ToString();
        }



        /// <summary>
        /// divide la orden de producción por páginas.
        /// </summary>
        public string GetProductionWorkOrderPagesDocument(ref int lines, ref int currentPage, int productionWorkOrderId)
        {
            StringBuilder strProductionWorkOrderPages = new StringBuilder("");

            if (lines >= CountLinesPerPage * currentPage)
            {
                // Snaps the count to the page boundary, so any overshoot on the finished page is
                // not carried into the next one.
                lines = CountLinesPerPage * currentPage;
                currentPage = currentPage + 1;
                strProductionWorkOrderPages.Append("<div style='page-break-after:always'>&nbsp;</div>");
                strProductionWorkOrderPages.Append("<br>");
                strProductionWorkOrderPages.Append("<table style='font-family:verdana; font-size:8pt;' background-color:gray;  border='0'>");
                strProductionWorkOrderPages.Append("<tr><td style='width:480px'></td><td><b>Page No.</b> " + currentPage.ToString() + " of <CountPages></td></tr>");
                strProductionWorkOrderPages.Append("<tr><td style='width:480px'></td><td><b>WO #:</b>" + productionWorkOrderId.ToString() + "</td></tr>");
                strProductionWorkOrderPages.Append("</table>");
                strProductionWorkOrderPages.Append("<br>");
                // The label block takes 4 lines of the new page's budget.
                lines = lines + 4;
            }

            return strProductionWorkOrderPages.ToString().Trim();
        }//End Method.





    }
}
