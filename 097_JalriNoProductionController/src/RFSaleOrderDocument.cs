/*
 * Builds a Spanish-labelled HTML recipe sheet for a single sale order line. A header gives the
 * page label, product, bunches, sleeve, food, pick, label type, bunches per box, full-box ratio,
 * comments and an order barcode. Recipe tables follow, listing each flower component with its stem
 * quantity. For a non-combo product, the product's own recipe components are listed; for a combo,
 * each component recipe gets its own table with bunches computed as boxes times component
 * quantity. Both come from ProductsController, which must be set. Paging uses a 17-line budget and
 * a "<CountPages>" placeholder replaced at the end, and the finished sheet is placed twice side by
 * side in a two-column table.
 */
using System;
using System.Collections.Generic;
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
    /// <summary>
    /// Formatos de Producción v001.
    /// </summary>
    public class RFSaleOrderDocument:ISaleOrderDocument
    {

        #region Controllers.

        /// <summary>
        /// Set by the caller; in this class only ProductsController is read, for recipe components.
        /// </summary>
        public SalesController SalesController { get; set; }

        public ProductsController ProductsController { get; set; }

        public CustomersController CustomersController { get; set; }


        #endregion



        /// <summary>
        /// Page budget in counted lines: the header counts 12, each recipe title block 2, each
        /// flower row 1 and each page label 4.
        /// </summary>
        int countLinesPerPage = 17;


        #region ISaleOrderDocument Members

        public string GetHTMLSaleOrderDocument(SaleOrderLine saleOrderLine)
        {
            // Passes straight through to GetSpecialSaleOrder.
            return GetSpecialSaleOrder(saleOrderLine);
        }

        #endregion


        /// <summary>
        /// Special Box Formats.
        /// </summary>
        private string GetSpecialSaleOrder(JalriNo.BusinessEntities.SaleOrderLine saleOrderLine)
        {
            
            // strAuxiliar collects the header and strFormat the recipe tables. Both are joined
            // into strDocument only when the line has boxes.
            StringBuilder strDocument = new StringBuilder();
            StringBuilder strAuxiliar = new StringBuilder();
            StringBuilder strFormat = new StringBuilder();
            List<ThinRecipeComponent> lstRecipeComponents = new List<ThinRecipeComponent>();

            string strFlowerIntegrationCode = "";
            string strFlower = "";
            string strRecipe = "";
            int iBunches = 0;
            int iBoxBunches = 0;
            int iIdRecipe = 0;
            int iStems = 0;
            decimal decBunches = 0;
            int iPageNum = 0;
            int iPageCounter = 0;
            bool blCombo;
            String strHTML = "";



            #region View Recipes for This Sale Order Line.

            // When Boxes is zero or less, no body is built. iPageNum stays 0, the page count works
            // out to 0, and the output is a table with two empty cells.
            if (saleOrderLine.Boxes > 0)
            {

                strFormat = new StringBuilder();
                strAuxiliar = new StringBuilder();
                iBoxBunches = saleOrderLine.Boxes;
                decBunches = saleOrderLine.Bunches;
                // Total bunches are boxes times bunches per box, so 10 boxes at 12.5 gives 125.
                // Convert.ToInt16 rounds a midpoint to the even integer and throws
                // OverflowException outside the Int16 range.
                iBunches = Convert.ToInt16(iBoxBunches * decBunches);


                strAuxiliar.Append("<br>");
                if (iPageCounter > 1)
                {
                    strAuxiliar.Append("<div style='page-break-after:always'>&nbsp;</div>");
                    iPageNum = iPageCounter * countLinesPerPage;
                }

                // The header page is page 1.
                iPageCounter++;

                strAuxiliar.Append(GetSpecialSaleHeaderDocument(saleOrderLine.OrderId, iPageCounter, saleOrderLine));
                iPageNum = iPageNum + 12; //12 lines plus the recipes that this product has.

                // With only the 12 header lines counted, no break occurs here under the 17-line
                // budget.
                strAuxiliar.Append(GetSpecialSaleOrderPagesDocument(ref iPageNum, ref iPageCounter, saleOrderLine.OrderId));


                if (!saleOrderLine.Product.IsCombo)
                {

                    iIdRecipe = saleOrderLine.Product.Id;
                    blCombo = false;
                    // Passing false asks for the product's own recipe components.
                    lstRecipeComponents = ProductsController.GetRecipeComponents(iIdRecipe, blCombo);


                    strFormat.Append("<table class='tableClass' cellspacing='1'>");
                    strFormat.Append("<tr>");
                    
                    // The title row shows the line's total bunches from the multiplication above.
                    strFormat.Append("<td width='516px' style='font-size:20px;background-color:rgb(235,235,235);font-family:Verdana'  width='315px'  class='items' colspan=2><b> Receta: " + WebUtility.HtmlEncode(strRecipe) + " (" + iBunches + " Ramos )</b></td>");
                    strFormat.Append("</tr>");
                    strFormat.Append("<tr>");
                    strFormat.Append("<td width='068px' style='font-size:20px;background-color:rgb(235,235,235);font-family:Verdana' align='center'>Tallos</td>");
                    strFormat.Append("<td width='494px' style='font-size:20px;background-color:rgb(235,235,235);font-family:Verdana'>Flor Grado Color Variedad</td>");
                    strFormat.Append("</tr>");
                    strFormat.Append("</table>");
                    // The title and column-header rows count as 2 lines.
                    iPageNum = iPageNum + 2;

                    foreach (ThinRecipeComponent myRecipeComponent in lstRecipeComponents)
                    {
                        foreach (ThinFlowerComponent myFlowerComponent in myRecipeComponent.Recipe.FlowerRecipe.FlowerComponents)
                        {
                            // The integration code is shown in parentheses after the flower name
                            // when it is non-null.
                            strFlowerIntegrationCode = myFlowerComponent.Flower.IntegrationCode;

                            // Builds the flower name from type, grade, color and variety, skipping
                            // a grade or variety named "-". Type "Rose", grade "-", color "Red"
                            // and variety "Freedom" give "Rose Red Freedom".
                            strFlower = myFlowerComponent.Flower.Type.Name;
                            if (myFlowerComponent.Flower.Grade.Name.Trim() != "-")
                                strFlower = strFlower + " " + myFlowerComponent.Flower.Grade.Name.Trim();
                            strFlower = strFlower + " " + myFlowerComponent.Flower.Color.Name.Trim();
                            if (myFlowerComponent.Flower.Variety.Name.Trim() != "-")
                                strFlower = strFlower + " " + myFlowerComponent.Flower.Variety.Name.Trim();




                            strFormat.Append("<table class='tableClass' cellspacing='1'>");
                            strFormat.Append("<tr class='title'>");
                            strFormat.Append("<td width='068px' align='center' style='font-size:20px;font-family:Verdana'>" + myFlowerComponent.Quantity.ToString() + "</td>");
                            if (strFlower.Trim() != "" && strFlowerIntegrationCode != null)
                                strFormat.Append("<td width='494px' style='font-size:20px;font-family:Verdana'>" + WebUtility.HtmlEncode(strFlower) + " (" + WebUtility.HtmlEncode(strFlowerIntegrationCode.Trim()) + ") </td>");
                            else
                                strFormat.Append("<td width='494px' style='font-size:20px;font-family:Verdana'>" + WebUtility.HtmlEncode(strFlower) + "</td>");
                            strFormat.Append("</tr>");
                            strFormat.Append("</table>");

                            // Each flower row counts as 1 line.
                            iPageNum++;

                        }//End Foreach Flower Components.

                        // The page check runs once per recipe, not per flower row, so a long
                        // recipe can run past 17 lines before a break is inserted.
                        strFormat.Append(GetSpecialSaleOrderPagesDocument(ref iPageNum, ref iPageCounter, saleOrderLine.OrderId));

                    }//End Foreach Recipe.

                    strFormat.Append("<br>");
                }
                else
                {
                    blCombo = true;
                    iIdRecipe = saleOrderLine.Product.Id;
                    // Passing true asks for the combo's component recipes; each one gets its own
                    // title and flower table.
                    lstRecipeComponents = ProductsController.GetRecipeComponents(iIdRecipe, blCombo);


                    foreach (ThinRecipeComponent myRecipeComponent in lstRecipeComponents)
                    {
                        iIdRecipe = myRecipeComponent.Recipe.Id;
                        strRecipe = myRecipeComponent.Recipe.Name;
                        iStems = myRecipeComponent.Quantity;
                        // Here iBoxBunches holds the box count, so 4 boxes and a component
                        // quantity of 3 give 12 bunches in the title.
                        iBunches = iBoxBunches * iStems;

                        strFormat.Append("<table class='tableClass' cellspacing='1'>");
                        strFormat.Append("<tr>");
                        strFormat.Append("<td width='516px' style='font-size:20px;background-color:rgb(235,235,235);font-family:Verdana' style='font-size:20px' class='items' colspan=2><b> Receta: " + WebUtility.HtmlEncode(strRecipe.Trim()) + " (" + iBunches + " Ramos )</b></td>");
                        strFormat.Append("</tr>");
                        strFormat.Append("<tr>");
                        strFormat.Append("<td width='060px' style='font-size:20px;background-color:rgb(235,235,235);font-family:Verdana' class='items' align='center'>Tallos</td>");
                        strFormat.Append("<td width='492px' style='font-size:20px;background-color:rgb(235,235,235);font-family:Verdana' class='items''>Flor Grado Color Variedad</td>");
                        strFormat.Append("</tr>");
                        strFormat.Append("</table>");

                        // Each combo recipe's two title rows count as 2 lines, just as in the
                        // non-combo branch.
                        iPageNum = iPageNum + 2;



                        foreach (ThinFlowerComponent myFlowerComponent in myRecipeComponent.Recipe.FlowerRecipe.FlowerComponents)
                        {
                            strFlower = myFlowerComponent.Flower.Type.Name;

                            strFlowerIntegrationCode = myFlowerComponent.Flower.IntegrationCode;
                            if (myFlowerComponent.Flower.Grade.Name.Trim() != "-")
                                strFlower = strFlower + " " + myFlowerComponent.Flower.Grade.Name.Trim();
                            strFlower = strFlower + " " + myFlowerComponent.Flower.Color.Name.Trim();
                            if (myFlowerComponent.Flower.Variety.Name.Trim() != "-")
                                strFlower = strFlower + " " + myFlowerComponent.Flower.Variety.Name.Trim();



                            strFormat.Append("<table class='tableClass' cellspacing='1'>");
                            strFormat.Append("<tr class='title'>");
                            strFormat.Append("<td width='064px' align='center' style='font-size:20px;font-family:Verdana'>" + myFlowerComponent.Quantity.ToString() + "</td>");
                            if (strFlower.Trim() != "" && strFlowerIntegrationCode != null)
                                strFormat.Append("<td width='496px' style='font-size:20px;font-family:Verdana'>" + WebUtility.HtmlEncode(strFlower) + " (" + WebUtility.HtmlEncode(strFlowerIntegrationCode.Trim()) + ") </td>");
                            else
                                strFormat.Append("<td width='496px' style='font-size:20px;font-family:Verdana'>" + WebUtility.HtmlEncode(strFlower) + "</td>");

                            // Counted once per flower row, before the row is closed.
                            iPageNum++;

                            strFormat.Append("</tr>");
                            strFormat.Append("</table>");
                        }//End Foreach Flower Components.

                        // After each combo recipe a page break may be added. With 12 header lines,
                        // 2 title lines and 3 flower rows the count reaches 17, so page 2 starts
                        // at 17 + 4 = 21 and the next break comes at 34.
                        strFormat.Append(GetSpecialSaleOrderPagesDocument(ref iPageNum, ref iPageCounter, saleOrderLine.OrderId));
                    }//End Foreach Recipe.
                    strFormat.Append("<br>");

                }//End Else IsCombo.


                // Joins header and recipes with a single space between them.
                strDocument.Append(strAuxiliar + " " + strFormat);
            }//End View Recipes For This Sale Order Line.
            #endregion

            // Rounds the page count up, so 30 counted lines give 30/17 = 1 with a remainder, hence
            // 2. The result is stored in iIdRecipe, which is reused for this purpose.
            if (iPageNum % countLinesPerPage == 0)
                iIdRecipe = iPageNum / countLinesPerPage;
            else
                iIdRecipe = (iPageNum / countLinesPerPage) + 1;

            // Replaces every "<CountPages>" placeholder, both in the header and in any page
            // labels.
            strDocument.Replace("<CountPages>", iIdRecipe.ToString());
            strHTML = "";
            strHTML += "<table>";
            // The same rendered sheet fills both half-width cells, so the printout carries two
            // identical copies side by side.
            strHTML += "<tr><td style='width:50%'>" + strDocument.ToString() + "</td><td style='width:50%'>" + strDocument.ToString() + "</td></tr>";
            strHTML += "</table>";
            return strHTML;
        }




        /// <summary>
        /// Builds the first-page label and the product header table. Bunches are computed here the
        /// same way as in GetSpecialSaleOrder, as boxes times bunches per box, converted to Int16.
        /// </summary>
        private string GetSpecialSaleHeaderDocument(int saleOrderId, int currentPage, JalriNo.BusinessEntities.SaleOrderLine saleOrderLine)
        {
            StringBuilder strProductionHeader = new StringBuilder();

            decimal decBunches = 0;
            int iBunches = 0;
            int iBoxes = 0;
            iBoxes = saleOrderLine.Boxes;

            decBunches = saleOrderLine.Bunches;
            iBunches = Convert.ToInt16(iBoxes * decBunches);

            strProductionHeader.Append("<table style='font-family:verdana; font-size:8pt;' background-color:gray;  border='0'>");
            // Leaves the "<CountPages>" placeholder for GetSpecialSaleOrder to fill in.
            strProductionHeader.Append("<tr><td style='width:400px'></td><td><b>Pagina No.</b> " + currentPage.ToString() + " de <CountPages></td></tr>");
            strProductionHeader.Append("<tr><td style='width:400px'></td><td><b>Order#:</b>" + saleOrderId.ToString() + "</td></tr>");
            strProductionHeader.Append("</table>");



            strProductionHeader.Append("<table class='tableClass' cellspacing='1px'>");
            strProductionHeader.Append("<tr class='items'>");
            strProductionHeader.Append("<td class='items' style='font-size:20px;background-color:rgb(235,235,235);font-family:Verdana'><b>Producto:</b></td>");
            // An empty ProductName prints as "-".
            if (saleOrderLine.ProductName != "")
                strProductionHeader.Append("<td style='font-size:20px;font-family:Verdana' colspan='2' width='196px'>" + WebUtility.HtmlEncode(saleOrderLine.ProductName.ToString()) + "</td>");
            else
                strProductionHeader.Append("<td style='font-size:20px;font-family:Verdana' colspan='2' width='196px'>-</td>");
            // The order barcode spans the product and bunches rows, and its caption pads the order
            // id to six digits.
            strProductionHeader.Append("<td style='width:070px' rowspan='2' colspan='2'><img src='" + Code128Rendering.MakeBarcodeImageBase64(saleOrderId.ToString()) + "' height='45px' width='144px' /><div style='text-align: center;'>" + saleOrderId.ToString("#000000") + "</div></td>");
            strProductionHeader.Append("</tr>");

            strProductionHeader.Append("<tr>");
            strProductionHeader.Append("<td style='font-size:20px;background-color:rgb(235,235,235);font-family:Verdana' class='items'><b>Ramos:</b></td>");
            strProductionHeader.Append("<td style='font-size:20px;font-family:Verdana' colspan='2'>" + iBunches + "</td>");
            strProductionHeader.Append("</tr>");

            strProductionHeader.Append("<tr>");
            strProductionHeader.Append("<td style='font-size:20px;background-color:rgb(235,235,235);font-family:Verdana' class='items'><b>Capuchon:</b></td>");
            // SleeveCode, MiscCode, UPCLabelType and Comments print "-" when null, while FoodCode
            // prints "-" only when it equals the empty string.
            if (saleOrderLine.SleeveCode != null)
                strProductionHeader.Append("<td style='font-size:20px;font-family:Verdana' colspan='2'>" + WebUtility.HtmlEncode(saleOrderLine.SleeveCode.ToString()) + "</td>");
            else
                strProductionHeader.Append("<td style='font-size:20px;font-family:Verdana' colspan='2'>-</td>");
            // An empty cell spanning four rows fills the area under the barcode column.
            strProductionHeader.Append("<td rowspan='4' colspan='2'></td>");
            strProductionHeader.Append("</tr>");

            strProductionHeader.Append("<tr>");
            strProductionHeader.Append("<td style='font-size:20px;background-color:rgb(235,235,235);font-family:Verdana' class='items'><b>Comida:</b></td>");
            if (saleOrderLine.FoodCode != "")
                strProductionHeader.Append("<td style='font-size:20px;font-family:Verdana' colspan='2'>" + WebUtility.HtmlEncode(saleOrderLine.FoodCode) + "</td>");
            else
                strProductionHeader.Append("<td style='font-size:20px;font-family:Verdana' colspan='2'>-</td>");
            strProductionHeader.Append("</tr>");

            strProductionHeader.Append("<tr>");
            strProductionHeader.Append("<td style='font-size:20px;background-color:rgb(235,235,235);font-family:Verdana' class='items'><b>Pick:</b></td>");
            if (saleOrderLine.MiscCode != null)
                strProductionHeader.Append("<td style='font-size:20px;font-family:Verdana' colspan='2'>" + WebUtility.HtmlEncode(saleOrderLine.MiscCode.ToString()) + "</td>");
            else
                strProductionHeader.Append("<td style='font-size:20px;font-family:Verdana' colspan='2'>-</td>");
            strProductionHeader.Append("</tr>");

            strProductionHeader.Append("<tr>");
            strProductionHeader.Append("<td style='font-size:20px;background-color:rgb(235,235,235);font-family:Verdana' class='items'><b>Etiqueta:</b></td>");
            if (saleOrderLine.UPCLabelType != null)
                strProductionHeader.Append("<td style='font-size:20px;font-family:Verdana' colspan='2'>" + WebUtility.HtmlEncode(saleOrderLine.UPCLabelType.ToString()) + "</td>");
            else
                strProductionHeader.Append("<td style='font-size:20px;font-family:Verdana' colspan='2'>-</td>");
            strProductionHeader.Append("</tr>");

            strProductionHeader.Append("<tr>");
            strProductionHeader.Append("<td style='font-size:20px;background-color:rgb(235,235,235);font-family:Verdana' class='items'><b>Altura Corte:</b></td>");
            // The cut-height cell is left blank.
            strProductionHeader.Append("<td style='font-size:20px;font-family:Verdana; width:100px'></td>");
            strProductionHeader.Append("<td style='font-size:20px;background-color:rgb(235,235,235);font-family:Verdana;width:100px;' class='items'><b>Bunches/Caja:</b></td>");
            // Bunches per box are formatted with no decimal places, so fractional values print
            // rounded to a whole number.
            strProductionHeader.Append("<td style='font-size:20px;font-family:Verdana;text-align:right'>" + saleOrderLine.Bunches.ToString("####0") + "</td>");
            strProductionHeader.Append("</tr>");

            strProductionHeader.Append("<tr>");
            strProductionHeader.Append("<td style='font-size:20px;background-color:rgb(235,235,235);font-family:Verdana'><b>Deshoje:</b></td>");
            // The stripping cell is left blank.
            strProductionHeader.Append("<td style='font-size:20px;font-family:Verdana; width:100px'></td>");
            strProductionHeader.Append("<td style='font-size:20px;background-color:rgb(235,235,235);font-family:Verdana; width:100px' class='items'><b>Full Eq. :</b></td>");
            // The full-box equivalent is FullBoxes divided by Boxes. Boxes is positive here
            // because the only caller runs this when Boxes > 0.
            strProductionHeader.Append("<td style='font-size:20px;font-family:Verdana;text-align:right'>" + Convert.ToDecimal(saleOrderLine.FullBoxes / saleOrderLine.Boxes) + "</td>");
            strProductionHeader.Append("</tr>");

            strProductionHeader.Append("<tr>");
            strProductionHeader.Append("<td style='font-size:20px;background-color:rgb(235,235,235);font-family:Verdana' colspan='4'><b>Comentarios e Instrucciones:</b></td>");
            strProductionHeader.Append("</tr>");

            // The comments row has a fixed 60px height, with text aligned to the top.
            strProductionHeader.Append("<tr style='height:060px;vertical-align:top'>");
            if (saleOrderLine.Comments != null)
                strProductionHeader.Append("<td style='font-size:12px;font-family:Verdana' colspan='4'>" + WebUtility.HtmlEncode(saleOrderLine.Comments.ToString()) + "</td>");
            else
                strProductionHeader.Append("<td style='font-size:12px;font-family:Verdana' colspan='4'>-</td>");
            strProductionHeader.Append("</tr>");

            strProductionHeader.Append("</table>");

            strProductionHeader.Append("<br>");

            return strProductionHeader.ToString();
        }


        /// <summary>
        /// Works like the work-order page helper but with the 17-line budget and Spanish labels.
        /// When the count is below the current page's limit it returns an empty string and leaves
        /// both ref values unchanged.
        /// </summary>
        private string GetSpecialSaleOrderPagesDocument(ref int lines, ref int currentPage, int saleOrderId)
        {
            StringBuilder strOrder = new StringBuilder("");

            

            if (lines >= countLinesPerPage * currentPage)
            {
                // Snaps the count to the page boundary and moves to the next page, so overshoot on
                // the finished page is dropped.
                lines = countLinesPerPage * currentPage;
                currentPage = currentPage + 1;
                
                strOrder.Append("<div style='page-break-after:always'>&nbsp;</div>");
                strOrder.Append("<br>");
                strOrder.Append("<table style='font-family:verdana; font-size:8pt;' background-color:gray;  border='0'>");
                strOrder.Append("<tr><td style='width:350px'></td><td><b>Pagina No.</b> " + currentPage.ToString() + " de <CountPages></td></tr>");
                strOrder.Append("<tr><td style='width:350px'></td><td><b>Order #:</b>" + saleOrderId.ToString() + "</td></tr>");
                strOrder.Append("</table>");
                strOrder.Append("<br>");
                // The page label costs 4 lines of the new page's budget.
                lines = lines + 4;
            }

            return strOrder.ToString().Trim();
        }


    }//End Class.
}//End Namespace.
