using System;
using System.Collections.Generic;
using System.Linq;
using System.Data;
using System.IO;
using System.Xml.Serialization;
using System.Threading;

using GalviNor.Core.DataAccess;
using GalviNor.Core.Text;

using IxbeRa.JalreRia.Sales.BusinessEntities;
using IxbeRa.JalreRia.Products.BusinessEntities;
using IxbeRa.JalreRia.Products.DataAccess;
using IxbeRa.JalreRia.Flowers.DataAccess;
using System.Runtime.Serialization.Formatters.Soap;

/*
 * This data access object was refactored. It now uses A generic parser to read the order
 * files.  This makes the validation of the orders and the messages that result from each
 * integrity and structure check easier to configure without having to recompile the application
 * this applies not only to the DA but to the Flat File Order Parser project as well. 
 * */

namespace IxbeRa.JalreRia.Sales.DataAccess
{
    public class SalesFileDataAccess : BaseDataAccess
    {
        /// <summary>
        /// Delegate definition for warning/error event
        /// </summary>
        /// <param name="ProductCode"></param>
        /// <param name="FlowerCode"></param>
        /// <param name="Message"></param>
        public delegate void ExecutionErrorDelegate(string ProductCode, string FlowerCode, string Message);

        /// <summary>
        /// Delegate definition for warning/error event
        /// </summary>
        /// <param name="ProductCode"></param>
        /// <param name="FlowerCode"></param>
        /// <param name="Message"></param>
        public delegate void ExecutionEventDelegate(string ProductCode, string FlowerCode, string Message);

        #region Attributes

        protected string companyCode;
        
        /// <summary>
        /// Event to be raised every time a warning/error message is given 
        /// during the processing
        /// </summary>
        public event ExecutionErrorDelegate ExecutionError;

        /// <summary>
        /// Event to be raised every time a message should be shown during 
        /// the processing
        /// </summary>
        public event ExecutionEventDelegate ExecutionEvent;

        /// <summary>
        /// Path for the configuration file
        /// </summary>
        private string _configurationFilePath;

        /// <summary>
        /// Path for the sales files
        /// </summary>
        private string _salesFilesPath;

        /// <summary>
        /// Flag to indicate if the facturar a info for invoices of standing orders is used at the  reading of the orders
        /// </summary>
        private bool _useFinalCustomerInfo;

        /// <summary>
        /// Farm code for standing orders
        /// </summary>
        private string _standingOrdersFarmCode;

        /// <summary>
        /// Time the sales files directory was listed in the current reading process
        /// </summary>
        private DateTime? _readingStartTime;


        #endregion

        #region Constructor(s)

        /// <summary>
        /// Data Access constructor
        /// </summary>
        /// <param name="prefix"></param>
        /// <param name="connectionString"></param>
        public SalesFileDataAccess(string prefix, string connectionString, string CompanyCode)
            : base(prefix, connectionString)
        {
            // Change the culture for this thread, to avoid date format problems
            Thread.CurrentThread.CurrentCulture = new System.Globalization.CultureInfo("en-US");
            this.companyCode = CompanyCode;
            this._standingOrdersFarmCode = null;
        }

        #endregion

        #region Properties

        /// <summary>
        /// Path to configuration file
        /// </summary>
        public string ConfigurationFilePath
        {
            get
            {
                return _configurationFilePath;
            }
            set
            {
                _configurationFilePath = value;
            }
        }

        /// <summary>
        /// Path for the sales files
        /// </summary>
        public string SalesFilesPath
        {
            get
            {
                return _salesFilesPath;
            }
            set
            {
                _salesFilesPath = value;
            }
        }

        /// <summary>
        /// Flag to indicate if the facturar a info for invoices of standing orders is used at the  reading of the orders
        /// </summary>
        public bool UseFinalCustomerInfo
        {
            get
            {
                return _useFinalCustomerInfo;
            }
            set
            {
                _useFinalCustomerInfo = value;
            }
        }

        /// <summary>
        /// Farm code for standing orders
        /// </summary>
        public string StandingOrdersFarmCode
        {
            get
            {
                return _standingOrdersFarmCode;
            }
            set
            {
                _standingOrdersFarmCode = value;
            }
        }

        #endregion

        #region Methods

        /// <summary>
        /// Function that returns a basic list of orders, after reading all the 
        /// files defined where the configuration file points to.
        /// </summary>
        /// <returns>List of Orders</returns>
        public List<Order> GetOrders()
        {
            //Set serializer
            var serializer = new XmlSerializer(typeof(TextFile));

            List<Order> orderList = new List<Order>();
            TextFile textFileConfig;

            // path validations
            FileInfo fInfo = new FileInfo(this.ConfigurationFilePath);
            DirectoryInfo dInfo = new DirectoryInfo(this.SalesFilesPath);
            if (!fInfo.Exists)
                throw new Exception("Configuration File does not exists");
            if (!dInfo.Exists)
                throw new Exception("Sales Files directory does not exists");

            try
            {
                //Determine the last date the files were processed and get the orders just from the 
                //files that have been created after the last reading process files
                DateTime? LastFileReading = GetLastFileReadingProcessTimeStamp();

                // Set formatter to read the file
                SoapFormatter xfmt = new SoapFormatter();

                // Read config file
                StreamReader txtReader = new StreamReader(this.ConfigurationFilePath);
                // Any XmlSerializer failure here propagates. Because it happens before any file is
                // read, the timestamp is not updated.
                textFileConfig = (TextFile)serializer.Deserialize(txtReader.BaseStream);
                txtReader.Close();

                List<Order> partialOrders;
                //Get the orders in just the files that have been created since the last time the files were read
                _readingStartTime = DateTime.Now;
                foreach (FileInfo fileInfo in dInfo.GetFiles())
                {
                    
                    // Only files created at or after the stored timestamp are read. The stored
                    // value is the time the directory was listed on the last run, kept to
                    // fractions of a second.
                    if (LastFileReading == null || fileInfo.CreationTime >= LastFileReading)
                    {
                        //If the file extension is xml the data access will assume that the configuration file is being 
                        //read and it's not necessary to read the orders for those
                        if (!fileInfo.Extension.Contains("xml") && !fileInfo.FullName.Contains("FileReadingProcessTimeStamp"))
                        {
                            this.raiseExecutionEvent("", "", "Getting Orders From '" + fileInfo.Name + "' file.");

                            //Get the orders in the specified file
                            
                            DataSet orderData = textFileConfig.ReadTextFile(fileInfo.FullName);
                            partialOrders = BuildOrders(orderData);
                            orderList.AddRange(partialOrders);
                        }
                    }
                }

                //Save the time the directory was listed to be the timestamp of the last file processed
                SaveLastFileReadingProcessTimeStamp();
            }
            catch (Exception ex)
            {
                orderList = null;
                // Rethrowing with "throw ex" resets the stack trace to this line. The null
                // assignment just above has no effect on the caller, because the method exits by
                // throwing.
                throw ex;
            }
            // Return Orders
            return orderList;
        }

        /// <summary>
        /// Build order objects from dataset
        /// </summary>
        /// <param name="dataSource"></param>
        /// <returns></returns>
        protected List<Order> BuildOrders(DataSet dataSource)
        {
            List<Order> orders = new List<Order>();
            DataTable orderList = dataSource.Tables["Orders"];

            Order order;

            foreach (DataRow orderRow in orderList.Rows)
            {

                order = new Order();
                try
                {
                    order.OrderNumber = orderRow["PONumber"].ToString();
                    order.CustomerCode = orderRow["Importer"].ToString() + orderRow["CustomerCode"].ToString();
                    order.OrderTypeCode = orderRow["SalesProgram"].ToString();

                    order.PONumber = orderRow["CustomerPONumber"].ToString();
                    //In the case the invoice needs to be billed to the next level of the sales chain for the ccod
                    //donors and the standing orders, some validations need to be made
                    if (this.UseFinalCustomerInfo)
                    {
                        order.CustomerCode = orderRow["Importer"].ToString();//Get the customer code from the router
                        order.FinalCustomerCode = orderRow["Importer"].ToString() + orderRow["CustomerCode"].ToString();//Save the original customer (customer code) as the final customer code to be used later for the invoices
                            
                    }
                    else
                    {
                        order.CustomerCode = orderRow["Importer"].ToString() + orderRow["CustomerCode"].ToString();
                        order.FinalCustomerCode = null;
                    }
                    //Set the order type, which can be either special customer or standing. Also, if the order
                    //is a standing order set the shipping date to be the current date.
                    //Otherwise, if the order is a special customer, set the shipping date to be determined by the 
                    //order that it was read from
                    
                    if(order.OrderTypeCode.ToUpper()=="S")
                    {
                        order.ShippingDate = DateTime.Now;
                        order.OrderType = OrderType.StandingOrder;
                    }
                    else if(order.OrderTypeCode.ToUpper()=="P")
                    {                        
                        order.OrderType=OrderType.SpecialCustomer;
                        // DueDate must be exactly eight digits, for example 20240315. Any other
                        // text throws, and the error handler below drops this order only.
                        order.ShippingDate = DateTime.ParseExact(orderRow["DueDate"].ToString(), "yyyyMMdd",
                                                                    System.Globalization.CultureInfo.CurrentCulture);
                    }
                    //set the standing order customer day of week if the column is available in the order files (it will be empty
                    //if the file didn't contain the info)
                    if(!String.IsNullOrWhiteSpace(orderRow["DueDay"].ToString()))
                            order.StandingOrderCustomerDayOfWeek=Convert.ToInt32(orderRow["DueDay"]);
                    else
                        order.StandingOrderCustomerDayOfWeek = null;
                    

                    order.Lines = this.BuildOrderLines(order.OrderNumber, dataSource);
                    // Orders with no lines are dropped silently. This includes orders whose lines
                    // were all BLK or all from another grower.
                    if (order.Lines != null && order.Lines.Count > 0)
                        orders.Add(order);
                }
                catch (Exception ex)
                {
                    this.raiseExecutionErrorEvent("", "", "Error Getting Order '" + order.OrderNumber + "': " + ex.Message);
                }
            }
            return orders;
        }

        /// <summary>
        /// Get a list of products ordered through the standing orders file
        /// </summary>
        /// <param name="orderNumber"></param>
        /// <returns></returns>
        protected List<OrderLine> BuildOrderLines(string orderNumber, DataSet dataSource)
        {
            List<OrderLine> lineList = new List<OrderLine>();
            OrderLine line;
            ProductsDataAccess productDA;
            List<DataRow> lines = dataSource.Tables["Lines"].AsEnumerable().Where(item => item["PONumber"].ToString() == orderNumber).ToList();

            if (lines != null)
            {
                foreach (DataRow row in lines)
                {
                    // BLK lines are blank boxes and never become order lines.
                    if (row["ItemNumber"].ToString() != ("BLK"))//Added this validation to enforce that the order doesn't contain blank boxes
                    {
                        // When StandingOrdersFarmCode is set, only lines from that grower are
                        // kept. The comparison ignores case and surrounding spaces. An empty or
                        // whitespace code keeps every grower.
                        if (string.IsNullOrWhiteSpace(this.StandingOrdersFarmCode) || this.StandingOrdersFarmCode.ToUpper().Trim() == row["GrowerCode"].ToString().ToUpper().Trim())
                        {
                            line = new OrderLine();
                            line.LineNumber = row["ItemNumber"].ToString();
                            line.OrderNumber = row["PONumber"].ToString();
                            line.CustomerCode = row["Importer"].ToString();
                            line.OrderTypeCode = row["SalesProgram"].ToString();
                            // The product code is flower code plus colour code, a dash, then the
                            // Ccod. For example, flower RO with colour RD and Ccod 12 gives "ROR
                            // D-12" without the space, that is "RORD-12".
                            line.ProductCode = row["FlowerCode"].ToString() + row["ColorCode"].ToString() + "-" + row["Ccod"].ToString();
                            line.Name = row["ProductName"].ToString().Trim();
                            // UnitsPerBox and Boxes go through Convert.ToInt32 outside the try
                            // below. A non-numeric value therefore escapes to BuildOrders and
                            // drops the whole order, not just this line.
                            line.UnitsPerBox = Convert.ToInt32(row["UnitsPerBox"]);
                            line.Boxes = Convert.ToInt32(row["Boxes"]);
                            line.BoxSizeCode = row["BoxType"].ToString();
                            line.SleeveCode = row["Sleeve"].ToString();
                            line.LabelCode = row["LabelType"].ToString();
                            line.FoodCode = row["Food"].ToString();
                            line.Upc = row["Upc"].ToString();
                            line.Slot = row["Slot"].ToString();
                            line.MisCode = row["Pick"].ToString();
                            line.Comments = row["Comments"].ToString().Trim();
                            line.ComCcod = row["CcodCom"].ToString();

                            productDA = new ProductsDataAccess("dbo", this.connectionString, this.companyCode, 1);
                            try
                            {
                                line.Product = this.BuildProductBox(orderNumber, line.LineNumber, dataSource);
                                if (line.Product != null)
                                {
                                    // If the line is from a ccom, and AsStems box is available, 
                                    // the line Units Per Box is overwrited for backward compatibility
                                    // the box is not in repack since the com flower wasn't supposed to be repacked
                                    if ((!string.IsNullOrEmpty(line.Product.ComCcod)) && (!string.IsNullOrEmpty(line.Product.AsStems)) && (line.Product.AsStems.Trim().ToUpper() == "Y"))
                                    {
                                        line.UnitsPerBox = line.Product.UnitsPerBox;
                                    }
                                    else if (line.Product.Products != null && line.Product.Products.Count == 1 && line.Product.Products.FirstOrDefault().UnitOfMeasure == ProductUnitOfMeasure.Single)
                                    {
                                        if (line.Product.Products.FirstOrDefault().UnitsPerBox != null)
                                            line.UnitsPerBox = line.Product.Products.FirstOrDefault().UnitsPerBox.Value;
                                    }

                                }
                            }
                            catch (ProductBuilderException pbe)
                            {
                                this.raiseExecutionErrorEvent(pbe.ProductCode, pbe.FlowerCode, pbe.Message);
                                line.Product = null;
                            }
                            productDA = null;

                            lineList.Add(line);
                        }
                    }
                }
            }
            return lineList;
        }

        /// <summary>
        /// Build product box. Two formats supported for backward compatibility
        /// but the box may be composed by more than one recipe
        /// </summary>
        /// <param name="orderNumber"></param>
        /// <param name="lineNumber"></param>
        /// <param name="dataSource"></param>
        /// <returns></returns>
        protected ProductBox BuildProductBox(string orderNumber, string lineNumber, DataSet dataSource)
        {
            ProductBox productBox = null;
            BridezoDataAccess productDA = new BridezoDataAccess("dbo", this.connectionString);
            // The line is found again by order and item number. If two lines share an item number,
            // the first one is used for every duplicate.
            DataRow detailRow = dataSource.Tables["Lines"].AsEnumerable().Where(item => item["PONumber"].ToString() == orderNumber && item["ItemNumber"].ToString() == lineNumber).FirstOrDefault();

            // Build the product using text records for specific line
            productBox = new ProductBox();
            productBox.FlowerCode = detailRow["FlowerCode"].ToString();
            productBox.VarietyCode = detailRow["ColorCode"].ToString();
            productBox.CcodCode = detailRow["Ccod"].ToString();
            productBox.Name = detailRow["ProductName"].ToString().Trim();
            productBox.UnitsPerBox = Convert.ToInt32(detailRow["UnitsPerBox"]);
            productBox.BoxSizeCode = detailRow["BoxType"].ToString();
            productBox.UPC = detailRow["Upc"].ToString().Trim();
            productBox.Slot = detailRow["Slot"].ToString().Trim();
            productBox.UpcName = detailRow["ProductName"].ToString().Trim();
            productBox.PullDate = detailRow["TextLabel1"].ToString().Trim();
            productBox.RetailPrice = detailRow["TextLabel2"].ToString().Trim();
            productBox.UPCText = detailRow["TextLabel3"].ToString().Trim();
            productBox.Comments = detailRow["Comments"].ToString().Trim();
            productBox.ComCcod = detailRow["CcodCom"].ToString();
            productBox.AsStems = detailRow["AsStems"].ToString().Trim();
            //Build the products
            if (productBox != null)
            {
                // Without a CcodCom value, the recipes come from the database lookup and the
                // packaging comes from the line columns. With a CcodCom value, both the recipes
                // and their packaging are read from the Recipes and RecipesFlowers tables in the
                // file.
                if (String.IsNullOrWhiteSpace(productBox.ComCcod))
                {
                    //Build box structure to contain all the products in one box, supporting format previous to single recipe/box
                    ProductBox productBoxOut = productDA.GetProductBox(productBox);
                    productBox.Products = productBoxOut != null ? productBoxOut.Products : null;
                    productBox.StructureType = ProductStructureType.Multiple;


                    if (productBox.Products != null)
                    {
                        foreach (Product product in productBox.Products)
                        {
                            // Every database-built recipe gets the same line-level packaging. Each
                            // recipe then ends up with at least one item, because the DEF sleeve
                            // is added when the line has none.
                            product.Hardgoods.AddRange(this.BuildHardgoods(orderNumber, lineNumber, dataSource));
                            if (product.Hardgoods.Count == 0)
                                product.Hardgoods.Add(this.BuildDefaultHardgood());
                        }
                    }
                }
                else
                {
                    productBox.Products = this.BuildProducts(orderNumber, lineNumber, dataSource);
                    productBox.StructureType = ProductStructureType.Single;
                    //Override product box values if product (recipe) is only one
                    
                    if (productBox.Products != null && productBox.Products.Count == 1)
                    {
                        productBox.UPC = productBox.Products.FirstOrDefault().Upc;
                        productBox.UPCText = productBox.Products.FirstOrDefault().UPCText;
                        productBox.PullDate = productBox.Products.FirstOrDefault().PullDate;
                        productBox.RetailPrice = productBox.Products.FirstOrDefault().RetailPrice;
                        productBox.Name = productBox.Products.FirstOrDefault().Name;
                        productBox.UpcName = productBox.Products.FirstOrDefault().UpcName;
                    }
                    // If AsStems box is active, UnitsPerBox must be calculated stem by stem
                    if (!string.IsNullOrEmpty(productBox.AsStems) && productBox.AsStems.Trim().ToUpper() == "Y")
                    {
                        if (productBox.Products != null)
                        {
                            int wholeStems = 0;
                            int stemsInsideOneRecipe = 0;
                            
                            foreach (Product product in productBox.Products)
                            {
                                stemsInsideOneRecipe = 0;
                                if(product.StemsPerUnit!=null && product.StemsPerUnit > 0)
                                    if (product.UnitsPerBox != null)
                                        stemsInsideOneRecipe = product.UnitsPerBox.Value / product.StemsPerUnit.Value;
                                product.UnitsPerBox = stemsInsideOneRecipe;
                                wholeStems += stemsInsideOneRecipe;
                            }
                            // The box total is the sum of the truncated per-recipe values. Each
                            // recipe's UnitsPerBox is also overwritten with its own value.
                            productBox.UnitsPerBox = wholeStems;
                        }
                        // AsStems is reset to "N" after conversion, so the stem calculation is not
                        // applied twice to the same box.
                        productBox.AsStems = "N";
                    }                    
                }
            }
            return productBox;
        }

        /// <summary>
        /// Function that builds the products (recipes) of the specified order line found 
        /// on the dataSource
        /// </summary>
        /// <param name="orderNumber"></param>
        /// <param name="lineNumber"></param>
        /// <param name="dataSource"></param>
        /// <returns>the list of built products, empty if no recipe is found</returns>
        protected List<Product> BuildProducts(string orderNumber, string lineNumber, DataSet dataSource)
        {
            List<Product> productList = new List<Product>();

            Product product;
            List<DataRow> recipes = dataSource.Tables["Recipes"].AsEnumerable().Where(item => item["PONumber"].ToString() == orderNumber && item["ItemNumber"].ToString() == lineNumber ).ToList();

            if (recipes != null)
            {
                foreach (DataRow row in recipes)
                {
                    product = new Product();
                    product.SequenceNumber = row["RecipeNumber"].ToString();
                    // Convert.ToInt32 throws on an empty BunchesPerBox.
                    product.UnitsPerBox = Convert.ToInt32(row["BunchesPerBox"]);
                    if (string.IsNullOrWhiteSpace(row["StemsPerBunch"].ToString()))
                        product.StemsPerUnit = null;
                    else
                        product.StemsPerUnit = Convert.ToInt32(row["StemsPerBunch"]);
                    if (string.IsNullOrWhiteSpace(row["GramsPerBunch"].ToString()))
                        product.GramsPerUnit = null;
                    else
                        product.GramsPerUnit = Convert.ToInt32(row["GramsPerBunch"]);
                    product.Upc = row["Upc"].ToString().Trim();
                    product.Name = row["Name"].ToString().Trim();
                    product.UpcName = row["Name"].ToString().Trim();
                    //UPC ADITIONAL INFO
                    product.PullDate = row["Text1"].ToString().Trim();
                    product.RetailPrice = row["Text2"].ToString().Trim();
                    product.UPCText = row["Text3"].ToString().Trim();
                    //COMMENTS
                    product.SpecialComments = new List<SpecialComment>();
                    // The two assembly lines are joined with a single space, which leaves a lone "
                    // " when both are empty. The same happens with the two comment lines.
                    product.SpecialComments.Add(new SpecialComment { Type = "AssemblyInfo", Value = row["Assembly1"].ToString().Trim() + " " + row["Assembly2"].ToString().Trim() });
                    product.SpecialComments.Add(new SpecialComment { Type = "LineComments", Value = row["CommentsLine1"].ToString().Trim() + " " + row["CommentsLine2"].ToString().Trim() });                    
                    product.SpecialComments.Add(new SpecialComment { Type = "ProductComments", Value = "" });

                    product.Flowers = this.BuildFlowers(orderNumber, lineNumber, product.SequenceNumber, dataSource);
                    product.Hardgoods = this.BuildHardgoods(orderNumber, lineNumber, product.SequenceNumber, dataSource);
                    // A recipe with no packaging columns filled gets the DEF sleeve, so Hardgoods
                    // is never empty.
                    if (product.Hardgoods.Count == 0)
                        product.Hardgoods.Add(this.BuildDefaultHardgood());

                    // If StemsPerUnit isn't set, we try to calculate it using flowers collection
                    if (product.StemsPerUnit == null && product.Flowers != null)
                    {
                        int flowerStems = product.Flowers.Sum(item=>item.StemsPerBunch);
                        product.StemsPerUnit = flowerStems;
                    }
                    productList.Add(product);
                }
            }

            return productList;
        }

        /// <summary>
        /// Builds flower component from Dataset 
        /// </summary>
        /// <param name="orderNumber"></param>
        /// <param name="lineNumber"></param>
        /// <param name="recipeNumber"></param>
        /// <returns></returns>
        protected List<FlowerComponent> BuildFlowers(string orderNumber, string lineNumber, string recipeNumber, DataSet dataSource)
        {
            FlowersDataAccess flowerDA = new FlowersDataAccess("dbo", this.connectionString);
            List<FlowerComponent> flowerList = new List<FlowerComponent>();
            FlowerComponent flower;
            string flowerCodes;

            List<DataRow> flowers = dataSource.Tables["RecipesFlowers"].AsEnumerable().Where(item => item["PONumber"].ToString() == orderNumber && item["ItemNumber"].ToString() == lineNumber && item["RecipeNumber"].ToString() == recipeNumber).ToList();

            if (flowers != null)
            {
                foreach (DataRow row in flowers)
                {
                    flower = new FlowerComponent();
                    flower.RecipeSequenceNumber = row["RecipeNumber"].ToString();
                    flower.FlowerCode = row["MainFlowerCode"].ToString();
                    flower.FlowerColorCode = row["MainColorCode"].ToString();
                    flower.SequenceNumber = row["FlowerNumber"].ToString();
                    if (string.IsNullOrWhiteSpace(row["StemsPerBunch"].ToString()))
                        flower.StemsPerBunch = 0;
                    else
                        flower.StemsPerBunch = Convert.ToInt32(row["StemsPerBunch"]);

                    if (string.IsNullOrWhiteSpace(row["BloomsPerStem"].ToString()))
                        flower.BloomsPerStem = null;
                    else
                        flower.BloomsPerStem = Convert.ToInt32(row["BloomsPerStem"]);

                    if (string.IsNullOrWhiteSpace(row["Weight"].ToString()))
                        flower.Weight = null;
                    else
                        flower.Weight = Convert.ToDecimal(row["Weight"]);

                    // A weight is used only when StemsPerBunch is blank or 0 and the weight is
                    // positive. An explicit stem count always wins over a weight.
                    if (flower.StemsPerBunch == 0 && (flower.Weight != null && flower.Weight > 0))
                    {
                        flowerCodes = flower.FlowerCode + flower.FlowerColorCode;
                        // The lookup key is flower code plus colour code, the same form used for
                        // Cod_Producto.
                        int? flowersInGramsToTranslate = this.GetFlowerStemsFromGrams(flowerCodes, flower.Weight.Value);
                        if (flowersInGramsToTranslate != null)
                            flower.StemsPerBunch = (int)flowersInGramsToTranslate;
                        else
                            flower.StemsPerBunch = 0;//set a default to avoid null reference exception
                    }
                    // Get flower specification
                    flower.Specification = flowerDA.GetFlowerSpecification(flower.FlowerCode, flower.FlowerColorCode);
                    flowerList.Add(flower);
                }
            }
            return flowerList;
        }

        /// <summary>
        /// Get a list of hardgoods for the line, coming from IES GEN.
        /// For legacy backward compatibility only.
        /// </summary>
        /// <param name="orderNumber"></param>
        /// <param name="lineNumber"></param>
        /// <param name="dataSource"></param>
        /// <returns></returns>
        public List<HardgoodComponent> BuildHardgoods(string orderNumber, string lineNumber, DataSet dataSource)
        {
            List<HardgoodComponent> hardgoodList = new List<HardgoodComponent>();
            HardgoodComponent hardgood;

            hardgood = null;
            // Only the first line with this order and item number is used.
            DataRow detailRow = dataSource.Tables["Lines"].AsEnumerable().Where(item => item["PONumber"].ToString() == orderNumber && item["ItemNumber"].ToString() == lineNumber ).FirstOrDefault();
            if (detailRow != null)
            {
                if (!string.IsNullOrWhiteSpace(detailRow["Sleeve"].ToString()))
                {
                    hardgood = new HardgoodComponent();
                    hardgood.Code = detailRow["Sleeve"].ToString();
                    hardgood.SequenceNumber = lineNumber;
                    hardgood.Quantity = 1;
                    hardgood.Type = HardgoodType.Sleeve;
                    hardgoodList.Add(hardgood);
                }
                if (!string.IsNullOrWhiteSpace(detailRow["Pick"].ToString()))
                {
                    hardgood = new HardgoodComponent();
                    hardgood.Code = detailRow["Pick"].ToString();
                    hardgood.SequenceNumber = lineNumber;
                    hardgood.Quantity = 1;
                    hardgood.Type = HardgoodType.MISC;
                    hardgoodList.Add(hardgood);
                }
                if (!string.IsNullOrWhiteSpace(detailRow["LabelType"].ToString()))
                {
                    hardgood = new HardgoodComponent();
                    hardgood.Code = detailRow["LabelType"].ToString();
                    hardgood.SequenceNumber = lineNumber;
                    hardgood.Quantity = 1;
                    hardgood.Type = HardgoodType.Upc;
                    hardgoodList.Add(hardgood);
                }
                if (!string.IsNullOrWhiteSpace(detailRow["Food"].ToString()))
                {
                    hardgood = new HardgoodComponent();
                    hardgood.Code = detailRow["Food"].ToString();
                    hardgood.SequenceNumber = lineNumber;
                    hardgood.Quantity = 1;
                    hardgood.Type = HardgoodType.Food;
                    hardgoodList.Add(hardgood);
                }
            }
            return hardgoodList;
        }

        /// <summary>
        /// Builds the hardgoods for the specified line and recipe, using new order files format
        /// </summary>
        /// <param name="orderNumber"></param>
        /// <param name="lineNumber"></param>
        /// <param name="recipeNumber"></param>
        /// <returns></returns>
        public List<HardgoodComponent> BuildHardgoods(string orderNumber, string lineNumber, string recipeNumber, DataSet dataSource)
        {
            List<HardgoodComponent> hardgoodList = new List<HardgoodComponent>();
            DataRow detailRow = dataSource.Tables["Recipes"].AsEnumerable().Where(item => item["PONumber"].ToString() == orderNumber && item["ItemNumber"].ToString() == lineNumber && item["RecipeNumber"].ToString() == recipeNumber).FirstOrDefault();

            HardgoodComponent hardgoodComponent = null;
            if (detailRow != null)
            {
                // Columns are matched by name fragment, and the match is case-sensitive. "sleeve",
                // "pick" and "food" must appear in lower case. Label columns must contain both
                // "Label" and "Type".
                foreach (DataColumn column in detailRow.Table.Columns)
                {//Calculate all the different hardgoods that there can be for this recipe based on the columns available
                    if (column.ColumnName.Contains("sleeve"))
                    {
                        if (!string.IsNullOrWhiteSpace(detailRow[column].ToString()))
                        {
                            hardgoodComponent = new HardgoodComponent();
                            hardgoodComponent.Code = detailRow[column].ToString();
                            hardgoodComponent.RecipeSequenceNumber = recipeNumber;
                            hardgoodComponent.SequenceNumber = lineNumber;
                            hardgoodComponent.Quantity = 1;
                            hardgoodComponent.Type = HardgoodType.Sleeve;
                            // An identical item already in the list is not added again. If two
                            // sleeve columns hold the same code, the recipe gets one sleeve, not
                            // two.
                            if (hardgoodList.
                                Where(item => item.Code == hardgoodComponent.Code &&
                                    item.RecipeSequenceNumber == hardgoodComponent.RecipeSequenceNumber &&
                                    item.SequenceNumber == hardgoodComponent.SequenceNumber &&
                                    item.Quantity == hardgoodComponent.Quantity &&
                                    item.Type == hardgoodComponent.Type).ToList().Count == 0)
                                hardgoodList.Add(hardgoodComponent);
                        }
                    }
                    else if (column.ColumnName.Contains("pick"))
                    {
                        if (!string.IsNullOrWhiteSpace(detailRow[column].ToString()))
                        {
                            hardgoodComponent = new HardgoodComponent();
                            hardgoodComponent.Code = detailRow[column].ToString();
                            hardgoodComponent.Quantity = 1;
                            hardgoodComponent.RecipeSequenceNumber = recipeNumber;
                            hardgoodComponent.SequenceNumber = lineNumber;
                            hardgoodComponent.Type = HardgoodType.MISC;
                            if (hardgoodList.
                                Where(item => item.Code == hardgoodComponent.Code &&
                                    item.RecipeSequenceNumber == hardgoodComponent.RecipeSequenceNumber &&
                                    item.SequenceNumber == hardgoodComponent.SequenceNumber &&
                                    item.Quantity == hardgoodComponent.Quantity &&
                                    item.Type == hardgoodComponent.Type).ToList().Count == 0)
                                hardgoodList.Add(hardgoodComponent);
                        }
                    }
                    else if (column.ColumnName.Contains("Label") && column.ColumnName.Contains("Type"))
                    {
                        if (!string.IsNullOrWhiteSpace(detailRow[column].ToString()))
                        {
                            hardgoodComponent = new HardgoodComponent();
                            hardgoodComponent.Code = detailRow[column].ToString();
                            hardgoodComponent.Quantity = 1;
                            hardgoodComponent.RecipeSequenceNumber = recipeNumber;
                            hardgoodComponent.SequenceNumber = lineNumber;
                            hardgoodComponent.Type = HardgoodType.Upc;
                            if (hardgoodList.
                                Where(item => item.Code == hardgoodComponent.Code &&
                                    item.RecipeSequenceNumber == hardgoodComponent.RecipeSequenceNumber &&
                                    item.SequenceNumber == hardgoodComponent.SequenceNumber &&
                                    item.Quantity == hardgoodComponent.Quantity &&
                                    item.Type == hardgoodComponent.Type).ToList().Count == 0)
                                hardgoodList.Add(hardgoodComponent);
                        }
                    }
                    else if (column.ColumnName.Contains("food"))
                    {
                        if (!string.IsNullOrWhiteSpace(detailRow[column].ToString()))
                        {
                            hardgoodComponent = new HardgoodComponent();
                            hardgoodComponent.Code = detailRow[column].ToString();
                            hardgoodComponent.Quantity = 1;
                            hardgoodComponent.RecipeSequenceNumber = recipeNumber;
                            hardgoodComponent.SequenceNumber = lineNumber;
                            hardgoodComponent.Type = HardgoodType.Food;
                            if (hardgoodList.
                                Where(item => item.Code == hardgoodComponent.Code &&
                                    item.RecipeSequenceNumber == hardgoodComponent.RecipeSequenceNumber &&
                                    item.SequenceNumber == hardgoodComponent.SequenceNumber &&
                                    item.Quantity == hardgoodComponent.Quantity &&
                                    item.Type == hardgoodComponent.Type).ToList().Count == 0)
                                hardgoodList.Add(hardgoodComponent);
                        }
                    }
                }
            }
            return hardgoodList;
        }

        /// <summary>
        /// Build the default hardgood for the one item (only used in case there are no
        /// hardgoods found).
        /// </summary>
        /// <returns></returns>
        public HardgoodComponent BuildDefaultHardgood()
        {
            HardgoodComponent hardgood = new HardgoodComponent();
            hardgood.Code = "DEF";
            hardgood.Quantity = 1;
            hardgood.Type = HardgoodType.Sleeve;
            return hardgood;
        }

        /// <summary>
        /// Get the flower stems from flower grams
        /// </summary>
        /// <param name="flowerCode"></param>
        /// <param name="grams"></param>
        /// <returns></returns>
        protected int? GetFlowerStemsFromGrams(string flowerCode, decimal grams)
        {
            string QueryText = " SELECT SI_Flor.Tallos_Ramo, SI_Flor.Gramos_Ramo";
            QueryText += " FROM SI_Producto INNER JOIN SI_Flor ON SI_Producto.Serial_Flor = SI_Flor.Serial_Flor";
            // Single quotes in the code are doubled before it is placed inside the SQL literal. A
            // null code becomes an empty one.
            QueryText += " WHERE SI_Producto.Cod_Producto = '" + (flowerCode ?? string.Empty).Replace("'", "''") + "' ";

            DataTable dtFlower = this.GetDataTable(QueryText);

            // No product row gives null. The caller then leaves the stem count at 0.
            if (dtFlower == null || dtFlower.Rows.Count == 0)
            {
                return null;
            }
            else
            {
                int? flowerStems;
                decimal flowerGrams;
                // Only the first row is used. Both the stems and the grams per bunch must be
                // present and positive.
                if (!string.IsNullOrEmpty(dtFlower.Rows[0]["Tallos_Ramo"].ToString()) &&
                        !string.IsNullOrEmpty(dtFlower.Rows[0]["Gramos_Ramo"].ToString()))
                {
                    flowerStems = Convert.ToInt32(dtFlower.Rows[0]["Tallos_Ramo"]);
                    flowerGrams = Convert.ToDecimal(dtFlower.Rows[0]["Gramos_Ramo"]);
                    if (flowerStems > 0 && flowerGrams > 0)
                    {
                        // The weight per stem is grams per bunch divided by stems per bunch. For
                        // example, 500 g over 25 stems gives 20 g per stem. An ordered weight of
                        // 250 g then gives 250 / 20 = 12.5, which Convert.ToInt32 rounds to 12
                        // using banker's rounding; 13.5 would round to 14.
                        decimal weightPerStem = Convert.ToDecimal(flowerGrams / flowerStems);
                        if (weightPerStem > 0)
                            flowerStems = Convert.ToInt32(grams / weightPerStem);
                        else
                            flowerStems = null;
                    }
                    else
                    {
                        flowerStems = null;
                    }
                }
                else
                {
                    return null;
                }
                return flowerStems;
            }
        }

        /// <summary>
        /// Raise a warning/error event
        /// </summary>
        /// <param name="description"></param>
        protected void raiseExecutionErrorEvent(string productCode, string flowerCode, string message)
        {
            // Raising the event with no subscriber throws a NullReferenceException, and the empty
            // catch swallows it. The catch also swallows any exception a handler throws, so
            // processing never stops because of a listener.
            try
            {
                this.ExecutionError(productCode, flowerCode, message);
            }
            catch (Exception)
            {
            }
        }

        /// <summary>
        /// Raise an event
        /// </summary>
        /// <param name="description"></param>
        protected void raiseExecutionEvent(string productCode, string flowerCode, string message)
        {
            // As with the error event, a missing subscriber or a handler that throws is ignored
            // here.
            try
            {
                this.ExecutionEvent(productCode, flowerCode, message);
            }
            catch (Exception)
            {
            }
        }

        /// <summary>
        /// Get the last DataTime that the file reading process was executed
        /// It's stored in the file FileReadingProcessTimeStamp.txt
        /// </summary>
        /// <returns>Null if there are no previous file readings, otherwise returns
        /// the date the reading of the file occured</returns>
        protected DateTime? GetLastFileReadingProcessTimeStamp()
        {
            //Get the date it was loaded the files
            DateTime? lastFileReading = null;
            FileInfo fastReadingFile = new FileInfo(Path.Combine(this.SalesFilesPath, "FileReadingProcessTimeStamp.txt"));
            if (fastReadingFile.Exists)
            {
                StreamReader txtReader = new StreamReader(fastReadingFile.FullName);
                try
                {
                    // An empty or unparsable timestamp file gives null. Every file in the folder
                    // is then read again, as on a first run.
                    lastFileReading = DateTime.Parse(txtReader.ReadLine());
                }
                catch (Exception)
                {
                    lastFileReading = null;
                }
                txtReader.Close();
            }
            return lastFileReading;
        }

        /// <summary>
        /// Saves the last file reading process timestamp
        /// </summary>
        protected void SaveLastFileReadingProcessTimeStamp()
        {
            FileInfo fastReadingFile = new FileInfo(Path.Combine(this.SalesFilesPath, "FileReadingProcessTimeStamp.txt"));
            if (!fastReadingFile.Exists)
                fastReadingFile.Create().Close();
            // The StreamWriter overwrites the file, so it only ever holds the most recent run
            // time.
            StreamWriter txtReader = new StreamWriter(fastReadingFile.FullName);
            //Format must be the same for both querying and storing purposes
            txtReader.WriteLine((_readingStartTime ?? DateTime.Now).ToString("MM/dd/yyyy HH:mm:ss.fffffff"));
            txtReader.Close();
        }
        #endregion
    }
}
