/*
 * Builds a printable HTML production work order: a header block, then a detail section for each
 * distinct product on the order with its recipe's flowers and hardgoods. Paging rests on an
 * estimated line count rather than real HTML height. Every renderer adds line units to a
 * cumulative counter and calls GetProductionWorkOrderPagesDocument, which inserts a page break and
 * a small page header once the counter reaches 50 × the current page. Headers write a <CountPages>
 * token, and only GetProductionWorkOrderDocument replaces it with the final page total after every
 * section is built. GetDictionary collects flower and hardgood totals into instance fields, and
 * RenderFlowersAndHardgoosSummary prints them; GetProductionWorkOrderDocumentSummary renders a
 * separate one-row-per-line overview table.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Text;
using JalriNo.Sales.Controller;
using JalriNo.BusinessEntities;
using JalriNo.Products.Controller;
using JalriNo.Customers.Controller;
using JalriNo.Products.BusinessEntities;
using JalriNo.Common.BusinessEntities;
using JalriNo.Flowers.BusinessEntities;
using JalriNo.Hardgoods.BusinessEntities;

namespace JalriNo.Production.Controller
{
	/// <summary>
	/// Document renderer whose page counter and flower and hardgood summaries are instance fields.
	/// Nothing in the class resets them, so they carry over between calls on the same object.
	/// SalesController and ProductsController are called while rendering lines and gathering
	/// summaries, so both must be assigned before any rendering method runs.
	/// </summary>
	class SummaryWorkOrderDocument : IWorkOrderDocument
	{
		//Propertie
		public JalriNo.Sales.Controller.SalesController SalesController{get; set;}
		/// <summary>
		/// Loads recipe components by product id and combo flag, in GetDictionary and in both
		/// branches of RenderWorkOrderLinesProduct.
		/// </summary>
		public JalriNo.Products.Controller.ProductsController ProductsController { get; set; }
		public JalriNo.Customers.Controller.CustomersController CustomersController { get; set; }

        /// <summary>
        /// Total stems per flower for the whole work order, keyed by the trimmed flower
        /// CompleteName, so two flowers with the same trimmed name share one total. GetDictionary
        /// fills it and RenderFlowersAndHardgoosSummary reads it.
        /// </summary>
        public Dictionary<string, int> dicFlowersSummary = new Dictionary<string, int>();
		public Hashtable FlowersSummary = new Hashtable();
		/// <summary>
		/// Keys of dicFlowersSummary in the order they were first met.
		/// RenderFlowersAndHardgoosSummary sorts this list in place and walks it to print rows, so
		/// every name here must also exist as a key in dicFlowersSummary.
		/// </summary>
		public List<string> FlowerNames = new List<string>();
        public Dictionary<string, int> HargoodsSummary = new Dictionary<string, int>();
        /// <summary>
        /// GetDictionary appends one trimmed hardgood name each time it meets a hardgood id it has
        /// not seen before; names may repeat when different ids share a name.
        /// </summary>
        public List<string> HargoodNames = new List<string>();
        /// <summary>
        /// Hardgood totals keyed by the hardgood Id as text. Each list holds a single MultiValue
        /// with the keys Name, Code, IntegrationCode and Count, and only element 0 is ever read or
        /// updated. Keying by id keeps same-named hardgoods in separate rows.
        /// </summary>
        private Dictionary<string, List<MultiValue<string>>> dicHargoodsSummary = new Dictionary<string, List<MultiValue<string>>>();
		public Hashtable RecipesSummary = new Hashtable();

		public string[] ProductCodes = new string[] { "BQ", "BR", "AR", "CB", "BK" };

		public struct ProductionTasks
		{
			public string Code;
			public int HouseMade;
			public int ChopAndDrop;
			public int Repack;
			public string IntegrationCode;
		}

		public struct RecipeInfo
		{
			public string Code;
			public string Name;
			public int Pack;
			public int Stems;
			public string UPCName;
			public string UPCText;
			public string UPC;
			public string PullDate;
			public string RetailPrice;
			public int Bunches;
			public int BoxesPerWorkOrder;
            public string IntegrationCode;
		}

		/// <summary>
		/// Page size in line units. The line counters are cumulative over the whole document, so
		/// page N is full when a counter reaches 50 × N, e.g. 100 for page 2.
		/// </summary>
		private int countLinesPerPage = 50;
		/// <summary>
		/// One-based page number, advanced only by GetProductionWorkOrderPagesDocument.
		/// RenderWorkOrderLines receives it by ref, so its parameter and this field are the same
		/// variable.
		/// </summary>
		private int currentPage = 1;   

        /// <summary>
        /// Gets the HTML work order document.
        /// </summary>
        /// <param name="productionWorkOrder">The production work order.</param>
        /// <returns>Production work order string</returns>
	    public string GetHTMLWorkOrderDocument(ProductionWorkOrder productionWorkOrder, Boolean blViewPayment)
	    {
	        // The payment flag is not passed on, so the output is the same whichever value is
	        // given.
	        return GetProductionWorkOrderDocument(productionWorkOrder);
	    }

		/// <summary>
		/// Gets the production work order document.
		/// </summary>
		/// <param name="productionWorkOrder">The production work order.</param>
		/// <returns>Production work order string</returns>
		public string GetProductionWorkOrderDocument(ProductionWorkOrder productionWorkOrder) {
			StringBuilder sb = new StringBuilder("");

			int boxesToProduce = 0;
			int lines = 0;
			int pages = 1;
			int productionWorkOrderId = 0;

			if (productionWorkOrder.Id == -1)
			{
				productionWorkOrderId = -1;
			}
			else
			{
				productionWorkOrderId = productionWorkOrder.Id;
			}         
            //Get the dictionary that does the Summary of Flowers and HardGoods
            GetDictionary(productionWorkOrder);
			
			//Render html for front office
			sb.Append(GetProductionWorkOrderHeadDocument(productionWorkOrder, currentPage));
			//Summary work order document
			lines = lines + 5;
			// Starting estimate is five line units for the header plus one per work order line,
			// e.g. an order with 8 lines starts at 13. This count, not the real HTML height,
			// decides where page breaks fall.
			lines = lines + productionWorkOrder.Lines.Count();

            //Group by Products
            List<int> dis = productionWorkOrder.Lines.Select(Line => Line.SaleOrderLine.Product.Id).Distinct().ToList();            
            // Each distinct product is rendered once, in the order its first line appears, with
            // the boxes from all of its lines added up.
            foreach (var productId in dis)
            {
                //Query to Group by boxes and productId
                List<string> box = productionWorkOrder.Lines.Where(Line => Line.SaleOrderLine.Product.Id == productId).Select(Line => Line.SaleOrderLine.BoxCode).Distinct().ToList();

                // Sums BoxesToProduce per product and box code and keeps only positive sums.
                // Example: box A lines with 3 and -1 give 2 and box B lines with 4 give 4, so the
                // product shows 6; a box code summing to 0 or -2 adds nothing.
                foreach (var boxes in box)
                {
                    //Query to get the Boxes to produce from a Group of Boxes and Products
                    int boxesToProduceSum = productionWorkOrder.Lines.Where(item => item.SaleOrderLine.Product.Id == productId && item.SaleOrderLine.BoxCode == boxes).Select(item => item.BoxesToProduce).Sum();

                    // Positive sums from every box code of the same product are added together.
                    if (boxesToProduceSum > 0) { boxesToProduce = boxesToProduce + boxesToProduceSum; }
                }

                //Query to get all the work order lines with same ProductId
                var productionWorkOrderLines = productionWorkOrder.Lines.Where(workOrderLine => workOrderLine.SaleOrderLine.Product.Id == productId);
                // Display fields such as name, pack, UPC and comments come only from the product's
                // first line; its other lines contribute only their boxes.
                if (productionWorkOrderLines.ToList().Count > 0)
                {
                    //Call method to render work order lines
                    sb.Append(RenderWorkOrderLines(productionWorkOrderLines.ToList()[0], boxesToProduce, productionWorkOrder, productionWorkOrderId, ref currentPage, ref lines));
                    // Reset so the next product starts its box total from zero.
                    boxesToProduce = 0;
                }
            }
			sb.Append("<br>");
			// Counts the trailing break so the page total includes it.
			lines++;
			// Page total from the final line count: an exact multiple of 50 gives lines / 50, and
			// anything else rounds up. Example: 100 gives 2 pages; 120 gives 120 / 50 = 2 by
			// integer division, plus 1, so 3.
			if ((lines % countLinesPerPage) == 0)
			{
				pages = lines / countLinesPerPage;
			}
			else
			{
				decimal countPages = (lines / countLinesPerPage) + 1;
				pages = Convert.ToInt32(Math.Floor(countPages));
			}
			// Every header written so far holds the literal <CountPages> token, and replacing it
			// here puts the same total on each page.
			sb.Replace("<CountPages>", pages.ToString());
			return sb.ToString();
		}

		/// <summary>
		/// Renders the work order lines.
		/// </summary>
		/// <param name="productionWorkOrderLine">The production work order line.</param>
		/// <param name="boxesToProduce">The boxes to produce.</param>
		/// <param name="productionWorkOrder">The production work order.</param>
		/// <returns>Production work orders lines</returns>
		public string RenderWorkOrderLines(ProductionWorkOrderLine productionWorkOrderLine, int boxesToProduce, ProductionWorkOrder productionWorkOrder, int productionWorkOrderId, ref int currentPage, ref int lines)
		{
			// Renders one product's detail block: a four-column table of product, UPC and box
			// data, then its numbered specifications and comments, then the recipe tables from
			// RenderWorkOrderLinesProduct. lines and currentPage are shared with the caller by
			// ref, so later sections continue the same page count.
			int index = 0;
            int recipeId = productionWorkOrderLine.SaleOrderLine.Product.Id;
			string productName = null;
			string[] specifications = null;
			StringBuilder sb = new StringBuilder();
			bool blSpecification = false;
			ThinSaleOrder thinSaleOrder = new ThinSaleOrder();
			// Loads this line's sale order only to print its order-level comment in the
			// specifications cell.
			thinSaleOrder = SalesController.GetThinSaleOrder(productionWorkOrderLine.SaleOrderLine.OrderId);

			// Starts a new page first if the previous product already filled the current one.
			sb.Append(GetProductionWorkOrderPagesDocument(ref lines, ref currentPage, productionWorkOrderId));
			// Code format is the product type code, a dash, and the id padded to at least five
			// digits, e.g. type BQ and id 42 give BQ-00042.
			productName = productionWorkOrderLine.SaleOrderLine.Product.ProductType.Code 
				+ "-" 
				+ productionWorkOrderLine.SaleOrderLine.Product.Id.ToString("#00000");

			//Rendering product information
			sb.Append("<table class='tableClass' cellspacing='1px' style='width:745px'>");
			sb.Append("<tr>");
			sb.Append("<td style='width:129px' class='title'>Name</td>");
			sb.Append("<td style='width:200px'><b>" + WebUtility.HtmlEncode(productionWorkOrderLine.SaleOrderLine.Product.Name.Trim()) + "</b></td>");
			sb.Append("<td style='width:129px' class='title'>Product</td>");
			sb.Append("<td style='width:200px'>" + productName.Trim() + "</td>");
			sb.Append("</tr>");
			// Each table row of two label and value pairs counts as one line unit.
			lines = lines + 1;
			sb.Append("<tr>");
			sb.Append("<td class='title'>Pack</td>");
			sb.Append("<td>" + productionWorkOrderLine.SaleOrderLine.Pack.ToString().Trim() + "</td>");
			sb.Append("<td class='title'>Retail Price</td>");
			sb.Append("<td>" + productionWorkOrderLine.SaleOrderLine.UPCBox.RetailPrice.ToString() + "</td>");
			sb.Append("</tr>");
			lines = lines + 1;

			// After every two rows, a full page closes the open table, writes the page break and
			// page header, and opens a new table with the same attributes, so the remaining rows
			// continue on the next page.
			if (lines >= (countLinesPerPage * currentPage))
			{
				sb.Append("</table>");
				sb.Append(GetProductionWorkOrderPagesDocument(ref lines, ref currentPage, productionWorkOrderId));
				sb.Append("<table class='tableClass' cellspacing='1px' style='width:745px'>");
			}

			sb.Append("<tr>");
			sb.Append("<td class='title'>Slot</td>");
			sb.Append("<td>" + productionWorkOrderLine.SaleOrderLine.SKU.Trim() + "</td>");
			sb.Append("<td class='title'>Box</td>");
			sb.Append("<td>" + productionWorkOrderLine.SaleOrderLine.BoxCode.Trim() + "</td>");
			sb.Append("</tr>");
			lines = lines + 1;
			sb.Append("<tr>");
			sb.Append("<td class='title'>Boxes To Produce</td>");
			sb.Append("<td>" + boxesToProduce.ToString() + "</td>" );
			sb.Append("<td class='title'>Item</td>");

            // Shows the external sequence number only when it is positive; zero or a negative
            // value prints a dash.
            if (productionWorkOrderLine.SaleOrderLine.ExternalSequenceNumber > 0)
            {
                sb.Append("<td>" + productionWorkOrderLine.SaleOrderLine.ExternalSequenceNumber.ToString() + "</td>");
            }
            else
            {
                sb.Append("<td>-</td>");
            }				
			sb.Append("</tr>");
			lines = lines + 1;

			if (lines >= (countLinesPerPage * currentPage))
			{
				sb.Append("</table>");
				sb.Append(GetProductionWorkOrderPagesDocument(ref lines, ref currentPage, productionWorkOrderId));
				sb.Append("<table class='tableClass' cellspacing='1px' style='width:745px'>");
			}

			sb.Append("<tr>");
			sb.Append("<td class='title'>Pull Date</td>");
			sb.Append("<td>" + productionWorkOrderLine.SaleOrderLine.UPCBox.PullDate.Trim() + "</td>");
			sb.Append("<td class='title'>UPC</td>");
			sb.Append("<td>" + productionWorkOrderLine.SaleOrderLine.UPCBox.Number.Trim() + "</td>");
            sb.Append("</tr>");
            lines = lines + 1;
            sb.Append("<tr>");
			sb.Append("<td class='title'>Units To Produce</td>");
			// Units are pack times the grouped box total, e.g. a pack of 12 and 6 boxes give 72.
			sb.Append("<td colspan='3' >" + (productionWorkOrderLine.SaleOrderLine.Pack * boxesToProduce).ToString() + "</td>");
			sb.Append("</tr>");
			lines = lines + 1;

			if (lines >= (countLinesPerPage * currentPage))
			{
				sb.Append("</table>");
				sb.Append(GetProductionWorkOrderPagesDocument(ref lines, ref currentPage, productionWorkOrderId));
				sb.Append("<table class='tableClass' cellspacing='1px' style='width:745px'>");
			}
			sb.Append("<tr>");
			sb.Append("<td colspan='4' class='title'>Comments And Specifications </td>");
			sb.Append("</tr>");
			lines = lines + 1;
			
			if (lines >= (countLinesPerPage * currentPage))
			{
				sb.Append("</table>");
				sb.Append(GetProductionWorkOrderPagesDocument(ref lines, ref currentPage, productionWorkOrderId));
				sb.Append("<table class='tableClass' cellspacing='1px' style='width:745px'>");
			}

			sb.Append("<tr>");
			sb.Append("<td colspan='4'>");
			blSpecification = false;
			// The cell counts as one line unit even before any specification is written.
			lines = lines + 1;
			// Product specifications are split on newline characters into one numbered entry per
			// line.
			specifications = productionWorkOrderLine.SaleOrderLine.Product.Specifications.Split("\n".ToCharArray());
			index = 0;
		
			if(specifications.Length > 0)
			{
				foreach (string specification in specifications)
				{
					// Blank or whitespace-only entries are skipped and use no number, so the
					// numbering stays consecutive.
					if (specification.Trim().Length > 0)
					{
						// A page break in the middle of the list closes the cell, row and table
						// and reopens them after the page header, so the list continues inside a
						// fresh table.
						if (lines >= (countLinesPerPage * currentPage))
						{
							sb.Append("</td>");
							sb.Append("</tr>");
							sb.Append("</table>");
							sb.Append(GetProductionWorkOrderPagesDocument(ref lines, ref currentPage, productionWorkOrderId));
							sb.Append("<table class='tableClass' cellspacing='1px' style='width:745px'>");
							sb.Append("<tr>");
							sb.Append("<td colspan='4'>");
						}
						
						// Numbers are two-digit and one-based, e.g. the third entry written shows
						// as 03 - text.
						sb.Append((index + 1).ToString("00") + " - " 
							+ WebUtility.HtmlEncode(specification)
							+ "<br/>");
						blSpecification = true;
						lines = lines + 1;
						index++;
					}
				}
			}
			// The line's own comment follows the specifications with no line break and adds
			// nothing to the line count.
			if (!String.IsNullOrEmpty(productionWorkOrderLine.SaleOrderLine.Comments.ToString()))
			{
				sb.Append(WebUtility.HtmlEncode(productionWorkOrderLine.SaleOrderLine.Comments.Trim()));
			}
			// The sale order's comment follows with a break and one line unit.
			if (!String.IsNullOrEmpty(thinSaleOrder.Comments.ToString()))
			{
				sb.Append(WebUtility.HtmlEncode(thinSaleOrder.Comments.Trim()) + "<br/>");
				lines = lines + 1;
			}
			// A dash is shown only when no specification was written, even if comments were.
			if (!blSpecification)
			{
				sb.Append("-");
			}
			sb.Append("</td>");
			sb.Append("</tr>");			
			sb.Append("</table>");
			// Counts the closing row before the page check below.
			lines = lines + 1;

			sb.Append(GetProductionWorkOrderPagesDocument(ref lines, ref currentPage, productionWorkOrderId));
			
			index++;

			// An empty list is passed, but RenderWorkOrderLinesProduct replaces it with the
			// components loaded from ProductsController.
			List<ThinRecipeComponent> recipeComponents = new List<ThinRecipeComponent>();
            sb.Append(RenderWorkOrderLinesProduct(productionWorkOrderLine, productionWorkOrderId,boxesToProduce , recipeComponents, recipeId, ref lines));
			return sb.ToString().Trim();
		}

        /// <summary>
        /// Renders the recipe part of a product block. A plain product gets one UPC table plus
        /// flower and hardgood lists, whose totals cover all its recipe components. A combo product
        /// gets, for each component recipe, its own heading, UPC row, flower list and hardgood
        /// list, each with per-component totals. Uses the currentPage field directly and the
        /// caller's lines counter by ref.
        /// </summary>
        public string RenderWorkOrderLinesProduct(ProductionWorkOrderLine productionWorkOrderLine, int productionWorkOrderId, int boxesToProduce, List<ThinRecipeComponent> recipeComponents, int recipeId, ref int lines)
        {
            StringBuilder sb = new StringBuilder();
            int index = 0;
            int totalItems = 0;
            decimal totalHardgoods = 0;

            // IsCombo chooses the layout, and the same flag is passed to GetRecipeComponents.
            if (!productionWorkOrderLine.SaleOrderLine.Product.IsCombo)
            {
                //Product information
                sb.Append("<table class='tableClass' width='412px' cellspacing='1px'>");
                sb.Append("<tr>");
                sb.Append("<td colspan='6' class='header'>UPC Information</td>");
                sb.Append("</tr>");
                sb.Append("<tr>");
                sb.Append("<td width='040px' class='title'><b>No.</b></td>");
                sb.Append("<td width='095px' >" + productionWorkOrderLine.SaleOrderLine.UPCBox.Number.Trim() + "</td>");
                sb.Append("<td width='040px' class='title'><b>Date</b></td>");
                sb.Append("<td width='080px'>" + productionWorkOrderLine.SaleOrderLine.UPCBox.PullDate.Trim() + "</td>");
                sb.Append("<td width='037px' class='title'><b>Price</b></td>");
                sb.Append("<td width='116px'>" + productionWorkOrderLine.SaleOrderLine.UPCBox.RetailPrice.Trim() + "</td>");
                sb.Append("</tr>");
                sb.Append("</table>");
                // The UPC table counts two line units.
                lines = lines + 2;
                bool isCombo = productionWorkOrderLine.SaleOrderLine.Product.IsCombo;
                recipeComponents = ProductsController.GetRecipeComponents(recipeId, isCombo);
                //Validate to know if print the tables header or not 
                if (lines + 3 >= (currentPage * countLinesPerPage))
                {
                    lines = lines + 3;
                    sb.Append(GetProductionWorkOrderPagesDocument(ref lines, ref currentPage, productionWorkOrderId));
                }
                //Flowers information
                sb.Append("<table class='tableClass' width='412px' cellspacing='1px'>");
                sb.Append("<tr>");
                sb.Append("<td colspan='2' class='header'>Flowers Recipe</td>");
                sb.Append("</tr>");
                sb.Append("<tr>");
                sb.Append("<td style='width:295px;text-align:center' class='title'><b>Description</b></td>");
                sb.Append("<td align='center' class='title'><b>Stems</b></td>");
                sb.Append("</tr>");
                sb.Append("</table>");
                lines = lines + 2;
                // In this branch the stem total runs across all recipe components of the product
                // and is printed once, after the last component.
                foreach (var recipeComponent in recipeComponents)
                {
                    foreach (var flowerComponent in recipeComponent.Recipe.FlowerRecipe.FlowerComponents)
                    {
                        // When a row would start at or past the page end, the page break is
                        // written and the Flowers Recipe header is repeated, counting two units.
                        if (lines >= (currentPage * countLinesPerPage))
                        {
                            sb.Append(GetProductionWorkOrderPagesDocument(ref lines, ref currentPage, productionWorkOrderId));
                            sb.Append("<table class='tableClass' width='412px' cellspacing='1px'>");
                            sb.Append("<tr>");
                            sb.Append("<td colspan='2' class='header'>Flowers Recipe</td>");
                            sb.Append("</tr>");
                            sb.Append("<tr>");
                            sb.Append("<td style='width:295px;text-align:center' class='title'><b>Description</b></td>");
                            sb.Append("<td align='center' class='title'><b>Stems</b></td>");
                            sb.Append("</tr>");
                            sb.Append("</table>");
                            lines = lines + 2;
                        }

                        totalItems = totalItems + flowerComponent.Quantity;

                        sb.Append("<table class='tableClass' width='412px' cellspacing='1px'>");
                        sb.Append("<tr>");
                        sb.Append("<td style='width:295px;'>" + WebUtility.HtmlEncode(flowerComponent.Flower.CompleteName.Trim()) + "</td>");
                        sb.Append("<td align='center'>" + flowerComponent.Quantity.ToString().Trim() + "</td>");
                        sb.Append("</tr>");
                        sb.Append("</table>");
                        lines = lines + 1;

                    }
                    // The total row follows the flowers of the component equal to the list's last
                    // one. With no components the loop does not run and no total row appears.
                    if (recipeComponents.Last().Equals(recipeComponent))
                    {
                        sb.Append("<table class='tableClass' width='412px' cellspacing='1px'>");
                        sb.Append("<tr>");
                        sb.Append("<td style='width:295px'><b>Total Stems</b></td>");
                        sb.Append("<td align='center' ><b>" + totalItems.ToString() + "</b></td>");
                        sb.Append("</b></tr>");
                        sb.Append("</table>");
                        lines = lines + 1;
                    }
                }
                totalItems = 0;
                //Validate to know if print the tables header or not 
                if (lines + 3 >= (currentPage * countLinesPerPage))
                {
                    lines = lines + 3;
                    sb.Append(GetProductionWorkOrderPagesDocument(ref lines, ref currentPage, productionWorkOrderId));
                }
                //Hardgoods information
                sb.Append("<table class='tableClass' cellspacing='1px'>");
                sb.Append("<tr>");
                sb.Append("<td colspan='3' class='header'>Hardgoods Recipe</td>");
                sb.Append("</tr>");
                sb.Append("<tr>");
                sb.Append("<td style='width:295px;text-align:center' class='title'><b>Description</b></td>");
                sb.Append("<td style='width:060px;align:center' class='title'><b>Code</b></td>");
                sb.Append("<td style='width:035px;align:center' class='title'><b>Qty</b></td>");
                sb.Append("</tr>");
                sb.Append("</table>");
                lines = lines + 2;
                foreach (var recipeComponent in recipeComponents)
                {
                    foreach (var hardgoodComponent in recipeComponent.Recipe.HardgoodRecipe.HardgoodComponents)
                    {
                        // Hardgood quantities are added to a decimal total before the page check,
                        // so a row moved to the next page is still counted.
                        totalHardgoods = totalHardgoods + hardgoodComponent.Quantity;
                        // On a new page the repeated header shows only the column titles, without
                        // the Hardgoods Recipe heading, and counts one unit.
                        if (lines >= (currentPage * countLinesPerPage))
                        {
                            sb.Append(GetProductionWorkOrderPagesDocument(ref lines, ref currentPage, productionWorkOrderId));
                            sb.Append("<table class='tableClass' cellspacing='1px'>");
                            sb.Append("<tr>");
                            sb.Append("<td style='width:295px;text-align:center' class='title'><b>Description</b></td>");
                            sb.Append("<td style='width:060px;align:center' class='title'><b>Code</b></td>");
                            sb.Append("<td style='width:035px;align:center' class='title'><b>Qty</b></td>");
                            sb.Append("</tr>");
                            sb.Append("</table>");
                            lines = lines + 1;
                        }
                        sb.Append("<table class='tableClass' cellspacing='1px'>");
                        sb.Append("<tr>");
                        sb.Append("<td style='width:295px;'>" + WebUtility.HtmlEncode(hardgoodComponent.Hardgood.Name.Trim()) + "</td>");
                        sb.Append("<td style='width:060px;'>" + WebUtility.HtmlEncode(hardgoodComponent.Hardgood.HardgoodType.Code.Trim()) + "</td>");
                        sb.Append("<td style='width:035px;text-align:center'>" + hardgoodComponent.Quantity.ToString().Trim() + "</td>");
                        sb.Append("</tr>");
                        sb.Append("</table>");
                        lines = lines + 1;

                    }
                    if (recipeComponents.Last().Equals(recipeComponent))
                    {
                        sb.Append("<table class='tableClass' width='412px' cellspacing='1px'>");
                        sb.Append("<tr>");
                        sb.Append("<td style='width:362px'><b>Total Hardgoods</b></td>");
                        sb.Append("<td align='center'><b>" + totalHardgoods.ToString() + "</b></td>");
                        sb.Append("</tr>");
                        sb.Append("</table>");
                        lines = lines + 1;
                    }
                }
                // Ends the section with a page check, so the next product starts on a new page if
                // this one filled the current page.
                sb.Append(GetProductionWorkOrderPagesDocument(ref lines, ref currentPage, productionWorkOrderId));
                totalHardgoods = 0;
            }
            else
            {
                // Combo branch: each component recipe is rendered as its own sub-block, after a
                // page check.
                recipeId = productionWorkOrderLine.SaleOrderLine.Product.Id;
                bool isCombo = productionWorkOrderLine.SaleOrderLine.Product.IsCombo;
                sb.Append(GetProductionWorkOrderPagesDocument(ref lines, ref currentPage, productionWorkOrderId));
                recipeComponents = ProductsController.GetRecipeComponents(recipeId, isCombo);
                index = 0;
                foreach (var recipeComponent in recipeComponents)
                {
                    string productName = recipeComponent.Recipe.Name.ToString();
                    // Each component begins with a page check, then a break and its heading row.
                    sb.Append(GetProductionWorkOrderPagesDocument(ref lines, ref currentPage, productionWorkOrderId));
                    sb.Append("<br>");
                    //Rendering product information
                    sb.Append("<table class='tableClass' cellspacing='1px'>");
                    sb.Append("<tr>");
                    // The heading shows the product type code with the component recipe id padded
                    // to five digits, the component quantity as bunches, and that quantity times
                    // the product's grouped box total, e.g. 3 bunches and 6 boxes give Unit
                    // Produce = 18.
                    sb.Append("<td style='width:070px;'><b>" + productionWorkOrderLine.SaleOrderLine.Product.ProductType.Code.ToString()
                    + "-"
                    + recipeComponent.Recipe.Id.ToString("#00000") + "</b></td>");
                    sb.Append("<td style='width:218px;'><b>" + WebUtility.HtmlEncode(productName.Trim()) + "</b></td>");
                    sb.Append("<td style='width:102px;'><b>Bunches = " + recipeComponent.Quantity.ToString().Trim() + "</b></td>");
                    sb.Append("<td style='width:126px;'><b>Unit Produce = " + ((recipeComponent.Quantity) * boxesToProduce).ToString() + "</b></td>");
                    sb.Append("</tr>");
                    sb.Append("</table>");
                    lines = lines + 2;

                    // Same header reservation as in the plain branch, here for the UPC block.
                    if ((lines + 2) >= (countLinesPerPage * currentPage))
                    {
                        lines = lines + 2;
                        sb.Append(GetProductionWorkOrderPagesDocument(ref lines, ref currentPage, productionWorkOrderId));
                    }
                    sb.Append("<table class='tableClass' width='412px' cellspacing='1px'>");
                    sb.Append("<tr>");
                    sb.Append("<td colspan='6' class='header'>UPC Information</td>");
                    sb.Append("</tr>");
                    List<ProductSpecification> upcProducts = productionWorkOrderLine.SaleOrderLine.UPCProducts;
                    // The UPC row comes from the line's UPCProducts entry whose product id equals
                    // this component's recipe id. Only the first match is shown; with no match the
                    // UPC table keeps just its heading and no units are added.
                    var recipes = upcProducts.Where(UPCProduct => UPCProduct.Product.Id == recipeComponent.Recipe.Id);
                    if (recipes != null)
                    {
                        if (recipes.ToList().Count > 0)
                        {
                            sb.Append("<tr>");
                            sb.Append("<td width='040px' class='title'><b>No.</b></td>");
                            sb.Append("<td width='095px' >" + recipes.ToList()[0].UPCLabel.Number.ToString().Trim() + "</td>");
                            sb.Append("<td width='040px' class='title'><b>Date</b></td>");
                            sb.Append("<td width='080px'>" + recipes.ToList()[0].UPCLabel.PullDate.ToString().Trim() + "</td>");
                            sb.Append("<td width='037px' class='title'><b>Price</b></td>");
                            sb.Append("<td width='116px'>" + recipes.ToList()[0].UPCLabel.RetailPrice.ToString().Trim() + "</td>");
                            sb.Append("</tr>");
                            lines = lines + 2;
                        }
                    }
                    sb.Append("</table>");
                    recipes = null;
                    // Header reservation for the Flowers Recipe heading and column titles.
                    if ((lines + 3) >= (countLinesPerPage * currentPage))
                    {
                        lines = lines + 3;
                        sb.Append(GetProductionWorkOrderPagesDocument(ref lines, ref currentPage, productionWorkOrderId));
                    }
                    sb.Append("<table class='tableClass' width='412px' cellspacing='0px' >");
                    sb.Append("<tr>");
                    sb.Append("<td class='header'>Flowers Recipe</td>");
                    sb.Append("</tr>");
                    sb.Append("</table>");
                    sb.Append("<table class='tableClass' width='412px' cellspacing='1px' >");
                    sb.Append("<tr align='middle'>");
                    sb.Append("<td style='width:295px;' class='title'><b>Name</b></td>");
                    sb.Append("<td class='title'><b>Stems</b></td>");
                    sb.Append("</tr>");
                    sb.Append("</table>");
                    lines = lines + 2;
                    // Each flower row sits in its own table; the last flower's table also gets the
                    // per-component Total Stems row before it closes.
                    foreach (var flowerComponent in recipeComponent.Recipe.FlowerRecipe.FlowerComponents)
                    {
                        if (lines >= (countLinesPerPage * currentPage))
                        {
                            sb.Append(GetProductionWorkOrderPagesDocument(ref lines, ref currentPage, productionWorkOrderId));
                            sb.Append("<table class='tableClass' width='412px' cellspacing='1px' >");
                            sb.Append("<tr>");
                            sb.Append("<td class='header'>Flowers Recipe</td>");
                            sb.Append("</tr>");
                            sb.Append("<tr align='middle'>");
                            sb.Append("<td style='width:295px;' class='title'><b>Name</b></td>");
                            sb.Append("<td class='title'><b>Stems</b></td>");
                            sb.Append("</tr>");
                            sb.Append("</table>");
                            lines = lines + 2;
                        }
                        totalItems = totalItems + flowerComponent.Quantity;
                        sb.Append("<table class='tableClass' width='412px' cellspacing='1px' >");
                        sb.Append("<tr>");
                        sb.Append("<td style='width:295px;'>" + WebUtility.HtmlEncode(flowerComponent.Flower.CompleteName.Trim()) + "</td>");
                        sb.Append("<td align='center'>" + flowerComponent.Quantity.ToString().Trim() + "</td>");
                        sb.Append("</tr>");
                        lines = lines + 1;
                        // Compares against the last flower in the recipe's list, so a recipe with
                        // no flowers gets the header and no total row.
                        if (recipeComponent.Recipe.FlowerRecipe.FlowerComponents.Last().Equals(flowerComponent))
                        {
                            sb.Append("<tr><td style='width:295px'><b>Total Stems</b></td><td align='center'><b>" + totalItems.ToString() + "</b></td></tr>");
                            lines = lines + 1;
                        }
                        sb.Append("</table>");

                    }
                    // Reset per component, so each combo sub-block shows only its own stem total.
                    totalItems = 0;
                    if (lines + 3 >= currentPage * countLinesPerPage)
                    {
                        lines = lines + 3;
                        sb.Append(GetProductionWorkOrderPagesDocument(ref lines, ref currentPage, productionWorkOrderId));
                    }
                    sb.Append("<table class='tableClass' cellspacing='1px' >");
                    sb.Append("<tr>");
                    sb.Append("<td class='header'>Hardgoods Recipe</td>");
                    sb.Append("</tr>");
                    sb.Append("<tr align='middle'>");
                    sb.Append("<td style='width:295px;text-align:center' class='title'><b>Description</b></td>");
                    sb.Append("<td style='width:060px;align:center' class='title'><b>Code</b></td>");
                    sb.Append("<td style='width:035px;align:center' class='title'><b>Qty</b></td>");
                    sb.Append("</tr>");
                    sb.Append("</table>");
                    lines = lines + 2;
                    foreach (var hardgoodComponent in recipeComponent.Recipe.HardgoodRecipe.HardgoodComponents)
                    {
                        totalHardgoods = totalHardgoods + hardgoodComponent.Quantity;
                        if (lines >= currentPage * countLinesPerPage)
                        {
                            sb.Append(GetProductionWorkOrderPagesDocument(ref lines, ref currentPage, productionWorkOrderId));
                            sb.Append("<table class='tableClass' cellspacing='1px'>");
                            sb.Append("<tr>");
                            sb.Append("<td style='width:295px;text-align:center' class='title'><b>Description</b></td>");
                            sb.Append("<td style='width:060px;align:center' class='title'><b>Code</b></td>");
                            sb.Append("<td style='width:035px;align:center' class='title'><b>Qty</b></td>");
                            sb.Append("</tr>");
                            sb.Append("</table>");
                            lines = lines + 1;
                        }
                        sb.Append("<table class='tableClass' cellspacing='1px'>");
                        sb.Append("<tr>");
                        sb.Append("<td style='width:295px;'>" + WebUtility.HtmlEncode(hardgoodComponent.Hardgood.Name.Trim()) + "</td>");
                        sb.Append("<td style='width:060px;'>" + WebUtility.HtmlEncode(hardgoodComponent.Hardgood.HardgoodType.Code.Trim()) + "</td>");
                        sb.Append("<td style='width:035px;text-align:center'>" + hardgoodComponent.Quantity.ToString().Trim() + "</td>");
                        sb.Append("</tr>");
                        lines = lines + 1;
                        // For every hardgood but the last, the row's table is closed here. For the
                        // last one, the Total Hardgoods row is added before the table closes, so
                        // the total shares a table with the final row.
                        if (!recipeComponent.Recipe.HardgoodRecipe.HardgoodComponents.Last().Equals(hardgoodComponent))
                        {
                            sb.Append("</table>");
                        }
                        else
                        {
                            sb.Append("<tr><td style='width:355px' colspan='2'><b>Total Hardgoods</b></td><td align='center'><b>" + totalHardgoods.ToString() + "</b></td></tr></table>");
                            lines = lines + 1;
                        }
                    }
                    // Page check after each component; totalHardgoods is then reset so the next
                    // component starts from zero.
                    sb.Append(GetProductionWorkOrderPagesDocument(ref lines, ref currentPage, productionWorkOrderId));
                    totalHardgoods = 0;
                    index++;
                }
            }
            return sb.ToString().Trim();
        }

		/// <summary>
		/// Gets the production work order head document.
		/// </summary>
		/// <param name="productionWorkOrder">The production work order.</param>
		/// <param name="currentPage">The current page.</param>
		/// <returns>Production work order head</returns>
		public string GetProductionWorkOrderHeadDocument(ProductionWorkOrder productionWorkOrder, int currentPage)
		{
			// Builds the first-page header: work order, general and task cells, a barcode of the
			// work order id, and the page number with the <CountPages> token. The currentPage
			// argument is only printed here; this method adds nothing to any line count, so
			// callers add the units themselves.
			StringBuilder sb = new StringBuilder("");
            // The wrapper div's id and name include the work order id.
            sb.Append("<div id='divProductionWorkOrderHead" + productionWorkOrder.Id + "' name='divProductionWorkOrderHead" + productionWorkOrder.Id + "' >");
			sb.Append("<table class='tableClass' border='0' cellspacing='1'>");
			sb.Append("<tr align='center'>");
			sb.Append("<td colspan='2' class='recipeHeader'>Work Order Info</td>");
			sb.Append("<td colspan='2' class='recipeHeader'>General Info</td>");
			sb.Append("<td class='recipeHeader'>Tasks</td>");
			// The string returned by Code128Rendering.MakeBarcodeImageBase64 for the id is used
			// directly as the image source. Below it the id is padded to six digits, e.g. 1234
			// prints 001234.
			sb.Append("<td width='070px' class='Not' rowspan='3'><img src='" + GenCode128.Code128Rendering.MakeBarcodeImageBase64(productionWorkOrder.Id.ToString()) + "' height='60px' width='144px' /><div>" + productionWorkOrder.Id.ToString("#000000") + "</div></td>");
			sb.Append("<td width='100px' class='Not' align='left' ><b>Page No." + currentPage.ToString() + " of <CountPages></b></td>");
			sb.Append("</tr>");
			sb.Append("<tr>");
			sb.Append("<td class='title'>Employee</td>");
			// The employee name is shown when EmployeeId is not -1, and the production group
			// otherwise; when both Employee and ProductionGroup are null a dash is shown.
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
				sb.Append("<td width='077'>-</td>");
			}
			sb.Append("<td width='100' class='title'>Date</td>");
			// .Value requires EstimatedDateAssignment to hold a value, and a null value makes this
			// throw InvalidOperationException. The format is month/day/year with 24-hour time.
			sb.Append("<td width='106'>" + productionWorkOrder.EstimatedDateAssignment.Value.ToString("MM/dd/yyyy HH:mm") + "</td>");
			if (productionWorkOrder.MainTask != null)
			{
				sb.Append("<td>" + WebUtility.HtmlEncode(productionWorkOrder.MainTask.Name.Trim()) + "</td>");
			}
			else
			{
				sb.Append("<td>-</td>");
			}
            // The work order number cell spans two rows beside the task cells.
            sb.Append("<td rowspan='2' style='vertical-align:top'><b>WO #:</b>" + productionWorkOrder.Id.ToString() + "</td>");
			sb.Append("</tr>");
			sb.Append("<tr>");
			sb.Append("<td class='title'>N° Employees</td>");
			// The employee count is the size of the Employees collection.
			sb.Append("<td>" + productionWorkOrder.Employees.Count.ToString() + "</td>");
			sb.Append("<td class='title'>Boxes to Produce</td>");
			sb.Append("<td>" + productionWorkOrder.BoxesToProduce.ToString().Trim() + "</td>");
			sb.Append("<td>-</td>");
			sb.Append("</tr>");
			sb.Append("<tr>");
			sb.Append("<td colspan='7' class='title'>W.O Comments</td>");
			sb.Append("</tr>");
			sb.Append("<tr>");
			// Null comments give an empty 40-pixel cell instead of text.
			if(productionWorkOrder.Comments != null)
			{
				sb.Append("<td colspan='7' height='040px'>" + WebUtility.HtmlEncode(productionWorkOrder.Comments.Trim()) + "</td>");
			}
			else
			{
				sb.Append("<td colspan='7' height='040px'></td>");
			}
			sb.Append("</tr>");
			sb.Append("</table>");
			sb.Append("</div>");
			return sb.ToString().Trim();
		}

		/// <summary>
		/// Prints the flower and hardgood totals gathered by GetDictionary and then a signature
		/// line, paging with its own counter passed by ref and with the currentPage field.
		/// GetDictionary must run first; otherwise both tables print only headers and zero totals.
		/// </summary>
		public string RenderFlowersAndHardgoosSummary(ref int linesDocumentSummary, int productionWorkOrderId)
		{
			StringBuilder sb = new StringBuilder();
			int totalFlower = 0;
			int totalHardgood = 0;


			sb.Append("<div>");

			// Header reservation: if the heading and first rows would reach the page end, three
			// units are added to force the break below.
			if ((linesDocumentSummary + 3) >= (currentPage * countLinesPerPage))
			{
				linesDocumentSummary = linesDocumentSummary + 3;
				sb.Append(GetProductionWorkOrderPagesDocument(ref linesDocumentSummary, ref currentPage, productionWorkOrderId));
			}
            sb.Append("<table cellspacing='0px' style='border:1px gray solid;background-color:gray;color:white;width:210px'>");
			sb.Append("<tr height='20'>");
			sb.Append("<td class='recipeHeader'><b>FLOWERS SUMMARY</b></td>");
			sb.Append("</tr>");
			sb.Append("</table>");

			sb.Append("<table cellspacing='1px' bgcolor='gray'>");
			sb.Append("<tr align='middle' bgcolor='silver' style='color:black;'>");
			sb.Append("<td class='title' style='width:250px'><b>Name</b></td>");
			sb.Append("<td class='title' style='width:100px'><b>Stems / W.O</b></td>");
			sb.Append("</tr>");
			sb.Append("</table>");
			// Sorts the shared FlowerNames list in place, so rows print in alphabetical order by
			// default string comparison and the list stays sorted afterwards.
			FlowerNames.Sort();
			linesDocumentSummary = linesDocumentSummary + 2;
			foreach (var flower in FlowerNames)
			{
				// A full page breaks and repeats only the column titles, counting one unit.
				if (linesDocumentSummary >= (currentPage * countLinesPerPage))
				{
					sb.Append(GetProductionWorkOrderPagesDocument(ref linesDocumentSummary, ref currentPage, productionWorkOrderId));
					sb.Append("<table cellspacing='1px' bgcolor='gray'>");
					sb.Append("<tr align='middle' bgcolor='silver' style='color:black;'>");
					sb.Append("<td class='title' style='width:250px'><b>Name</b></td>");
					sb.Append("<td class='title' style='width:100px'><b>Stems / W.O</b></td>");
					sb.Append("</tr>");
					sb.Append("</table>");
					linesDocumentSummary = linesDocumentSummary + 1;
				}
				sb.Append("<table cellspacing='1px' bgcolor='gray'>");
				sb.Append("<tr>");
				sb.Append("<td style='width:250px'>" + WebUtility.HtmlEncode(flower.ToString()) + "</td>");
				// The indexer needs every name in FlowerNames to be a key of dicFlowersSummary,
				// which GetDictionary ensures by adding each name to both together.
				sb.Append("<td style='width:100px' align='right'>" + dicFlowersSummary[flower].ToString() + "</td>");
				sb.Append("</tr>");
				sb.Append("</table>");
				linesDocumentSummary = linesDocumentSummary + 1;
				totalFlower = totalFlower + dicFlowersSummary[flower];
			}
			sb.Append("<table cellspacing='1px' bgcolor='gray'>");
			sb.Append("<tr>");
			sb.Append("<td style='width:250px'><b>Total Stems / Work Order</b></td>");
			// Groups digits in threes and prints at least one digit, e.g. 12345 prints 12,345 and
			// 0 prints 0.
			sb.Append("<td style='width:100px' align='right'><b>" + totalFlower.ToString("#,###,###,##0") + "</b></td>");
			sb.Append("</tr>");
			sb.Append("</table>");
			sb.Append("</div>");
            linesDocumentSummary = linesDocumentSummary + 1;
			if ((linesDocumentSummary + 3) >= (currentPage * countLinesPerPage))
			{
				linesDocumentSummary = linesDocumentSummary + 3;
				sb.Append(GetProductionWorkOrderPagesDocument(ref linesDocumentSummary, ref currentPage, productionWorkOrderId));
			}
			sb.Append("<div>");
            sb.Append("<table cellspacing='0px' style='border:1px gray solid;background-color:gray;color:white;' width='210'>");
			sb.Append("<tr height='20' align='center'>");
			sb.Append("<td class='recipeHeader'><b>HARDGOOS SUMMARY</b></td>");
			sb.Append("</tr>");
			sb.Append("</table>");
			sb.Append("<table cellspacing='1px' bgcolor='gray'>");
			sb.Append("<tr align='middle' bgcolor='silver' style='color:black;'>");
			sb.Append("<td class='title' style='width:250px'><b>Name</b></td>");
			sb.Append("<td class='title' style='width:050px'><b>Code</b></td>");
            sb.Append("<td class='title' style='width:100px'><b>Integration Code</b></td>");
			sb.Append("<td class='title' style='width:100px'><b>Hargoods / W.O</b></td>");
			sb.Append("</tr>");
			sb.Append("</table>");
			linesDocumentSummary = linesDocumentSummary + 2;
            
            // Hardgood rows are ordered by the stored Name of each entry's first MultiValue; the
            // id keys are not shown.
            var dic = dicHargoodsSummary.OrderBy(item => item.Value[0].Values["Name"].ToString()).Select(item => item.Value).ToList();
			
			foreach (var hargood in dic)
			{
				if (linesDocumentSummary >= (currentPage * countLinesPerPage))
				{
					sb.Append(GetProductionWorkOrderPagesDocument(ref linesDocumentSummary, ref currentPage, productionWorkOrderId));
					sb.Append("<table cellspacing='1px' bgcolor='gray'>");
					sb.Append("<tr align='middle' bgcolor='silver' style='color:black;'>");
					sb.Append("<td class='title' style='width:250px'><b>Name</b></td>");
					sb.Append("<td class='title' style='width:050px'><b>Code</b></td>");
                    sb.Append("<td class='title' style='width:100px'><b>Integration Code</b></td>");
					sb.Append("<td class='title' style='width:100px'><b>Hargoods / W.O</b></td>");
					sb.Append("</tr>");
					sb.Append("</table>");
					linesDocumentSummary = linesDocumentSummary + 1;
				}
				sb.Append("<table cellspacing='1px' bgcolor='gray'>");
				sb.Append("<tr>");
				sb.Append("<td style='width:250px'>" + WebUtility.HtmlEncode(hargood[0].Values["Name"].ToString()) + "</td>"
					+ "<td style='width:050px'>" + WebUtility.HtmlEncode(hargood[0].Values["Code"].ToString()) + "</td>");
				sb.Append("<td style='width:100px'>" + WebUtility.HtmlEncode(hargood[0].Values["IntegrationCode"].ToString()) + "</td>"
					+ "<td style='width:100px' align='right'>" + hargood[0].Values["Count"].ToString() + "</td>");
				sb.Append("</tr>");
				sb.Append("</table>");
				linesDocumentSummary = linesDocumentSummary + 1;
				// Count is read back through its text form, because it starts as the first amount
				// and later updates rewrite it as text.
				totalHardgood = totalHardgood + Convert.ToInt32(hargood[0].Values["Count"].ToString());
			}

			// Page check before the total row, so the total starts a new page if the list filled
			// the current one.
			sb.Append(GetProductionWorkOrderPagesDocument(ref linesDocumentSummary, ref currentPage, productionWorkOrderId));
			sb.Append("<table cellspacing='1px' bgcolor='gray'>");
			sb.Append("<tr>");
			sb.Append("<td style='width:414px' ><b>Total Hardgoos / Work Order</b></td>");
			sb.Append("<td style='width:100px' align='right'><b>" + totalHardgood.ToString("#,###,###,##0") + "</b></td>");
			sb.Append("</tr>");
			sb.Append("</table>");
			linesDocumentSummary = linesDocumentSummary + 1;
			// Further page checks before and after the signature block may add page breaks.
			sb.Append(GetProductionWorkOrderPagesDocument(ref linesDocumentSummary, ref currentPage, productionWorkOrderId));
			sb.Append("<br>");
			sb.Append("<b>");
            sb.Append("<p>&nbsp;W.O. prepared by: ______________________&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;Substitution approved by: ______________________</p><br>");
			sb.Append("</b>");
			sb.Append("</div>");
			sb.Append(GetProductionWorkOrderPagesDocument(ref linesDocumentSummary, ref currentPage, productionWorkOrderId));
			return sb.ToString().Trim();
		}

		/// <summary>
		/// Renders a compact overview: the header, then one table row per work order line with
		/// column totals, not grouped by product. It does no page breaking and touches no line
		/// counter.
		/// </summary>
		public string GetProductionWorkOrderDocumentSummary(ProductionWorkOrder productionWorkOrder, ThinSaleOrder thinSaleOrder, int currentPage)
		{
			int stems = 0;
			int cantidad = 0;
			int Bunches = 0;

			string[] UPCBoxName = null;
			StringBuilder sb = new StringBuilder();
			// UPC box names are split on the broken bar character, and only the first part is
			// shown.
			char[] delimiterChars = { '¦' };

			sb.Append(GetProductionWorkOrderHeadDocument(productionWorkOrder, currentPage));
			sb.Append("<div>");
			sb.Append("<table cellspacing='1px' bgcolor='gray' style='width:745px'>");
			sb.Append("<tr>");
			sb.Append("<td class='title' style='text-align:center;width:057px'>Code</td>");
			sb.Append("<td class='title' style='text-align:center;width:080px'>Recipe Name</td>");
			sb.Append("<td class='title' style='text-align:center;width:100px'>UPC</td>");
			sb.Append("<td class='title' style='text-align:center;width:070px'>Pull Date</td>");
			sb.Append("<td class='title' style='text-align:center;width:080px'>Retail Price</td>");
			sb.Append("<td class='title' style='text-align:center;width:080px'>UPC Name</td>");
			sb.Append("<td class='title' style='text-align:center;width:120px'>UPC Text</td>");
			sb.Append("<td class='title' style='text-align:center;width:040px'>Pack</td>");
			sb.Append("<td class='title' style='text-align:center;width:050px'>Bunches</td>");
			sb.Append("<td class='title' style='text-align:center;width:054px'>B/W.O</td>");
			sb.Append("</tr>");

			foreach (ProductionWorkOrderLine item in productionWorkOrder.Lines)
			{
				sb.Append("<tr>");
				sb.Append("<td>" + item.SaleOrderLine.Product.ProductType.Code.ToString() + "</td>");
				sb.Append("<td>" + WebUtility.HtmlEncode(item.SaleOrderLine.Product.Name.Trim()) + "-" + item.SaleOrderLine.Product.Id.ToString("#00000") + "</td>");
				sb.Append("<td style='text-align:center'>" + item.SaleOrderLine.UPCBox.Number.ToString() + "</td>");
				sb.Append("<td>" + item.SaleOrderLine.UPCBox.PullDate.ToString() + "</td>");
				sb.Append("<td style='text-align:right'>" + item.SaleOrderLine.UPCBox.RetailPrice.ToString() + "</td>");

				if (!String.IsNullOrEmpty(item.SaleOrderLine.UPCBox.Name.ToString()))
				{
					try
					{
						// Any failure while splitting or encoding the name prints a dash instead.
						UPCBoxName = item.SaleOrderLine.UPCBox.Name.Trim().Split(delimiterChars);
						sb.Append("<td>" + WebUtility.HtmlEncode(UPCBoxName[0].ToString().Trim()) + "</td>");
					}
					catch
					{
						sb.Append("<td>-</td>");
					}
				}
				else
				{
					sb.Append("<td>-</td>");
				}

				if (!String.IsNullOrEmpty(item.SaleOrderLine.UPCText1.ToString()))
				{
					sb.Append("<td>" + WebUtility.HtmlEncode(item.SaleOrderLine.UPCText1.Trim()) + "</td>");
				}
				else
				{
					sb.Append("<td>-</td>");
				}

				sb.Append("<td style='text-align:right'>" + item.SaleOrderLine.Pack.ToString().Trim() + "</td>");
				sb.Append("<td style='text-align:right'>" + item.SaleOrderLine.Product.Quantity.ToString().Trim() + "</td>");
				// B/W.O is the product quantity times the line's boxes, e.g. 4 bunches and 10
				// boxes give 40.
				sb.Append("<td style='text-align:right'>" + (item.SaleOrderLine.Product.Quantity * item.BoxesToProduce).ToString() + " </td>");
				sb.Append("</tr>");

				// stems sums Pack, Bunches sums the product quantity, and cantidad sums the B/W.O
				// column.
				stems = stems + item.SaleOrderLine.Pack;
				Bunches = Bunches + item.SaleOrderLine.Product.Quantity;
				cantidad = cantidad + (item.SaleOrderLine.Product.Quantity * item.BoxesToProduce);
			}
			// Six empty cells plus the Total label put the three sums under the Pack, Bunches and
			// B/W.O columns.
			sb.Append("<tr>");
			sb.Append("<td colspan='6'></td>");
			sb.Append("<td><b>Total</b></td>");
			sb.Append("<td style='text-align:right'><b>" + stems.ToString() + "</b></td>");
			sb.Append("<td style='text-align:right'><b>" + Bunches.ToString() + "</b></td>");
			sb.Append("<td style='text-align:right'><b>" + cantidad.ToString() + "</b></td>");
			sb.Append("</tr>");
			sb.Append("</table>");
			sb.Append("</div>");
			// Appends the literal <FlowerAndHrdgoosSummary> token as the last output; this class
			// itself never replaces it.
			sb.Append("<FlowerAndHrdgoosSummary>");
			return sb.ToString().Trim();
		}
        /// <summary>
        /// Adds each line's recipe quantities to the flower and hardgood summaries. For a plain
        /// product the multiplier is the line's pack times its boxes; for a combo it is the recipe
        /// component's quantity times the boxes. Values are added to what the fields already hold,
        /// so calling this twice counts every line twice.
        /// </summary>
        public void GetDictionary (ProductionWorkOrder productionWorkOrder)
        {
            Boolean blIsCombo = false;
            decimal stemsNumber = 0;
            int recipeId = 0;
            List<ThinRecipeComponent> recipeComponents = new List<ThinRecipeComponent>();

            JalriNo.Common.BusinessEntities.MultiValue<string> hardgods = new JalriNo.Common.BusinessEntities.MultiValue<string>();
            foreach (var item in productionWorkOrder.Lines)
            {
                recipeId = item.SaleOrderLine.Product.Id;
                if (!item.SaleOrderLine.Product.IsCombo)
                {
                    blIsCombo = item.SaleOrderLine.Product.IsCombo;
                    // Recipe components come from ProductsController with the combo flag false.
                    recipeComponents = ProductsController.GetRecipeComponents(recipeId, blIsCombo);

                    foreach (ThinRecipeComponent recipeComponent in recipeComponents)
                    {
                        
                        foreach (ThinFlowerComponent flowerComponent in recipeComponent.Recipe.FlowerRecipe.FlowerComponents)
                        {
                            // For a flower already present, quantity × pack × boxes is added.
                            // Example: 3 stems per bunch, a pack of 12 and 5 boxes add 180.
                            if (dicFlowersSummary.ContainsKey(flowerComponent.Flower.CompleteName.Trim()))
                            {
                                dicFlowersSummary[flowerComponent.Flower.CompleteName.Trim()] = dicFlowersSummary[flowerComponent.Flower.CompleteName.Trim()] + flowerComponent.Quantity * item.SaleOrderLine.Pack * item.BoxesToProduce;
                            }
                            else
                            {
                                // A new flower's name goes into FlowerNames and the dictionary
                                // together, keeping the two in step for
                                // RenderFlowersAndHardgoosSummary.
                                FlowerNames.Add(flowerComponent.Flower.CompleteName.Trim());
                                dicFlowersSummary.Add(flowerComponent.Flower.CompleteName.Trim(), flowerComponent.Quantity * item.SaleOrderLine.Pack * item.BoxesToProduce);
                            }
                        }
                    }

                    //Hardgoos
                    foreach (ThinRecipeComponent recipeComponent in recipeComponents)
                    {
                        foreach (ThinHardgoodComponent hargoodComponent in recipeComponent.Recipe.HardgoodRecipe.HardgoodComponents)
                        {
                            // Hardgoods are keyed by id text, so the same id from several lines or
                            // components shares one entry.
                            if (dicHargoodsSummary.ContainsKey(hargoodComponent.Hardgood.Id.ToString()))
                            {
                                stemsNumber = hargoodComponent.Quantity * item.SaleOrderLine.Pack * item.BoxesToProduce;
                                
                                // The update reads Count through Convert.ToInt32, adds the new
                                // amount, and stores the sum back as text.
                                dicHargoodsSummary[hargoodComponent.Hardgood.Id.ToString()][0].Values["Count"] = (Convert.ToInt32(dicHargoodsSummary[hargoodComponent.Hardgood.Id.ToString()][0].Values["Count"]) + stemsNumber).ToString();
                            }
                            else
                            {
                                // The first time an id is seen, its list is created with one
                                // MultiValue holding the name, type code, integration code and
                                // first amount.
                                dicHargoodsSummary.Add(hargoodComponent.Hardgood.Id.ToString(), new List<MultiValue<string>>());
                                hardgods = new MultiValue<string>();
                                hardgods.Entity = "Info";
                                hardgods.Values.Add("Name", hargoodComponent.Hardgood.Name.Trim());
                                hardgods.Values.Add("Code", hargoodComponent.Hardgood.HardgoodType.Code.Trim());

                                // A null integration code is stored as a dash so the summary cell
                                // is never empty.
                                if (hargoodComponent.Hardgood.IntegrationCode != null)
                                {
                                    hardgods.Values.Add("IntegrationCode", hargoodComponent.Hardgood.IntegrationCode.Trim());
                                }
                                else 
                                {
                                    hardgods.Values.Add("IntegrationCode", "-");
                                }
                                
                                hardgods.Values.Add("Count", hargoodComponent.Quantity * item.SaleOrderLine.Pack * item.BoxesToProduce);
                                dicHargoodsSummary[hargoodComponent.Hardgood.Id.ToString()].Add(hardgods);
                                HargoodNames.Add(hargoodComponent.Hardgood.Name.Trim());
                            }
                        }
                    }
                }
                else
                {
                    // Combo products pass true, and each component's flowers and hardgoods are
                    // handled in the same loop.
                    blIsCombo = item.SaleOrderLine.Product.IsCombo;
                    recipeComponents = ProductsController.GetRecipeComponents(recipeId, blIsCombo);
                    foreach (ThinRecipeComponent recipeComponent in recipeComponents)
                    {
                        foreach (ThinFlowerComponent flowerComponent in recipeComponent.Recipe.FlowerRecipe.FlowerComponents)
                        {
                            if (dicFlowersSummary.ContainsKey(flowerComponent.Flower.CompleteName.Trim()))
                            {
                                // Combo multiplier is flower quantity × component quantity ×
                                // boxes, and pack is not used. Example: a recipe with 5 stems used
                                // twice, over 6 boxes, adds 60.
                                dicFlowersSummary[flowerComponent.Flower.CompleteName.Trim()] = dicFlowersSummary[flowerComponent.Flower.CompleteName.Trim()] + flowerComponent.Quantity * recipeComponent.Quantity * item.BoxesToProduce;
                            }
                            else
                            {
                                FlowerNames.Add(flowerComponent.Flower.CompleteName.Trim());
                                dicFlowersSummary.Add(flowerComponent.Flower.CompleteName.Trim(), flowerComponent.Quantity * recipeComponent.Quantity * item.BoxesToProduce);
                            }
                        }
                        //Hargoods
                        foreach (ThinHardgoodComponent hargoodComponent in recipeComponent.Recipe.HardgoodRecipe.HardgoodComponents)
                        {
                            if (dicHargoodsSummary.ContainsKey(hargoodComponent.Hardgood.Id.ToString()))
                            {
                                // Hardgoods use the same per-component multiplier as the flowers
                                // above.
                                stemsNumber = hargoodComponent.Quantity * recipeComponent.Quantity * item.BoxesToProduce;
                                dicHargoodsSummary[hargoodComponent.Hardgood.Id.ToString()][0].Values["Count"] = (Convert.ToInt32(dicHargoodsSummary[hargoodComponent.Hardgood.Id.ToString()][0].Values["Count"]) + stemsNumber).ToString();
                            }
                            else
                            {
                                dicHargoodsSummary.Add(hargoodComponent.Hardgood.Id.ToString(), new List<MultiValue<string>>());
                                hardgods = new MultiValue<string>();
                                hardgods.Entity = "Info";
                                hardgods.Values.Add("Name", hargoodComponent.Hardgood.Name.Trim());
                                hardgods.Values.Add("Code", hargoodComponent.Hardgood.HardgoodType.Code.Trim());

                                if (hargoodComponent.Hardgood.IntegrationCode != null)
                                {
                                    hardgods.Values.Add("IntegrationCode", hargoodComponent.Hardgood.IntegrationCode.Trim());
                                }
                                else
                                {
                                    hardgods.Values.Add("IntegrationCode", "-");
                                }


                                hardgods.Values.Add("Count", hargoodComponent.Quantity * recipeComponent.Quantity * item.BoxesToProduce);
                                dicHargoodsSummary[hargoodComponent.Hardgood.Id.ToString()].Add(hardgods);
                                HargoodNames.Add(hargoodComponent.Hardgood.Name.Trim());
                            }
                        }
                    }
                }
            }
        }

		//Método para restartear el ultimo numero por pagina
		public string GetProductionWorkOrderPagesDocument(ref int lines, ref int currentPage, int productionWorkOrderId)
		{
			// Starts a new page when the counter has reached the end of the current one; otherwise
			// it returns an empty string and changes nothing.
			StringBuilder sb = new StringBuilder("");
			if (lines >= (countLinesPerPage * currentPage))
			{
				// Snaps the counter to the page boundary, dropping any overshoot, then adds four
				// units for the new page's header. Example: on page 1 with lines at 53, lines
				// becomes 50, the page becomes 2, and lines ends at 54.
				lines = (countLinesPerPage * currentPage);
				currentPage = currentPage + 1;
				// The div forces a printed page break before the continuation header.
				sb.Append("<div style='page-break-after:always'>&nbsp;</div>");
				sb.Append("<br>");
				sb.Append("<table style='font-family:verdana; font-size:8pt;' background-color:gray;  border='0'>");
				// Continuation headers also carry the <CountPages> token, so their totals are
				// filled in only when GetProductionWorkOrderDocument runs its replacement.
				sb.Append("<tr><td style='width:480px'></td><td><b>Page No.</b> " + currentPage.ToString() + " of <CountPages></td></tr>");
				sb.Append("<tr><td style='width:480px'></td><td><b>WO #:</b>" + productionWorkOrderId.ToString() + "</td></tr>");
				sb.Append("</table>");
				sb.Append("<br>");
				lines = lines + 4;
			}
			return sb.ToString().Trim();
		}
	}
}
