/*
 * Turns rows of shipment data tables into unsaved sale orders and order lines, checks those rows
 * against existing order lines for box availability, and fills missing item and PO numbers in a
 * companion serial-numbers table. CreateSaleOrder builds one order per row and gets its single
 * line from CreateThinSaleOrderLine, which reads the class fields dtProductCreate and
 * productsNotMatch as well as ConnectionString and UserFullName. GetErrorsValidateShipmentFiles
 * and CreateOrderShipmentLine both ask the shipping data manager for the pending boxes of an order
 * line, limited to a comma-separated list of order shipment ids, and then compare or cap the row's
 * ncajas against that figure. CreateShipmentFiles hands each table to CreateShippingFromFile. The
 * numbering helpers change rows of the passed serial-numbers table in place, matched by consecu,
 * so callers see the new values directly.
 */
using GalviNor.Core.Text;
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Linq;
using JalriNo.Common.BusinessEntities;
using JalriNo.Common.DataAccess;
using JalriNo.BusinessEntities;
using JalriNo.DataAccess;
using JalriNo.Enums;
using JalriNo.ExternalInterfaces.JalreRia;
using JalriNo.Flowers.BusinessEntities;
using JalriNo.Products.BusinessEntities;
using JalriNo.Products.DataAccess;
using JalriNo.Tools;

namespace JalriNo.Shipping.Controller
{
    public partial class ShippingController : DBManagerCommon
    {
        /// <summary>
        /// Builds an unsaved order with exactly one line for the given row, or returns null when
        /// GetThinCustomer finds no customer for the account. The PO number is "P", then the
        /// account number, then today's two-digit day, two-digit month and the last two digits of
        /// the year. For example, account 1234 on the 5th day of the 3rd month gives "P12340503"
        /// followed by the two year digits.
        /// </summary>
        private SaleOrder CreateSaleOrder(DataRow DrRealShipmentLine, string Customer, DataTable DtRealShipmentLines) 
        {
            DBManagerSales ds = new DBManagerSales(ConnectionString);
            DBManagerCustomers dc = new DBManagerCustomers(ConnectionString);
            DBManagerSettings ds1 = new DBManagerSettings(this.connectionString);
            SaleOrder saleOrder = new SaleOrder();            
            ThinCustomer thinCustomer = new ThinCustomer();
            SaleOrderLine saleOrderLine = new SaleOrderLine();            
            DateTime dFulFillmentDate=new DateTime();
            DataRow drSettings = DBManagerSettings.GetProductionSettings();
            // The setting is read as text and converted, so a blank or non-numeric value throws a
            // FormatException before any order is built.
            int iDaysBeforeFulfillmentDate = Convert.ToInt32 (drSettings["DaysBeforeFulfillmentDate"].ToString().Trim());
            int DiaWeek = 1;
            int iConsecutive = -1;

            thinCustomer = dc.GetThinCustomer(Customer);
            saleOrder.Released = true;
            if (thinCustomer == null)
                return null;

            saleOrder.Customer = new ThinCustomer();
            saleOrder.Customer = thinCustomer;
            saleOrder.PONumber = "P" +
                    thinCustomer.AccountNumber +
                    DateTime.Now.Day.ToString("#00") +
                    DateTime.Now.Month.ToString("#00") +
                    DateTime.Now.Year.ToString().Substring(2, 2);
            saleOrder.SalesProgram = SalesProgram.OpenMarket;
            saleOrder.CutoffTime = "00:00";
            if (DateTime.Now.DayOfWeek != DayOfWeek.Sunday)
                dFulFillmentDate = DateTime.Now.AddDays(Convert.ToInt32(DateTime.Now.DayOfWeek) * -1);
            
            DiaWeek = Convert.ToInt32(DrRealShipmentLine["dia"].ToString().Trim());
            dFulFillmentDate = dFulFillmentDate.AddDays(DiaWeek==7?0:DiaWeek);
            dFulFillmentDate = DateTime.Now.Date;
            // The due date comes from fechafin unless the field's text equals this fixed value, in
            // which case today's date is used instead.
            if (DrRealShipmentLine["fechafin"].ToString().Trim() != "12/30/1899 12:00:00 AM")
            {
                // Rebuilding the value from its year, month and day parts keeps only the calendar
                // date and drops any time of day stored in fechafin.
                saleOrder.DueDate = Convert.ToDateTime(
                    string.Format("{0:yyyy}", DrRealShipmentLine["fechafin"]) + "-" +
                    string.Format("{0:MM}", DrRealShipmentLine["fechafin"]) + "-" +
                    string.Format("{0:dd}", DrRealShipmentLine["fechafin"]));

            }
            else
            {
                saleOrder.DueDate = DateTime.Now.Date;
            }
            // Delivery is today and fulfillment is moved back by the configured number of days, so
            // a setting of 2 gives a fulfillment date two days before delivery.
            saleOrder.FulFillmentDate = dFulFillmentDate.AddDays(iDaysBeforeFulfillmentDate * -1);
            saleOrder.DeliveryDate = dFulFillmentDate;
            saleOrder.StandingOrderDayOfWeek = 1;
            saleOrder.Carrier = new ThinCarrier();
            saleOrder.CreatedBy = UserFullName;
            // An Id of -1 marks the order as not yet stored, and the same value is passed to the
            // line as its OrderId.
            saleOrder.Id = iConsecutive;
            saleOrderLine = CreateThinSaleOrderLine(saleOrder.Id, DrRealShipmentLine);
            saleOrder.Lines.Add(saleOrderLine);
            return saleOrder;
        }

        /// <summary>
        /// Builds one unsaved order line from a shipment row. It returns null when the
        /// "bridezoFilePath" setting is an empty string. Both dtProductCreate and productsNotMatch
        /// must already be filled before this is called.
        /// </summary>
        private SaleOrderLine CreateThinSaleOrderLine(int SaleOrderId, DataRow DrRealShipmentLine) 
        {
            SaleOrderLine saleOrderLine = new SaleOrderLine();
            Product product = new Product();
            ThinProduct thinProduct = new ThinProduct();
            char[] caDelimeter = new char[] { '¦' };
            string RetailPrice = "";
            string PullDate = "";
            string ComponentRetailPrice = "";
            string Comments = "";
            string ProductName = "";
            string ComponentPullDate = "";
            string Name = "";
            string UpcNumber = "";
            string ComponentUpcNumber = "";
            string[] RetailPrices;
            string[] PullDates;
            string[] Names;
            string[] UpcNumbers;

            ProductSpecification UPCProductSpecification;
            // AppSettings returns null for a missing key, and null is not equal to "", so only a
            // key that is present with an empty value takes the early return.
            string bridezoFilePath = System.Configuration.ConfigurationManager.AppSettings["bridezoFilePath"];
            int recipeId = 0;
            if (bridezoFilePath == "")
            {
                return null;
            }

            // The same configured path is passed for both path arguments of the external products
            // interface.
            JalreRiaProductsExternalInterface jalreRiaProductsExternalInterface = new JalreRiaProductsExternalInterface(UserFullName, ConnectionString,
                 bridezoFilePath, bridezoFilePath);

            // An Id of -1 marks the line as unsaved, matching the order's -1.
            saleOrderLine.Id = -1;
            saleOrderLine.OrderId = SaleOrderId;
            // ncajas must hold an integer, or Convert.ToInt32 throws and no line is built.
            saleOrderLine.Boxes = Convert.ToInt32(DrRealShipmentLine["ncajas"].ToString().Trim());

            // The product name is codcaja, with "-" and ccod appended only when ccod is not blank.
            // For example, "A10" with ccod "R" gives "A10-R", and with an empty ccod gives "A10".
            ProductName = DrRealShipmentLine["codcaja"].ToString().Trim();

            if (DrRealShipmentLine["ccod"].ToString().Trim() != "")
                ProductName = ProductName + "-" + DrRealShipmentLine["ccod"].ToString().Trim();

            // Looks up the recipe for this row in dtProductCreate by customer, vuelo, PO, item and
            // consecutive, and takes the RecipeId of the first match. When nothing matches,
            // recipeId stays 0.
            if (dtProductCreate.Select("Customer='" + DrRealShipmentLine["comercia"].ToString().Trim() + "' AND ShipmentName='" + DrRealShipmentLine["vuelo"].ToString().Trim() +
                   "' AND PONumber='" + DrRealShipmentLine["sopo"].ToString().Trim() + "' AND Item='" + DrRealShipmentLine["item"].ToString().Trim() + 
                   "' AND Consecutive='"+DrRealShipmentLine["consecu"].ToString().Trim() +"'").Count() > 0)
                recipeId = int.Parse(dtProductCreate.Select("Customer='" + DrRealShipmentLine["comercia"].ToString().Trim() + "' AND ShipmentName='" + DrRealShipmentLine["vuelo"].ToString().Trim() +
                   "' AND PONumber='" + DrRealShipmentLine["sopo"].ToString().Trim() + "' AND Item='" + DrRealShipmentLine["item"].ToString().Trim() +
                   "' AND Consecutive='" + DrRealShipmentLine["consecu"].ToString().Trim() +"'")[0]["RecipeId"].ToString());         
            // The product is taken from productsNotMatch by recipe id. With no match, the line
            // keeps the freshly constructed ThinProduct created at the top of the method.
            List<ThinProduct> thinProducts = productsNotMatch.Where(product1 => product1.Id == recipeId).ToList();
            if (thinProducts.Count > 0)
            {
                thinProduct = thinProducts[0];
            }
            saleOrderLine.Product = thinProduct;

            saleOrderLine.ProductName = ProductName;
            saleOrderLine.Pack = int.Parse(DrRealShipmentLine["unitporcaj"].ToString().Trim());
            // Price is always 0 for lines built here.
            saleOrderLine.Price = 0;
            saleOrderLine.SKU = DrRealShipmentLine["slot"].ToString().Trim();
            // Unlike ProductName, the vendor code always inserts the hyphen, so an empty ccod
            // gives "A10-" rather than "A10".
            saleOrderLine.VendorCode = DrRealShipmentLine["codcaja"].ToString().Trim() + "-" + DrRealShipmentLine["ccod"].ToString().Trim();
            saleOrderLine.BoxCode = DrRealShipmentLine["tipcaja"].ToString().Trim();
            // ExternalSequenceNumber is assigned only when item is not blank, and a non-numeric
            // item throws.
            if (DrRealShipmentLine["item"].ToString().Trim()!="")
            saleOrderLine.ExternalSequenceNumber = Convert.ToInt32(DrRealShipmentLine["item"].ToString().Trim());
          
            // PackUnit gets a looked-up value only when the product id is positive, ccod is blank,
            // a flower component is found for codcaja and the pack-unit lookup does not throw.
            // Every other path sets PackUnit to 0, and any exception from the lookup is swallowed
            // into 0.
            if (saleOrderLine.Product.Id > 0)
            {
                if (string.IsNullOrEmpty(DrRealShipmentLine["ccod"].ToString().Trim()))
                {
                    ThinFlower thinFlower = new ThinFlower();
                    thinFlower = jalreRiaProductsExternalInterface.GetFlowerComponent(DrRealShipmentLine["codcaja"].ToString(), 1, -1).Flower;

                    if (thinFlower != null)
                    {
                        try
                        {
                            saleOrderLine.PackUnit = jalreRiaProductsExternalInterface.GetFlowerDefaultPackUnitByFlowerType(thinFlower.Type.Id, thinFlower.Variety.Id);
                        }
                        catch
                        {
                            saleOrderLine.PackUnit = 0;
                        }
                    }
                    else
                    {
                        saleOrderLine.PackUnit =0;
                    }
                }
                else
                {
                    saleOrderLine.PackUnit =0;
                }
            }
            else
            {
                saleOrderLine.PackUnit =0;
            }
            
            // The box label starts with the trimmed upc, infor1, infor2 and nombre values from the
            // row.
            saleOrderLine.UPCBox = new UPCLabel();
            saleOrderLine.UPCBox.Number = DrRealShipmentLine["upc"].ToString().Trim();
            saleOrderLine.UPCBox.RetailPrice = DrRealShipmentLine["infor1"].ToString().Trim();
            saleOrderLine.UPCBox.PullDate = DrRealShipmentLine["infor2"].ToString().Trim();
            saleOrderLine.UPCBox.Name = DrRealShipmentLine["nombre"].ToString().Trim();
            
            // For a combo, UPCProducts is created with one entry per recipe component of the
            // product fetched through the external interface. Each entry's pack is the component
            // quantity, and every entry shares the same UPCBox label object.
            if (thinProduct.IsCombo)
            {
                Product product1 = new Product();                
                ThinProduct thinProduct1 = new ThinProduct();
                ProductSpecification productSpecification = new ProductSpecification();

                product1 = jalreRiaProductsExternalInterface.GetProduct(thinProduct.Id);

                saleOrderLine.UPCProducts = new List<ProductSpecification>();
                foreach (ThinRecipeComponent recipeComponent in product1.RecipeComponents)
                {
                    thinProduct1 = new ThinProduct();
                    productSpecification = new ProductSpecification();
                    thinProduct1.Pack = recipeComponent.Quantity;
                    productSpecification.Product = thinProduct1;
                    productSpecification.UPCLabel = saleOrderLine.UPCBox;
                    saleOrderLine.UPCProducts.Add(productSpecification);
                }
            }

            // The untrimmed field values are kept here so that they can be split on '¦' for combo
            // products further down.
            Name = DrRealShipmentLine["nombre"].ToString();
            UpcNumber = DrRealShipmentLine["upc"].ToString();
            RetailPrice = DrRealShipmentLine["infor1"].ToString();
            PullDate = DrRealShipmentLine["infor2"].ToString();

            // For non-combo lines the box label fields keep the trimmed values read from the row.
            if (saleOrderLine.Product.IsCombo)
            {
                // For combos the whole untrimmed values, including any '¦' separators, go onto the
                // box label. thinProduct and saleOrderLine.Product are the same object, so this
                // IsCombo test agrees with the earlier one.
                saleOrderLine.UPCBox.Number = UpcNumber;
                saleOrderLine.UPCBox.RetailPrice = RetailPrice;
                saleOrderLine.UPCBox.PullDate = PullDate;
            }
            else
            {
                saleOrderLine.UPCBox.Number = UpcNumber.Trim();
                saleOrderLine.UPCBox.RetailPrice = RetailPrice.Trim();
                saleOrderLine.UPCBox.PullDate = PullDate.Trim();
            }

            saleOrderLine.UPCBox.Comments = Comments;

            if (saleOrderLine.Product.IsCombo)
            {
                DBManagerProducts dbManagerProducts = new DBManagerProducts(ConnectionString);
                int iRecipeComponentIndex = 0;
                // The product is loaded again through DBManagerProducts, and its RecipeComponents
                // order sets the position used to pick each component's values.
                product = dbManagerProducts.GetProduct (saleOrderLine.Product.Id);
                // Component values in a combo row are separated by '¦' and matched to recipe
                // components by position. All four arrays are split from the row's values.
                Names = Name.Split(caDelimeter);
                UpcNumbers = UpcNumber.Split(caDelimeter);
                PullDates = PullDate.Split(caDelimeter);
                RetailPrices = RetailPrice.Split(caDelimeter);

                foreach (ThinRecipeComponent recipeComponent in product.RecipeComponents)
                {
                    UPCProductSpecification = new ProductSpecification();
                    UPCProductSpecification.UPCLabel = new UPCLabel();
                    // The component's position picks the matching piece from each split array.
                    // Each of the four fields needs at least as many '¦'-separated parts as there
                    // are components. For example, a nombre of "Rose¦Lily" with three components
                    // throws IndexOutOfRangeException at index 2.
                    iRecipeComponentIndex = product.RecipeComponents.IndexOf(recipeComponent);
                    Name = Names[iRecipeComponentIndex].Trim();
                    ComponentPullDate = PullDates[iRecipeComponentIndex].Trim();
                    ComponentUpcNumber = UpcNumbers[iRecipeComponentIndex].Trim();
                    ComponentRetailPrice = RetailPrices[iRecipeComponentIndex].Trim();
                    // The component's recipe is cast to ThinProduct and its Pack is set on that
                    // same object to the component quantity. The per-component entries are
                    // appended after any entries already added in the earlier combo loop.
                    UPCProductSpecification.Product = (ThinProduct)recipeComponent.Recipe;
                    UPCProductSpecification.Product.Pack = recipeComponent.Quantity;
                    UPCProductSpecification.UPCLabel.Number = ComponentUpcNumber;
                    UPCProductSpecification.UPCLabel.Name = Name;
                    UPCProductSpecification.UPCLabel.RetailPrice = ComponentRetailPrice;
                    UPCProductSpecification.UPCLabel.PullDate = ComponentPullDate;
                    saleOrderLine.UPCProducts.Add(UPCProductSpecification);
                }
            }
            else
            {
                // A non-combo line gets a single specification that shares both the line's Product
                // object and its UPCBox label object.
                UPCProductSpecification = new ProductSpecification();
                UPCProductSpecification.UPCLabel = new UPCLabel();
                saleOrderLine.UPCProducts = new List<ProductSpecification>();
                UPCProductSpecification.Product = saleOrderLine.Product;
                UPCProductSpecification.UPCLabel = saleOrderLine.UPCBox;
                saleOrderLine.UPCProducts.Add(UPCProductSpecification);
            }

            // The remaining code fields are copied from the row as trimmed text.
            saleOrderLine.UPCText1 = DrRealShipmentLine["infor3"].ToString().Trim();
            saleOrderLine.FoodCode = DrRealShipmentLine["food"].ToString().Trim();
            saleOrderLine.SleeveCode = DrRealShipmentLine["sleeve"].ToString().Trim();
            saleOrderLine.MiscCode = DrRealShipmentLine["miscellane"].ToString().Trim();
            saleOrderLine.UPCLabelType = DrRealShipmentLine["tiplabel"].ToString().Trim();
            saleOrderLine.Comments = DrRealShipmentLine["descrip"].ToString().Trim();
            
            return saleOrderLine;
        }
        
        /// <summary>
        /// Builds one shipment line for a row. Index is raised by one, so a zero-based position
        /// becomes a one-based LineNumber. When SaleOrderLineId is zero or more, the boxes are
        /// capped at the pending count for that order line. For example, ncajas 10 with 6 pending
        /// gives 6 boxes, while 4 with 6 pending gives 4. A negative id keeps ncajas unchanged.
        /// </summary>
        private ThinOrderShipmentLine CreateOrderShipmentLine(int Index, DataRow DrRealShipmentLine, int SaleOrderLineId,
                                                               string shipmentIds)
        {
            DBManagerShipping ds = new DBManagerShipping(ConnectionString);
            int iPendingBoxes;
            int iResultBoxes = 0;
            string strBoxCode;
            ThinOrderShipmentLine orderShipmentLine = new ThinOrderShipmentLine();
            Index = Index + 1;
            strBoxCode = DrRealShipmentLine["tipcaja"].ToString().Trim();
            iPendingBoxes = Convert.ToInt32(DrRealShipmentLine["ncajas"].ToString().Trim());
            if (SaleOrderLineId >= 0)
            {
                // The pending count is taken as an absolute value, so its sign from the data
                // manager does not affect the cap.
                iResultBoxes = Math.Abs(ds.GetBoxesPendig(SaleOrderLineId, shipmentIds));
                orderShipmentLine.OrderLineId = SaleOrderLineId;
                    if (iPendingBoxes <= iResultBoxes)
                    {
                        orderShipmentLine.Boxes = iPendingBoxes;
                    }
                    else
                    {
                        iPendingBoxes = iResultBoxes;
                        orderShipmentLine.Boxes = iPendingBoxes;
                    }
            }
            else
            {
                orderShipmentLine.Boxes = iPendingBoxes;
                orderShipmentLine.OrderLineId = SaleOrderLineId;
            }

            // Full-box equivalents are computed from the box code and the possibly capped box
            // count, so they follow the same cap.
            orderShipmentLine.FullBoxes = (decimal)ds.GetEquivalentFullBoxes(strBoxCode.Trim(), iPendingBoxes, null);
            orderShipmentLine.LineNumber = Index;

            return orderShipmentLine;
        }

        /// <summary>
        /// Returns one error row per shipment row whose PO and item match no order line, or whose
        /// rows together ask for more boxes than are pending. It returns null when there are no
        /// errors.
        /// </summary>
        public DataTable GetErrorsValidateShipmentFiles(DataTable dtShipmentFiles, DataTable dtRealShipmentFiles)
        {
            DBManagerShipping dbManagerShipping = new DBManagerShipping(ConnectionString);
            DataTable dt = new DataTable();
            DataRow dr;
            DataRow[] drsFilter;
            List<string> lProductIds = new List<string>();
            string ExternalSequenceNumber = "";
            string Condition = "";
            string Ids = "";
            string PONumber = "";
            string CustomerAccount = "";
            string NameCustomer = "";
            DateTime FlightDate;
            string Flight = "";
            string FileName = "";
            char[] caSplit = new char[] { '/' };String Year;
            string[] DayMonthYear;
            DateTime DueDate;
            int year;

            int iOrderLineId = 0;
            int iNumOfBoxes=0 ;
            int iTotalBoxes=0;
            dt.Columns.Add("FileName", Type.GetType("System.String"));
            dt.Columns.Add("PONumber", Type.GetType("System.String"));
            dt.Columns.Add("ExternalSequencesNumber", Type.GetType("System.String"));
            dt.Columns.Add("Boxes", Type.GetType("System.String"));
            dt.Columns.Add("RealBoxes", Type.GetType("System.String"));
            dt.Columns.Add("MessageError", Type.GetType("System.String"));
            dr = dt.NewRow();
            // Collects each distinct OrderShipmentId once into a comma-separated list. For
            // example, ids 12, 12, 15 give "12,15" after the trailing comma is removed.
            // dtShipmentFiles needs at least one row, because Substring throws on an empty list.
            foreach (DataRow drShipmentFile in dtShipmentFiles.Rows)
            {
                if (!lProductIds.Contains(drShipmentFile["OrderShipmentId"].ToString().Trim()))
                {
                    lProductIds.Add(drShipmentFile["OrderShipmentId"].ToString().Trim());
                    Ids = Ids + drShipmentFile["OrderShipmentId"].ToString().Trim() + ",";
                }
            }
            Ids = Ids.Substring(0, Ids.Length - 1);
            // Rows with a blank sopo are skipped entirely and never produce an error.
            foreach (DataRow drRealShipmentFile in dtRealShipmentFiles.Rows)
            {
                PONumber = "";
                CustomerAccount = "";
                ExternalSequenceNumber = "";
                PONumber = drRealShipmentFile["sopo"].ToString().Trim();
                CustomerAccount = drRealShipmentFile["comercia"].ToString().Trim();
                ExternalSequenceNumber = drRealShipmentFile["Item"].ToString().Trim();
                // fechafin must be convertible to a date, or the whole validation throws.
                DueDate = Convert.ToDateTime(drRealShipmentFile["fechafin"]);
                if (PONumber != "")
                {
                    // Single quotes in the account and PO are doubled for the SQL text. The item
                    // is converted to an integer, so "007" matches sequence number 7, and a blank
                    // item throws.
                    Condition = "tblCustomers.AccountNumber = '" + CustomerAccount.Replace("'", "''") + "' AND tblOrders.PONumber = '" + PONumber.Replace("'", "''") + "' AND " +
                        "tblOrderLines.ExternalSequenceNumber = " + Convert.ToInt32(ExternalSequenceNumber);
                    iOrderLineId = dbManagerShipping.GetSaleOrderLine(Condition.Trim());
                    // -1 means no matching order line. The lookup is then repeated with the
                    // due-date range from 00:00 to 23:59 of fechafin's date added, and a row is
                    // recorded only if that lookup also returns -1.
                    if (iOrderLineId == -1)
                    {
                        Condition = Condition + " AND tblOrders.DueDate >= '" + DueDate.ToShortDateString() + " 00:00' AND tblOrders.DueDate <= '"+DueDate.ToShortDateString()+ " 23:59'";
                        iOrderLineId = dbManagerShipping.GetSaleOrderLine(Condition.Trim());
                        if (iOrderLineId == -1)
                        {
                            // The file name is dimemp, the last digit of the flight year, the
                            // first two parts of the culture's short date split on '/', then
                            // "N.TO" and vuelo. Under a month/day/year pattern, dimemp "ABC",
                            // month 3, day 7, a year ending in 4 and vuelo "55" give
                            // "ABC437N.TO55". A short date without '/' leaves one part and throws.
                            NameCustomer = drRealShipmentFile["dimemp"].ToString().Trim();
                            FlightDate = Convert.ToDateTime(drRealShipmentFile["fechavue"].ToString());
                            DayMonthYear = FlightDate.ToShortDateString().Split(caSplit);
                            year = FlightDate.Year;
                            Year = year.ToString();
                            Year = Year.Substring(Year.Length-1, 1);
                            Flight = drRealShipmentFile["vuelo"].ToString().Trim();
                            dr = dt.NewRow();
                            dr["FileName"] = NameCustomer + Year + DayMonthYear[0].ToString() + DayMonthYear[1].ToString() + "N.TO" + Flight;
                            dr["PONumber"] = PONumber.Trim();
                            dr["ExternalSequencesNumber"] = ExternalSequenceNumber.Trim();
                            dr["Boxes"] = "-";
                            dr["RealBoxes"] = "-";
                            dr["MessageError"] = "Not exist PO #: " + PONumber.Trim() +
                                                 " item: " + ExternalSequenceNumber.ToString() + " Due Date: "+DueDate.ToShortDateString() ;
                            dt.Rows.Add(dr);
                        }
                    }


                    if (iOrderLineId != -1)
                    {
                        // Pending boxes for the found line are limited to the order shipments
                        // collected above.
                        iTotalBoxes = Math.Abs(dbManagerShipping.GetBoxesPendig(iOrderLineId, Ids));

                        // Sums ncajas over every real row with the same sopo and Item. Each of
                        // those rows repeats the same check, so rows of 4 and 5 boxes against 8
                        // pending each add a row with RealBoxes 9.
                        drsFilter = dtRealShipmentFiles.Select("sopo = '" + PONumber.ToString() + "' AND Item = '" +
                                                              ExternalSequenceNumber.ToString() + "'");
                        iNumOfBoxes = 0;
                        if (drsFilter.Length > 0)
                            for (int i = 0; i <= drsFilter.Length - 1; i++)
                                iNumOfBoxes = iNumOfBoxes +
                                              Convert.ToInt32(drsFilter[i]["ncajas"].ToString());
                        if (iTotalBoxes < iNumOfBoxes || iOrderLineId == -1)
                        {
                            NameCustomer = drRealShipmentFile["dimemp"].ToString().Trim();
                            FlightDate = Convert.ToDateTime(drRealShipmentFile["fechavue"].ToString());
                            DayMonthYear = FlightDate.ToShortDateString().Split(caSplit);
                            year = FlightDate.Year;
                            Year = year.ToString();
                            Year = Year.Substring(Year.Length - 1, 1);
                            Flight = drRealShipmentFile["vuelo"].ToString().Trim();
                            dr = dt.NewRow();
                            dr["FileName"] = NameCustomer + Year + DayMonthYear[0].ToString() + DayMonthYear[1].ToString() + "N.TO" + Flight;
                            dr["PONumber"] = PONumber.Trim();
                            dr["ExternalSequencesNumber"] = ExternalSequenceNumber.Trim();
                            dr["Boxes"] = iTotalBoxes;
                            dr["RealBoxes"] = iNumOfBoxes;
                            dr["MessageError"] = iTotalBoxes < iNumOfBoxes ? "The total amount of boxes surpasses the total amount of available boxes" : "Not exist PO #:" + PONumber.Trim() +
                                                 " item: " + ExternalSequenceNumber.ToString();
                            dt.Rows.Add(dr);
                        }
                    }
                }
            }
            // A null return, rather than an empty table, signals that no errors were found.
            if (dt.Rows.Count > 0)
                return dt;
            else
                return null;

        }

        /// <summary>
        /// Processes each table in turn with the same order shipment ids and returns true once all
        /// of them are done. Any exception propagates to the caller, so the method never returns
        /// false.
        /// </summary>
        public bool CreateShipmentFiles(List<DataTable> dtsRealShipmentLines, string orderShipmentIds)
        {
            bool bSw=false;
            try
            {
                foreach (DataTable dtRealShippment in dtsRealShipmentLines)
                {
                    CreateShippingFromFile(dtRealShippment,  orderShipmentIds);
                }
                bSw = true;
            }
            catch(Exception ex)
            {
                throw ex;
            }
            return bSw;
        }

        /// <summary>
        /// Only acts when the serial table has a row with this row's sopo, a blank item and this
        /// customer. It then takes the highest numeric item among this customer's rows in
        /// DtRealShipmentLine plus one, writes it as three digits to the first serial row with the
        /// same consecu if that row's item is blank, and returns it. For example, items 3 and 12
        /// give "013". With no qualifying row it returns "000" and changes nothing.
        /// </summary>
        private string GetExternalSequenceNumber(ref DataTable DtRealShipmentLinesSerialNumbers, DataTable DtRealShipmentLine, DataRow DrRealShipmentLine, string PONumber,
                                                 string Customer)
        {
            int iItem = 0;
            DataRow[] dr = DtRealShipmentLinesSerialNumbers.Select("sopo='" + DrRealShipmentLine["sopo"].ToString().Trim() + "' AND item='' AND comercia='" +
                                                                   Customer.Trim() + "'");
            if (dr.Length > 0)
            {
                    foreach (DataRow dr1 in DtRealShipmentLine.Rows)
                    {
                        if (dr1["comercia"].ToString().Trim() == Customer && dr1["item"].ToString().Trim() != "")
                        {
                            if (Convert.ToInt32(dr1["item"].ToString()) > iItem)
                            {
                                iItem = Convert.ToInt32(dr1["item"].ToString());
                            }
                        }
                    }
                    iItem = iItem + 1;
                    // Only the first serial row with the same consecu is updated, and an item
                    // already present there is kept.
                    dr = DtRealShipmentLinesSerialNumbers.Select("consecu='" + DrRealShipmentLine["consecu"].ToString().Trim() + "'");
                    if (dr.Length>0)
                    {
                        if (dr[0]["item"].ToString().Trim() == "")
                            dr[0]["item"] = string.Format("{0:000}", iItem);
                    }
            }

            return string.Format("{0:000}", iItem);
        }

        /// <summary>
        /// Works like GetExternalSequenceNumber but with no blank-item precondition, and it
        /// overwrites the matching row's item unconditionally. A customer with no numbered rows
        /// gets "001".
        /// </summary>
        private string GetMaxExternalSequenceNumber(ref DataTable DtRealShipmentLinesSerialNumbers, DataTable DtRealShipmentLine, DataRow DrRealShipmentLine, string PONumber, string Customer)
        {
            int iItem = 0;
            DataRow[] dr;
            foreach (DataRow dr1 in DtRealShipmentLine.Rows)
            {
                if (dr1["comercia"].ToString().Trim() == Customer)
                {
                    if (dr1["item"].ToString().Trim() != "")
                    {
                        if(Convert.ToInt32(dr1["item"].ToString().Trim()) > iItem)
                        {
                            iItem = Convert.ToInt32(dr1["item"].ToString().Trim());
                        }
                    }
                }
            }
            iItem = iItem + 1;
            dr = DtRealShipmentLinesSerialNumbers.Select("consecu='" + DrRealShipmentLine["consecu"].ToString().Trim() + "'");
            if (dr.Length>0)
            {
                dr[0]["item"] = string.Format(string.Format("{0:000}", iItem));
            }
            return string.Format("{0:000}", iItem);
        }

        /// <summary>
        /// Copies PONumber into the first serial row with this row's consecu only when that row's
        /// sopo is blank, so an existing PO number is kept.
        /// </summary>
        private void GetPoNumber(ref DataTable DtRealShipmentLinesSerialNumbers, DataRow DrRealShipmentLine, string PONumber)
        {
            DataRow[] dr = DtRealShipmentLinesSerialNumbers.Select("consecu='" + DrRealShipmentLine["consecu"].ToString().Trim() + "'");
            if (dr.Length > 0)
            {
                if(dr[0]["sopo"].ToString().Trim()=="")
                    dr[0]["sopo"] = PONumber;
            }
        }
    }
}
