/*
 * Converts an incoming box description (a ProductBox holding one or more source products, each
 * with flowers, hardgoods and special comments) into a local Product made of recipe components,
 * and persists it. The constructor reads ActiveProductModel from the product settings once; 0
 * selects the old path, where GetOldModelProduct builds and saves in one call, and any other value
 * selects the new path, where GetNewModelProduct builds, GetProduct optionally merges ids from a
 * saved order-line product, and then saves. Both builders store the box in currentProductBox
 * before calling the component builders, which read it to tell single-product boxes from combos.
 * Flowers are resolved according to FlowerSpecificationSource, and hardgoods by vendor code;
 * hardgoods that cannot be found are created with JalriNoHardgoodsDefaultVendorId. SaveProduct
 * wraps every save in a substitution-process guard taken from the sales tables.
 */
using IxbeRa.JalreRia.Flowers.BusinessEntities;
using IxbeRa.JalreRia.Products.BusinessEntities;
using IxbeRa.JalreRia.Sales.BusinessEntities;
using System;
using System.Data;
using System.Data.SqlClient;
using System.Linq;
using System.Collections.Generic;
using JalriNo.BusinessEntities;
using JalriNo.Common.BusinessEntities;
using JalriNo.Common.DataAccess;
using JalriNo.DataAccess;
using JalriNo.Exceptions;
using JalriNo.Flowers.BusinessEntities;
using JalriNo.Flowers.DataAccess;
using JalriNo.General.BusinessEntities;
using JalriNo.General.DataAccess;
using JalriNo.Hardgoods.BusinessEntities;
using JalriNo.Hardgoods.DataAccess;
using JalriNo.Products.BusinessEntities;
using JalriNo.Products.DataAccess;
using Product = JalriNo.Products.BusinessEntities.Product;
using Flower = JalriNo.Flowers.BusinessEntities.Flower;
using HardgoodType = JalriNo.Hardgoods.BusinessEntities.HardgoodType;

namespace JalriNo.Integration.CylaFen
{
  /// <summary>
  /// Builds a new database manager from the stored connection string in each method instead of
  /// keeping one open, so an instance holds only its settings and the box currently being
  /// converted.
  /// </summary>
  public class TVProductsController
  {
    /// <summary>
    /// Passed to every DBManager created in this class; no other connection source is used.
    /// </summary>
    protected string connectionString;
    /// <summary>
    /// Stamped as CreatedBy on products, recipes and flower components, and as ModifiedBy on flower
    /// components and on combos that already have an id.
    /// </summary>
    protected string userFullName;

    /// <summary>
    /// Chooses how both flower builders resolve a flower. Bridezo looks up the concatenated flower
    /// and colour code with a dictionary alias as fallback, and StandardCodes looks up the
    /// component's Specification fields. The constructor sets Bridezo.
    /// </summary>
    public TVSalesController.FlowerSpecificationSourceEnum FlowerSpecificationSource {get; set;}

    /// <summary>
    /// Set by GetOldModelProduct and GetNewModelProduct before any component is built.
    /// BuildProductComponent and BuildNewModelProductComponent read its Products count, so calling
    /// those builders before a Get*ModelProduct call would dereference a null box.
    /// </summary>
    protected ProductBox currentProductBox;
    /// <summary>
    /// Read once in the constructor. A later change to the settings row does not affect an existing
    /// instance, and the value picks both the build path in GetProduct and the save path in
    /// SaveProduct.
    /// </summary>
    protected int activeProductModel;

    /// <summary>
    /// VendorId given to every hardgood inserted by CreateHardgoodComponents. It starts at 0, so
    /// callers that want a real vendor must set it before building products.
    /// </summary>
    public int JalriNoHardgoodsDefaultVendorId {get; set;}

    /// <summary>
    /// Construction already queries the settings table through GetActiveProductModel, so the
    /// database must be reachable when the controller is created.
    /// </summary>
    public TVProductsController(string ConnectionString, string UserFullName)
    {
      connectionString = ConnectionString;
      userFullName = UserFullName;
      FlowerSpecificationSource = TVSalesController.FlowerSpecificationSourceEnum.Bridezo;
      JalriNoHardgoodsDefaultVendorId = 0;
      activeProductModel = GetActiveProductModel();
    }

    #region Interface
    /// <summary>
    /// Main entry point, which always returns a saved product. On the old model the saved
    /// order-line product is ignored. On the new model the built product first takes over the saved
    /// product's ids when one is given, and is then saved through SaveProduct with no order line.
    /// </summary>
    public Product GetProduct(ProductBox newProductBox, Product savedSaleOrderLineProduct = null)
    {
      DBManagerSettings dbManagerWFSettings = new DBManagerSettings(connectionString);
      dbManagerWFSettings.GetProductsSettings();


      if (activeProductModel == 0) //Old product creation
      {
        // GetOldModelProduct calls SaveProduct itself, so this branch returns an already persisted
        // product.
        return GetOldModelProduct(newProductBox);
      }
      else
      {
        Product newProduct = GetNewModelProduct(newProductBox);

        // MergeProducts copies ids from the existing product onto the matching components, so the
        // save that follows works on the same product, recipes and components instead of a fresh
        // set.
        if (savedSaleOrderLineProduct != null)
        {
          newProduct = MergeProducts(newProduct, savedSaleOrderLineProduct);
        }

        // A null order line id becomes -1 inside SaveProduct before it is written to the
        // substitution-process record.
        return SaveProduct(newProduct, null);
      }

    }

    /// <summary>
    /// Old-model builder that also saves. It validates every source product has flowers before
    /// building any component, so a bad box fails before anything is written.
    /// </summary>
    public Product GetOldModelProduct(ProductBox productBox)
    {
      Product newProduct = new Product();
      newProduct.RecipeComponents = new List<ThinRecipeComponent>();
      newProduct.ProductType = new ProductType();
      // Must be set before the BuildProductComponent loop below, which reads the product count
      // from this field.
      currentProductBox = productBox;

      // The name joins flower, variety and box-content codes, e.g. FlowerCode "RO", VarietyCode
      // "SA" and CcodCode "12" give "ROSA-12".
      newProduct.Name = productBox.FlowerCode + productBox.VarietyCode + "-" + productBox.CcodCode;


      //Quan es fa Basket, el producetTypeCode ve sense el Ccod i a más la caja es basket, aixi que h agestionem per creear un fals producttype 
      if (string.IsNullOrWhiteSpace(productBox.CcodCode))
      {
        newProduct.ProductType.Id = 4;
        newProduct.ProductType.Code = "BK";
        newProduct.ProductType.Name = "Bulk";
      }
      else
      {
        // Only the flower and variety part of the code is passed, so the type depends on its first
        // two letters as mapped in GetProductType.
        newProduct.ProductType = GetProductType(productBox.FlowerCode + productBox.VarietyCode);
      }




      //We test if it is a combo product (more than 1 recipe component)
      if (productBox.Products.Count > 1)
      {
        newProduct.IsCombo = true; // It is a combo
      }
      else
      {
        newProduct.IsCombo = false;// It is NOT a combo
      }

      //First we test if the recipe components have specified Flowers and characteristics, before going forward
      List<IxbeRa.JalreRia.Products.BusinessEntities.Product> productsWithNoFlowers = productBox.Products.Where(item => item.Flowers == null || item.Flowers.Count == 0).ToList();
      if (productsWithNoFlowers != null && productsWithNoFlowers.Count > 0)
        throw new Exception("Ramos sin especificacion de flores en producto: '" + newProduct.Name + "'");

      // One recipe component per source product, in the order the box lists them.
      foreach (IxbeRa.JalreRia.Products.BusinessEntities.Product sdkProduct in productBox.Products)
      {
        newProduct.RecipeComponents.Add(BuildProductComponent(sdkProduct));
      }

      return SaveProduct(newProduct, null);
    }

    /// <summary>
    /// New-model builder that returns an unsaved product; GetProduct saves it. ProductType starts
    /// with Id -1 as a marker that no type has been resolved yet, and IsCombo is always true on
    /// this path, even for single-product boxes.
    /// </summary>
    public Product GetNewModelProduct(ProductBox productBox)
    {

      DBManagerProducts dbManagerProducts = new DBManagerProducts(connectionString);

      Product newProduct = new Product();
      newProduct.RecipeComponents = new List<ThinRecipeComponent>();

      newProduct.ProductType = new ProductType();
      // The -1 is tested further down; if no built-in category is found the type falls back to the
      // old prefix rules.
      newProduct.ProductType.Id = -1;
      newProduct.IsCombo = true;

      currentProductBox = productBox;

      newProduct.Name = productBox.FlowerCode + productBox.VarietyCode + "-" + productBox.CcodCode;
      // IntegrationCode repeats the name, e.g. "ROSA-12", so both fields carry the same flower,
      // variety and content code.
      newProduct.IntegrationCode = productBox.FlowerCode + productBox.VarietyCode + "-" + productBox.CcodCode;

      // The category lookup uses only flower and variety codes, e.g. "ROSA" from the example
      // above. A missing category stops the build further down.
      newProduct.ProductCategory = GetProductCategory(productBox.FlowerCode + productBox.VarietyCode);

      // Only the box size code is filled in; any other box fields are left at their defaults.
      newProduct.Box = new ThinBox() { BoxCode = productBox.BoxSizeCode };

      // An AsStems value of "Y" or "y" sets DefaultPackUnit to 1; every other value sets 0.
      newProduct.DefaultPackUnit = productBox.AsStems.ToUpper() == "Y" ? 1 : 0;

      newProduct.LifeCycle = ProductLifeCycle.Unverified;

      //At first version this is an empty collection
      newProduct.ComboPropertyValues = new List<ComboPropertyValue>();

      //Parse Product Type (Bouquet Type I or BouquetType II, We first search for the gloabl category and then for the new ones in the ProductCategory table)
      if (newProduct.ProductCategory != null && newProduct.ProductCategory.Id >= 0)
      {
        int? predefinedProductCategoryId = null;
        // When the closest built-in category is null, ProductType keeps Id -1 and the prefix-based
        // fallback below decides the type.
        predefinedProductCategoryId = dbManagerProducts.GetClosestBuiltInProductCategory(newProduct.ProductCategory.Id);

        if (predefinedProductCategoryId != null)
        {
          ProductCategory predefinedProductType = dbManagerProducts.GetProductCategory(predefinedProductCategoryId.Value);

          newProduct.ProductType.Id = predefinedProductType.Id;
          newProduct.ProductType.Code = predefinedProductType.Code;
          newProduct.ProductType.Name = predefinedProductType.Name;
        }
      }
      else
      {
        // The error reports the first four characters of the name, e.g. "ROSA" for "ROSA-12";
        // names shorter than four characters are reported whole.
        string prefix = "";
        if (!string.IsNullOrEmpty(newProduct.Name) && newProduct.Name.Length >= 4)
        {
          prefix = newProduct.Name.Substring(0, 4);
        }
        else
        {
          prefix = newProduct.Name; // if not possible to identify prefix, prefix = 'Name'
        }

        throw new Exception("La categoria de producto '" + prefix + "' No está definida");
      }

      // Reached only when no built-in category matched, and it applies the same basket and prefix
      // rules as the old model.
      if (newProduct.ProductType.Id == -1)
      {
        //Quan es fa Basket, el producetTypeCode ve sense el Ccod i a más la caja es basket, aixi que h agestionem per crear un fals producttype 
        if (string.IsNullOrWhiteSpace(productBox.CcodCode))
        {
          newProduct.ProductType.Id = 4;
          newProduct.ProductType.Code = "BK";
          newProduct.ProductType.Name = "Bulk";
        }
        else
        {
          newProduct.ProductType = GetProductType(productBox.FlowerCode + productBox.VarietyCode);
        }
      }

      // This check runs after the category checks, so a box with both an unknown category and no
      // products reports the category error.
      if (productBox.Products == null || productBox.Products.Count == 0)
        throw new Exception("Caja sin detalle de ramos: '" + newProduct.Name + "'");

      //Test if all the components have Flowers
      List<IxbeRa.JalreRia.Products.BusinessEntities.Product> productsWithNoFlowers = productBox.Products.Where(item => item.Flowers == null || item.Flowers.Count == 0).ToList();
      if (productsWithNoFlowers != null && productsWithNoFlowers.Count > 0)
        throw new Exception("Ramos sin especificacion de flores en producto: '" + newProduct.Name + "'");

      // Each source product becomes one component built with the new-model rules for quantity,
      // pack and properties.
      foreach (IxbeRa.JalreRia.Products.BusinessEntities.Product sdkProduct in productBox.Products)
      {
        newProduct.RecipeComponents.Add(BuildNewModelProductComponent(sdkProduct));
      }

      // Not saved here; GetProduct may merge ids into it before SaveProduct runs.
      return newProduct;
    }

    /// <summary>
    /// Loads an already saved product by id without building or saving anything.
    /// </summary>
    public Product GetProduct(int ProductId)
    {
      DBManagerProducts dbManagerProducts = new DBManagerProducts(connectionString);
      return dbManagerProducts.GetProduct(ProductId);
    }

    /// <summary>
    /// Same lookup as GetProduct(int) but returns the thin form of the product.
    /// </summary>
    public ThinProduct GetThinProduct(int productId)
    {
      DBManagerProducts dbManagerProducts = new DBManagerProducts(connectionString);
      return dbManagerProducts.GetThinProduct(productId);
    }
    #endregion 

    #region Find The active Model of product Creation (0 both,1..2, parseing of products, 3..4 post save)

    /// <summary>
    /// Returns 0 when the settings row has no ActiveProductModel column, so a database without that
    /// column always uses the old path. If the column exists but holds DBNull, Convert.ToInt32
    /// throws InvalidCastException and construction fails.
    /// </summary>
    protected int GetActiveProductModel()
    {
      DBManagerSettings dbManagerWFSettings = new DBManagerSettings(connectionString);
      DataRow productsSettings = dbManagerWFSettings.GetProductsSettings();
      int ActiveProductModel = 0;

      if (!productsSettings.Table.Columns.Contains("ActiveProductModel"))
      {
        ActiveProductModel = 0;
      }
      else
      {
        ActiveProductModel = Convert.ToInt32(productsSettings["ActiveProductModel"]);
      }

      return ActiveProductModel;
    }

    #endregion

    #region Functions to build a WriteFlowers composite product from a JalreRia 3 product

    /// <summary>
    /// Function that returns a ProductComponent from a JalreRia 3 product. The recipe is built through this function.
    /// </summary>
    /// <param name="jalreRiaProductComponent">the gr.chia 3 product</param>
    /// <returns>The ThinReciComponente with it's built recipe</returns>
    protected ThinRecipeComponent BuildProductComponent(IxbeRa.JalreRia.Products.BusinessEntities.Product jalreriaProductComponent)
    {
      //1. Uses the product data in jalreRia 3, to build a composite product recipe
      if (jalreriaProductComponent.UnitsPerBox == null)
        throw new Exception("Unidades por caja no validas para la Sub-Receta'" + jalreriaProductComponent.Name + "'");

      // Single-product boxes skip this check because their quantity never uses StemsPerUnit.
      if (currentProductBox.Products.Count > 1)
      {
        if (jalreriaProductComponent.StemsPerUnit == null)
          throw new Exception("Informacion faltante de Tallos por ramo, no se puede obtener el empaque en ramos para '" + jalreriaProductComponent.Name + "'");
      }

      ThinRecipeComponent ProductComponent = new ThinRecipeComponent();
      ProductComponent.Recipe = BuildRecipe(jalreriaProductComponent);
      ProductComponent.SequenceNumber = jalreriaProductComponent.SequenceNumber;


      //Parsing of Groups or Ramos quantity in the created boxProduct.
      if (currentProductBox.Products.Count > 1)
      {
        if (jalreriaProductComponent.UnitOfMeasure == ProductUnitOfMeasure.Stems)
        {
          if (jalreriaProductComponent.StemsPerUnit.Value > 0)
          {
            // Units counted in stems are converted to bunches, e.g. 100 units with 10 stems per
            // unit give a quantity of 10; other units are used as given.
            ProductComponent.Quantity = jalreriaProductComponent.UnitsPerBox.Value / jalreriaProductComponent.StemsPerUnit.Value;
          }
          else
          {
            // A StemsPerUnit of 0 yields quantity 0 rather than dividing by zero.
            ProductComponent.Quantity = 0;
          }
        }
        else
        {
          ProductComponent.Quantity = jalreriaProductComponent.UnitsPerBox.Value;
        }
      }
      else
      {
        // BuildRecipe has already set Pack to the same UnitsPerBox value, so for single-product
        // boxes this assignment leaves Pack unchanged.
        ProductComponent.Recipe.Pack = jalreriaProductComponent.UnitsPerBox.Value;
      }

      ProductComponent.SequenceNumber = jalreriaProductComponent.SequenceNumber;
      

      return ProductComponent;
    }

    /// <summary>
    /// New-model component builder. It differs from BuildProductComponent in requiring StemsPerUnit
    /// whenever the unit is stems, even in a single-product box, in always computing Quantity, and
    /// in copying that Quantity into the recipe's Pack.
    /// </summary>
    protected ThinRecipeComponent BuildNewModelProductComponent(IxbeRa.JalreRia.Products.BusinessEntities.Product jalreriaProductComponent)
    {
      //1. Uses the product data in jalreRia 3, to build a composite product recipe
      if (jalreriaProductComponent.UnitsPerBox == null)
        throw new Exception("Unidades por caja no validas para la Sub-Receta'" + jalreriaProductComponent.Name + "'");

      // The condition covers both combos and stem-counted products, which is what lets the
      // division further down read StemsPerUnit.Value without a null check.
      if (currentProductBox.Products.Count > 1 || jalreriaProductComponent.UnitOfMeasure == ProductUnitOfMeasure.Stems)
      {
        if (jalreriaProductComponent.StemsPerUnit == null)
          throw new Exception("Informacion faltante de Tallos por ramo, no se puede obtener el empaque en ramos para '" + jalreriaProductComponent.Name + "'");
      }

      ThinRecipeComponent ProductComponent = new ThinRecipeComponent();
      ProductComponent.Recipe = BuildNewModelRecipe(jalreriaProductComponent);
      ProductComponent.SequenceNumber = jalreriaProductComponent.SequenceNumber;


      //Parsing of Groups or Ramos quantity in the created boxProduct.
      if (jalreriaProductComponent.UnitOfMeasure == ProductUnitOfMeasure.Stems)
      {
        // StemsPerUnit is checked for null above whenever the unit is stems, so it has a value
        // here.
        if (jalreriaProductComponent.StemsPerUnit.Value > 0)
        {
          // E.g. UnitsPerBox 100 and StemsPerUnit 25 give quantity 4; with non-stem units the
          // quantity is UnitsPerBox itself.
          ProductComponent.Quantity = jalreriaProductComponent.UnitsPerBox.Value / jalreriaProductComponent.StemsPerUnit.Value;
        }
        else
        {
          ProductComponent.Quantity = 0;
        }
      }
      else
      {
        ProductComponent.Quantity = jalreriaProductComponent.UnitsPerBox.Value;
      }

      // Overwrites the UnitsPerBox value that BuildNewModelRecipe put in Pack, so with the example
      // above Pack becomes 4 rather than 100.
      ProductComponent.Recipe.Pack = ProductComponent.Quantity;

      ProductComponent.SequenceNumber = jalreriaProductComponent.SequenceNumber;


      return ProductComponent;
    }



    /// <summary>
    /// Function used to build a product recipe based in a JalreRia 3 product
    /// </summary>
    /// <param name="jalreRiaProduct">A JalreRia product</param>
    /// <returns>A WriteFlower recipe (Unverified Recipe)</returns>
    protected Recipe BuildRecipe(IxbeRa.JalreRia.Products.BusinessEntities.Product jalreRiaProductComponent)
    {
      Recipe recipe = new Recipe();
      recipe.Season = new JalriNo.General.BusinessEntities.Season();

      recipe.ProductType = new ProductType();
      recipe.ProductType.Id = 0; // Default Bouquet
      recipe.ProductType.Code = "BQ";
      recipe.ProductType.Name = "Mix Bouquet";

      recipe.FlowerRecipe = new FlowerRecipe();
      recipe.FlowerRecipe.FlowerComponents = new List<ThinFlowerComponent>();
      recipe.HardgoodRecipe = new HardgoodRecipe();
      recipe.HardgoodRecipe.HardgoodComponents = new List<ThinHardgoodComponent>();
      recipe.Name = jalreRiaProductComponent.Name;
      recipe.CreatedBy = userFullName;
      recipe.Season.Id = 0;
      // UnitsPerBox was checked for null by the caller, so Value is safe to read here.
      recipe.Pack = jalreRiaProductComponent.UnitsPerBox.Value;

      //Parsing of the ProductComponent's Flowers.
      foreach (IxbeRa.JalreRia.Products.BusinessEntities.FlowerComponent jalreRiaFlowerComponent in jalreRiaProductComponent.Flowers)
      {
        // Each flower goes through BuildFlowerComponent, which throws when the flower cannot be
        // resolved or has neither stems nor grams, so one bad flower stops the whole product.
        recipe.FlowerRecipe.FlowerComponents.Add(BuildFlowerComponent(jalreRiaFlowerComponent));
      }

      //Parsing of the ProductComponent's Hardgoods
      foreach (IxbeRa.JalreRia.Products.BusinessEntities.HardgoodComponent jalreriaHardgoodComponent in jalreRiaProductComponent.Hardgoods)
      {
        // AddRange because a single source hardgood can come back as a group of existing hardgoods
        // or as an empty list when creation fails.
        recipe.HardgoodRecipe.HardgoodComponents.AddRange(BuildHardgoodComponent(jalreriaHardgoodComponent));
      }

      //If there are no Hardgoods set in JalreRia 3. Adds the default Sleeve
      if (recipe.HardgoodRecipe.HardgoodComponents.Count == 0)
      {
        // BuildDefaultHardgoodComponent returns an empty list when no "DEF" sleeve exists, so a
        // recipe can still end up with no hardgoods.
        recipe.HardgoodRecipe.HardgoodComponents.AddRange(BuildDefaultHardgoodComponent());
      }
      return recipe;
    }

    /// <summary>
    /// New-model recipe builder. On top of BuildRecipe it marks the recipe Unverified, reads recipe
    /// properties from special comments, builds flowers sorted by their sequence number, and
    /// renumbers hardgoods by position.
    /// </summary>
    protected Recipe BuildNewModelRecipe(IxbeRa.JalreRia.Products.BusinessEntities.Product jalreRiaProductComponent)
    {
      Recipe recipe = new Recipe();
      recipe.Season = new JalriNo.General.BusinessEntities.Season();

      recipe.ProductType = new ProductType();
      recipe.ProductType.Id = 0; // Default Bouquet
      recipe.ProductType.Code = "BQ";
      recipe.ProductType.Name = "Mix Bouquet";
      recipe.LifeCycle = ProductLifeCycle.Unverified;

      // Properties are built before flowers and hardgoods and carry RecipeId -1 until the recipe
      // is saved.
      recipe.RecipePropertyValues = BuildRecipeProperties(jalreRiaProductComponent);

      recipe.FlowerRecipe = new FlowerRecipe();
      recipe.FlowerRecipe.FlowerComponents = new List<ThinFlowerComponent>();
      recipe.HardgoodRecipe = new HardgoodRecipe();
      recipe.HardgoodRecipe.HardgoodComponents = new List<ThinHardgoodComponent>();
      recipe.Name = jalreRiaProductComponent.Name;
      recipe.CreatedBy = userFullName;
      recipe.Season.Id = 0;
      recipe.Pack = jalreRiaProductComponent.UnitsPerBox.Value;

      // Sorting by SequenceNumber makes the built flower list follow the source sequence even when
      // the source lists flowers out of order; MergeProducts later matches flowers by these
      // numbers.
      List<IxbeRa.JalreRia.Products.BusinessEntities.FlowerComponent> flowerComponents = jalreRiaProductComponent.Flowers.OrderBy(item => item.SequenceNumber).ToList();

      //Parsing of the ProductComponent's Flowers.
      foreach (IxbeRa.JalreRia.Products.BusinessEntities.FlowerComponent jalreRiaFlowerComponent in flowerComponents)
      {
        recipe.FlowerRecipe.FlowerComponents.Add(BuildNewModelFlowerComponent(jalreRiaFlowerComponent));
      }

      //Parsing of the ProductComponent's Hardgoods
      foreach (IxbeRa.JalreRia.Products.BusinessEntities.HardgoodComponent jalreriaHardgoodComponent in jalreRiaProductComponent.Hardgoods)
      {
        // Existing hardgoods get recipe properties from BuildHardgoodRecipeProperties; newly
        // created ones come back from CreateHardgoodComponents without any.
        recipe.HardgoodRecipe.HardgoodComponents.AddRange(BuildNewModelHardgoodComponent(jalreriaHardgoodComponent));
      }

      //If there are no Hardgoods set in JalreRia 3. Adds the default Sleeve
      if (recipe.HardgoodRecipe.HardgoodComponents.Count == 0)
      {
        recipe.HardgoodRecipe.HardgoodComponents.AddRange(BuildDefaultHardgoodComponent());
      }

      //Reordering of the hardgoods
      if (recipe.HardgoodRecipe.HardgoodComponents.Count > 0)
      {
        // Every hardgood, including the default sleeve that has no sequence of its own, is
        // numbered by position, e.g. source sequences 3 and 7 become 1 and 2. MergeProducts
        // matches hardgood components by these positional numbers.
        for (int i = 0; i < recipe.HardgoodRecipe.HardgoodComponents.Count; i++)
        {
          recipe.HardgoodRecipe.HardgoodComponents.ElementAt(i).SequenceNumber = i + 1;
        }
      }

      return recipe;
    }


    /// <summary>
    /// Function used to build recipe property values from the special comments of a JalreRia 3 product
    /// </summary>
    /// <param name="jalreRiaProductComponent">A JalreRia 3 product</param>
    /// <returns>The recipe property values found in the special comments</returns>
    protected List<RecipePropertyValue> BuildRecipeProperties(IxbeRa.JalreRia.Products.BusinessEntities.Product jalreRiaProductComponent)
    {
      DBManagerProducts dbManagerProducts = new DBManagerProducts(connectionString);
      List<RecipeProperty> recipeProperties = dbManagerProducts.GetRecipeProperties();
      List<RecipePropertyValue> recipePropertyValues = new List<RecipePropertyValue>();

      int sequenceNumber = 1;
      foreach (RecipeProperty property in recipeProperties)
      {
        IxbeRa.JalreRia.Products.BusinessEntities.SpecialComment propertySpecialComment
          = jalreRiaProductComponent.SpecialComments.Where(p => p.Type.ToLower() == property.Name.ToLower()).FirstOrDefault();

        if (propertySpecialComment != null)
        {
          recipePropertyValues.Add(new RecipePropertyValue()
          {
            RecipeId = -1,
            RecipeProperty = property,
            SequenceNumber = sequenceNumber,
            Value = propertySpecialComment.Value
          });
          sequenceNumber++;
        }
      }

      return recipePropertyValues;
    }
    /// <summary>
    /// Function used to build flower components based on JalreRia 3 flower components
    /// </summary>
    /// <param name="jalreRiaFlowerComponent">A JalreRia 3 flower component</param>
    /// <returns>A WriteFlowers flower component with an unverified flower</returns>
    protected ThinFlowerComponent BuildFlowerComponent(IxbeRa.JalreRia.Products.BusinessEntities.FlowerComponent jalreRiaFlowerComponent)
    {
      DBManagerFlowers dbManagerFlowers = new DBManagerFlowers(connectionString);
      DBManagerProducts dbManagerProduct = new DBManagerProducts(connectionString);
      DBManagerGeneral dbManagerGeneral = new DBManagerGeneral(connectionString);

      ThinFlowerComponent flowerComponent = new ThinFlowerComponent();

      Flower flower = null;
      String AliasintegrationCode = null;

      string integrationCode = jalreRiaFlowerComponent.FlowerCode + jalreRiaFlowerComponent.FlowerColorCode;

      if (FlowerSpecificationSource == TVSalesController.FlowerSpecificationSourceEnum.Bridezo)
      {
        //First we try to look in the Dictionary (Table) in the DB        
        AliasintegrationCode = dbManagerFlowers.GetJalreRiaFlowersDictionaryException(integrationCode);
        flower = dbManagerFlowers.GetFlowerFromJalreRiaIntegrationCode(integrationCode);
        if (flower == null && AliasintegrationCode != null)
        {
          flower = dbManagerFlowers.GetFlowerFromJalreRiaIntegrationCode(AliasintegrationCode);
        }


      }

      else if (FlowerSpecificationSource == TVSalesController.FlowerSpecificationSourceEnum.StandardCodes)
      {
        // A missing Specification throws even when the "GR"/"UK" code type exists. If that code
        // type is missing, no lookup runs and the flower stays null, which ends in the not-found
        // exception.
        StandardCodeType standardCodeTypeGR = dbManagerGeneral.GetStandardCodeTypeByCode("GR", "UK");
        if (jalreRiaFlowerComponent.Specification == null)
          throw new Exception("La Flor '" + integrationCode + "' No puede obtenerse debido a que no tiene especificaciones (Revisar JalreRia DB).");

        string flowerTypeCode = jalreRiaFlowerComponent.Specification.FlowerType;
        string flowerColorCode = jalreRiaFlowerComponent.Specification.FlowerColor;
        string flowerVarietyCode = jalreRiaFlowerComponent.Specification.FlowerVariety;
        string flowerGradeCode = jalreRiaFlowerComponent.Specification.FlowerGrade;

        if (standardCodeTypeGR != null)
        {
          flower = dbManagerFlowers.GetFlowerFromStandardCodes(standardCodeTypeGR, flowerTypeCode, flowerColorCode, flowerVarietyCode, flowerGradeCode);
        }
      }

      //If a flower is found
      if (flower != null)
      {
        // The lookup by grams needs a variety id, so a flower without variety gets a placeholder
        // variety with Id -1. This placeholder is written onto the returned Flower object itself.
        if (flower.Variety == null)
        {
          flower.Variety = new ThinFlowerVariety();
          flower.Variety.Id = -1;
        }

        flowerComponent.ModifiedBy = userFullName;
        flowerComponent.CreatedBy = userFullName;

        flowerComponent.Flower = flower;

        //1st we test if the JalreRia has specified stems per flower
        if (jalreRiaFlowerComponent.StemsPerBunch > 0)
        {
          flowerComponent.Quantity = jalreRiaFlowerComponent.StemsPerBunch;
        }
        //2nd we test if the JalreRia has specified weight per flower
        else if (jalreRiaFlowerComponent.Weight != null && jalreRiaFlowerComponent.Weight > 0)
        {
          // Stems are read from the database for the flower type, variety and weight taken as a
          // whole number of grams; StemsPerBunch, when positive, always takes precedence over
          // this.
          flowerComponent.Quantity = dbManagerProduct.GetFlowerStemsPerBunchByFlowerAndGrams(flower.Type.Id, flower.Variety.Id, Convert.ToInt32(jalreRiaFlowerComponent.Weight));
          if (flowerComponent.Quantity <= 0)
            throw new Exception("Imposible obtener los tallos a partir de los Gramos para la flor '" + integrationCode + "'.");
        }
        else
        {
          throw new Exception("No se han especificado tallos o Gramos para la flor '" + integrationCode + "'.");
        }
      }
      else
      {
        if (FlowerSpecificationSource == TVSalesController.FlowerSpecificationSourceEnum.Bridezo)
        {
          throw new Exception("La Flor '" + integrationCode + "' No se encontro en el Diccionario.");
        }
        else if (FlowerSpecificationSource == TVSalesController.FlowerSpecificationSourceEnum.StandardCodes)
        {
          throw new Exception("La Flor '" + integrationCode + "' No pudo ser obtenida desde Standard Codes.");
        }
      }
      return flowerComponent;
    }


    /// <summary>
    /// New-model flower builder. It additionally rejects a component with an empty flower or colour
    /// code before any lookup, copies the sequence number, and attaches properties, conditions and
    /// substitutions. When the weight path is used it also stores the weight as GramsPerStem.
    /// </summary>
    protected ThinFlowerComponent BuildNewModelFlowerComponent(IxbeRa.JalreRia.Products.BusinessEntities.FlowerComponent jalreRiaFlowerComponent)
    {
      DBManagerFlowers dbManagerFlowers = new DBManagerFlowers(connectionString);
      DBManagerProducts dbManagerProduct = new DBManagerProducts(connectionString);
      DBManagerGeneral dbManagerGeneral = new DBManagerGeneral(connectionString);

      ThinFlowerComponent flowerComponent = new ThinFlowerComponent();

      Flower flower = null;
      String AliasintegrationCode = null;
      // The message identifies the flower by sequence number because no integration code can be
      // built without both codes.
      if (string.IsNullOrEmpty(jalreRiaFlowerComponent.FlowerCode) || string.IsNullOrEmpty(jalreRiaFlowerComponent.FlowerColorCode))
        throw new Exception("La Flor " + jalreRiaFlowerComponent.SequenceNumber + " No puede obtenerse debido a que no tiene especificaciones Flor-Color (Revisar JalreRia DB).");

      string integrationCode = jalreRiaFlowerComponent.FlowerCode + jalreRiaFlowerComponent.FlowerColorCode;

      if (FlowerSpecificationSource == TVSalesController.FlowerSpecificationSourceEnum.Bridezo)
      {
        //First we try to look in the Dictionary (Table) in the DB        
        AliasintegrationCode = dbManagerFlowers.GetJalreRiaFlowersDictionaryException(integrationCode);
        // Same dictionary fallback as the old builder: the alias is tried only when the code
        // itself has no flower.
        flower = dbManagerFlowers.GetFlowerFromJalreRiaIntegrationCode(integrationCode);
        if (flower == null && AliasintegrationCode != null)
        {
          flower = dbManagerFlowers.GetFlowerFromJalreRiaIntegrationCode(AliasintegrationCode);
        }
      }

      else if (FlowerSpecificationSource == TVSalesController.FlowerSpecificationSourceEnum.StandardCodes)
      {
        StandardCodeType standardCodeTypeGR = dbManagerGeneral.GetStandardCodeTypeByCode("GR", "UK");
        if (jalreRiaFlowerComponent.Specification == null)
          throw new Exception("La Flor '" + integrationCode + "' No puede obtenerse debido a que no tiene especificaciones (Revisar JalreRia DB).");

        string flowerTypeCode = jalreRiaFlowerComponent.Specification.FlowerType;
        string flowerColorCode = jalreRiaFlowerComponent.Specification.FlowerColor;
        string flowerVarietyCode = jalreRiaFlowerComponent.Specification.FlowerVariety;
        string flowerGradeCode = jalreRiaFlowerComponent.Specification.FlowerGrade;

        if (standardCodeTypeGR != null)
        {
          flower = dbManagerFlowers.GetFlowerFromStandardCodes(standardCodeTypeGR, flowerTypeCode, flowerColorCode, flowerVarietyCode, flowerGradeCode);
        }
      }

      //If a flower is found
      if (flower != null)
      {
        if (flower.Variety == null)
        {
          flower.Variety = new ThinFlowerVariety();
          flower.Variety.Id = -1;
        }

        flowerComponent.ModifiedBy = userFullName;
        flowerComponent.CreatedBy = userFullName;

        flowerComponent.Flower = flower;
        // This sequence number orders the flower list in BuildNewModelRecipe and is the key
        // MergeProducts uses to carry over saved flower component ids.
        flowerComponent.SequenceNumber = Convert.ToInt32(jalreRiaFlowerComponent.SequenceNumber);

        //Flower Recipe Properties, Substitution and Conditions parsing
        flowerComponent.FlowerRecipePropertyValues = BuildFlowerRecipeProperties(jalreRiaFlowerComponent);
        flowerComponent.FlowerRecipeConditions = BuildFlowerRecipeConditions(jalreRiaFlowerComponent);
        flowerComponent.FlowerRecipeSubstitutions = BuildFlowerRecipeSubstitution(jalreRiaFlowerComponent);

        //1st we test if the JalreRia has specified stems per flower
        if (jalreRiaFlowerComponent.StemsPerBunch > 0)
        {
          flowerComponent.Quantity = jalreRiaFlowerComponent.StemsPerBunch;
        }
        //2nd we test if the JalreRia has specified weight per flower
        else if (jalreRiaFlowerComponent.Weight != null && jalreRiaFlowerComponent.Weight > 0)
        {
          // GramsPerStem is set only on the weight path; when StemsPerBunch is positive it stays
          // at its default.
          flowerComponent.GramsPerStem = Convert.ToInt32(jalreRiaFlowerComponent.Weight);
          flowerComponent.Quantity = dbManagerProduct.GetFlowerStemsPerBunchByFlowerAndGrams(flower.Type.Id, flower.Variety.Id, Convert.ToInt32(jalreRiaFlowerComponent.Weight));
          if (flowerComponent.Quantity <= 0)
            throw new Exception("Imposible obtener los tallos a partir de los Gramos para la flor '" + integrationCode + "'.");
        }
        else
        {
          throw new Exception("No se han especificado tallos o Gramos para la flor '" + integrationCode + "'.");
        }
      }
      else
      {
        if (FlowerSpecificationSource == TVSalesController.FlowerSpecificationSourceEnum.Bridezo)
        {
          throw new Exception("La Flor '" + integrationCode + "' No se encontro en el Diccionario.");
        }
        else if (FlowerSpecificationSource == TVSalesController.FlowerSpecificationSourceEnum.StandardCodes)
        {
          throw new Exception("La Flor '" + integrationCode + "' No pudo ser obtenida desde Standard Codes.");
        }
      }
      return flowerComponent;
    }

    /// <summary>
    /// Function that returns flower recipe properties
    /// </summary>
    protected List<FlowerRecipePropertyValue> BuildFlowerRecipeProperties(IxbeRa.JalreRia.Products.BusinessEntities.FlowerComponent jalreRiaFlowerComponent)
    {
      DBManagerProducts dbManagerProducts = new DBManagerProducts(connectionString);
      List<FlowerRecipeProperty> flowerRecipeProperties = dbManagerProducts.GetFlowerRecipeProperties();
      List<FlowerRecipePropertyValue> flowerRecipePropertyValues = new List<FlowerRecipePropertyValue>();

      int sequenceNumber = 1;
      foreach (FlowerRecipeProperty property in flowerRecipeProperties)
      {
        IxbeRa.JalreRia.Products.BusinessEntities.SpecialComment propertySpecialComment
          = jalreRiaFlowerComponent.ExtendedProperties.Where(p => p.Type.ToLower() == property.Name.ToLower()).FirstOrDefault();

        if (propertySpecialComment != null)
        {
          flowerRecipePropertyValues.Add(new FlowerRecipePropertyValue()
          {
            FlowerRecipeId = -1,
            FlowerRecipeProperty = property,
            SequenceNumber = sequenceNumber,
            Value = propertySpecialComment.Value
          });
          sequenceNumber++;
        }
      }

      return flowerRecipePropertyValues;
    }
    /// <summary>
    /// Functions that builds flower recipe coniditons
    /// </summary>
    protected List<FlowerRecipeCondition> BuildFlowerRecipeConditions(IxbeRa.JalreRia.Products.BusinessEntities.FlowerComponent jalreRiaFlowerComponent)
    {
      return new List<FlowerRecipeCondition>();
    }
    /// <summary>
    /// Function that builds flower recipe substitution
    /// </summary>
    protected List<FlowerRecipeSubstitution> BuildFlowerRecipeSubstitution(IxbeRa.JalreRia.Products.BusinessEntities.FlowerComponent jalreRiaFlowerComponent)
    {
      DBManagerProducts dbManagerProducts = new DBManagerProducts(connectionString);
      DBManagerFlowers dbManagerFlowers = new DBManagerFlowers(connectionString);
      DBManagerGeneral dbManagerGeneral = new DBManagerGeneral(connectionString);
      List<FlowerRecipeSubstitution> flowerRecipeSubstitutionList = new List<FlowerRecipeSubstitution>();
      StandardCodeType grStdCdeTypeComm = dbManagerGeneral.GetStandardCodeTypeByCode("QN", "COMM");
      List<String> flowerIntegrationCodes = new List<String>();
      int sequenceNumber = 1;

      // Checked before any alternative is read, so a missing "COMM" code type fails even flowers
      // that have no substitutes.
      if (grStdCdeTypeComm == null)
        throw new Exception("El tipo de codigos 'COMM' del estandar 'QN' no está definido.");

      if (!string.IsNullOrEmpty(jalreRiaFlowerComponent.FlowerCode1) && !string.IsNullOrEmpty(jalreRiaFlowerComponent.FlowerColorCode1))
      {
        flowerIntegrationCodes.Add(jalreRiaFlowerComponent.FlowerCode1.Trim() + jalreRiaFlowerComponent.FlowerColorCode1.Trim());
      }
      if (!string.IsNullOrEmpty(jalreRiaFlowerComponent.FlowerCode2) && !string.IsNullOrEmpty(jalreRiaFlowerComponent.FlowerColorCode2))
      {
        flowerIntegrationCodes.Add(jalreRiaFlowerComponent.FlowerCode2.Trim() + jalreRiaFlowerComponent.FlowerColorCode2.Trim());
      }
      if (!string.IsNullOrEmpty(jalreRiaFlowerComponent.FlowerCode3) && !string.IsNullOrEmpty(jalreRiaFlowerComponent.FlowerColorCode3))
      {
        flowerIntegrationCodes.Add(jalreRiaFlowerComponent.FlowerCode3.Trim() + jalreRiaFlowerComponent.FlowerColorCode3.Trim());
      }


      // Sequence numbers follow slot order among the filled slots, e.g. slots 1 and 3 filled give
      // numbers 1 and 2. IntegrationCode keeps the original code even when the alias found the
      // flower.
      foreach (String integrationCode in flowerIntegrationCodes)
      {
        String AliasintegrationCode = dbManagerFlowers.GetJalreRiaFlowersDictionaryException(integrationCode);
        Flower flower = dbManagerFlowers.GetFlowerFromJalreRiaIntegrationCode(integrationCode, grStdCdeTypeComm);
        if (flower == null && AliasintegrationCode != null)
        {
          flower = dbManagerFlowers.GetFlowerFromJalreRiaIntegrationCode(AliasintegrationCode, grStdCdeTypeComm);
        }

        if (flower != null)
        {
          flowerRecipeSubstitutionList.Add(new FlowerRecipeSubstitution()
          {
            FlowerType = flower.Type,
            FlowerColor = flower.Color,
            FlowerGrade = flower.Grade,
            FlowerVariety = flower.Variety,
            SequenceNumber = sequenceNumber,
            IntegrationCode = integrationCode
          });
          sequenceNumber++;
        }
        else
          throw new Exception("La flor '" + integrationCode + "' usada en la sustitucion no se encuentra en el diccionario");
      }
      return flowerRecipeSubstitutionList;
    }

    /// <summary>
    /// This function returns the list of products for the matching gr.chia3 hardgood component with a count
    /// (Composite hardgood)
    /// </summary>
    protected List<ThinHardgoodComponent> BuildHardgoodComponent(IxbeRa.JalreRia.Products.BusinessEntities.HardgoodComponent jalreRiaHardgoodComponent)
    {
      List<ThinHardgoodComponent> hardgoodComponentRecipe = new List<ThinHardgoodComponent>();
      ThinHardgoodComponent ThinHardgoodComponent = new ThinHardgoodComponent();
      ThinHardgood thinHardgood = null;
      DBManagerHardgoods dbManagerHardgoods = new DBManagerHardgoods(connectionString);

      string hardgoodType = jalreRiaHardgoodComponent.Type.ToString().ToLower();

      //Se busca el hardgood por el codigo que viene en la caja de JalreRia, que debería ser el del proveedor.
      thinHardgood = dbManagerHardgoods.GetThinHardgoodFromVendorCode(jalreRiaHardgoodComponent.Code, hardgoodType);

      if (thinHardgood != null)
      {

        ThinHardgoodComponent.SequenceNumber = Convert.ToInt32(jalreRiaHardgoodComponent.SequenceNumber);
        ThinHardgoodComponent.Hardgood = thinHardgood;
        // The quantity is copied as a decimal and the sequence number converted to int. The group
        // result from GetHardgoodsCombo takes its quantities and numbers from the database
        // instead.
        ThinHardgoodComponent.Quantity = (decimal)jalreRiaHardgoodComponent.Quantity;
        hardgoodComponentRecipe.Add(ThinHardgoodComponent);
      }
      else
      {
        //Si no se encuentra, se busca como grupo antiguo cuyo nombre debería ser el viene de JalreRia. Es de desear que esto no se de.

        hardgoodComponentRecipe = dbManagerHardgoods.GetHardgoodsCombo(jalreRiaHardgoodComponent.Code, hardgoodType);
      }

      if (hardgoodComponentRecipe == null || hardgoodComponentRecipe.Count == 0)
      {
        //Si no se encontro ni el combo ni el hardgood se crean los componentes correspondientes
        hardgoodComponentRecipe = CreateHardgoodComponents(jalreRiaHardgoodComponent);
      }
      return hardgoodComponentRecipe;
    }

    /// <summary>
    /// New-model hardgood builder with two tiers: an existing hardgood by vendor code, else
    /// creation. It never consults combo groups, and only an existing hardgood gets recipe property
    /// values.
    /// </summary>
    protected List<ThinHardgoodComponent> BuildNewModelHardgoodComponent(IxbeRa.JalreRia.Products.BusinessEntities.HardgoodComponent jalreRiaHardgoodComponent)
    {
      List<ThinHardgoodComponent> hardgoodComponentRecipe = new List<ThinHardgoodComponent>();
      ThinHardgoodComponent ThinHardgoodComponent = new ThinHardgoodComponent();
      ThinHardgood thinHardgood = null;
      DBManagerHardgoods dbManagerHardgoods = new DBManagerHardgoods(connectionString);

      string hardgoodType = jalreRiaHardgoodComponent.Type.ToString().ToLower();

      //Se busca el hardgood por el codigo que viene en la caja de JalreRia, que debería ser el del proveedor.
      thinHardgood = dbManagerHardgoods.GetThinHardgoodFromVendorCode(jalreRiaHardgoodComponent.Code, hardgoodType);

      if (thinHardgood != null)
      {

        ThinHardgoodComponent.SequenceNumber = Convert.ToInt32(jalreRiaHardgoodComponent.SequenceNumber);
        ThinHardgoodComponent.Hardgood = thinHardgood;
        ThinHardgoodComponent.Quantity = (decimal)jalreRiaHardgoodComponent.Quantity;
        ThinHardgoodComponent.HardgoodRecipePropertyValues = BuildHardgoodRecipeProperties(jalreRiaHardgoodComponent);
        hardgoodComponentRecipe.Add(ThinHardgoodComponent);
      }

      if (hardgoodComponentRecipe == null || hardgoodComponentRecipe.Count == 0)
      {
        //Si no se encontro el hardgood se crean los componentes correspondientes
        hardgoodComponentRecipe = CreateHardgoodComponents(jalreRiaHardgoodComponent);
      }
      return hardgoodComponentRecipe;
    }

    /// <summary>
    /// Function that gets a default sleeve if no sleeve has been set in JalreRia 3
    /// </summary>
    /// <returns>A default sleeve</returns>
    protected List<ThinHardgoodComponent> BuildDefaultHardgoodComponent()
    {
      List<ThinHardgoodComponent> hardgoodComponentRecipe = new List<ThinHardgoodComponent>();
      ThinHardgoodComponent ThinHardgoodComponent = new ThinHardgoodComponent();
      ThinHardgood thinHardgood = null;
      DBManagerHardgoods dbManagerHardgoods = new DBManagerHardgoods(connectionString);

      //Se busca el sleeve por defecto por el codigo de proveedor 'DEF'
      thinHardgood = dbManagerHardgoods.GetThinHardgoodFromVendorCode("DEF", "Sleeve");

      if (thinHardgood != null)
      {
        ThinHardgoodComponent.Hardgood = thinHardgood;
        ThinHardgoodComponent.Quantity = 1;
        hardgoodComponentRecipe.Add(ThinHardgoodComponent);
      }

      if (hardgoodComponentRecipe == null || hardgoodComponentRecipe.Count == 0)
      {
        hardgoodComponentRecipe = new List<ThinHardgoodComponent>();
      }
      return hardgoodComponentRecipe;
    }

    /// <summary>
    /// Function that parses the harggood recipe valued properties
    /// </summary>
    protected List<HardgoodRecipePropertyValue> BuildHardgoodRecipeProperties(IxbeRa.JalreRia.Products.BusinessEntities.HardgoodComponent jalreRiaHardgoodComponent)
    {
      DBManagerHardgoods dbManagerHardgoods = new DBManagerHardgoods(connectionString);
      DBManagerProducts dbManagerProducts = new DBManagerProducts(connectionString);

      List<HardgoodRecipeProperty> hardgoodRecipeProperties = dbManagerProducts.GetHardgoodRecipeProperties();
      List<HardgoodRecipePropertyValue> hardgoodRecipePropertyValues = new List<HardgoodRecipePropertyValue>();

      string hardgoodType = "";
      int sequenceNumber = 1;

      if(jalreRiaHardgoodComponent.Type == IxbeRa.JalreRia.Products.BusinessEntities.HardgoodType.Label || jalreRiaHardgoodComponent.Type == IxbeRa.JalreRia.Products.BusinessEntities.HardgoodType.Other || jalreRiaHardgoodComponent.Type == IxbeRa.JalreRia.Products.BusinessEntities.HardgoodType.Bridezo)
      {
        hardgoodType = "Other";

      }else{

        hardgoodType = jalreRiaHardgoodComponent.Type.ToString();
      }
      
      List<HardgoodRecipeProperty> properties = hardgoodRecipeProperties.Where(item => item.HardgoodType == hardgoodType &&
        item.HardgoodSubType.Replace(" ", "") == jalreRiaHardgoodComponent.Type.ToString()).ToList();

      foreach (HardgoodRecipeProperty property in properties)
      {
        IxbeRa.JalreRia.Products.BusinessEntities.SpecialComment jalreriaSpecialComment = jalreRiaHardgoodComponent.ExtendedProperties.Where(item => item.Type == property.Name).FirstOrDefault();
        if (jalreriaSpecialComment != null)
        {
          hardgoodRecipePropertyValues.Add(new HardgoodRecipePropertyValue()
          {
            HardgoodRecipeId = -1,
            SequenceNumber = sequenceNumber,
            HardgoodRecipeProperty = property,
            Value = jalreriaSpecialComment.Value
          });
          sequenceNumber++;
        }
      }

      return hardgoodRecipePropertyValues;
    }
    #endregion

    #region Product Persistence
    /// <summary>
    /// This function saves the new product in the WriteFlowersDB
    /// </summary>
    protected Product SaveProduct(Product product, int? orderLineId)
    {
      DBManagerSales dbManagerSales = new DBManagerSales(connectionString);
      DBManagerSettings dbManagerSettings = new DBManagerSettings(connectionString);

      //Se comprueba que se acepte o no sustitución de productos dependiendo del valor de la propiedad de la pantalla de Settings
      Boolean allowProductSubstitution = false;

      // The cast to bool throws when the setting is DBNull or not a boolean, so the setting must
      // be filled in for any product to be saved.
      if ((bool)DBManagerSettings.GetSalesSettings()["AllowProductSubstitution"])
      {
        allowProductSubstitution = true;
      }

      string runningProcessUser = dbManagerSales.GetRunningOrderLineProductsSustitutionProcesses();

      //Nos aseguramos de desbloquear el proceso en la BD si hay algún error (generalmente por error en los datos de la caja)
      if (runningProcessUser == null || runningProcessUser.Trim() == "")
      {

        if (orderLineId == null)
          orderLineId = -1;
        int? sustidProcessId = null;

        if (allowProductSubstitution)
        {
          // "OrderReader" is stored as the process owner, and the returned id is what the finally
          // block uses to close this process.
          sustidProcessId = dbManagerSales.InsertOrderLineProductsSustitutionProcesses(orderLineId.Value, "OrderReader");
        }

        try
        {

          if (activeProductModel == 0) //Old product creation
          {
            return SaveOldModelProduct(product);
          }
          else
          {
            // The model is the one read at construction, so building and saving always follow the
            // same model within one instance.
            return SaveNewModelProduct(product);
          }
        }
        catch (Exception ex)
        {
          throw ex; //We just need to enforce the finally statement
        }
        finally
        {
          if (allowProductSubstitution && sustidProcessId != null)
            dbManagerSales.UpdateOrderLineProductsSustitutionProcesses(sustidProcessId.Value);
        }
      }
      else
      {
        throw new Exception("Bloqueado por sustitución del producto en otra instancia de JalriNo por el usuario " + runningProcessUser.Trim());
      }
    }

    /// <summary>
    /// Old-model save. Each component's recipe is inserted; when the database reports an equal
    /// recipe, through an out id or an ExistingProductException, the component adopts that recipe's
    /// id. The exception is when another component of this same product already holds that id, in
    /// which case a fresh unverified copy is inserted so two components do not share one recipe.
    /// Combos are then saved and reloaded; single-recipe products are reloaded by their recipe id.
    /// </summary>
    protected Product SaveOldModelProduct(Product product)
    {
      int existentRecipeId = -1;

      DBManagerProducts dbManagerProducts = new DBManagerProducts(connectionString);

      product.CreatedBy = userFullName;

      foreach (ThinRecipeComponent recipeComponent in product.RecipeComponents)
      {
        int? equalsRecipeId = -1;
        Recipe recipeClone = new Recipe();
        try
        {
          //I save the product's recipe and gets the sequence number + id
          recipeClone = dbManagerProducts.InsertRecipe(recipeComponent.Recipe, null, out equalsRecipeId);
          //Si se lanza la excepcion que se trata, pero en la inserción se ha encontrado
          //un registro que se marco con el flag isverified=0 (no verificado), en tal caso el procedimiento retorna la excepcion ExistingProductException, pero en lugar
          //de devolver el ExistenteId a '-1' se devuelve el equalsRecipeId con el valor de la Id de la receta, pero sin indicar la existencia de recetas equals.
          //En este caso lo que se debe hacer es no realizar la excepción, sino modificar la LifePsycleId de la receta en cuestión de '0' a '1'

          if (recipeClone == null && equalsRecipeId != null && (equalsRecipeId != -1))
          {
            // Components handled earlier in this loop already hold saved recipes, so a match here
            // means an earlier component of this product uses the same recipe.
            ThinRecipeComponent equalRecipeComponent = product.RecipeComponents.Where(item => item.Recipe.Id == equalsRecipeId.Value).FirstOrDefault();
            //Si no hay duplicados, se entiende que no se produce esta situación, entonces se lanza la excepción.
            if (equalRecipeComponent != null)
            {
              recipeComponent.Recipe.Id = -1;
              recipeComponent.Recipe.LifeCycle = ProductLifeCycle.Unverified;
              recipeComponent.Recipe = dbManagerProducts.InsertRecipe(recipeComponent.Recipe, null, out equalsRecipeId);
            }
            else
            {
              recipeComponent.Recipe.Id = equalsRecipeId.Value;
            }
          }
          else
          {

            // The component keeps a deep copy of the saved recipe, which carries the ids assigned
            // on insert and is what the duplicate checks later in the loop compare against.
            recipeComponent.Recipe = (Recipe)recipeClone.DeepClone();
          }
        }
        catch (Exception e)
        {
          //1st - verification of the receipe existence
          if (e.GetType().Equals(typeof(ExistingProductException)))
          {
            // Same duplicate rule as the null-return branch: reuse the existing recipe id unless a
            // component of this product already uses it.
            existentRecipeId = ((ExistingProductException)e).ExistentProductId;

            //En caso de que el producto exista
            //se debe crear a partir de la caja sobre la misma línea de caja, 
            //solo se crea una unica relación entre el producto y la cabecera de caja para el producto, que identifica que es creado
            //a partir de la reglada en el 'reader' de pedidos

            ThinRecipeComponent equalRecipeComponent = product.RecipeComponents.Where(item => item.Recipe.Id == existentRecipeId).FirstOrDefault();
            //Si no hay duplicados, se entiende que no se produce esta situación, entonces se lanza la excepción.
            if (equalRecipeComponent != null)
            {
              recipeComponent.Recipe.Id = -1;
              recipeComponent.Recipe.LifeCycle = ProductLifeCycle.Unverified;
              recipeComponent.Recipe = dbManagerProducts.InsertRecipe(recipeComponent.Recipe, null, out equalsRecipeId);
            }
            else
            {
              recipeComponent.Recipe.Id = existentRecipeId;
            }

          }
          else
          {
            // Any other insert error stops the save and propagates out through SaveProduct, whose
            // finally still releases the substitution process.
            throw e;
          }
        }
      }


      if (product.IsCombo)
      {
        int? existentComboProductId = -1;
        Product comboProductClone = new Product();
        try
        {
          // ModifiedBy is set only when the product already has an id other than -1.
          if (product.Id != -1)
          {
            product.ModifiedBy = this.userFullName;
          }
          //Hay que insertar o updatear el registro de WFProdProduct
          comboProductClone = dbManagerProducts.SaveProductCombo(product, null, out existentComboProductId);

          // A null result with an existing id means an equal combo is already stored, so the
          // product takes that id; otherwise it is replaced by a deep copy of the saved combo.
          if (comboProductClone == null && existentComboProductId != null && existentComboProductId.Value != -1)
          {
            product.Id = existentComboProductId.Value;
          }
          else
          {
            product = (Product)comboProductClone.DeepClone();
          }
        }
        catch (Exception e)
        {
          if (e.GetType().Equals(typeof(ExistingProductException)))
          {
            product.Id = ((ExistingProductException)e).ExistentProductId;
          }
          else
          {
            throw e;
          }
        }

        // The snapshot is taken only when some component has a non-blank sequence number, because
        // the reload below replaces the components and loses those numbers.
        List<ThinRecipeComponent> orderableRecipeComponents = product.RecipeComponents.Where(item => !string.IsNullOrWhiteSpace(item.SequenceNumber)).ToList();
          //If the recipe components have sequence number, we assume that the combo product has been overwritted
          //Because of that, we find the same order recipe components within the saved components and assign the new sequence number and the id to the new found or generated recipe components
        Product equalsComboProduct = null;
        if (orderableRecipeComponents.Count > 0)
        {
          equalsComboProduct = (Product)product.DeepClone();
        }

        //Recover of the saved combo's Recipe components and recipes
        product = dbManagerProducts.GetProduct(product.Id, null, true);

        if (equalsComboProduct != null)
        {
          foreach (ThinRecipeComponent recipeComponent in equalsComboProduct.RecipeComponents)
          {
            // A reloaded component gets the snapshot's sequence number when recipe id and quantity
            // both match, e.g. recipe 12 with quantity 5. Two snapshot components with the same
            // recipe and quantity both land on the first match. The numbers are set only on the
            // returned object; nothing is written back here.
            ThinRecipeComponent currentRecipeComponent = product.RecipeComponents.Where(item => item.Recipe.Id == recipeComponent.Recipe.Id
              && item.Quantity == recipeComponent.Quantity)
              .FirstOrDefault();

            if (currentRecipeComponent != null)
            {
              currentRecipeComponent.SequenceNumber = recipeComponent.SequenceNumber;
            }
          }
        }
        equalsComboProduct = null;

        //Old product not supporting combos
      }
      else
      {
        //Get the product recipe by it's id 
        product = dbManagerProducts.GetProduct(product.RecipeComponents.SingleOrDefault().Recipe.Id, null, true);
      }

      return product;

    }

    /// <summary>
    /// Saves the product
    /// </summary>
    protected Product SaveNewModelProduct(Product product)
    {
      DBManagerProducts dbManagerProducts = new DBManagerProducts(connectionString);

      product.CreatedBy = userFullName;
      dbManagerProducts.SaveProduct(product);

      return product;

    }
    #endregion



    #region Auxiliary Methods

    /// <summary>
    /// Maps a code prefix to a fixed product type, ignoring case: "CB" or "CM" give Consumer Bunch
    /// (3), "BQ" gives Mixed Bouquet (0), "BR", "BS" or "BP" give Rose Bouquet (1), and anything
    /// else gives Bulk (4). E.g. "bqxx" becomes BQ and "ROSA" becomes Bulk.
    /// </summary>
    protected ProductType GetProductType(string CodCaja)
    {
      ProductType productType = new ProductType();

      if (CodCaja.ToUpper().StartsWith("CB") | CodCaja.ToUpper().StartsWith("CM"))
      {
        productType.Code = "CB";
        productType.Id = 3;
        productType.Name = "Consumer Bunch";
      }
      else if (CodCaja.ToUpper().StartsWith("BQ"))
      {
        productType.Code = "BQ";
        productType.Id = 0;
        productType.Name = "Mixed Bouquet";
      }
      else if (CodCaja.ToUpper().StartsWith("BR") | CodCaja.ToUpper().StartsWith("BS") | CodCaja.ToUpper().StartsWith("BP"))
      {
        productType.Code = "BR";
        productType.Id = 1;
        productType.Name = "Rose Bouquet";
      }
      else
      {
        productType.Code = "BK";
        productType.Id = 4;
        productType.Name = "Bulk";
      }

      return productType;
    }

    /// <summary>
    /// Inserts a new hardgood for a source hardgood that was not found, and returns it as a single
    /// component with the source quantity. Bridezo, Other and Label become generic hardgoods, Pick
    /// becomes a Pick, and Sleeve becomes a Sleeve. All of them use the default vendor id, and the
    /// code serves as both name and vendor code. Any other type, or an insert that throws, gives an
    /// empty list, so the recipe gets no component for that hardgood.
    /// </summary>
    protected List<ThinHardgoodComponent> CreateHardgoodComponents(IxbeRa.JalreRia.Products.BusinessEntities.HardgoodComponent jalreRiaHardgoodComponent)
    {
      DBManagerHardgoods dbManagerHardgoods = new DBManagerHardgoods(connectionString);
      DBManagerVendors dbManagerVendors = new DBManagerVendors(connectionString);

      List<ThinHardgoodComponent> hardgoodComponentRecipe = new List<ThinHardgoodComponent>();

      List<HardgoodSubType> hardgoodSubtypes = dbManagerHardgoods.GetHardgoodSubTypes();




      if (jalreRiaHardgoodComponent.Type == IxbeRa.JalreRia.Products.BusinessEntities.HardgoodType.Bridezo || jalreRiaHardgoodComponent.Type == IxbeRa.JalreRia.Products.BusinessEntities.HardgoodType.Other || jalreRiaHardgoodComponent.Type == IxbeRa.JalreRia.Products.BusinessEntities.HardgoodType.Label)
      {
        //Vendor nos lo inventamos, y acaba tomando el del defult que hemos puesto
        var newHardgood = new ThinHardgood();
        newHardgood.HardgoodType = new HardgoodType();
        newHardgood.Name = jalreRiaHardgoodComponent.Code;
        newHardgood.VendorCode = jalreRiaHardgoodComponent.Code;
        newHardgood.VendorId = JalriNoHardgoodsDefaultVendorId;


        // The subtype is the one whose name, with spaces removed, equals the enum name; with no
        // such subtype the generic hardgood falls back to type id 14.
        HardgoodSubType hardgoodSubType = hardgoodSubtypes.Where(item => item.Name.Replace(" ", "") == jalreRiaHardgoodComponent.Type.ToString()).FirstOrDefault();

        if (hardgoodSubType != null)
        {
          newHardgood.HardgoodType.Id = hardgoodSubType.Id;
        }
        else
        {
          newHardgood.HardgoodType.Id = 14; //Other
        }

        try
        {
          newHardgood.Id = dbManagerHardgoods.InsertHardgood(newHardgood);
        }
        catch (Exception ex)
        {
          // Swallowing the insert error leaves the hardgood out of the recipe instead of stopping
          // the product build.
          newHardgood = null;
        }

        if (newHardgood != null)
        {
          ThinHardgoodComponent newThinHardgoodComponent = new ThinHardgoodComponent();
          // The inserted hardgood is read back by vendor code and the enum name as given, not
          // lowercased as in the builders' lookups.
          newThinHardgoodComponent.Hardgood = dbManagerHardgoods.GetThinHardgoodFromVendorCode(jalreRiaHardgoodComponent.Code, jalreRiaHardgoodComponent.Type.ToString());
          newThinHardgoodComponent.Quantity = (decimal)jalreRiaHardgoodComponent.Quantity;
          hardgoodComponentRecipe.Add(newThinHardgoodComponent);
        }
      }
      else if (jalreRiaHardgoodComponent.Type == IxbeRa.JalreRia.Products.BusinessEntities.HardgoodType.Pick)
      {
        Pick newHardgood = new Pick();
        newHardgood.HardgoodType = new HardgoodType();

        HardgoodSubType hardgoodSubType = hardgoodSubtypes.Where(item => item.Name.Replace(" ", "") == jalreRiaHardgoodComponent.Type.ToString()).FirstOrDefault();
        newHardgood.Name = jalreRiaHardgoodComponent.Code;
        newHardgood.VendorCode = jalreRiaHardgoodComponent.Code;
        newHardgood.HardgoodType.Id = hardgoodSubType.Id;
        newHardgood.VendorId = JalriNoHardgoodsDefaultVendorId;

        try
        {
          newHardgood.Id = dbManagerHardgoods.InsertPick(newHardgood);
        }
        catch (Exception ex)
        {
          newHardgood = null;
        }

        if (newHardgood != null)
        {
          ThinHardgoodComponent newThinHardgoodComponent = new ThinHardgoodComponent();
          // A new Pick is read back under the type name "miscellane", not under its own enum name.
          newThinHardgoodComponent.Hardgood = dbManagerHardgoods.GetThinHardgoodFromVendorCode(jalreRiaHardgoodComponent.Code, "miscellane");
          newThinHardgoodComponent.Quantity = (decimal)jalreRiaHardgoodComponent.Quantity;
          hardgoodComponentRecipe.Add(newThinHardgoodComponent);
        }
      }
      else if (jalreRiaHardgoodComponent.Type == IxbeRa.JalreRia.Products.BusinessEntities.HardgoodType.Sleeve)
      {
        Sleeve newHardgood = new Sleeve();
        newHardgood.HardgoodType = new HardgoodType();
        HardgoodSubType hardgoodSubType = hardgoodSubtypes.Where(item => item.Name.Replace(" ", "") == jalreRiaHardgoodComponent.Type.ToString()).FirstOrDefault();
        newHardgood.Name = jalreRiaHardgoodComponent.Code;
        // Only sleeves trim the vendor code, and the read-back below uses the same trimmed code so
        // it finds the row just inserted.
        newHardgood.VendorCode = jalreRiaHardgoodComponent.Code.Trim();
        newHardgood.HardgoodType.Id = hardgoodSubType.Id;
        // Category, pattern and shape ids are set to 0 on every created sleeve.
        newHardgood.Category.Id = 0;
        newHardgood.Pattern.Id = 0;
        newHardgood.Shape.Id = 0;
        newHardgood.VendorId = JalriNoHardgoodsDefaultVendorId;


        try
        {
          newHardgood.Id = dbManagerHardgoods.InsertSleeve(newHardgood);
        }
        catch (Exception ex)
        {
          newHardgood = null;
        }

        if (newHardgood != null)
        {
          ThinHardgoodComponent newThinHardgoodComponent = new ThinHardgoodComponent();
          newThinHardgoodComponent.Hardgood = dbManagerHardgoods.GetThinHardgoodFromVendorCode(jalreRiaHardgoodComponent.Code.Trim(), jalreRiaHardgoodComponent.Type.ToString());
          newThinHardgoodComponent.Quantity = (decimal)jalreRiaHardgoodComponent.Quantity;
          hardgoodComponentRecipe.Add(newThinHardgoodComponent);
        }
      }

      return hardgoodComponentRecipe;
    }

    /// <summary>
    /// Looks up the category whose code equals the given flower and variety code;
    /// GetNewModelProduct throws when this returns null or a negative id.
    /// </summary>
    protected ProductCategory GetProductCategory(string productCode)
    {
      DBManagerProducts dbManagerProducts = new DBManagerProducts(connectionString);
      return dbManagerProducts.GetProductCategoryByCode(productCode);
    }

    #endregion
    
    #region Resave Merged Product(Add to production process)

    /// <summary>
    /// This method is used to update the product stored in the sales order with the product
    /// that was generated by gr.chia - Integration Step.
    /// </summary>
    protected Product MergeProducts(Product newProduct, Product savedProduct)
    {
      DBManagerProducts dbManagerProducts = new DBManagerProducts(connectionString);

      // The product id is copied even if no component finds a match.
      newProduct.Id = savedProduct.Id;

      foreach (ThinRecipeComponent recipeComponent in newProduct.RecipeComponents)
      {
        // Convert.ToInt32 turns a null sequence string into 0 and throws FormatException for
        // non-numeric text, so every sequence number on both sides must be numeric or null.
        ThinRecipeComponent savedRecipeComponent = savedProduct.RecipeComponents
          .Where(item => Convert.ToInt32(item.SequenceNumber) == Convert.ToInt32(recipeComponent.SequenceNumber)).FirstOrDefault();

        if (savedRecipeComponent != null)
        {
          // The recipe id and its flower and hardgood sub-recipe ids are copied together, so the
          // sub-recipes of the saved recipe are reused along with it.
          recipeComponent.Recipe.Id = savedRecipeComponent.Recipe.Id;
          recipeComponent.Recipe.FlowerRecipe.Id = savedRecipeComponent.Recipe.FlowerRecipe.Id;
          recipeComponent.Recipe.HardgoodRecipe.Id = savedRecipeComponent.Recipe.HardgoodRecipe.Id;

          foreach (ThinFlowerComponent flowerComponent in recipeComponent.Recipe.FlowerRecipe.FlowerComponents)
          {
            ThinFlowerComponent savedFlowerComponent = savedRecipeComponent.Recipe.FlowerRecipe.FlowerComponents
              .Where(item => Convert.ToInt32(item.SequenceNumber) == Convert.ToInt32(flowerComponent.SequenceNumber)).FirstOrDefault();

            if (savedFlowerComponent != null)
            {
              flowerComponent.Id = savedFlowerComponent.Id;
            }
          }

          // Hardgood sequence numbers were renumbered by position in BuildNewModelRecipe, so this
          // match pairs hardgoods by their place in the list rather than by the source sequence.
          foreach (ThinHardgoodComponent hardgoodComponent in recipeComponent.Recipe.HardgoodRecipe.HardgoodComponents)
          {
            ThinHardgoodComponent savedHardgoodComponent = savedRecipeComponent.Recipe.HardgoodRecipe.HardgoodComponents
              .Where(item => Convert.ToInt32(item.SequenceNumber) == Convert.ToInt32(hardgoodComponent.SequenceNumber)).FirstOrDefault();

            if (savedHardgoodComponent != null)
            {
              hardgoodComponent.Id = savedHardgoodComponent.Id;
            }
          }
        }
      }

      return newProduct;
    }
    #endregion
  }
}
