/*
 * Builds product boxes for order lines and fills each one with its products, flower components and
 * hardgood components. It does this by composing SQL text over order, assignment, recipe and
 * flower tables and mapping the rows into entity objects. A box whose ComCcod and CcodCode are
 * both blank is composite: its products come from BridezoDataAccess or stay null. Any other box is
 * standard and reads its products from the recipe table by OrderId. Each product then receives
 * flowers and hardgoods, and gets a default hardgood when none are found. The constructor fixes
 * the company code and type that pick and filter the order-line query.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Linq;
using System.Reflection;

using GalviNor.Core.Data;
using GalviNor.Core.DataAccess;

using IxbeRa.JalreRia.Flowers.BusinessEntities;
using IxbeRa.JalreRia.Flowers.DataAccess;
using IxbeRa.JalreRia.Products.BusinessEntities;

namespace IxbeRa.JalreRia.Products.DataAccess
{
    /// <summary>
    /// Reads data through the helpers it inherits from BaseDataAccess (GetEntity, GetEntities and
    /// GetDataTable) and forms table names with BuildDatabaseEntityFullName. Calls run from the box
    /// level down: GetProductBox calls GetProducts, which calls GetFlowers and GetHardgoods for
    /// each product. The company code and type stay fixed for the life of an instance.
    /// </summary>
    public class ProductsDataAccess : BaseDataAccess
    {
        
        /// <summary>
        /// Compared with the Dimemp column of the assignment table in the companyType 0 order-line
        /// query, after being escaped for a quoted SQL literal.
        /// </summary>
        protected string companyCode;
        /// <summary>
        /// Chooses the order-line query in the keyed GetProductBox overload. A value of 0 joins the
        /// order table to the assignment table and filters by company, and 1 reads the order table
        /// alone. Any other value leaves the query text empty.
        /// </summary>
        protected int companyType;

        /// <summary>
        /// Passes prefix and connection string to the base class. The helper data-access objects
        /// created later reuse the inherited connectionString but are given the fixed prefix "dbo",
        /// not this prefix.
        /// </summary>
        public ProductsDataAccess(String prefix, string connectionString,string CompanyCode,int CompanyType) : base(prefix, connectionString) 
        {
            this.companyCode = CompanyCode;
            this.companyType = CompanyType;

        }

        /// <summary>
        /// Doubles every single quote so the value fits inside a quoted SQL literal: AB'C becomes
        /// AB''C. Null comes back as null, and concatenating null into the query text adds nothing,
        /// which leaves an empty literal.
        /// </summary>
        private static string EscapeSqlValue(string value)
        {
            return value == null ? null : value.Replace("'", "''");
        }

        /// <summary>
        /// Builds a box from an order row the caller has already read, then classifies it and loads
        /// its products; a null row gives null. The row must hold a column for each
        /// DatabaseColumnAttribute on ProductBox. The composite path also reads the row's Comercia,
        /// Sopo, Item and DueDate columns to look up hardgoods.
        /// </summary>
        public ProductBox GetProductBox(DataRow orderLine)
        {
            ProductBox productBox = null;
            // Used only on the composite path, to fetch the products of a box that has no CCOD
            // codes.
            BridezoDataAccess objBridezoDA = new BridezoDataAccess("dbo", this.connectionString);
            // Two-letter FlowerCode prefixes, compared after upper-casing, that mark a composite
            // box with no product breakdown. FlowerCode "bq120" gives "BQ", which is in the list,
            // so the box keeps Products null. FlowerCode must have at least two characters for the
            // Substring call below.
            List<string> boxTypeCol = new List<string> { "BR", "BQ", "BS", "CB", "BP", "BT", "CM", "FI" };

            if (orderLine != null)
            {
                productBox = new ProductBox();
                // Copies each column onto the property that names it through
                // DatabaseColumnAttribute; GetInstanceFromDataSource sets the rules for nulls and
                // for columns that are absent.
                productBox = this.GetInstanceFromDataSource<ProductBox>(orderLine);
            }

            if (productBox != null)
            {

                // Both codes null, empty or whitespace sends the box down the composite path. A
                // value in either one makes it a standard box whose products come from recipe
                // rows.
                if (String.IsNullOrWhiteSpace(productBox.ComCcod) && String.IsNullOrWhiteSpace(productBox.CcodCode))
                {
                    // Upper-casing makes the prefix test case-insensitive; only the first two
                    // characters of FlowerCode count.
                    if (boxTypeCol.IndexOf(productBox.FlowerCode.ToUpper().Substring(0, 2)) != -1)
                    {
                        // A listed prefix ends the work here: the box is composite, has no
                        // products, and no hardgoods are read.
                        productBox.Products = null;
                        productBox.StructureType = ProductStructureType.Composite;
                    }
                    else
                    {
                        // Hands the mapped box to BridezoDataAccess and keeps only the Products of
                        // the returned box; a null result falls through to the else branch below.
                        ProductBox productBoxOut = objBridezoDA.GetProductBox(productBox);
                        if (productBoxOut != null)
                        {
                            productBox.Products = productBoxOut.Products;
                            productBox.StructureType = ProductStructureType.Composite;

                            if (productBox.Products != null)
                            {
                                // With exactly one product, the box's UnitsPerBox is overwritten
                                // by that product's UnitsPerBox when it has a value. With several
                                // products, or when the value is absent, the mapped UnitsPerBox
                                // stays.
                                if (productBox.Products.Count == 1)
                                {
                                    if (productBox.Products.FirstOrDefault().UnitsPerBox.HasValue)
                                        productBox.UnitsPerBox = productBox.Products.FirstOrDefault().UnitsPerBox.Value;
                                }

                                // Every product runs the same order-table hardgood query with this
                                // row's keys. Each product therefore gets equal sleeve, pick,
                                // label and food entries, appended to whatever Hardgoods list the
                                // Bridezo result gave it.
                                foreach (Product product in productBox.Products)
                                {
                                    product.Hardgoods.AddRange
                                    (
                                        this.GetHardgoods
                                        (
                                            orderLine["Comercia"].ToString()
                                            , orderLine["Sopo"].ToString()
                                            , orderLine["Item"].ToString()
                                            , Convert.ToDateTime(orderLine["DueDate"])
                                        )
                                    );

                                    // A product with no hardgood gets the "DEF" placeholder, so no
                                    // product leaves this loop with an empty list.
                                    if (product.Hardgoods.Count == 0)
                                        product.Hardgoods.Add(this.GetDefaultHardgood());
                                }
                            }
                           
                        }
                        else
                        {
                            // No Bridezo result: the box is still marked composite, with Products
                            // null.
                            productBox.StructureType = ProductStructureType.Composite;
                            productBox.Products = null;
                        }
                    }
                }
                else
                {
                    // Standard box: products are read from the recipe rows whose Id_Pedido equals
                    // the box's OrderId, each with its flowers and hardgoods already attached.
                    productBox.Products = this.GetProducts(productBox.OrderId);
                    productBox.StructureType = ProductStructureType.Standard;

                    // With one product, its UPC, UPC text, pull date, retail price, name and UPC
                    // name are copied up onto the box. In both branches each product's
                    // UnitOfMeasure is then set from the box's AsStems flag.
                    if (productBox.Products != null && productBox.Products.Count == 1)
                    {
                        productBox.UPC = productBox.Products.FirstOrDefault().Upc;
                        productBox.UPCText = productBox.Products.FirstOrDefault().UPCText;
                        productBox.PullDate = productBox.Products.FirstOrDefault().PullDate;
                        productBox.RetailPrice = productBox.Products.FirstOrDefault().RetailPrice;
                        productBox.Name = productBox.Products.FirstOrDefault().Name;
                        productBox.UpcName = productBox.Products.FirstOrDefault().UpcName;

                        foreach (Product product in productBox.Products)
                        {
                            // AsStems "Y" or "y" gives Stems; null, blank or any other value gives
                            // Boxes.
                            if (!String.IsNullOrWhiteSpace(productBox.AsStems) && productBox.AsStems.ToUpper() == "Y")
                                product.UnitOfMeasure = ProductUnitOfMeasure.Stems;
                            else
                                product.UnitOfMeasure = ProductUnitOfMeasure.Boxes;
                        }
                    }
                    else
                    {
                        // Zero or several products: no fields are copied up, but units are still
                        // set. A null list skips the loop.
                        if (productBox.Products != null)
                        {
                            foreach (Product product in productBox.Products)
                            {
                                if (!String.IsNullOrWhiteSpace(productBox.AsStems) && productBox.AsStems.ToUpper() == "Y")
                                    product.UnitOfMeasure = ProductUnitOfMeasure.Stems;
                                else
                                    product.UnitOfMeasure = ProductUnitOfMeasure.Boxes;
                            }
                        }
                    }
                }
            }
            return productBox;
        }

        /// <summary>
        /// Reads one order line by importer code, order number, line number and due date, then
        /// classifies and fills it much like the DataRow overload. It differs in three ways: the
        /// composite path appends Bridezo product comments to Comments, it copies UnitsPerBox only
        /// when the sole product is measured in stems, and the standard single-product path leaves
        /// UnitOfMeasure as GetProducts returned it. importerCode and orderNumber must be non-null
        /// because they are trimmed.
        /// </summary>
        public ProductBox GetProductBox(string importerCode, string orderNumber, DateTime dueDate, string lineNumber)
        {
            ProductBox productBox = null;
            // Stays empty when companyType is neither 0 nor 1.
            string dataSource = "";
            BridezoDataAccess objBridezoDA = new BridezoDataAccess("dbo", this.connectionString);
            List<string> boxTypeCol = new List<string> { "BR", "BQ", "BS", "CB", "BP", "BT", "CM", "FI" };

            // Joined query: an order row comes back only when an assignment row with the same
            // Sopo, Comercia and Item exists for this company. Rows with Tipo 'P' need nothing
            // more. Rows with Tipo 'S' or 'D' also need their FechaFin to equal the assignment's
            // FechaFinPb. FECHAFIN and BoxAsig are taken from the assignment row.
            if (this.companyType == 0)
            {
                // OrderType is 0 for Tipo 'P', 1 for 'S' or 'D', and NULL otherwise. OrderId and
                // OrderLineId join the trimmed keys with hyphens. ProductCode is flor plus
                // variedad, a hyphen, then Ccod, with nulls as empty strings: flor "RO ", variedad
                // "FRE" and Ccod null give "ROFRE-". The due date is written as yyyy-MM-dd with no
                // time part.
                dataSource =
                 @" SELECT <Pedidos>.COMERCIA, <Pedidos>.TIPO, <Pedidos>.FECHA, <Pedidos>.TIEMPO, <Pedidos>.SOPO, <Pedidos>.ITEM, 	<Pedidos>.FECHAINI, <Pedidos>.CREATED, <Pedidos>.TCREATED, <Pedidos>.FECHAMODI, <Pedidos>.TFECHAMODI,
	                <Pedidos>.MODIFICATE, <Pedidos>.TMODIFICAT, <Pedidos>.FECHAPRE, <Pedidos>.DUEDATE, <Pedidos>.TDUEDATE, 
	                <Asignacion>.FechaFinPB AS FECHAFIN, <Pedidos>.HISFECHAFI, <Pedidos>.DIAMIA, <Pedidos>.CLIENTE, <Pedidos>.PONUMERO, <Pedidos>.VENDEDOR, 
	                <Pedidos>.CAMPO1, <Pedidos>.FLOR, <Pedidos>.VARIEDAD, <Pedidos>.CCOD, <Pedidos>.TIPCAJA, 
	                <Pedidos>.UNITPORCAJ, <Pedidos>.NCAJAS, <Pedidos>.ORICAJAS, <Pedidos>.UNITARIO, <Pedidos>.BOXCHARG, <Pedidos>.CARGOS1, 
	                <Pedidos>.CARGOS2, <Pedidos>.CARGOS3, <Pedidos>.CARGOS4, <Pedidos>.BOXTOTAL, <Pedidos>.DESCRIP, <Pedidos>.TIPLABEL, 
	                <Pedidos>.BLANK, <Pedidos>.NOMBRE, <Pedidos>.INFOR1, <Pedidos>.INFOR2, <Pedidos>.INFOR3, <Pedidos>.SLEEVE, 
	                <Pedidos>.FOOD, <Pedidos>.UPC, <Pedidos>.MISCELLANE, <Pedidos>.SLOT, <Pedidos>.BOUQUETINF, <Pedidos>.CAMPO3, 
	                <Pedidos>.MODIFICA, <Pedidos>.FECHASMODI, <Pedidos>.CAMPO4, <Pedidos>.ORILINE, <Pedidos>.CAMPO5, <Pedidos>.BOXPRE, 
	                <Pedidos>.CAMPO6, <Pedidos>.FOB, <Pedidos>.UNIFOB, <Pedidos>.CAMPO7, <Pedidos>.TIPOARCH, <Pedidos>.ESTADO, 
	                <Pedidos>.OPERADOR, <Pedidos>.CAMBIOS, <Pedidos>.PROCESADO, <Pedidos>.COMMOC, <Pedidos>.CODCAJA, <Pedidos>.COMSOPO, 
	                <Pedidos>.DIA, <Pedidos>.FALTANTE, <Pedidos>.ASIGNAR, <Pedidos>.ACAJAS, <Pedidos>.NCAJASIG, <Pedidos>.NCAJAPEN, 
	                <Pedidos>.FECHADESP, <Pedidos>.CCODCOM AS COMCCOD, <Pedidos>.ENTALLOS,  
	                <Asignacion>.BoxAsig,
	                OrderType = (CASE <Pedidos>.Tipo
					                WHEN 'P' THEN 0
					                WHEN 'S' THEN 1
                                    WHEN 'D' THEN 1
					                ELSE NULL END
				                ), 
	                OrderId = (RTrim(<Pedidos>.Comercia) + '-' + RTrim(<Pedidos>.Tipo) + '-' + RTrim(<Pedidos>.SoPo)),
	                OrderLineId = (RTrim(<Pedidos>.Comercia) + '-' + RTrim(<Pedidos>.Tipo) + '-' + RTrim(<Pedidos>.SoPo) + '-' + RTrim(<Pedidos>.Item)),
	                Comments = Descrip,
	                ProductCode = RTrim(ISNULL(flor, '')) + RTrim(ISNULL(variedad, '')) + '-' + RTrim(ISNULL(Ccod, '')), <Pedidos>.Id_Pedido
                FROM <Pedidos>
                INNER JOIN <Asignacion> 
	                ON <Pedidos>.Sopo = <Asignacion>.Sopo
	                AND <Pedidos>.Comercia = <Asignacion>.Comercia
	                AND <Pedidos>.Item = <Asignacion>.Item
                WHERE <Asignacion>.Dimemp = '" + EscapeSqlValue(this.companyCode) + @"' AND 
                <Asignacion>.Sopo = '" + EscapeSqlValue(orderNumber.Trim()) + @"'
                AND <Asignacion>.Comercia = '" + EscapeSqlValue(importerCode.Trim()) + "' AND <Asignacion>.Item = '" + EscapeSqlValue(lineNumber.ToString()) + @"' 
                AND <Pedidos>.DueDate = '" + dueDate.ToString("yyyy-MM-dd") + @"'
                AND (RTRIM(<Pedidos>.Tipo) = 'P' OR (RTRIM(<Pedidos>.Tipo) = 'S' AND <Pedidos>.FechaFin = <Asignacion>.FechaFinPb) OR (RTRIM(<Pedidos>.Tipo) = 'D' AND <Pedidos>.FechaFin = <Asignacion>.FechaFinPb))
                ORDER BY <Pedidos>.Item ASC ";
            }
            else if (this.companyType == 1)
            {
                // Single-table query with the same column list and derived columns as the
                // companyType 0 query. Here FECHAFIN is the order row's own value, BoxAsig is its
                // NCajas, and there is no company or Tipo filter.
                dataSource =
               @" SELECT <Pedidos>.COMERCIA, <Pedidos>.TIPO, <Pedidos>.FECHA, <Pedidos>.TIEMPO, <Pedidos>.SOPO, <Pedidos>.ITEM, 	<Pedidos>.FECHAINI, <Pedidos>.CREATED, <Pedidos>.TCREATED, <Pedidos>.FECHAMODI, <Pedidos>.TFECHAMODI,
	                <Pedidos>.MODIFICATE, <Pedidos>.TMODIFICAT, <Pedidos>.FECHAPRE, <Pedidos>.DUEDATE, <Pedidos>.TDUEDATE, 
	                <Pedidos>.FECHAFIN, <Pedidos>.HISFECHAFI, <Pedidos>.DIAMIA, <Pedidos>.CLIENTE, <Pedidos>.PONUMERO, <Pedidos>.VENDEDOR, 
	                <Pedidos>.CAMPO1, <Pedidos>.FLOR, <Pedidos>.VARIEDAD, <Pedidos>.CCOD, <Pedidos>.TIPCAJA, 
	                <Pedidos>.UNITPORCAJ, <Pedidos>.NCAJAS, <Pedidos>.ORICAJAS, <Pedidos>.UNITARIO, <Pedidos>.BOXCHARG, <Pedidos>.CARGOS1, 
	                <Pedidos>.CARGOS2, <Pedidos>.CARGOS3, <Pedidos>.CARGOS4, <Pedidos>.BOXTOTAL, <Pedidos>.DESCRIP, <Pedidos>.TIPLABEL, 
	                <Pedidos>.BLANK, <Pedidos>.NOMBRE, <Pedidos>.INFOR1, <Pedidos>.INFOR2, <Pedidos>.INFOR3, <Pedidos>.SLEEVE, 
	                <Pedidos>.FOOD, <Pedidos>.UPC, <Pedidos>.MISCELLANE, <Pedidos>.SLOT, <Pedidos>.BOUQUETINF, <Pedidos>.CAMPO3, 
	                <Pedidos>.MODIFICA, <Pedidos>.FECHASMODI, <Pedidos>.CAMPO4, <Pedidos>.ORILINE, <Pedidos>.CAMPO5, <Pedidos>.BOXPRE, 
	                <Pedidos>.CAMPO6, <Pedidos>.FOB, <Pedidos>.UNIFOB, <Pedidos>.CAMPO7, <Pedidos>.TIPOARCH, <Pedidos>.ESTADO, 
	                <Pedidos>.OPERADOR, <Pedidos>.CAMBIOS, <Pedidos>.PROCESADO, <Pedidos>.COMMOC, <Pedidos>.CODCAJA, <Pedidos>.COMSOPO, 
	                <Pedidos>.DIA, <Pedidos>.FALTANTE, <Pedidos>.ASIGNAR, <Pedidos>.ACAJAS, <Pedidos>.NCAJASIG, <Pedidos>.NCAJAPEN, 
	                <Pedidos>.FECHADESP, <Pedidos>.CCODCOM AS COMCCOD, <Pedidos>.ENTALLOS,  
	                <Pedidos>.NCajas AS BoxAsig, 
	                OrderType = (CASE <Pedidos>.Tipo
					                WHEN 'P' THEN 0
					                WHEN 'S' THEN 1
                                    WHEN 'D' THEN 1
					                ELSE NULL END
				                ), 
	                OrderId = (RTrim(<Pedidos>.Comercia) + '-' + RTrim(<Pedidos>.Tipo) + '-' + RTrim(<Pedidos>.SoPo)),
	                OrderLineId = (RTrim(<Pedidos>.Comercia) + '-' + RTrim(<Pedidos>.Tipo) + '-' + RTrim(<Pedidos>.SoPo) + '-' + RTrim(<Pedidos>.Item)),
	                Comments = Descrip,
	                ProductCode = RTrim(ISNULL(flor, '')) + RTrim(ISNULL(variedad, '')) + '-' + RTrim(ISNULL(Ccod, '')), <Pedidos>.Id_Pedido
                FROM <Pedidos> 
                WHERE  <Pedidos>.Comercia = '" + EscapeSqlValue(importerCode.Trim()) + @"' AND <Pedidos>.Sopo = '" + EscapeSqlValue(orderNumber.Trim()) + @"' 
                 AND  <Pedidos>.Item = '" + EscapeSqlValue(lineNumber.ToString()) + @"' 
                AND <Pedidos>.DueDate = '" + dueDate.ToString("yyyy-MM-dd") + @"' 
                ORDER BY <Pedidos>.Item ASC ";
            }

            //Replacing tables with dababase names
            dataSource = dataSource.Replace("<Pedidos>", this.BuildDatabaseEntityFullName("SI_GS_Pedidos"));
            // The angle-bracket tokens are not valid SQL, so both replacements must run before the
            // query executes. The companyType 1 text has no <Asignacion> token, so this call
            // leaves it unchanged.
            dataSource = dataSource.Replace("<Asignacion>", this.BuildDatabaseEntityFullName("SI_GS_Asignacion"));


            // No matching row gives null, which is returned as is.
            productBox = this.GetEntity<ProductBox>(dataSource);
            if (productBox != null)
            {

                if (String.IsNullOrWhiteSpace(productBox.ComCcod) && String.IsNullOrWhiteSpace(productBox.CcodCode))
                {
                    // Same prefix rule as the DataRow overload; FlowerCode needs at least two
                    // characters.
                    if (boxTypeCol.IndexOf(productBox.FlowerCode.ToUpper().Substring(0, 2)) != -1)
                    {
                        productBox.Products = null;
                        productBox.StructureType = ProductStructureType.Composite;
                    }
                    else
                    {
                        // Products come from BridezoDataAccess, which is given the mapped box.
                        productBox.Products = objBridezoDA.GetProductBox(productBox).Products;
                        productBox.StructureType = ProductStructureType.Composite;
                        // Appends a CR-LF and the comments BridezoDataAccess returns for
                        // FlowerCode joined to VarietyCode, plus CcodCode; FlowerCode "RO" and
                        // VarietyCode "FRE" give the key "ROFRE". The line break is added even
                        // when the lookup text is empty.
                        productBox.Comments = productBox.Comments + "\r\n" + objBridezoDA.GetProductComments(productBox.FlowerCode + productBox.VarietyCode, productBox.CcodCode);

                        if (productBox.Products != null)
                        {
                            // UnitsPerBox is taken from the product only when there is exactly one
                            // product and it is measured in stems.
                            if (productBox.Products.Count == 1 && productBox.Products.FirstOrDefault().UnitOfMeasure == ProductUnitOfMeasure.Stems)
                            {
                                if (productBox.Products.FirstOrDefault().UnitsPerBox.HasValue)
                                    productBox.UnitsPerBox = productBox.Products.FirstOrDefault().UnitsPerBox.Value;
                            }

                            // Hardgoods come from the order table for the caller's keys and are
                            // appended to each product's existing list. The same query runs once
                            // per product.
                            foreach (Product product in productBox.Products)
                            {
                                product.Hardgoods.AddRange
                                (
                                    this.GetHardgoods
                                    (
                                        importerCode
                                        , orderNumber
                                        , lineNumber
                                        , dueDate
                                    )
                                );

                                // The "DEF" placeholder keeps each product's hardgood list
                                // non-empty.
                                if (product.Hardgoods.Count == 0)
                                    product.Hardgoods.Add(this.GetDefaultHardgood());
                            }
                        }
                    }
                }
                else
                {
                    // Standard box: products are read by Id_Pedido with flowers and hardgoods
                    // attached.
                    productBox.Products = this.GetProducts(productBox.OrderId);
                    productBox.StructureType = ProductStructureType.Standard;

                    // A single product's label fields are copied onto the box; UnitOfMeasure is
                    // not touched on this path.
                    if (productBox.Products != null && productBox.Products.Count == 1)
                    {
                        productBox.UPC = productBox.Products.FirstOrDefault().Upc;
                        productBox.UPCText = productBox.Products.FirstOrDefault().UPCText;
                        productBox.PullDate = productBox.Products.FirstOrDefault().PullDate;
                        productBox.RetailPrice = productBox.Products.FirstOrDefault().RetailPrice;
                        productBox.Name = productBox.Products.FirstOrDefault().Name;
                        productBox.UpcName = productBox.Products.FirstOrDefault().UpcName;
                    }
                    else
                    {
                        // Only a list of more than one product gets the AsStems rule; an empty or
                        // null list skips it.
                        if (productBox.Products != null && productBox.Products.Count > 1)
                        {
                            foreach (Product product in productBox.Products)
                            {
                                // AsStems "Y" in any letter case gives Stems; anything else gives
                                // Boxes.
                                if (!String.IsNullOrWhiteSpace(productBox.AsStems) && productBox.AsStems.ToUpper() == "Y")
                                    product.UnitOfMeasure = ProductUnitOfMeasure.Stems;
                                else
                                    product.UnitOfMeasure = ProductUnitOfMeasure.Boxes;
                            }
                        }
                    }
                }
            }
            return productBox;
        }

        /// <summary>
        /// Reads the recipe rows of one order line by Sopo, Comercia and Item, ordered by
        /// NumReceta, and attaches flowers and hardgoods to each product using its SequenceNumber
        /// as the recipe number. The query runs twice, once mapped to Product objects and once as a
        /// raw DataTable. The two results are paired by position to build special comments, so both
        /// reads must return the same rows in the same order.
        /// </summary>
        public List<Product> GetProducts(string importerCode, string orderNumber, string lineNumber)
        {
            List<Product> products = new List<Product>();
            DataTable dtHardgood;
            // AssemblyInfo and ProductComments each join two trimmed columns with one space, with
            // nulls counting as empty. For example, assembly1 "WRAP  " and assembly2 null give
            // "WRAP " with a trailing space. BuildProductSpecialComments reads both names, so they
            // must stay in the select list.
            string dataSource = " SELECT *, AssemblyInfo = RTRIM(ISNULL(assembly1, '')) + ' ' + RTRIM(ISNULL(assembly2, '')), ProductComments = RTRIM(ISNULL(comenline1, '')) + ' ' + RTRIM(ISNULL(comenline2, ''))"+
                                 " FROM " + this.BuildDatabaseEntityFullName("SI_GS_REGRECI") +
                                 " WHERE Sopo = '" + EscapeSqlValue(orderNumber) + @"' 
                                 AND Comercia = '" + EscapeSqlValue(importerCode) + @"' 
                                 AND Item = '" + EscapeSqlValue(lineNumber) + @"' 
                                 ORDER BY NumReceta ASC ";

            products = this.GetEntities<Product>(dataSource);
            // Raw rows of the same query are needed because the special-comment columns are read
            // by name from the DataRow, not from Product properties.
            dtHardgood = this.GetDataTable(dataSource);
            if (products != null)
            {
                foreach (Product product in products)
                {
                    // The product's position in the list picks the DataTable row at the same
                    // position; ORDER BY NumReceta is what keeps the two result sets aligned.
                    product.SpecialComments = this.BuildProductSpecialComments(dtHardgood.Rows[products.IndexOf(product)]);
                    product.Flowers = new List<FlowerComponent>();
                    product.Hardgoods = new List<HardgoodComponent>();
                    // Flower rows are fetched with the order line's keys plus the product's
                    // SequenceNumber as the NumReceta value.
                    product.Flowers = this.GetFlowers(importerCode, orderNumber, lineNumber, product.SequenceNumber);
                    // Uses the recipe-table hardgood overload, so the sleeve, pick, label and food
                    // slots come from the recipe row, not from the order row.
                    product.Hardgoods = this.GetHardgoods(importerCode, orderNumber, lineNumber, product.SequenceNumber);

                    // A product without hardgoods gets the "DEF" placeholder.
                    if (product.Hardgoods.Count == 0) product.Hardgoods.Add(this.GetDefaultHardgood());
                }
            }

            return products;
        }

        /// <summary>
        /// Reads the recipe rows of one order by Id_Pedido, ordered by NumReceta, and fills each
        /// product through the BunchId overloads of GetFlowers and GetHardgoods. Like the keyed
        /// overload, it pairs mapped products with raw rows by position. It also derives
        /// StemsPerUnit from the flowers when the row gives none.
        /// </summary>
        public List<Product> GetProducts(int orderId)
        {
            List<Product> products = new List<Product>();
            DataTable dtHardgood;
            // orderId is an int, so it is written unquoted and needs no escaping.
            string dataSource = " SELECT *, AssemblyInfo = RTRIM(ISNULL(assembly1, '')) + ' ' + RTRIM(ISNULL(assembly2, '')), ProductComments = RTRIM(ISNULL(comenline1, '')) + ' ' + RTRIM(ISNULL(comenline2, ''))"+
                                  " FROM " + this.BuildDatabaseEntityFullName("SI_GS_REGRECI") +
                                  " WHERE Id_Pedido = " + orderId.ToString() +
                                  " ORDER BY NumReceta ASC ";

            products = this.GetEntities<Product>(dataSource);
            // Second read of the same query, aligned by position with the mapped products for the
            // special comments.
            dtHardgood = this.GetDataTable(dataSource);
            if (products != null)
            {
                foreach (Product product in products)
                {
                    product.SpecialComments = this.BuildProductSpecialComments(dtHardgood.Rows[products.IndexOf(product)]);
                    product.Flowers = new List<FlowerComponent>();
                    product.Hardgoods = new List<HardgoodComponent>();
                    // Flowers are read by BunchId and come back with ExtendedProperties set.
                    product.Flowers = this.GetFlowers(product.BunchId);
                    // Hardgoods are read from the recipe row whose Id_RegReci is BunchId and are
                    // tagged with the product's LineNumber and SequenceNumber.
                    product.Hardgoods = this.GetHardgoods(product.BunchId, product.LineNumber, product.SequenceNumber);

                    if (product.Hardgoods.Count == 0) product.Hardgoods.Add(this.GetDefaultHardgood());

                    // A null or zero StemsPerUnit is replaced by the sum of the flowers'
                    // StemsPerBunch: flowers of 10, 5 and 3 stems give 18. A zero value is
                    // replaced only when Flowers is not null.
                    if (product.StemsPerUnit == null || (product.StemsPerUnit == 0 && product.Flowers != null))
                        product.StemsPerUnit = product.Flowers.Select(item => item.StemsPerBunch).Sum();
                }
            }
            return products;
        }

        /// <summary>
        /// Reads the flower rows of one recipe by Sopo, Comercia, Item and NumReceta. A flower with
        /// StemsPerBunch 0 and a positive Weight gets a stem count estimated from that weight.
        /// Every flower gets its Specification from FlowersDataAccess. Unlike the BunchId overload,
        /// this one sets no ExtendedProperties.
        /// </summary>
        public List<FlowerComponent> GetFlowers(String importerCode, string orderNumber, string lineNumber, string recipeSequenceNumber)
        {
            // A fresh helper with the "dbo" prefix on the same connection, used only for
            // specification lookups.
            FlowersDataAccess objFlowerDA = new FlowersDataAccess("dbo", this.connectionString);
            List<FlowerComponent> flowers = new List<FlowerComponent>();
            String flowerCode;

            string dataSource = " SELECT * "+
                                " FROM " + this.BuildDatabaseEntityFullName("SI_GS_REGFLOR") +
                                " WHERE Sopo = '" + EscapeSqlValue(orderNumber) + @"' 
                                 AND Comercia = '" + EscapeSqlValue(importerCode) + @"' 
                                 AND Item = '" + EscapeSqlValue(lineNumber) + @"' 
                                 AND NumReceta = '" + EscapeSqlValue(recipeSequenceNumber) + @"' 
                                 ORDER BY NumReceta ASC ";

            // A null result skips the loop and is returned as is.
            flowers = this.GetEntities<FlowerComponent>(dataSource);
            if (flowers != null)
            {
                foreach (FlowerComponent flower in flowers)
                {
                    // Only flowers that state no stems but give a positive weight are recomputed;
                    // a non-zero stem count is kept as read.
                    if (flower.StemsPerBunch == 0 && (flower.Weight != null && flower.Weight > 0))
                    {
                        // The lookup code is FlowerCode followed directly by FlowerColorCode, with
                        // nothing between them.
                        flowerCode = flower.FlowerCode + flower.FlowerColorCode;
                        // No catalog row, missing figures or a non-positive ratio return null, and
                        // the count is then set to 0.
                        int? tallos = this.GetFlowerStemsFromGrams(flowerCode, flower.Weight.Value);
                        if( tallos.HasValue)
                            flower.StemsPerBunch = tallos.Value;
                        else
                            flower.StemsPerBunch =0;
                    }

                    // Set for every flower, whether or not its stems were recomputed.
                    flower.Specification = objFlowerDA.GetFlowerSpecification(flower.FlowerCode, flower.FlowerColorCode);
                }
            }

            return flowers;
        }

        /// <summary>
        /// Reads every flower row whose Id_Regreci equals BunchId, an int written unquoted. It
        /// applies the same weight-to-stems rule and specification lookup as the keyed overload and
        /// also attaches ExtendedProperties.
        /// </summary>
        public List<FlowerComponent> GetFlowers(int BunchId)
        {
            FlowersDataAccess objFlowerDA = new FlowersDataAccess("dbo", this.connectionString);
            List<FlowerComponent> flowers = new List<FlowerComponent>();
            String flowerCode;

            string dataSource = " SELECT * "+
                                " FROM " + this.BuildDatabaseEntityFullName("SI_GS_REGFLOR") +
                                " WHERE Id_Regreci =  " + BunchId.ToString();

            // A null result skips the loop and is returned as is.
            flowers = this.GetEntities<FlowerComponent>(dataSource);
            if (flowers != null)
            {
                foreach (FlowerComponent flower in flowers)
                {

                    if (flower.StemsPerBunch == 0 && (flower.Weight != null && flower.Weight > 0))
                    {
                        flowerCode = flower.FlowerCode + flower.FlowerColorCode;
                        int? tallos = this.GetFlowerStemsFromGrams(flowerCode, flower.Weight.Value);
                        if (tallos.HasValue)
                            flower.StemsPerBunch = tallos.Value;
                        else
                            flower.StemsPerBunch = 0;
                    }
                    flower.Specification = objFlowerDA.GetFlowerSpecification(flower.FlowerCode, flower.FlowerColorCode);
                    // Built after any stem recomputation; its values come from BloomsPerStem,
                    // Weight, StemLength and Comments, none of which that step changes.
                    flower.ExtendedProperties = this.GetFlowerExtendedProperties(flower);
                }
            }
            return flowers;
        }

        /// <summary>
        /// Packs four flower attributes as type/value pairs in a fixed order: Blooms, Weight,
        /// Length, Comments. Numbers become text through ToString, so a Weight with no value
        /// becomes an empty string. Comments is passed through unchanged and may be null.
        /// </summary>
        public List<SpecialComment> GetFlowerExtendedProperties(FlowerComponent flowerComponent)
        {
            return new List<SpecialComment>
            {
                new SpecialComment{Type="Blooms",Value= flowerComponent.BloomsPerStem.ToString() },
                new SpecialComment{Type="Weight",Value= flowerComponent.Weight.ToString() },
                new SpecialComment{Type="Length",Value= flowerComponent.StemLength.ToString()},
                new SpecialComment{Type="Comments",Value= flowerComponent.Comments}
            };
        }

        /// <summary>
        /// Builds hardgood components for an order line from the order-table row that matches Sopo,
        /// Comercia, Item and due date. Each non-blank sleeve, pick, label or food value becomes
        /// one component with quantity 1, and both RecipeSequenceNumber and SequenceNumber are the
        /// line number. No matching row gives an empty list, which callers fill with the default
        /// hardgood.
        /// </summary>
        public List<HardgoodComponent> GetHardgoods(string importerCode, string orderNumber, string lineNumber, DateTime dueDate)
        {
            List<HardgoodComponent> hardgoods = new List<HardgoodComponent>();
            DataTable dtHardgood;
            // Aliases rename order-table columns to names the tests below recognise: sleeve to
            // sleeve1, MISCELLANE to pick1, tiplabel to tiplabelp and food to food1. They also
            // rename infor1 to infor3 to texto1 to texto3, which the label branch reads. Renaming
            // any of them changes which hardgood type is produced.
            string dataSource = "SELECT sleeve as sleeve1, MISCELLANE AS pick1, tiplabel AS tiplabelp,  food as food1, upc, nombre, infor1 AS texto1, infor2 AS texto2, infor3 AS texto3 "+
                              " FROM " + this.BuildDatabaseEntityFullName("SI_GS_Pedidos") +
                              " WHERE Sopo = '" + EscapeSqlValue(orderNumber) + @"' 
                                 AND Comercia = '" + EscapeSqlValue(importerCode) + @"' 
                                 AND Item = '" + EscapeSqlValue(lineNumber) + @"' 
                                 AND DueDate = '" + dueDate.ToString("yyyy-MM-dd") + @"' 
                                 ORDER BY Item ASC ";

            // Reused for every component; each branch assigns a new instance before it may be
            // added.
            HardgoodComponent hardgoodComponent = null;
            dtHardgood = this.GetDataTable(dataSource);
            // Each column of each row goes through the name tests in this order: contains
            // "sleeve", contains "pick", equals "tiplabelp", contains "tiplabel" without a
            // trailing "p", contains "food". Columns that match none, such as upc and nombre,
            // produce nothing by themselves and are only read by the label branch.
            foreach (DataRow row in dtHardgood.Rows)
            {
                foreach (DataColumn col in row.Table.Columns)
                {
                    // Blank or whitespace values, including database nulls read as empty text,
                    // produce no component.
                    if (col.ColumnName.Contains("sleeve"))
                    {
                        if (!string.IsNullOrWhiteSpace(row[col].ToString()))
                        {
                            hardgoodComponent = new HardgoodComponent();
                            hardgoodComponent.Code = row[col].ToString();
                            hardgoodComponent.RecipeSequenceNumber = lineNumber;
                            hardgoodComponent.SequenceNumber = lineNumber;
                            hardgoodComponent.Quantity = 1;
                            hardgoodComponent.Type = HardgoodType.Sleeve;

                            // Adds the component only when no entry already has the same Code,
                            // RecipeSequenceNumber, SequenceNumber, Quantity and Type. Two sleeve
                            // columns holding the same code give one Sleeve entry. One code used
                            // as both sleeve and pick gives two entries, because Type differs.
                            if (hardgoods.Where(item => item.Code == hardgoodComponent.Code
                                && item.RecipeSequenceNumber == hardgoodComponent.RecipeSequenceNumber
                                && item.SequenceNumber == hardgoodComponent.SequenceNumber
                                && item.Quantity == hardgoodComponent.Quantity
                                && item.Type == hardgoodComponent.Type).ToList().Count == 0)
                                hardgoods.Add(hardgoodComponent);
                        }
                    }
                    else if (col.ColumnName.Contains("pick"))
                    {
                        // Reached by the pick1 alias of MISCELLANE, which yields a Pick hardgood.
                        if (!string.IsNullOrWhiteSpace(row[col].ToString()))
                        {
                            hardgoodComponent = new HardgoodComponent();
                            hardgoodComponent.Code = row[col].ToString();
                            hardgoodComponent.Quantity = 1;
                            hardgoodComponent.RecipeSequenceNumber = lineNumber;
                            hardgoodComponent.SequenceNumber = lineNumber;
                            hardgoodComponent.Type = HardgoodType.Pick;

                            if (hardgoods.Where(item => item.Code == hardgoodComponent.Code
                                && item.RecipeSequenceNumber == hardgoodComponent.RecipeSequenceNumber
                                && item.SequenceNumber == hardgoodComponent.SequenceNumber
                                && item.Quantity == hardgoodComponent.Quantity
                                && item.Type == hardgoodComponent.Type).ToList().Count == 0)
                                hardgoods.Add(hardgoodComponent);
                        }
                    }
                    else if (col.ColumnName == "tiplabelp")
                    {
                        if (!string.IsNullOrWhiteSpace(row[col].ToString()))
                        {
                            hardgoodComponent = new HardgoodComponent();
                            // The label branch creates its own ExtendedProperties list before
                            // adding the text properties.
                            hardgoodComponent.ExtendedProperties = new List<SpecialComment>();
                            hardgoodComponent.Code = row[col].ToString();
                            hardgoodComponent.Quantity = 1;
                            hardgoodComponent.RecipeSequenceNumber = lineNumber;
                            hardgoodComponent.SequenceNumber = lineNumber;
                            hardgoodComponent.Type = HardgoodType.Label;
                            // Label properties come from other columns of the same row, wherever
                            // the column loop currently is. Upc, Name and Text-1 to Text-3 are
                            // added in that order.
                            hardgoodComponent.ExtendedProperties.Add(new SpecialComment { Type = "Upc", Value = row["upc"].ToString() });
                            hardgoodComponent.ExtendedProperties.Add(new SpecialComment { Type = "Name", Value = row["nombre"].ToString() });
                            hardgoodComponent.ExtendedProperties.Add(new SpecialComment { Type = "Text-1", Value = row["texto1"].ToString() });
                            hardgoodComponent.ExtendedProperties.Add(new SpecialComment { Type = "Text-2", Value = row["texto2"].ToString() });
                            hardgoodComponent.ExtendedProperties.Add(new SpecialComment { Type = "Text-3", Value = row["texto3"].ToString() });
                            // The order-table query selects no fourth text column, so Text-4 here
                            // is always empty. This keeps the label's six properties in the same
                            // shape as in the recipe-table overloads.
                            hardgoodComponent.ExtendedProperties.Add(new SpecialComment { Type = "Text-4", Value = "" });

                            if (hardgoods.Where(item => item.Code == hardgoodComponent.Code
                                && item.RecipeSequenceNumber == hardgoodComponent.RecipeSequenceNumber
                                && item.SequenceNumber == hardgoodComponent.SequenceNumber
                                && item.Quantity == hardgoodComponent.Quantity
                                && item.Type == hardgoodComponent.Type).ToList().Count == 0)
                                hardgoods.Add(hardgoodComponent);
                        }
                    }
                    else if (col.ColumnName.Contains("tiplabel") && !col.ColumnName.EndsWith("p"))
                    {
                        if (!string.IsNullOrWhiteSpace(row[col].ToString()))
                        {
                            hardgoodComponent = new HardgoodComponent();
                            hardgoodComponent.Code = row[col].ToString();
                            hardgoodComponent.Quantity = 1;
                            hardgoodComponent.RecipeSequenceNumber = lineNumber;
                            hardgoodComponent.SequenceNumber = lineNumber;
                            hardgoodComponent.Type = HardgoodType.Product;
                            hardgoodComponent.ExtendedProperties.Add(new SpecialComment { Type = "Text", Value = row["texlabel" + col.ColumnName.Substring(col.ColumnName.Length - 1, 1).ToString()].ToString() });

                            if (hardgoods.Where(item => item.Code == hardgoodComponent.Code
                                && item.RecipeSequenceNumber == hardgoodComponent.RecipeSequenceNumber
                                && item.SequenceNumber == hardgoodComponent.SequenceNumber
                                && item.Quantity == hardgoodComponent.Quantity
                                && item.Type == hardgoodComponent.Type).ToList().Count == 0)
                                hardgoods.Add(hardgoodComponent);
                        }
                    }
                    else if (col.ColumnName.Contains("food"))
                    {
                        // Reached by the food1 alias and yields a Food hardgood with the same
                        // duplicate rule.
                        if (!string.IsNullOrWhiteSpace(row[col].ToString()))
                        {
                            hardgoodComponent = new HardgoodComponent();
                            hardgoodComponent.Code = row[col].ToString();
                            hardgoodComponent.Quantity = 1;
                            hardgoodComponent.RecipeSequenceNumber = lineNumber;
                            hardgoodComponent.SequenceNumber = lineNumber;
                            hardgoodComponent.Type = HardgoodType.Food;

                            if (hardgoods.Where(item => item.Code == hardgoodComponent.Code
                                && item.RecipeSequenceNumber == hardgoodComponent.RecipeSequenceNumber
                                && item.SequenceNumber == hardgoodComponent.SequenceNumber
                                && item.Quantity == hardgoodComponent.Quantity
                                && item.Type == hardgoodComponent.Type).ToList().Count == 0)
                                hardgoods.Add(hardgoodComponent);
                        }
                    }
                }
            }

            return hardgoods;
        }

        /// <summary>
        /// Builds hardgood components for one recipe from the recipe-table row that matches Sopo,
        /// Comercia, Item and NumReceta. The row offers three sleeve, pick and food slots and one
        /// main label, tiplabelp, with UPC, name and four texts. It also offers two product labels,
        /// tiplabel2 and tiplabel3. RecipeSequenceNumber is the recipe number and SequenceNumber is
        /// the line number on every component.
        /// </summary>
        public List<HardgoodComponent> GetHardgoods(string importerCode, string orderNumber, string lineNumber, string recipeSequenceNumber)
        {
            List<HardgoodComponent> hardgoods = new List<HardgoodComponent>();
            DataTable dtHardgood;
            // The column names decide the type of each hardgood through the tests below. texlabel2
            // and texlabel3 must stay selected because the product-label branch reads them by
            // name.
            string dataSource = " SELECT sleeve1,sleeve2, sleeve3, pick1, pick2, pick3, tiplabelp, tiplabel2, tiplabel3,  food1, food2, food3, upc, nombre, texto1, texto2, texto3, texto4, texlabel2, texlabel3 "+
                              " FROM " + this.BuildDatabaseEntityFullName("SI_GS_REGRECI") +
                                 " WHERE Sopo = '" + EscapeSqlValue(orderNumber) + @"' 
                                 AND Comercia = '" + EscapeSqlValue(importerCode) + @"' 
                                 AND Item = '" + EscapeSqlValue(lineNumber) + @"' 
                                 AND NumReceta = '" + EscapeSqlValue(recipeSequenceNumber) + @"' 
                                 ORDER BY NumReceta ASC ";

            HardgoodComponent hardgoodComponent = null;
            dtHardgood = this.GetDataTable(dataSource);
            foreach (DataRow row in dtHardgood.Rows)
            {
                foreach (DataColumn col in row.Table.Columns)
                {
                    // Matches sleeve1, sleeve2 and sleeve3, each giving a Sleeve entry when
                    // non-blank.
                    if (col.ColumnName.Contains("sleeve"))
                    {
                        if (!string.IsNullOrWhiteSpace(row[col].ToString()))
                        {
                            hardgoodComponent = new HardgoodComponent();
                            hardgoodComponent.Code = row[col].ToString();
                            hardgoodComponent.RecipeSequenceNumber = recipeSequenceNumber;
                            hardgoodComponent.SequenceNumber = lineNumber;
                            hardgoodComponent.Quantity = 1;
                            hardgoodComponent.Type = HardgoodType.Sleeve;

                            if (hardgoods.Where(item => item.Code == hardgoodComponent.Code
                                && item.RecipeSequenceNumber == hardgoodComponent.RecipeSequenceNumber
                                && item.SequenceNumber == hardgoodComponent.SequenceNumber
                                && item.Quantity == hardgoodComponent.Quantity
                                && item.Type == hardgoodComponent.Type).ToList().Count == 0)
                                hardgoods.Add(hardgoodComponent);
                        }
                    }
                    else if (col.ColumnName.Contains("pick"))
                    {
                        // Matches pick1 to pick3, giving Pick entries.
                        if (!string.IsNullOrWhiteSpace(row[col].ToString()))
                        {
                            hardgoodComponent = new HardgoodComponent();
                            hardgoodComponent.Code = row[col].ToString();
                            hardgoodComponent.Quantity = 1;
                            hardgoodComponent.RecipeSequenceNumber = recipeSequenceNumber;
                            hardgoodComponent.SequenceNumber = lineNumber;
                            hardgoodComponent.Type = HardgoodType.Pick;

                            if (hardgoods.Where(item => item.Code == hardgoodComponent.Code
                                && item.RecipeSequenceNumber == hardgoodComponent.RecipeSequenceNumber
                                && item.SequenceNumber == hardgoodComponent.SequenceNumber
                                && item.Quantity == hardgoodComponent.Quantity
                                && item.Type == hardgoodComponent.Type).ToList().Count == 0)
                                hardgoods.Add(hardgoodComponent);
                        }
                    }
                    else if (col.ColumnName == "tiplabelp")
                    {
                        // Exact name test, so only tiplabelp becomes the main Label carrying UPC,
                        // name and texts.
                        if (!string.IsNullOrWhiteSpace(row[col].ToString()))
                        {
                            hardgoodComponent = new HardgoodComponent();
                            hardgoodComponent.ExtendedProperties = new List<SpecialComment>();
                            hardgoodComponent.Code = row[col].ToString();
                            hardgoodComponent.Quantity = 1;
                            hardgoodComponent.RecipeSequenceNumber = recipeSequenceNumber;
                            hardgoodComponent.SequenceNumber = lineNumber;
                            hardgoodComponent.Type = HardgoodType.Label;
                            hardgoodComponent.ExtendedProperties.Add(new SpecialComment { Type = "Upc", Value = row["upc"].ToString() });
                            hardgoodComponent.ExtendedProperties.Add(new SpecialComment { Type = "Name", Value = row["nombre"].ToString() });
                            hardgoodComponent.ExtendedProperties.Add(new SpecialComment { Type = "Text-1", Value = row["texto1"].ToString() });
                            hardgoodComponent.ExtendedProperties.Add(new SpecialComment { Type = "Text-2", Value = row["texto2"].ToString() });
                            hardgoodComponent.ExtendedProperties.Add(new SpecialComment { Type = "Text-3", Value = row["texto3"].ToString() });
                            // Text-4 comes from texto4 here, unlike the order-table overload,
                            // where it is empty.
                            hardgoodComponent.ExtendedProperties.Add(new SpecialComment { Type = "Text-4", Value = row["texto4"].ToString() });

                            if (hardgoods.Where(item => item.Code == hardgoodComponent.Code
                                && item.RecipeSequenceNumber == hardgoodComponent.RecipeSequenceNumber
                                && item.SequenceNumber == hardgoodComponent.SequenceNumber
                                && item.Quantity == hardgoodComponent.Quantity
                                && item.Type == hardgoodComponent.Type).ToList().Count == 0)
                                hardgoods.Add(hardgoodComponent);
                        }
                    }
                    else if (col.ColumnName.Contains("tiplabel") && !col.ColumnName.EndsWith("p"))
                    {
                        // The EndsWith guard keeps tiplabelp out of this branch, so only tiplabel2
                        // and tiplabel3 land here, as Product hardgoods.
                        if (!string.IsNullOrWhiteSpace(row[col].ToString()))
                        {
                            hardgoodComponent = new HardgoodComponent();
                            hardgoodComponent.ExtendedProperties = new List<SpecialComment>();
                            hardgoodComponent.Code = row[col].ToString();
                            hardgoodComponent.Quantity = 1;
                            hardgoodComponent.RecipeSequenceNumber = recipeSequenceNumber;
                            hardgoodComponent.SequenceNumber = lineNumber;
                            hardgoodComponent.Type = HardgoodType.Product;
                            // The last character of the column name picks the text column:
                            // tiplabel3 gives "3" and reads texlabel3.
                            hardgoodComponent.ExtendedProperties.Add(new SpecialComment { Type = "Text", Value = row["texlabel" + col.ColumnName.Substring(col.ColumnName.Length - 1, 1).ToString()].ToString() });

                            if (hardgoods.Where(item => item.Code == hardgoodComponent.Code
                                && item.RecipeSequenceNumber == hardgoodComponent.RecipeSequenceNumber
                                && item.SequenceNumber == hardgoodComponent.SequenceNumber
                                && item.Quantity == hardgoodComponent.Quantity
                                && item.Type == hardgoodComponent.Type).ToList().Count == 0)
                                hardgoods.Add(hardgoodComponent);
                        }
                    }
                    else if (col.ColumnName.Contains("food"))
                    {
                        if (!string.IsNullOrWhiteSpace(row[col].ToString()))
                        {
                            hardgoodComponent = new HardgoodComponent();
                            hardgoodComponent.Code = row[col].ToString();
                            hardgoodComponent.Quantity = 1;
                            hardgoodComponent.RecipeSequenceNumber = recipeSequenceNumber;
                            hardgoodComponent.SequenceNumber = lineNumber;
                            hardgoodComponent.Type = HardgoodType.Food;

                            if (hardgoods.Where(item => item.Code == hardgoodComponent.Code
                                && item.RecipeSequenceNumber == hardgoodComponent.RecipeSequenceNumber
                                && item.SequenceNumber == hardgoodComponent.SequenceNumber
                                && item.Quantity == hardgoodComponent.Quantity
                                && item.Type == hardgoodComponent.Type).ToList().Count == 0)
                                hardgoods.Add(hardgoodComponent);
                        }
                    }
                }
            }

            return hardgoods;
        }

        /// <summary>
        /// Same column rules as the recipe-number overload, but it selects the recipe row by its
        /// Id_RegReci key, an int written unquoted. Components are tagged with the given line and
        /// recipe numbers. Every component here starts with an empty ExtendedProperties list,
        /// including sleeves, picks and food.
        /// </summary>
        public List<HardgoodComponent> GetHardgoods(int BunchId, string lineNumber, string recipeSequenceNumber)
        {
            List<HardgoodComponent> hardgoods = new List<HardgoodComponent>();
            DataTable dtHardgood;
            string dataSource = " SELECT sleeve1,sleeve2, sleeve3, pick1, pick2, pick3, tiplabelp, tiplabel2, tiplabel3,  food1, food2, food3, upc, nombre, texto1, texto2, texto3, texto4, texlabel2, texlabel3 "+
                              " FROM " + this.BuildDatabaseEntityFullName("SI_GS_REGRECI") +
                                 " WHERE Id_RegReci = " + BunchId.ToString() +
                                 " ORDER BY NumReceta ASC ";

            HardgoodComponent hardgoodComponent = null;
            dtHardgood = this.GetDataTable(dataSource);
            foreach (DataRow row in dtHardgood.Rows)
            {
                foreach (DataColumn col in row.Table.Columns)
                {
                    if (col.ColumnName.Contains("sleeve"))
                    {
                        if (!string.IsNullOrWhiteSpace(row[col].ToString()))
                        {
                            hardgoodComponent = new HardgoodComponent();
                            hardgoodComponent.ExtendedProperties = new List<SpecialComment>();
                            hardgoodComponent.Code = row[col].ToString();
                            hardgoodComponent.RecipeSequenceNumber = recipeSequenceNumber;
                            hardgoodComponent.SequenceNumber = lineNumber;
                            hardgoodComponent.Quantity = 1;
                            hardgoodComponent.Type = HardgoodType.Sleeve;

                            if (hardgoods.Where(item => item.Code == hardgoodComponent.Code
                                && item.RecipeSequenceNumber == hardgoodComponent.RecipeSequenceNumber
                                && item.SequenceNumber == hardgoodComponent.SequenceNumber
                                && item.Quantity == hardgoodComponent.Quantity
                                && item.Type == hardgoodComponent.Type).ToList().Count == 0)
                                hardgoods.Add(hardgoodComponent);
                        }
                    }
                    else if (col.ColumnName.Contains("pick"))
                    {
                        if (!string.IsNullOrWhiteSpace(row[col].ToString()))
                        {
                            hardgoodComponent = new HardgoodComponent();
                            hardgoodComponent.ExtendedProperties = new List<SpecialComment>();
                            hardgoodComponent.Code = row[col].ToString();
                            hardgoodComponent.Quantity = 1;
                            hardgoodComponent.RecipeSequenceNumber = recipeSequenceNumber;
                            hardgoodComponent.SequenceNumber = lineNumber;
                            hardgoodComponent.Type = HardgoodType.Pick;

                            if (hardgoods.Where(item => item.Code == hardgoodComponent.Code
                                && item.RecipeSequenceNumber == hardgoodComponent.RecipeSequenceNumber
                                && item.SequenceNumber == hardgoodComponent.SequenceNumber
                                && item.Quantity == hardgoodComponent.Quantity
                                && item.Type == hardgoodComponent.Type).ToList().Count == 0)
                                hardgoods.Add(hardgoodComponent);
                        }
                    }
                    else if (col.ColumnName == "tiplabelp")
                    {
                        // The main label gets UPC, name and Text-1 to Text-4 from the same recipe
                        // row.
                        if (!string.IsNullOrWhiteSpace(row[col].ToString()))
                        {
                            hardgoodComponent = new HardgoodComponent();
                            hardgoodComponent.ExtendedProperties = new List<SpecialComment>();
                            hardgoodComponent.Code = row[col].ToString();
                            hardgoodComponent.Quantity = 1;
                            hardgoodComponent.RecipeSequenceNumber = recipeSequenceNumber;
                            hardgoodComponent.SequenceNumber = lineNumber;
                            hardgoodComponent.Type = HardgoodType.Label;
                            hardgoodComponent.ExtendedProperties.Add(new SpecialComment { Type = "Upc", Value = row["upc"].ToString() });
                            hardgoodComponent.ExtendedProperties.Add(new SpecialComment { Type = "Name", Value = row["nombre"].ToString() });
                            hardgoodComponent.ExtendedProperties.Add(new SpecialComment { Type = "Text-1", Value = row["texto1"].ToString() });
                            hardgoodComponent.ExtendedProperties.Add(new SpecialComment { Type = "Text-2", Value = row["texto2"].ToString() });
                            hardgoodComponent.ExtendedProperties.Add(new SpecialComment { Type = "Text-3", Value = row["texto3"].ToString() });
                            hardgoodComponent.ExtendedProperties.Add(new SpecialComment { Type = "Text-4", Value = row["texto4"].ToString() });

                            if (hardgoods.Where(item => item.Code == hardgoodComponent.Code
                                && item.RecipeSequenceNumber == hardgoodComponent.RecipeSequenceNumber
                                && item.SequenceNumber == hardgoodComponent.SequenceNumber
                                && item.Quantity == hardgoodComponent.Quantity
                                && item.Type == hardgoodComponent.Type).ToList().Count == 0)
                                hardgoods.Add(hardgoodComponent);
                        }
                    }
                    else if (col.ColumnName.Contains("tiplabel") && !col.ColumnName.EndsWith("p"))
                    {
                        if (!string.IsNullOrWhiteSpace(row[col].ToString()))
                        {
                            hardgoodComponent = new HardgoodComponent();
                            hardgoodComponent.ExtendedProperties = new List<SpecialComment>();
                            hardgoodComponent.Code = row[col].ToString();
                            hardgoodComponent.Quantity = 1;
                            hardgoodComponent.RecipeSequenceNumber = recipeSequenceNumber;
                            hardgoodComponent.SequenceNumber = lineNumber;
                            hardgoodComponent.Type = HardgoodType.Product;
                            // Same rule as the other overloads: tiplabel2 reads texlabel2, and
                            // tiplabel3 reads texlabel3.
                            hardgoodComponent.ExtendedProperties.Add(new SpecialComment { Type = "Text", Value = row["texlabel" + col.ColumnName.Substring(col.ColumnName.Length - 1, 1).ToString()].ToString() });

                            if (hardgoods.Where(item => item.Code == hardgoodComponent.Code
                                    && item.RecipeSequenceNumber == hardgoodComponent.RecipeSequenceNumber
                                    && item.SequenceNumber == hardgoodComponent.SequenceNumber
                                    && item.Quantity == hardgoodComponent.Quantity
                                    && item.Type == hardgoodComponent.Type).ToList().Count == 0)
                                hardgoods.Add(hardgoodComponent);
                        }
                    }
                    else if (col.ColumnName.Contains("food"))
                    {
                        if (!string.IsNullOrWhiteSpace(row[col].ToString()))
                        {
                            hardgoodComponent = new HardgoodComponent();
                            hardgoodComponent.ExtendedProperties = new List<SpecialComment>();
                            hardgoodComponent.Code = row[col].ToString();
                            hardgoodComponent.Quantity = 1;
                            hardgoodComponent.RecipeSequenceNumber = recipeSequenceNumber;
                            hardgoodComponent.SequenceNumber = lineNumber;
                            hardgoodComponent.Type = HardgoodType.Food;

                            if (hardgoods.Where(item => item.Code == hardgoodComponent.Code
                                && item.RecipeSequenceNumber == hardgoodComponent.RecipeSequenceNumber
                                && item.SequenceNumber == hardgoodComponent.SequenceNumber
                                && item.Quantity == hardgoodComponent.Quantity
                                && item.Type == hardgoodComponent.Type).ToList().Count == 0)
                                hardgoods.Add(hardgoodComponent);
                        }
                    }
                }
            }

            return hardgoods;
        }

        /// <summary>
        /// Placeholder used when a product has no hardgoods: a Sleeve with code "DEF" and quantity
        /// 1, with no sequence numbers or extended properties set. A new instance is built on each
        /// call, so each caller gets its own object.
        /// </summary>
        public HardgoodComponent GetDefaultHardgood()
        {
            HardgoodComponent hardgood = new HardgoodComponent
                {
                    Code = "DEF",
                    Quantity = 1,
                    Type = HardgoodType.Sleeve
                };

            return hardgood;
        }

        /// <summary>
        /// Turns five columns of a recipe row into type/value pairs in a fixed order: Assembly,
        /// Comments, GramsPerBunch, Length, Defoliat. The row must contain AssemblyInfo and
        /// ProductComments, which the GetProducts queries compute, plus gramoxramo, totlonramo and
        /// deshojepin. A missing column throws, and database nulls become empty strings through
        /// ToString.
        /// </summary>
        public List<SpecialComment> BuildProductSpecialComments(DataRow productInfo)
        {
            return new List<SpecialComment>
                        {
                            new SpecialComment
                            {
                                Type = "Assembly",
                                Value = productInfo["AssemblyInfo"].ToString()
                            },
                            new SpecialComment
                            {
                                Type = "Comments",
                                Value = productInfo["ProductComments"].ToString()
                            },
                            new SpecialComment
                            {
                                Type = "GramsPerBunch",
                                Value = productInfo["gramoxramo"].ToString()
                            },
                            new SpecialComment
                            {
                                Type = "Length",
                                Value = productInfo["totlonramo"].ToString()
                            },
                            new SpecialComment
                            {
                                Type = "Defoliat",
                                Value = productInfo["deshojepin"].ToString()
                            }
                        };
        }

        /// <summary>
        /// Estimates a count from a weight using catalog figures for the product code. Gramos_Ramo
        /// divided by Tallos_Ramo gives a per-unit weight, and the given grams are divided by that.
        /// The tables are named directly, without BuildDatabaseEntityFullName, and only the first
        /// matching row is used. Null comes back when no row matches, when either figure is
        /// missing, or when either is not positive.
        /// </summary>
        protected int? GetFlowerStemsFromGrams(String flowerCode, decimal grams)
        {
            string dataSource = " SELECT SI_Flor.Tallos_Ramo, SI_Flor.Gramos_Ramo " +
                                " FROM SI_Producto INNER JOIN SI_Flor ON SI_Producto.Serial_Flor = SI_Flor.Serial_Flor "+
                                " WHERE SI_Producto.Cod_Producto = '" + EscapeSqlValue(flowerCode) +"' ";

            DataTable dtDatos = this.GetDataTable(dataSource);

            // No table or no row means there is no catalog figure to work from.
            if (dtDatos == null || dtDatos.Rows.Count == 0)
                return null;

            int ? tallos;
            decimal gramos,gramosXtallo;

                       
            // Database nulls read as empty text through ToString, so this check also catches NULL
            // columns.
            if ( !string.IsNullOrEmpty(dtDatos.Rows[0]["Tallos_Ramo"].ToString()) && !string.IsNullOrEmpty(dtDatos.Rows[0]["Gramos_Ramo"].ToString()))
            {
                tallos = Convert.ToInt32(dtDatos.Rows[0]["Tallos_Ramo"]);
                gramos = Convert.ToDecimal(dtDatos.Rows[0]["Gramos_Ramo"]);

                // Both count and weight must be positive, which keeps the division below from
                // dividing by zero.
                if (tallos != null && tallos >0 && gramos > 0)
                {
                    // Tallos_Ramo 25 and Gramos_Ramo 500 give 20 per unit.
                    gramosXtallo = Convert.ToDecimal(gramos / tallos);
                    // Convert.ToInt32 rounds halves to the nearest even number: with 20 per unit,
                    // 130 grams gives 6.5 and becomes 6, while 150 grams gives 7.5 and becomes 8.
                    if (gramosXtallo > 0)
                        tallos = Convert.ToInt32((grams / gramosXtallo));
                    else
                        tallos = null;
                    
                }
                else
                {
                    tallos = null;
                }

            }
            else
            {
                return null;
            }

            return tallos;
        }

        /// <summary>
        /// Gets an instance of a specific type and initializes it with values from a specific DataRow.
        /// </summary>
        /// <typeparam name="T">The type of the object to be initialized.</typeparam>
        /// <param name="objectDataSource">The DataRow that contains the information to be used to populate the object instance.</param>
        /// <returns>Instance of specific type and initialized with values from a specific DataRow.</returns>
        protected T GetInstanceFromDataSource<T>(DataRow objectDataSource)
        {
            //Getting instance of specified type
            T obj = Activator.CreateInstance<T>();

            //Getting Type of object
            Type objType = obj.GetType();

            //Getting properties of object
            List<PropertyInfo> properties = objType.GetProperties().ToList<PropertyInfo>();

            //Getting database column attribute for each object property
            foreach (PropertyInfo objProperty in properties)
            {
                // Attributes are searched with inherit set to true. Properties without a
                // DatabaseColumnAttribute are left as the new instance has them.
                DatabaseColumnAttribute dbColumn = (DatabaseColumnAttribute)objProperty.GetCustomAttributes(typeof(DatabaseColumnAttribute), true).FirstOrDefault();
                if (dbColumn != null)
                {
                    // A database null is written as null. The row must contain every attributed
                    // column, since the DataRow indexer throws for an unknown name, and each value
                    // must be of a type the property accepts.
                    if (objectDataSource[dbColumn.ColumnName] == DBNull.Value)
                        objProperty.SetValue(obj, null, null);
                    else
                        objProperty.SetValue(obj, objectDataSource[dbColumn.ColumnName], null);
                }
            }

            // Returns the new instance with every attributed property set from the row.
            return obj;
        }
    }
}
