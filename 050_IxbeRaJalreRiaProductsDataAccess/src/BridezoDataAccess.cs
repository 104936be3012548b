/*
 * Builds ProductBox graphs of products and their flower components from recipe rows in
 * SI_DICCIONARIO_RECETAS and flower data in SI_Producto and SI_Flor, all read through the base
 * class's GetDataTable. The two GetProductBox overloads are the entry points: a blank CCOD leads
 * to one bulk product through BuildBulkProductBox and BuildBulkProduct, and any other CCOD goes to
 * BuildProductBox. BuildProductBox picks one of three layouts: one product per sub-recipe, one
 * product built from stems or grams, or one bulk product per flower row. Nested recipes are first
 * flattened by GetComplexComboProductComponents, which multiplies bunch counts through the shared
 * totalQuantity field. The currentProductBox field is set by GetProductBox and is read only to
 * compose error messages.
 */
using System.Data;
using IxbeRa.JalreRia.Products.DataAccess;
using System.Linq;
using System.Collections.Generic;
using System.Text;
using IxbeRa.JalreRia.Products.BusinessEntities;
using System;
using IxbeRa.JalreRia.Flowers.DataAccess;

namespace IxbeRa.JalreRia.Products.DataAccess
{
    /// <summary>
    /// Instance state is shared between calls, so one instance should build one box at a time.
    /// </summary>
    public class BridezoDataAccess : GalviNor.Core.DataAccess.BaseDataAccess
    {
        /// <summary>
        /// Running bunch multiplier used while flattening nested recipes. A value of 0 means a
        /// factor of one, and GetComplexComboProductComponents leaves it at 0 when its outermost
        /// call returns.
        /// </summary>
        protected int totalQuantity;
        /// <summary>
        /// Request being built. Both GetProductBox overloads set it, and it is read only when
        /// composing exception text.
        /// </summary>
        protected ProductBox currentProductBox;

        public BridezoDataAccess(string prefix, string connectionString)
            : base(prefix, connectionString)
        {
        }

        #region General Methods

        /// <summary>
        /// The "code-CCOD" name goes only into currentProductBox, for error messages; the returned
        /// box is built separately. With a blank CCOD the bulk product gets null UnitsPerBox and
        /// GramsPerUnit, because no units value is passed.
        /// </summary>
        public ProductBox GetProductBox(string flowerCode, string CCOD)
        {
            currentProductBox = new ProductBox();
            currentProductBox.Name = flowerCode + "-" + CCOD;

            if (string.IsNullOrWhiteSpace(CCOD))
                return BuildBulkProductBox(flowerCode, null);
            else
                return BuildProductBox(flowerCode, CCOD, null);
        }

        /// <summary>
        /// The request object itself becomes currentProductBox, and its FlowerCode plus VarietyCode
        /// form the lookup key. Can return null, namely when there is no CCOD and the key starts
        /// with one of the five listed prefixes. Every returned product is then stamped with the
        /// request's UPC, pull-date and price fields.
        /// </summary>
        public ProductBox GetProductBox(ProductBox productBox)
        {
            currentProductBox = productBox;
            string flowerOrProductCode = productBox.FlowerCode + productBox.VarietyCode;
            string ccod = productBox.CcodCode;
            ProductBox productBoxRequested;
            if (string.IsNullOrWhiteSpace(ccod))
            {
                // With no CCOD these prefixes get no box at all, so the caller receives null.
                // BuildProductBox treats the same prefixes as bulk when no recipe rows exist.
                if (flowerOrProductCode.ToUpper().StartsWith("BR")
                    || flowerOrProductCode.ToUpper().StartsWith("BQ")
                    || flowerOrProductCode.ToUpper().StartsWith("BS")
                    || flowerOrProductCode.ToUpper().StartsWith("CB")
                    || flowerOrProductCode.ToUpper().StartsWith("BP"))
                {
                    productBoxRequested = null;
                }
                else
                {
                    // AsStems equal to "Y" (case-insensitive) requests stems, and any other value
                    // requests bunches. UnitsPerBox is passed through, so a null value yields null
                    // units on the product.
                    productBoxRequested = BuildBulkProductBox(flowerOrProductCode,
                        productBox.UnitsPerBox,
                        productBox.AsStems.ToUpper() == "Y" ? ProductUnitOfMeasure.Stems : ProductUnitOfMeasure.Bunches);

                    // The first extended property of the first flower is the "Comments"
                    // placeholder that BuildBulkProduct adds, so the request's Comments land
                    // there.
                    if (productBoxRequested.Products.FirstOrDefault() != null)//If flower or product was found
                        if (productBoxRequested.Products.FirstOrDefault().Flowers.FirstOrDefault() != null)//If component (flower) was found
                            if (productBoxRequested.Products.FirstOrDefault().Flowers.FirstOrDefault().ExtendedProperties != null)
                                productBoxRequested.Products.FirstOrDefault().Flowers.FirstOrDefault().ExtendedProperties.FirstOrDefault().Value =
                                    productBox.Comments;
                }
            }
            else
            {
                productBoxRequested = BuildProductBox(flowerOrProductCode, ccod, productBox.UnitsPerBox);
            }

            // The null check covers the prefix case above, where no box was built.
            if (productBoxRequested != null)
                foreach (Product prod in productBoxRequested.Products)
                {
                    // The name is split as a four-character code followed by the CCOD part. For
                    // example, a product named "ABCD12" yields "ABCD" and "12" and is renamed
                    // "ABCD-12". A bulk product named just "ABCD" keeps its name. A name shorter
                    // than four characters makes Substring throw.
                    flowerOrProductCode = prod.Name.Substring(0, 4);
                    ccod = prod.Name.Substring(4, prod.Name.Length - 4);
                    // Any SpecialComments set during building are replaced with the three empty
                    // placeholders.
                    prod.SpecialComments = BuildProductSpecialComments(flowerOrProductCode, ccod);
                    prod.UpcName = productBox.UpcName;
                    prod.Upc = productBox.UPC;
                    prod.PullDate = productBox.PullDate;
                    prod.RetailPrice = productBox.RetailPrice;
                    prod.UPCText = productBox.UPCText;
                    if (!string.IsNullOrWhiteSpace(ccod))
                        prod.Name = flowerOrProductCode + "-" + ccod;
                }

            return productBoxRequested;
        }

        /// <summary>
        /// Wraps exactly one bulk product. The box's own UnitsPerBox is left unset here. Stems is
        /// the default unit when the caller gives none.
        /// </summary>
        public ProductBox BuildBulkProductBox(string flowerCode, int? unitsPerBox, ProductUnitOfMeasure unitOfMeasure = ProductUnitOfMeasure.Stems)
        {
            ProductBox productBox = new ProductBox();
            productBox.Products = new List<Product>();
            productBox.Products.Add(BuildBulkProduct(flowerCode, unitsPerBox, unitOfMeasure));
            return productBox;
        }

        /// <summary>
        /// Builds a single-flower product from a code made of two characters of flower plus two of
        /// colour. The flower's StemsPerBunch comes from SI_Producto, and is 0 when no row matches.
        /// </summary>
        protected Product BuildBulkProduct(string flowerCode, int? unitsPerBox, ProductUnitOfMeasure unitOfMeasure)
        {
            Product productComponent = new Product();
            FlowerComponent flowerComponent = new FlowerComponent();
            ProductUnitOfMeasure? flowerUnitOfMeasure = null;
            // A new FlowersDataAccess is created on each call, bound to the "dbo" prefix and this
            // instance's connection string. Its only use here is the specification lookup.
            FlowersDataAccess flowersDataAccess = new FlowersDataAccess("dbo", connectionString);

            productComponent.Flowers = new List<FlowerComponent>();

            int flowerStemsPerBunch = GetFlowerStemsPerBunch(flowerCode);

            // Null units means the caller did not say how many. Both UnitsPerBox and GramsPerUnit
            // then stay null, and no unit of measure is set.
            if (unitsPerBox != null)
            {
                if (unitOfMeasure == ProductUnitOfMeasure.Bunches)
                {
                    productComponent.UnitsPerBox = unitsPerBox;
                    productComponent.UnitOfMeasure = ProductUnitOfMeasure.Bunches;
                    flowerComponent.StemsPerBunch = flowerStemsPerBunch;
                }
                else if (unitOfMeasure == ProductUnitOfMeasure.Stems)
                {
                    productComponent.UnitOfMeasure = ProductUnitOfMeasure.Stems;

                    // With stems, a positive count is kept and StemsPerUnit copies the
                    // stems-per-bunch value. Zero or negative counts are stored as 0 units.
                    if (unitsPerBox > 0 && unitsPerBox != null)
                    {
                        flowerUnitOfMeasure = GetFlowerUnitOfMeasure(flowerCode);

                        productComponent.UnitsPerBox = unitsPerBox;
                        flowerComponent.StemsPerBunch = flowerStemsPerBunch;
                        productComponent.StemsPerUnit = flowerStemsPerBunch;
                    }
                    else
                    {
                        productComponent.UnitsPerBox = 0;
                        flowerComponent.StemsPerBunch = flowerStemsPerBunch;
                    }
                }
                else
                {
                    // This branch is reached only for a unit other than Bunches or Stems. The
                    // product code in the exception comes from currentProductBox, so that field
                    // must already be set.
                    string prodcutXml = currentProductBox.FlowerCode.ToString();
                    if (!string.IsNullOrWhiteSpace(currentProductBox.CcodCode))
                        prodcutXml += currentProductBox.CcodCode.ToString();
                    throw FillProductBuilderException(prodcutXml, flowerCode, "Imposible obtener los stems por ramos para la flor: '" + flowerCode + "'");
                }
            }
            else
            {
                productComponent.UnitsPerBox = null;
                productComponent.GramsPerUnit = null;
            }
            productComponent.Name = flowerCode;
            // The first two characters are the flower code and the next two the colour code. A
            // code of three characters makes Substring(2, 2) throw, and so does any code shorter
            // than two.
            flowerComponent.FlowerCode = flowerCode.Substring(0, 2);
            if (flowerCode.Length > 2)
                flowerComponent.FlowerColorCode = flowerCode.Substring(2, 2);
            flowerComponent.Specification = flowersDataAccess.GetFlowerSpecification(flowerComponent.FlowerCode, flowerComponent.FlowerColorCode);
            flowerComponent.ExtendedProperties = new List<SpecialComment>();
            // This empty "Comments" entry is the slot that GetProductBox fills with the request's
            // comments. Sequence numbers are fixed at "001" because the product holds a single
            // flower.
            flowerComponent.ExtendedProperties.Add(new SpecialComment() { Type = "Comments", Value = "" });
            flowerComponent.SequenceNumber = "001";
            productComponent.Flowers.Add(flowerComponent);
            productComponent.SequenceNumber = "001";
            return productComponent;
        }

        /// <summary>
        /// Reads the recipe rows for the code and CCOD, then validates them and picks a layout. A
        /// row with a non-empty rccod refers to a sub-recipe, and a row without one is a flower.
        /// </summary>
        protected ProductBox BuildProductBox(string flowerCode, string CCOD, int? unitsPerBox)
        {
            DataTable dtProductComponents =
                GetBridezoProductComponents(flowerCode, CCOD);
            DataTable dtComplexComboProductComponents = new DataTable();
            ProductBox productBox = new ProductBox();
            productBox.Products = new List<Product>();
            // Despite its name, this flag ends up true only when every row is a sub-recipe. A mix
            // of flowers and sub-recipes throws before the flag is set.
            bool flowerAndProductMixedUp = false;

            // An unknown recipe is treated as bulk only for the five prefixes. Any other code
            // raises a ProductBuilderException.
            if (dtProductComponents.Rows.Count == 0)
            {
                if (flowerCode.ToUpper().StartsWith("BR")
                   || flowerCode.ToUpper().StartsWith("BQ")
                   || flowerCode.ToUpper().StartsWith("BS")
                   || flowerCode.ToUpper().StartsWith("CB")
                   || flowerCode.ToUpper().StartsWith("BP"))
                    return BuildBulkProductBox(flowerCode, unitsPerBox);
                else
                    throw FillProductBuilderException(flowerCode + CCOD, null,
                            "El Producto '" + flowerCode + CCOD + "' No esta definido en la base de datos de JalreRia (SI_Diccionario_Recetas)");
            }
            else
            {
                // The check counts rows with a non-empty rccod and requires either none or all of
                // them. For example, three rows with two sub-recipes gives 2 ≠ 3, which throws.
                if (int.Parse(dtProductComponents.Compute("COUNT(FlowerCode)", "rccod IS NOT NULL AND rccod <>''").ToString()) > 0)
                    if (!(int.Parse(dtProductComponents.Compute("COUNT(FlowerCode)", "rccod IS NOT NULL AND rccod <>''").ToString()) ==
                                dtProductComponents.Rows.Count))
                        throw FillProductBuilderException(flowerCode + CCOD, null,
                            "El Producto '" + flowerCode + CCOD + "' No puede ser obtenido puesto que Tiene entre sus componentes Flores y recetas al mismo Nivel.");
                //Validacion - Todos los componentes son Productos(recetas) - (Revision del nivel de componentes [1]) 
                if (int.Parse(dtProductComponents.Compute("COUNT(FlowerCode)", "rccod IS NOT NULL AND rccod <>''").ToString()) > 0)
                    flowerAndProductMixedUp = true;
                else
                    flowerAndProductMixedUp = false;//All component levels are flowers
            }

            if (flowerAndProductMixedUp) //Caso 1: A la Primera producto 
            {
                // When any sub-recipe contains further sub-recipes, the rows are replaced by their
                // flattened flower-level recipes. The bunch counts of those recipes are multiplied
                // along the nesting path.
                if (IsComplexComboProduct(dtProductComponents))
                {
                    GetComplexComboProductComponents(flowerCode, CCOD, dtProductComponents,
                        ref dtComplexComboProductComponents, 0);
                    if (dtComplexComboProductComponents != null)
                    {
                        dtProductComponents = dtComplexComboProductComponents;
                    }
                    else
                    {
                        throw FillProductBuilderException(flowerCode + CCOD, null,
                            "El Producto '" + flowerCode + CCOD + "' es un 'Complex Combo' y no puede ser obtenido.");
                    }
                }
            }

            if (flowerAndProductMixedUp) //Caso 2:  A la segunda productos
            {
                // The box's units are the total bunches across the sub-recipes. For example, rows
                // of 2 and 6 bunches give UnitsPerBox 8. Both the total and each single row must
                // be non-zero.
                productBox.UnitsPerBox = int.Parse(dtProductComponents.Compute("SUM(bunches)", "").ToString());
                if (productBox.UnitsPerBox == 0)
                    throw FillProductBuilderException(flowerCode + CCOD, null,
                        "El Producto '" + flowerCode + CCOD + "' No tiene Unidades (Bunches) definidas. (SI_Diccionario_Recetas)");

                foreach (DataRow prodComponentRow in dtProductComponents.Rows)
                {
                    if (int.Parse(prodComponentRow["Bunches"].ToString()) == 0)
                        throw FillProductBuilderException(flowerCode + CCOD, null,
                            "El sub-producto '" + prodComponentRow["flowercode"].ToString() + prodComponentRow["rccod"].ToString() + "' No tiene Unidades (Bunches) definidas. (SI_Diccionario_Recetas)");

                    // Each sub-recipe becomes one product whose UnitsPerBox is its bunch count.
                    // BuildProduct requires that sub-recipe to contain only flowers.
                    productBox.Products.Add(BuildProduct(prodComponentRow["flowercode"].ToString(),
                        prodComponentRow["rccod"].ToString(),
                        int.Parse(prodComponentRow["bunches"].ToString())));
                }
            }
            else //Caso 3: Todas son flores(Bunches ó Tallos) 
            {
                // When all flower rows have zero bunches, the recipe is read as one product built
                // from stems or grams per flower. Rows with neither stems nor grams are skipped.
                if (int.Parse(dtProductComponents.Compute("SUM(Bunches)", "").ToString()) == 0)//Armar con Tallos
                {
                    Product productComponent = new Product();
                    FlowerComponent flowerComponent = null; ;
                    productComponent.Name = flowerCode + CCOD;
                    productComponent.Flowers = new List<FlowerComponent>();
                    foreach (DataRow prodComponentRow in dtProductComponents.Rows)
                    {
                        if (int.Parse(prodComponentRow["Tallos"].ToString()) > 0)
                        {
                            // Stems take precedence over grams. The stems branch passes 0 grams,
                            // so BuildFlowerComponent stores a weight of 0.
                            flowerComponent = BuildFlowerComponent(prodComponentRow["flowercode"].ToString(), int.Parse(prodComponentRow["Tallos"].ToString()), 0);
                        }
                        else if (int.Parse(prodComponentRow["Gramos"].ToString()) > 0)
                        {
                            flowerComponent = BuildFlowerComponent(prodComponentRow["flowercode"].ToString(), 0, decimal.Parse(prodComponentRow["Gramos"].ToString()));
                        }
                        if (flowerComponent != null)
                            productComponent.Flowers.Add(flowerComponent);
                        // The reset is needed so a row with neither stems nor grams does not add
                        // the previous row's component a second time.
                        flowerComponent = null;
                    }
                    // The caller's unitsPerBox is used unchanged and may be null. The box's own
                    // UnitsPerBox stays unset in this layout.
                    productComponent.UnitsPerBox = unitsPerBox;
                    productBox.Products.Add(productComponent);
                }
                else //Armar con Bunches
                {
                    // Each flower row with positive bunches becomes its own bulk product, named by
                    // the flower code and counted in bunches. Rows with zero bunches are dropped.
                    foreach (DataRow prodComponentRow in dtProductComponents.Rows)
                    {
                        if (int.Parse(prodComponentRow["Bunches"].ToString()) > 0)
                        {
                            productBox.Products.Add(BuildBulkProduct(prodComponentRow["flowercode"].ToString(),
                                int.Parse(prodComponentRow["Bunches"].ToString()),
                                ProductUnitOfMeasure.Bunches));
                        }
                    }
                }
            }

            return productBox;
        }

        /// <summary>
        /// Builds one product from a sub-recipe, with its name being the code and CCOD joined
        /// without a separator. This is the form that GetProductBox later splits after four
        /// characters.
        /// </summary>
        protected Product BuildProduct(string flowerCode, string CCOD, int unitsPerBox)
        {
            DataTable dtProductComponents = null;
            Product productComponent = new Product();
            productComponent.Flowers = new List<FlowerComponent>();
            productComponent.Name = flowerCode + CCOD;
            productComponent.UnitsPerBox = unitsPerBox;

            dtProductComponents = GetBridezoProductComponents(flowerCode, CCOD);

            if (dtProductComponents.Rows.Count == 0)
                throw FillProductBuilderException(flowerCode + CCOD, null,
                            "El Producto '" + flowerCode + CCOD + "' No esta definido en la base de datos de JalreRia (SI_Diccionario_Recetas)");

            // A sub-recipe used here may contain only flowers, so any row with a non-empty rccod
            // throws.
            if (dtProductComponents.Select("rccod <> ''").Length > 0)
                throw FillProductBuilderException(flowerCode + CCOD, null,
                    "El Producto '" + flowerCode + CCOD + "' No puede ser obtenido puesto que Tiene entre sus componentes Flores y recetas al mismo Nivel.");

            // Each flower row passes both stems and grams. BuildFlowerComponent uses stems when
            // they are positive and falls back to grams otherwise.
            foreach (DataRow flowerRow in dtProductComponents.Rows)
            {
                productComponent.Flowers.Add(
                    BuildFlowerComponent(flowerRow["flowercode"].ToString(),
                    int.Parse(flowerRow["tallos"].ToString()),
                    decimal.Parse(flowerRow["gramos"].ToString())));
            }

            return productComponent;
        }

        /// <summary>
        /// Creates one flower component and fetches its specification through a new
        /// FlowersDataAccess. When both stems and grams are zero, Weight and StemsPerBunch are not
        /// assigned here.
        /// </summary>
        protected FlowerComponent BuildFlowerComponent(string flowerCode, int stems, decimal grams)
        {
            FlowersDataAccess flowersDataAccess = new FlowersDataAccess("dbo", connectionString);
            FlowerComponent flower = new FlowerComponent();

            flower.FlowerCode = flowerCode.Substring(0, 2);
            if (flowerCode.Length > 2)
                flower.FlowerColorCode = flowerCode.Substring(2, 2);
            if (stems > 0)
            {
                flower.Weight = 0;
                flower.StemsPerBunch = stems;
            }
            else if (grams > 0)
            {
                int? stemsFromGrams;
                flower.Weight = grams;
                // Grams are converted to a stem count using the flower's grams per bunch. When no
                // conversion is possible, StemsPerBunch is set to 0.
                stemsFromGrams = GetFlowerStemsFromGrams(flowerCode, grams);
                if (stemsFromGrams != null)
                    flower.StemsPerBunch = (int)stemsFromGrams;
                else
                    flower.StemsPerBunch = 0;
            }
            flower.Specification = flowersDataAccess.GetFlowerSpecification(flower.FlowerCode, flower.FlowerColorCode);
            return flower;
        }

        #endregion

        #region DB Methods

        /// <summary>
        /// Doubles each single quote so the value can sit inside a quoted SQL literal. Null is
        /// returned as null.
        /// </summary>
        protected static string EscapeSqlValue(string value)
        {
            return value == null ? null : value.Replace("'", "''");
        }

        /// <summary>
        /// Groups by component so that repeated rows for the same component have their quantities,
        /// grams, stems, bunches and percentages summed. FlowerCode is built as codigo plus
        /// variedad, and rccod is trimmed on both sides.
        /// </summary>
        protected DataTable GetBridezoProductComponents(string flowerCode, string CCOD)
        {
            // A blank CCOD also matches rows whose ccod is NULL.
            string

            sqlInstruction = " SELECT flor, variedad, florvariedad, ccod, codigo, SUM(cantidad) as cantidad, RTRIM(LTRIM(rccod)) AS rccod, SUM(gramos) as gramos, SUM(tallos) as tallos, SUM(bunches) as bunches, SUM(porcentaje) as porcentaje,  (codigo + variedad) AS FlowerCode " +
                " FROM SI_DICCIONARIO_RECETAS " +
                " WHERE (florvariedad = '" + EscapeSqlValue(flowerCode) + "') AND (ccod = '" + EscapeSqlValue(CCOD) + "' " + (string.IsNullOrWhiteSpace(CCOD) ? " OR ccod IS NULL " : "") + ") " +
                " GROUP BY flor, variedad, florvariedad, ccod, codigo, rccod ";

            return GetDataTable(sqlInstruction);
        }

        /// <summary>
        /// Queries the components of each row in turn and returns true at the first one that itself
        /// contains a sub-recipe. This costs one query per row until a match is found.
        /// </summary>
        protected bool IsComplexComboProduct(DataTable dtProductComponents)
        {
            DataTable dtProductsComponentsLevel2 = null;
            foreach (DataRow prodComponentRow in dtProductComponents.Rows)
            {
                dtProductsComponentsLevel2 = GetBridezoProductComponents(prodComponentRow["flowercode"].ToString().Trim(), prodComponentRow["rccod"].ToString().Trim());
                if (dtProductsComponentsLevel2.Select("rccod IS NOT NULL AND rccod <>''").Length > 0)
                    return true;
            }
            return false;
        }

        /// <summary>
        /// Walks the recipe tree depth-first and copies each recipe whose components are all
        /// flowers into complexComboComponents. Each copied recipe carries its bunches multiplied
        /// by the path's factor. For example, a top row R1 with 2 bunches containing R2 with 3
        /// bunches of flowers imports R2 with 6 bunches.
        /// </summary>
        protected void GetComplexComboProductComponents(string ParentProductFlowerCode, string ParentProductCCOD,
            DataTable productComponents, ref DataTable complexComboComponents, int depth)
        {
            DataTable dtProductComponents = null;

            // A recipe that refers back to itself would recurse forever. Depth 10 stops this,
            // which also rejects any legitimate nesting deeper than ten levels.
            if (depth >= 10)
                throw new Exception("Error: '" + ParentProductFlowerCode.Trim() + "-" + ParentProductCCOD.Trim() + "' is a cyclic bridezo product.");

            // Clone copies only the schema. It runs while nothing has been imported yet, so
            // replacing the empty table loses no rows.
            if (complexComboComponents == null || complexComboComponents.Rows.Count == 0)
                complexComboComponents = productComponents.Clone();

            foreach (DataRow productCRow in productComponents.Rows)
            {
                dtProductComponents = GetBridezoProductComponents(productCRow["FlowerCode"].ToString().Trim(), productCRow["Rccod"].ToString().Trim());

                if (int.Parse(dtProductComponents.Compute("COUNT(FlowerCode)", "rccod IS NOT NULL AND rccod <>''").ToString()) > 0)
                    if (!(int.Parse(dtProductComponents.Compute("COUNT(FlowerCode)", "rccod IS NOT NULL AND rccod <>''").ToString()) ==
                                dtProductComponents.Rows.Count))
                        throw new Exception("Invalid '" + productCRow["flowercode"].ToString().Trim() + "-" + productCRow["rccod"].ToString().Trim() +
                            "' product specification. There are flowers and recipes mixed up in a combo. (Bridezo). [Product Name: " + this.currentProductBox.Name + "]");

                // This row's recipe is all flowers, so the row itself is kept, with its bunches
                // multiplied by the running factor. The source row is changed in place.
                if (dtProductComponents.Select("rccod IS NOT NULL AND rccod <>''").Length == 0) //if (son Flores)
                {
                    if (totalQuantity == 0)
                        productCRow["bunches"] = int.Parse(productCRow["bunches"].ToString());
                    else
                        productCRow["bunches"] = int.Parse(productCRow["bunches"].ToString()) * totalQuantity;

                    // AcceptChanges marks the edited row unchanged before ImportRow copies its
                    // values and state.
                    productCRow.AcceptChanges();
                    complexComboComponents.ImportRow(productCRow);
                }
                else //if(son recetas)
                {
                    // The running factor is one instance field shared across every recursion
                    // level. It is multiplied on the way down and restored after each nested call,
                    // so a sibling recipe starts from its parent's factor.
                    int parentQuantity = totalQuantity;
                    if (totalQuantity == 0)
                        totalQuantity = int.Parse(productCRow["Bunches"].ToString());
                    else
                        totalQuantity *= int.Parse(productCRow["Bunches"].ToString());
                    
                    GetComplexComboProductComponents(productCRow["FlowerCode"].ToString().Trim(), productCRow["rccod"].ToString().Trim(), dtProductComponents, ref complexComboComponents, depth + 1);
                    totalQuantity = parentQuantity;
                }
            }
            // Clears the factor for the next box built by this instance. On nested calls, the
            // caller restores parentQuantity right after this.
            totalQuantity = 0;
        }

        /// <summary>
        /// Returns TALLOS_RAMO from the first matching SI_Producto row, or 0 when no row matches.
        /// </summary>
        protected int GetFlowerStemsPerBunch(string flowerVarietyCode)
        {
            string

            sqlInstruction = "SELECT SI_Producto.TALLOS_RAMO FROM SI_Producto WHERE SI_Producto.Cod_Producto = '" + EscapeSqlValue(flowerVarietyCode) + "'";

            DataTable result = GetDataTable(sqlInstruction);

            if (result.Rows.Count > 0)
                return System.Convert.ToInt32(result.Rows[0]["Tallos_Ramo"]);
            else
                return 0;
        }

        /// <summary>
        /// Unidad_Venta is trimmed and upper-cased before comparison. "R" maps to Bunches and "T"
        /// to Stems. Any other value, or a missing row, gives null.
        /// </summary>
        protected ProductUnitOfMeasure? GetFlowerUnitOfMeasure(string flowerVarietyCode)
        {
            string

            sqlInstruction = "SELECT SI_Producto.Unidad_Venta FROM SI_Producto " +
                " WHERE SI_Producto.Cod_Producto = '" + EscapeSqlValue(flowerVarietyCode) + "'";

            DataTable result = GetDataTable(sqlInstruction);
            if (result.Rows.Count > 0)
            {
                if (result.Rows[0]["Unidad_Venta"].ToString().Trim().ToUpper() == "R")
                    return ProductUnitOfMeasure.Bunches;
                else if (result.Rows[0]["Unidad_Venta"].ToString().Trim().ToUpper() == "T")
                    return ProductUnitOfMeasure.Stems;
                else
                    return null;
            }
            else
            {
                return null;
            }
        }

        /// <summary>
        /// The arguments are not used. Each call returns three new entries with empty values, so
        /// products never share one list.
        /// </summary>
        public List<SpecialComment> BuildProductSpecialComments(string flowerCode, string CCOD)
        {
            List<SpecialComment> extendedProperties = new List<SpecialComment>();

            extendedProperties.Add(new SpecialComment() { Type = "AssemblyInfo", Value = "" });
            extendedProperties.Add(new SpecialComment() { Type = "LineComments", Value = "" });
            extendedProperties.Add(new SpecialComment() { Type = "ProductComments", Value = "" });

            return extendedProperties;
        }

        /// <summary>
        /// Needs both a code and a CCOD. It self-joins SI_Receta_CO so that each component line of
        /// the recipe is matched with that component recipe's own instructions.
        /// </summary>
        public string GetProductComments(string flowerCode, string Ccod)
        {
            string

            sqlInstruction = null;
            DataTable result = new DataTable();
            StringBuilder comments = new StringBuilder("");
            DataRow row = null;

            try
            {
                if ((!string.IsNullOrWhiteSpace(flowerCode)) & (!string.IsNullOrWhiteSpace(Ccod)))
                {
                    sqlInstruction = @"SELECT DISTINCT " +
                        " SI_Receta_CO.florvaried AS florvaried_producto, SI_Receta_CO.ccod AS ccod_producto, " +
                        " SI_RECETACO_2.florvaried AS florvaried_componente, SI_RECETACO_2.ccod AS ccod_componente, " +
                        " RTRIM(SI_Receta_CO.instruccio) AS comentarios_producto, RTRIM(SI_RECETACO_2.instruccio) AS comentarios_componente " +
                        " FROM SI_Receta_CO LEFT OUTER JOIN SI_Receta_CO AS SI_RECETACO_2 ON " +
                        " (SI_Receta_CO.codigo + SI_Receta_CO.variedad) = SI_RECETACO_2.florvaried AND SI_Receta_CO.rccod = SI_RECETACO_2.ccod " +
                        " WHERE (SI_Receta_CO.florvaried = '" + EscapeSqlValue(flowerCode) + "') AND (SI_Receta_CO.ccod = '" + EscapeSqlValue(Ccod) + "') ";

                    result = GetDataTable(sqlInstruction);

                    if (result != null && result.Rows.Count > 0)
                    {
                        // The first line is the product's own instructions, taken from the first
                        // result row only. After it comes one line for each row with non-blank
                        // component instructions, prefixed by the component code and ccod when
                        // both are present.
                        comments.Append(result.Rows[0]["comentarios_producto"].ToString().Trim() + "\r\n");
                        foreach (DataRow pr in result.Rows)
                        {
                            row = pr;
                            if (row["comentarios_componente"].ToString().Trim().Length > 0)
                            {
                                if (row["florvaried_componente"] != DBNull.Value && row["ccod_componente"] != DBNull.Value)
                                    comments.Append(
                                        " " + row["florvaried_componente"].ToString().Trim() + " " +
                                        row["ccod_componente"].ToString().Trim() + ": " +
                                        row["comentarios_componente"].ToString().Trim() + "\r\n");
                                else
                                    comments.Append(
                                        " " + row["comentarios_componente"].ToString().Trim() + "\r\n");
                            }
                        }
                    }
                    else
                    {
                        comments = new StringBuilder("");
                    }
                }
                else if (string.IsNullOrWhiteSpace(Ccod))
                {
                    string instructions = "";

                    if (instructions.Trim().Length > 0)
                        instructions += "\r\n" + flowerCode + " " + Ccod + ": \r\n" + instructions;
                }
            }
            catch (Exception)
            {
                // Any exception during the query or formatting yields an empty string instead of
                // propagating.
                comments = new StringBuilder("");
            }

            return comments.ToString();
        }


        /// <summary>
        /// Formats one line per row with non-blank instructions, as " codigo+variedad: text" ending
        /// in CRLF. Returns an empty string when no rows match.
        /// </summary>
        protected string GetFlowerComments(string flowerCode, string CCOD)
        {
            string

            sqlInstruction = null;
            DataTable result = null;
            StringBuilder comments = new StringBuilder("");

            sqlInstruction = " SELECT DISTINCT  codigo AS codigo_componente, variedad AS variedad_componente, instruccio AS comentarios_componente " +
                " FROM SI_Receta_CO " +
                " WHERE (florvaried = '" + EscapeSqlValue(flowerCode) + "') AND (ccod = '" + EscapeSqlValue(CCOD) + "') ";

            result = GetDataTable(sqlInstruction);

            if (result != null && result.Rows.Count > 0)
            {
                foreach (DataRow row in result.Rows)
                {
                    if (row["comentarios_componente"].ToString().Trim() != "")
                        comments.Append(
                            " " + row["codigo_componente"].ToString().Trim() +
                            row["variedad_componente"].ToString().Trim() + ": " + 
                            row["comentarios_componente"].ToString().Trim() + "\r\n");
                }
            }

            return comments.ToString();
        }

        /// <summary>
        /// Converts a weight to stems as grams divided by (Gramos_Ramo / Tallos_Ramo). For example,
        /// 500 g per 10-stem bunch gives 50 g per stem. Then 125 g gives 2.5, which Convert.ToInt32
        /// rounds to even, giving 2.
        /// </summary>
        protected int? GetFlowerStemsFromGrams(string flowerCode, decimal grams)
        {
            string

            sqlInstruction = " SELECT SI_Flor.Tallos_Ramo, SI_Flor.Gramos_Ramo " +
                " FROM SI_Producto INNER JOIN SI_Flor ON SI_Producto.Serial_Flor = SI_Flor.Serial_Flor " +
                " WHERE SI_Producto.Cod_Producto = '" + EscapeSqlValue(flowerCode) + "' ";

            DataTable result = GetDataTable(sqlInstruction);
            int? stemsPerBunch;
            decimal gramsPerBunch, gramsPerStem;

            if (result == null || result.Rows.Count == 0)
                return null;
            else
            {
                // Blank or DBNull values return null here, before any conversion happens.
                if (!string.IsNullOrWhiteSpace(result.Rows[0]["Tallos_Ramo"].ToString()) &&
                    !string.IsNullOrWhiteSpace(result.Rows[0]["Gramos_Ramo"].ToString()))
                {
                    stemsPerBunch = System.Convert.ToInt32(result.Rows[0]["Tallos_Ramo"]);
                    gramsPerBunch = System.Convert.ToDecimal(result.Rows[0]["Gramos_Ramo"]);

                    
                    if (stemsPerBunch > 0 && gramsPerBunch > 0)
                    {
                        gramsPerStem = System.Convert.ToDecimal(gramsPerBunch / stemsPerBunch);
                        if (gramsPerStem > 0)
                            stemsPerBunch = System.Convert.ToInt32(grams / gramsPerStem);
                        else
                            stemsPerBunch = null;
                    }
                    else
                    {
                        stemsPerBunch = null;
                    }
                }
                else
                {
                    return null;
                }
            }

            return stemsPerBunch;
        }

        #endregion

        #region Exceptions

        /// <summary>
        /// Only builds the exception and does not throw it; callers throw the result. Most callers
        /// pass a null flower code.
        /// </summary>
        protected ProductBuilderException FillProductBuilderException(string productCode, string flowerCode, string message)
        {
            return new ProductBuilderException(message)
            {
                ProductCode = productCode,
                FlowerCode = flowerCode
            };
        }

        #endregion

    }

}
