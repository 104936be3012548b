/*
 * Builds an HTML production work order sheet for special requests. Each work-order line with boxes
 * to produce gets a header with its product data and a Code 128 barcode of the work-order id,
 * followed by the flower rows of its recipe. Page layout is simulated with a line budget: the
 * header counts 12 lines, each recipe title block 2 and each flower row 1.
 * GetSpecialProductionWorkOrderPagesDocument inserts a page break and a continuation header
 * whenever the running count reaches the end of the current page. Page headers carry a
 * "<CountPages>" placeholder that is filled only after every line has been counted, and the
 * finished document is then placed twice, side by side.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Data;
using System.Net;
using JalriNo.BusinessEntities;
using JalriNo.Products.Controller;
using JalriNo.Sales.Controller;
using JalriNo.Customers.Controller;
using JalriNo.Products.BusinessEntities;
using JalriNo.Flowers.BusinessEntities;
using JalriNo.Tools;
using GenCode128;

namespace JalriNo.Production.Controller
{
    /// <summary>
    /// GetHTMLWorkOrderDocument is the only public entry point. All page state lives in locals of
    /// GetSpecialProductionWorkOrder and is passed by ref to the page-break helper, so the only
    /// instance state is the controllers and the page size.
    /// </summary>
    public class RFWorkOrderDocument:IWorkOrderDocument
    {
        public SalesController SalesController { get; set; }
        /// <summary>
        /// Must be set before rendering. GetSpecialProductionWorkOrder calls GetRecipeComponents on
        /// it for every line with boxes to produce, so a null value throws NullReferenceException
        /// at the first such line.
        /// </summary>
        public ProductsController ProductsController { get; set; }
        public CustomersController CustomersController { get; set; }

        /// <summary>
        /// Line budget per printed page, counted in abstract units rather than HTML lines:
        /// first-page header 12, continuation header 4, recipe title block 2, each flower row 1. A
        /// break fires when the running count reaches this value times the current page number, and
        /// the page total is the running count divided by this value, rounded up.
        /// </summary>
        int countLinesPerPage = 20;

        /// <summary>
        /// Returns the special-request layout, which is the two-column HTML built by
        /// GetSpecialProductionWorkOrder.
        /// </summary>
        public string GetHTMLWorkOrderDocument(ProductionWorkOrder productionWorkOrder, bool blViewPayment)
        {
            return GetSpecialProductionWorkOrder(productionWorkOrder);
        }

        //generator of the html work order recipe header for Special Request
        private string GetSpecialProductionHeaderDocument(int productionWorkOrderId, int currentPage, ProductionWorkOrderLine productionWorkOrderLine)
        {
            // Builds the first-page header for one work-order line: a small page and WO table,
            // then a product table whose right-hand columns hold the barcode. It assumes
            // SaleOrderLine is set and divides by BoxesToProduce, which its only caller keeps
            // above zero.
            StringBuilder stringBuilder = new StringBuilder();

            decimal quantityBunches = 0;
            int quantityBoxes = 0;
            int quantityBunchesToProduce = 0;
            quantityBoxes = productionWorkOrderLine.BoxesToProduce;
            quantityBunches = productionWorkOrderLine.SaleOrderLine.Bunches;
            // Total bunches for the line, boxes times bunches per box. Convert.ToInt16 on a
            // decimal rounds midpoints to the nearest even integer and throws OverflowException
            // above 32767. For example, 3 boxes × 12 = 36, while 1 box × 2.5 becomes 2.
            quantityBunchesToProduce = Convert.ToInt16(quantityBoxes * quantityBunches);

            stringBuilder.Append("<table style='font-family:verdana; font-size:8pt;' background-color:gray;  border='0'>");
            // "<CountPages>" is a placeholder. GetSpecialProductionWorkOrder replaces every
            // occurrence with the final total only after all pages are counted.
            stringBuilder.Append("<tr><td style='width:400px'></td><td><b>Pagina No.</b> " + currentPage.ToString() + " de <CountPages></td></tr>");
            stringBuilder.Append("<tr><td style='width:400px'></td><td><b>WO #:</b>" + productionWorkOrderId.ToString() + "</td></tr>");
            stringBuilder.Append("</table>");
            stringBuilder.Append("<table class='tableClass' cellspacing='1px'>");

            //SaleOrder Line Info
            stringBuilder.Append("<tr class='items'>");
            stringBuilder.Append("<td class='items' style='font-size:20px;background-color:rgb(235,235,235);font-family:Verdana'><b>Producto:</b></td>");
            // ProductName and FoodCode fall back to "-" when they are empty strings, while the
            // SleeveCode, MiscCode, UPCLabelType and Comments rows fall back to "-" when they are
            // null.
            if (productionWorkOrderLine.SaleOrderLine.ProductName != "")
            {
                stringBuilder.Append("<td style='font-size:20px;font-family:Verdana' colspan='2' width='196px'>" + WebUtility.HtmlEncode(productionWorkOrderLine.SaleOrderLine.ProductName.ToString()) + "</td>");
            }
            else
            {
                stringBuilder.Append("<td style='font-size:20px;font-family:Verdana' colspan='2' width='196px'>-</td>");
            }
            // The barcode cell spans the Producto and Ramos rows. The barcode encodes the plain
            // id, while the caption pads it to six digits with "#000000": id 42 gives barcode "42"
            // and caption "000042".
            stringBuilder.Append("<td style='width:070px' rowspan='2' colspan='2'><img src='" + Code128Rendering.MakeBarcodeImageBase64(productionWorkOrderId.ToString()) + "' height='45px' width='144px' /><div style='text-align: center;'>" + productionWorkOrderId.ToString("#000000") + "</div></td>");
            stringBuilder.Append("</tr>");

            stringBuilder.Append("<tr>");
            stringBuilder.Append("<td style='font-size:20px;background-color:rgb(235,235,235);font-family:Verdana' class='items'><b>Ramos:</b></td>");
            stringBuilder.Append("<td style='font-size:20px;font-family:Verdana' colspan='2'>" + quantityBunchesToProduce + "</td>");
            stringBuilder.Append("</tr>");

            stringBuilder.Append("<tr>");
            stringBuilder.Append("<td style='font-size:20px;background-color:rgb(235,235,235);font-family:Verdana' class='items'><b>Capuchon:</b></td>");
            if (productionWorkOrderLine.SaleOrderLine.SleeveCode != null)
            {
                stringBuilder.Append("<td style='font-size:20px;font-family:Verdana' colspan='2'>" + WebUtility.HtmlEncode(productionWorkOrderLine.SaleOrderLine.SleeveCode.ToString()) + "</td>");
            }
            else
            {
                stringBuilder.Append("<td style='font-size:20px;font-family:Verdana' colspan='2'>-</td>");
            }
            // This empty cell spans the Capuchon, Comida, Pick and Etiqueta rows, filling the two
            // right-hand columns below the barcode so every row of the grid stays four columns
            // wide.
            stringBuilder.Append("<td rowspan='4' colspan='2'></td>");
            stringBuilder.Append("</tr>");

            stringBuilder.Append("<tr>");
            stringBuilder.Append("<td style='font-size:20px;background-color:rgb(235,235,235);font-family:Verdana' class='items'><b>Comida:</b></td>");
            if (productionWorkOrderLine.SaleOrderLine.FoodCode != "")
            {
                stringBuilder.Append("<td style='font-size:20px;font-family:Verdana' colspan='2'>" + WebUtility.HtmlEncode(productionWorkOrderLine.SaleOrderLine.FoodCode) + "</td>");
            }
            else
            {
                stringBuilder.Append("<td style='font-size:20px;font-family:Verdana' colspan='2'>-</td>");
            }
            stringBuilder.Append("</tr>");

            stringBuilder.Append("<tr>");
            stringBuilder.Append("<td style='font-size:20px;background-color:rgb(235,235,235);font-family:Verdana' class='items'><b>Pick:</b></td>");
            if (productionWorkOrderLine.SaleOrderLine.MiscCode != null)
            {
                stringBuilder.Append("<td style='font-size:20px;font-family:Verdana' colspan='2'>" + WebUtility.HtmlEncode(productionWorkOrderLine.SaleOrderLine.MiscCode.ToString()) + "</td>");
            }
            else
            {
                stringBuilder.Append("<td style='font-size:20px;font-family:Verdana' colspan='2'>-</td>");
            }
            stringBuilder.Append("</tr>");

            stringBuilder.Append("<tr>");
            stringBuilder.Append("<td style='font-size:20px;background-color:rgb(235,235,235);font-family:Verdana' class='items'><b>Etiqueta:</b></td>");
            if (productionWorkOrderLine.SaleOrderLine.UPCLabelType != null)
            {
                stringBuilder.Append("<td style='font-size:20px;font-family:Verdana' colspan='2'>" + WebUtility.HtmlEncode(productionWorkOrderLine.SaleOrderLine.UPCLabelType.ToString()) + "</td>");
            }
            else
            {
                stringBuilder.Append("<td style='font-size:20px;font-family:Verdana' colspan='2'>-</td>");
            }
            stringBuilder.Append("</tr>");

            stringBuilder.Append("<tr>");
            stringBuilder.Append("<td style='font-size:20px;background-color:rgb(235,235,235);font-family:Verdana' class='items'><b>Altura Corte:</b></td>");
            stringBuilder.Append("<td style='font-size:20px;font-family:Verdana; width:100px'></td>");
            stringBuilder.Append("<td style='font-size:20px;background-color:rgb(235,235,235);font-family:Verdana;width:100px;' class='items'><b>Bunches/Caja:</b></td>");
            // Bunches per box are printed without decimals. The trailing 0 in the format makes
            // zero print as "0" instead of an empty cell.
            stringBuilder.Append("<td style='font-size:20px;font-family:Verdana;text-align:right'>" + productionWorkOrderLine.SaleOrderLine.Bunches.ToString("####0") + "</td>");
            stringBuilder.Append("</tr>");

            stringBuilder.Append("<tr>");
            stringBuilder.Append("<td style='font-size:20px;background-color:rgb(235,235,235);font-family:Verdana'><b>Deshoje:</b></td>");
            stringBuilder.Append("<td style='font-size:20px;font-family:Verdana; width:100px'></td>");
            stringBuilder.Append("<td style='font-size:20px;background-color:rgb(235,235,235);font-family:Verdana; width:100px' class='items'><b>Full Eq. :</b></td>");
            // Full-box equivalent per box produced, FullBoxes divided by BoxesToProduce. The
            // division is done before Convert.ToDecimal, so its precision follows the types of the
            // two operands.
            stringBuilder.Append("<td style='font-size:20px;font-family:Verdana;text-align:right'>" + Convert.ToDecimal(productionWorkOrderLine.SaleOrderLine.FullBoxes / productionWorkOrderLine.BoxesToProduce) + "</td>");
            stringBuilder.Append("</tr>");

            stringBuilder.Append("<tr>");
            stringBuilder.Append("<td style='font-size:20px;background-color:rgb(235,235,235);font-family:Verdana' colspan='4'><b>Comentarios e Instrucciones:</b></td>");
            stringBuilder.Append("</tr>");

            stringBuilder.Append("<tr style='height:060px;vertical-align:top'>");
            if (productionWorkOrderLine.SaleOrderLine.Comments != null)
            {
                stringBuilder.Append("<td style='font-size:12px;font-family:Verdana' colspan='4'>" + WebUtility.HtmlEncode(productionWorkOrderLine.SaleOrderLine.Comments.ToString()) + "</td>");
            }
            else
            {
                stringBuilder.Append("<td style='font-size:12px;font-family:Verdana' colspan='4'>-</td>");
            }
            stringBuilder.Append("</tr>");

            stringBuilder.Append("</table>");

            return stringBuilder.ToString();
        }

        //generator of the html work order recipe for Special Request
        private string GetSpecialProductionWorkOrder(ProductionWorkOrder productionWorkOrder)
        {
            // Several locals carry state across all work-order lines. tempBoxLine is the current
            // page number (0 before the first rendered line), and countLines is the running line
            // budget across all pages. strRecipeName, quantityBoxes and the other quantities are
            // overwritten for each line or component rather than reset.
            DataTable dataTable = new DataTable();
            DataTable dataTableFinal = new DataTable();
            StringBuilder stringBuilderTemp = new StringBuilder();
            StringBuilder stringBuilderHeaderTemp = new StringBuilder();
            StringBuilder stringBuilder = new StringBuilder();
            List<ThinRecipeComponent> recipeComponents = new List<ThinRecipeComponent>();
            string strIntegrationCode = "";
            string strRecipeName = "";
            string strItem = "";
            int quantityPerBox = 0;
            int quantityBunchesToProduce = 0;
            int quantityBoxes = 0;
            int quantityStems = 0;
            int countLines = 0;
            int tempBoxLine = 0;
            decimal quantityBunches = 0;
            int countPages = 0;
            bool blComboSaleOrderLine;

            string entryHTML = "";

            quantityStems = 0;

            foreach (ProductionWorkOrderLine productionWorkOrderLine in productionWorkOrder.Lines)
            {
                // Lines with no boxes to produce are skipped entirely, with no header, no page and
                // no counted lines. This also keeps BoxesToProduce above zero for the header's
                // division.
                if (productionWorkOrderLine.BoxesToProduce > 0)
                {
                    stringBuilderTemp = new StringBuilder();
                    stringBuilderHeaderTemp = new StringBuilder();

                    quantityBoxes = productionWorkOrderLine.BoxesToProduce;
                    quantityBunches = productionWorkOrderLine.SaleOrderLine.Bunches;
                    // Uses the same Int16 conversion as the header, for example 4 boxes × 10 = 40,
                    // and feeds the non-combo recipe title. The combo branch recomputes the value
                    // for each sub-recipe.
                    quantityBunchesToProduce = Convert.ToInt16(quantityBoxes * quantityBunches);
                    quantityPerBox = productionWorkOrderLine.SaleOrderLine.Pack;

                    // Every rendered line after the first starts on a fresh page. countLines jumps
                    // to the end of the current page, tempBoxLine × countLinesPerPage, which drops
                    // the unused space so the page total stays right. After page 2, for instance,
                    // countLines becomes 40 even if only 25 lines were used.
                    if (tempBoxLine >= 1)
                    {
                        stringBuilderHeaderTemp.Append("<div style='page-break-after:always'>&nbsp;</div>");
                        countLines = tempBoxLine * countLinesPerPage;
                    }
                    // tempBoxLine is now the page number this line's header prints: 1 for the
                    // first line, and one past the last used page for each later line.
                    tempBoxLine++;
                    stringBuilderHeaderTemp.Append(this.GetSpecialProductionHeaderDocument(productionWorkOrder.Id, tempBoxLine, productionWorkOrderLine));
                    // The header counts as 12 budget lines. Trace for the first line: countLines
                    // goes from 0 to 12, the title block makes it 14, and six flower rows bring it
                    // to 20, so the page check after the sixth row starts page 2.
                    countLines = countLines + 12;

                    // Starts a new page with a continuation header if the header alone has already
                    // used up the current page's budget.
                    stringBuilderHeaderTemp.Append(this.GetSpecialProductionWorkOrderPagesDocument(ref countLines, ref tempBoxLine, productionWorkOrder.Id));

                    // A non-combo product renders one recipe block, titled with its first
                    // component's recipe name and the line's total bunches. A combo product
                    // renders one block for each recipe component.
                    if (productionWorkOrderLine.SaleOrderLine.Product.IsCombo == false)
                    {
                        /**********************************************************/
                        /*************PRODUCT WITH NO COMBO TYPE *****************/
                        /**********************************************************/
                        int saleOrderLineProductId = productionWorkOrderLine.SaleOrderLine.Product.Id;
                        blComboSaleOrderLine = false;
                        recipeComponents = this.ProductsController.GetRecipeComponents(saleOrderLineProductId, blComboSaleOrderLine);
                        stringBuilderTemp.Append("<table class='tableClass' cellspacing='1'>");
                        stringBuilderTemp.Append("<tr>");
                        // In the non-combo branch strRecipeName is taken from this product's own
                        // recipe components, so it never repeats an earlier line's recipe name.
                        strRecipeName = recipeComponents.Count > 0 ? recipeComponents[0].Recipe.Name : "";
                        // The title row reads "Receta: name (N Ramos )", where N is the line's
                        // total bunches computed above.
                        stringBuilderTemp.Append("<td width='516px' style='font-size:20px;background-color:rgb(235,235,235);font-family:Verdana'  width='315px'  class='items' colspan=2><b> Receta: " + WebUtility.HtmlEncode(strRecipeName) + " (" + quantityBunchesToProduce.ToString() + " Ramos )</b></td>");
                        stringBuilderTemp.Append("</tr>");
                        stringBuilderTemp.Append("<tr>");
                        stringBuilderTemp.Append("<td width='068px' style='font-size:20px;background-color:rgb(235,235,235);font-family:Verdana' align='center'>Tallos</td>");
                        stringBuilderTemp.Append("<td width='494px' style='font-size:20px;background-color:rgb(235,235,235);font-family:Verdana'>Flor Grado Color Variedad</td>");
                        stringBuilderTemp.Append("</tr>");
                        stringBuilderTemp.Append("</table>");
                        // The title row and the column-heading row together count as 2 budget
                        // lines.
                        countLines = countLines + 2;
                        foreach (ThinRecipeComponent recipeComponent in recipeComponents)
                        {
                            quantityBunches = recipeComponent.Quantity;

                            // Each flower component is rendered as its own one-row table, so the
                            // page-break markup returned by
                            // GetSpecialProductionWorkOrderPagesDocument falls between complete
                            // rows.
                            foreach (ThinFlowerComponent flowerComponent in recipeComponent.Recipe.FlowerRecipe.FlowerComponents)
                            {
                                int flowerId = flowerComponent.Flower.Type.Id;
                                int colorId = flowerComponent.Flower.Color.Id;
                                int gradeId = flowerComponent.Flower.Grade.Id;
                                int varietyId = flowerComponent.Flower.Variety.Id;
                                quantityStems = quantityStems + flowerComponent.Quantity;
                                strIntegrationCode = flowerComponent.Flower.IntegrationCode;
                                strItem = flowerComponent.Flower.Type.Name;
                                // The item description is Type, Grade, Color and Variety separated
                                // by spaces. Grade or Variety is left out when its trimmed name is
                                // "-", so a grade of "-" gives "Type Color Variety"; Color is
                                // always included.
                                if (flowerComponent.Flower.Grade.Name.Trim() != "-")
                                {
                                    strItem = strItem + " " + flowerComponent.Flower.Grade.Name.Trim();
                                }
                                strItem = strItem + " " + flowerComponent.Flower.Color.Name.Trim();
                                if (flowerComponent.Flower.Variety.Name.Trim() != "-")
                                {
                                    strItem = strItem + " " + flowerComponent.Flower.Variety.Name.Trim();
                                }

                                stringBuilderTemp.Append("<table class='tableClass' cellspacing='1'>");
                                stringBuilderTemp.Append("<tr class='title'>");
                                stringBuilderTemp.Append("<td width='068px' align='center' style='font-size:20px;font-family:Verdana'>" + flowerComponent.Quantity.ToString() + "</td>");
                                // The integration code is added in parentheses only when it is
                                // non-null and the description is not blank. The description and
                                // the code are HTML-encoded separately.
                                if (strItem.Trim() != "" && strIntegrationCode != null)
                                {
                                    stringBuilderTemp.Append("<td width='494px' style='font-size:20px;font-family:Verdana'>" + WebUtility.HtmlEncode(strItem) + " (" + WebUtility.HtmlEncode(strIntegrationCode.Trim()) + ") </td>");
                                }
                                else
                                {
                                    stringBuilderTemp.Append("<td width='494px' style='font-size:20px;font-family:Verdana'>" + WebUtility.HtmlEncode(strItem) + "</td>");
                                }
                                stringBuilderTemp.Append("</tr>");
                                stringBuilderTemp.Append("</table>");
                                countLines = countLines + 1;
                                // The page check runs after every flower row except the last one
                                // of the recipe, unless the recipe has exactly one row. Last() and
                                // Equals decide which row is last, so the equality of
                                // ThinFlowerComponent matters here. An empty list runs no
                                // iterations, so Last() is never reached for it.
                                if (!recipeComponent.Recipe.FlowerRecipe.FlowerComponents.Last().Equals(flowerComponent) || (recipeComponent.Recipe.FlowerRecipe.FlowerComponents.Count == 1))
                                {
                                    stringBuilderTemp.Append(this.GetSpecialProductionWorkOrderPagesDocument(ref countLines, ref tempBoxLine, productionWorkOrder.Id));
                                }
                            }
                        }
                        // The trailing <br> separates this line's recipes from the next block and
                        // is not counted in countLines.
                        stringBuilderTemp.Append("<br>");
                    }
                    else
                    {
                        /**********************************************************/
                        /*************PRODUCT TYPE COMBO ************************/
                        /**********************************************************/
                        blComboSaleOrderLine = true;
                        int saleOrderLineProductId = productionWorkOrderLine.SaleOrderLine.Product.Id;
                        // With the combo flag set, each returned component is a sub-recipe whose
                        // Quantity is used as bunches per box.
                        recipeComponents = this.ProductsController.GetRecipeComponents(saleOrderLineProductId, blComboSaleOrderLine);
                        foreach (ThinRecipeComponent recipeComponent in recipeComponents)
                        {
                            quantityBunches = recipeComponent.Quantity;
                            saleOrderLineProductId = recipeComponent.Recipe.Id;
                            strRecipeName = recipeComponent.Recipe.Name;
                            int recipeId = recipeComponent.Recipe.FlowerRecipe.Id;
                            quantityPerBox = recipeComponent.Quantity;
                            // Bunches for this sub-recipe are boxes times its per-box quantity,
                            // for example 5 boxes × 3 = 15 Ramos. This is plain int
                            // multiplication, with no Int16 conversion.
                            quantityBunchesToProduce = quantityBoxes * quantityPerBox;

                            stringBuilderTemp.Append("<table class='tableClass' cellspacing='1'>");
                            stringBuilderTemp.Append("<tr>");
                            stringBuilderTemp.Append("<td width='516px' style='font-size:20px;background-color:rgb(235,235,235);font-family:Verdana' style='font-size:20px' class='items' colspan=2><b> Receta: " + WebUtility.HtmlEncode(strRecipeName.Trim()) + " (" + quantityBunchesToProduce.ToString() + " Ramos )</b></td>");
                            stringBuilderTemp.Append("</tr>");
                            stringBuilderTemp.Append("<tr>");
                            stringBuilderTemp.Append("<td width='060px' style='font-size:20px;background-color:rgb(235,235,235);font-family:Verdana' class='items' align='center'>Tallos</td>");
                            stringBuilderTemp.Append("<td width='492px' style='font-size:20px;background-color:rgb(235,235,235);font-family:Verdana' class='items''>Flor Grado Color Variedad</td>");
                            stringBuilderTemp.Append("</tr>");
                            stringBuilderTemp.Append("</table>");
                            // Each sub-recipe's title block counts 2 budget lines, so a combo with
                            // three sub-recipes adds 6 before any flower rows.
                            countLines = countLines + 2;
                            foreach (ThinFlowerComponent flowerComponent in recipeComponent.Recipe.FlowerRecipe.FlowerComponents)
                            {
                                strItem = flowerComponent.Flower.Type.Name;
                                int flowerId = flowerComponent.Flower.Type.Id;
                                int colorId = flowerComponent.Flower.Color.Id;
                                int gradeId = flowerComponent.Flower.Grade.Id;
                                int varietyId = flowerComponent.Flower.Variety.Id;
                                quantityStems = quantityStems + flowerComponent.Quantity;
                                strIntegrationCode = flowerComponent.Flower.IntegrationCode;
                                if (flowerComponent.Flower.Grade.Name.Trim() != "-")
                                {
                                    strItem = strItem + " " + flowerComponent.Flower.Grade.Name.Trim();
                                }
                                strItem = strItem + " " + flowerComponent.Flower.Color.Name.Trim();
                                if (flowerComponent.Flower.Variety.Name.Trim() != "-")
                                {
                                    strItem = strItem + " " + flowerComponent.Flower.Variety.Name.Trim();
                                }

                                stringBuilderTemp.Append("<table class='tableClass' cellspacing='1'>");
                                stringBuilderTemp.Append("<tr class='title'>");
                                stringBuilderTemp.Append("<td width='064px' align='center' style='font-size:20px;font-family:Verdana'>" + flowerComponent.Quantity.ToString() + "</td>");
                                if (strItem.Trim() != "" && strIntegrationCode != null)
                                {
                                    stringBuilderTemp.Append("<td width='496px' style='font-size:20px;font-family:Verdana'>" + WebUtility.HtmlEncode(strItem) + " (" + WebUtility.HtmlEncode(strIntegrationCode.Trim()) + ") </td>");
                                }
                                else
                                {
                                    stringBuilderTemp.Append("<td width='496px' style='font-size:20px;font-family:Verdana'>" + WebUtility.HtmlEncode(strItem) + "</td>");
                                }
                                countLines = countLines + 1;
                                stringBuilderTemp.Append("</tr>");
                                stringBuilderTemp.Append("</table>");

                                // Applies the same page-check rule as the non-combo branch,
                                // evaluated separately for each sub-recipe's flower list.
                                if (!recipeComponent.Recipe.FlowerRecipe.FlowerComponents.Last().Equals(flowerComponent) || (recipeComponent.Recipe.FlowerRecipe.FlowerComponents.Count == 1))
                                {
                                    stringBuilderTemp.Append(this.GetSpecialProductionWorkOrderPagesDocument(ref countLines, ref tempBoxLine, productionWorkOrder.Id));
                                }
                            }
                        }
                        stringBuilderTemp.Append("<br>");
                    }
                    // Header and body for this line are joined with a space and appended to the
                    // document. For every line after the first, the header builder already begins
                    // with the page-break div.
                    stringBuilder.Append(stringBuilderHeaderTemp + " " + stringBuilderTemp);
                }
            }

            // The page total is countLines divided by countLinesPerPage, rounded up. For example,
            // 52 gives 2 with remainder 12, so 3 pages, and exactly 40 gives 2. With no rendered
            // lines, countLines stays 0 and the total is 0.
            if (countLines % this.countLinesPerPage == 0)
            {
                countPages = countLines / this.countLinesPerPage;
            }
            else
            {
                countPages = (countLines / this.countLinesPerPage) + 1;
            }

            // This must run after the loop, once countLines is final. It fills the placeholder in
            // both first-page and continuation headers.
            stringBuilder.Replace("<CountPages>", countPages.ToString());
            entryHTML = entryHTML + "<table>";
            // The finished document is emitted twice, in two equal columns of one table row. Both
            // copies show the same page numbers, and the page total counts a single copy.
            entryHTML = entryHTML + "<tr><td style='width:50%'>" + stringBuilder.ToString() + "</td><td style='width:50%'>" + stringBuilder.ToString() + "</td></tr>";
            entryHTML = entryHTML + "</table>";

            return entryHTML.ToString();
        }


        /// <summary>
        /// Page-break helper shared by both branches. When lines has reached the end of
        /// currentPage, it clamps lines to exactly that boundary, advances currentPage and returns
        /// a page-break div plus a continuation header; otherwise it returns an empty string. Both
        /// counters are updated through ref, so the caller's running totals move with it.
        /// </summary>
        private string GetSpecialProductionWorkOrderPagesDocument(ref int lines, ref int currentPage, int workOrderId)
        {
            StringBuilder stringBuilder = new StringBuilder("");
            if (lines >= countLinesPerPage * currentPage)
            {
                lines = countLinesPerPage * currentPage;
                currentPage = currentPage + 1;
                stringBuilder.Append("<div style='page-break-after:always'>&nbsp;</div>");
                stringBuilder.Append("<br>");
                stringBuilder.Append("<table style='font-family:verdana; font-size:8pt;' background-color:gray;  border='0'>");
                // Uses the same "<CountPages>" placeholder as the first-page header, replaced
                // later with the final total.
                stringBuilder.Append("<tr><td style='width:400px'></td><td><b>Pagina No.</b> " + currentPage.ToString() + " de <CountPages></td></tr>");
                stringBuilder.Append("<tr><td style='width:400px'></td><td><b>WO #:</b>" + workOrderId.ToString() + "</td></tr>");
                stringBuilder.Append("</table>");
                stringBuilder.Append("<br>");
                // The continuation header counts as 4 budget lines, so the new page starts at the
                // boundary plus 4, for example 24 on page 2.
                lines = lines + 4;
            }
            // When no break is needed this returns an empty string, so callers can append the
            // result without checking it.
            return stringBuilder.ToString().Trim();
        }
    }
}
