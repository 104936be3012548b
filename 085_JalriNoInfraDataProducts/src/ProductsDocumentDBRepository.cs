/*
 * Reads and writes product records in a document database collection named "ProductCatalog". Each
 * record is stored inside a DocumentWrapper whose ExtendedProperties hold the fields that queries
 * filter on. The save and update methods build those properties (type code, type id, integration
 * code, name, a LifeCycle of 0 and an IsActive flag), then create the document if none with the
 * same id exists, or replace it if one does. The query methods build SQL text by concatenation,
 * passing caller-supplied strings through EscapeQueryValue, and unwrap each matching document into
 * a Product cast to TEntity. Each method opens its own repository instance, so calls share no
 * state and need no order.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Linq.Expressions;

using JalriNo.Domain.Core;
using JalriNo.Domain.Products;

using JalriNo.Infra.DocumentDB;

using JalriNo.Infra.ServiceBus;

using JalriNo.Infra.AzureStorage;


using JalriNo.Products.BusinessEntities;
using JalriNo.Common.BusinessEntities;

namespace JalriNo.Infra.Data.Products
{
    /// <summary>
    /// Products repository using document db
    /// </summary>
    /// <typeparam name="TEntity">Product entity</typeparam>
    public class ProductsDocumentDBRepository<TEntity> : IProductsRepository<TEntity>
        where TEntity : class
    {
        //Internal properties
        protected string connectionStringName;
        protected string stringConnection;
        protected TEntity currentType;

        /// <summary>
        /// Document repository constructor
        /// </summary>
        /// <param name="ConnectionStringName">Connection string name</param>
        public ProductsDocumentDBRepository(string ConnectionStringName)
        {
            this.connectionStringName = ConnectionStringName;
            this.stringConnection = "";
            // Activator.CreateInstance needs TEntity to have a public parameterless constructor,
            // otherwise construction fails here. The document methods below do not use
            // connectionStringName; each opens its own repository on "ProductCatalog".
            this.currentType = Activator.CreateInstance(typeof(TEntity)) as TEntity;
        }

        /// <summary>
        /// Not implemented, use SaveProductDocumentDB instead
        /// </summary>
        /// <param name="item">Product to save</param>
        /// <returns>Not applicable</returns>
        public int Save(TEntity item)
        {
            // The class must supply every IProductsRepository member, so operations this store
            // does not serve throw when called instead of being left out.
            throw new NotImplementedException();
        }


        /// <summary>
        /// Not implemented
        /// </summary>
        /// <param name="id">id not applicable</param>
        /// <returns>Not applicable</returns>
        public TEntity Get(string id)
        {
            throw new NotImplementedException();
        }


        /// <summary>
        /// Not implemented
        /// </summary>
        /// <param name="ids">ids not applicable</param>
        /// <returns>Not applicable</returns>
        public List<TEntity> GetItems(List<string> ids)
        {
            throw new NotImplementedException();
        }


        /// <summary>
        /// Not implemented
        /// </summary>
        /// <param name="ids">ids not applicable</param>
        /// <param name="companyCode">company code not applicable</param>
        /// <param name="requiredBy">required by not applicable</param>
        public void SendProductsToTransfer(List<string> ids, string companyCode, string requiredBy)
        {
            throw new NotImplementedException();
        }


        /// <summary>
        /// Not impelemented
        /// </summary>
        /// <param name="ids">ids not applicable</param>
        /// <param name="companyCode">company code not applicable</param>
        /// <param name="requiredBy">required by not applicable</param>
        /// <param name="isActive">Is active not applicable</param>
        public void SendProductsToUpdate(List<string> ids, string companyCode, string requiredBy, bool isActive)
        {
            throw new NotImplementedException();
        }


        /// <summary>
        /// Not implemented
        /// </summary>
        /// <param name="predicate">Predicate not applicable</param>
        /// <returns>Not applicable</returns>
        public List<TEntity> GetItems(Expression<Func<TEntity, bool>> predicate)
        {
            throw new NotImplementedException();
        }

        /// <summary>
        /// Gets products from document db.
        /// </summary>
        /// <param name="CompanyCode">Company code.</param>
        /// <param name="LifeCycle">Life cycle.</param>
        /// <param name="ProductTypeCode">Product type code.</param>
        /// <param name="ProductName">Product name.</param>
        /// <param name="IntegrationCode">Integration code.</param>
        /// <returns>Products that meet the filter criteria; otherwise, null.</returns>
        public List<TEntity> GetProductsFromDocumentDB(string CompanyCode, string LifeCycle, string ProductTypeCode, string ProductName, string IntegrationCode)
        {

            Product currentProduct = null;

            DocumentDBRepository<DocumentWrapper<Product>> rep = new DocumentDBRepository<DocumentWrapper<Product>>(
                    "ProductCatalog");

            List<TEntity> itemProducts = new List<TEntity>();

            string productTypeId = string.Empty;
            // Integration-code length threshold, applied as "> 4" here and as "= 4" in
            // GetBulkProductsFromDocumentDB. For example, code "AB12" (length 4) is found only by
            // the bulk query, while "AB123" is found only by this one.
            string maxlength = "4";

            // Maps the two-letter type code to the ProductTypeId string that the save methods
            // store. Any other code leaves productTypeId empty, so only documents whose stored
            // ProductTypeId is empty would match.
            if (ProductTypeCode == "BQ")
            {
                productTypeId = "0";
            }
            else if (ProductTypeCode == "RB")
            {
                productTypeId = "1";
            }
            else if (ProductTypeCode == "AR")
            {
                productTypeId = "2";
            }
            else if (ProductTypeCode == "CB")
            {
                productTypeId = "3";
            }
            else if (ProductTypeCode == "BK")
            {
                productTypeId = "4";
            }

            var docs = string.Empty;

            // Only documents with LifeCycle 0 are returned, whatever LifeCycle value the caller
            // passes. The save and update methods always write 0, so every saved product is
            // eligible.
            docs = " SELECT * FROM c WHERE c.CompanyCode = '" + EscapeQueryValue(CompanyCode) + "'" +
                " AND c.ExtendedProperties.LifeCycle = 0" +
                " AND c.ExtendedProperties.ProductTypeId = '" + productTypeId + "'";
            // Only the exact empty string skips this filter. A null name still adds the clause,
            // because EscapeQueryValue returns null and concatenating null yields an empty prefix.
            if (ProductName != "")
            {
                // Prefix match: name "Cab" matches a stored name of "Cabinet". The bulk query
                // instead requires an exact, trimmed match.
                docs = docs + "AND STARTSWITH(c.ExtendedProperties.ProductName, '" + EscapeQueryValue(ProductName) + "')";
            }
            if (IntegrationCode != "")
            {
                docs = docs + "AND STARTSWITH(c.ExtendedProperties.IntegrationCode, '" + EscapeQueryValue(IntegrationCode) + "')";                
            }
            docs = docs + " AND LENGTH(c.ExtendedProperties.IntegrationCode) >" + maxlength;


            // ToArray runs the query fully before any product is unwrapped.
            foreach (var row in rep.GetItems(docs).ToArray())
            {
                currentProduct = row.GetContent();
                // The "as" cast yields null entries when TEntity is not Product, rather than
                // throwing.
                itemProducts.Add(currentProduct as TEntity);
            }

            return itemProducts;
        }



        /// <summary>
        /// Gets product from document db by poduct integration code
        /// </summary>
        /// <param name="IntegrationCode">Product integration code</param>
        /// <returns>Product with integration code; otherwise, null</returns>
        public TEntity GetProductByIntegrationCodeFromDocumentDB(string IntegrationCode)
        {

            //Creates the repository with the name "ProductCatalog" on document db
            DocumentDBRepository<DocumentWrapper<Product>> rep = new DocumentDBRepository<DocumentWrapper<Product>>("ProductCatalog");

            List<TEntity> itemProducts = new List<TEntity>();

            string docs = string.Empty;


            // Lookup is by exact integration code and, unlike the id lookup below, is limited to
            // LifeCycle 0 documents.
            docs = " SELECT * FROM c WHERE " +
                " c.ExtendedProperties.LifeCycle = 0" +                
                " AND c.ExtendedProperties.IntegrationCode = '" + EscapeQueryValue(IntegrationCode) + "'";
            // With no ORDER BY, if several documents share the code, the one returned is whichever
            // the query yields first.
            var wrapper = rep.GetItems(docs).FirstOrDefault();
            if (wrapper == null)
            {
                return null;
            }
            else
            {
                // Returns null when TEntity is not Product, the same as when nothing is found.
                return wrapper.GetContent() as TEntity;
            }
        }


        /// <summary>
        /// Gets product from document db by product id
        /// </summary>
        /// <param name="ProductId">Product id</param>
        /// <returns>Product with id; otherwise, null</returns>
        public TEntity GetProductByProductIdFromDocumentDB(string ProductId)
        {

            //Creates the repository with the name "ProductCatalog" on document db
            DocumentDBRepository<DocumentWrapper<Product>> rep = new DocumentDBRepository<DocumentWrapper<Product>>("ProductCatalog");

            List<TEntity> itemProducts = new List<TEntity>();

            string docs = string.Empty;

            // Matches the document id, which the save methods set to the product identifier. No
            // LifeCycle filter is applied here.
            docs = " SELECT * FROM c WHERE " +
                "c.id = '" + EscapeQueryValue(ProductId) + "'";
            var wrapper = rep.GetItems(docs).FirstOrDefault();
                if (wrapper == null)
                {
                    return null;
                }
                else
                {
                    return wrapper.GetContent() as TEntity;
                }
        }


        /// <summary>
        /// Update Status all products on document DB
        /// </summary>
        /// <param name="Identifier">Product id filter</param>
        /// <param name="companyCode">Company Code Filter</param>
        /// <param name="IsActive">Is a Active product</param>
        public void UpdateProductDocumentDB(string Identifier, string companyCode,  bool IsActive)
        {
            Product product = null;
            DocumentDBRepository<DocumentWrapper<Product>> rep = new DocumentDBRepository<DocumentWrapper<Product>>("ProductCatalog");
            try
            {
                // Fetches the existing document so that its stored product content can be
                // rewritten with a new IsActive value.
                var tProductDocumentDB = rep.GetItem(s => s.Id == Identifier.ToString());
                if (tProductDocumentDB != null)
                {
                    product = tProductDocumentDB.GetContent();
                }

                // The wrapper reuses the stored product and gets a fresh ExtendedProperties
                // dictionary, so every derived property is recomputed from the content rather than
                // carried over.
                DocumentWrapper<Product> wrapper = new DocumentWrapper<Product>(Identifier.ToString(), product, companyCode);
                wrapper.ExtendedProperties = new Dictionary<string, Object>();

                // Type id 4 is always stored with code "BK", whatever the product's own Code
                // holds, so GetBulkProductsFromDocumentDB's "BK" to "4" mapping stays consistent.
                if (product.ProductType.Id.ToString() == "4")
                {
                    wrapper.ExtendedProperties.Add("ProductTypeCode", "BK");
                }
                else
                {
                    wrapper.ExtendedProperties.Add("ProductTypeCode", product.ProductType.Code);
                }

                wrapper.ExtendedProperties.Add("IntegrationCode", product.IntegrationCode);
                wrapper.ExtendedProperties.Add("ProductName", product.Name);
                // LifeCycle is reset to 0 on every write, which keeps the product visible to the
                // LifeCycle 0 filters in the queries.
                wrapper.ExtendedProperties.Add("LifeCycle", 0);
                wrapper.ExtendedProperties.Add("ProductTypeId", product.ProductType.Id.ToString());
                // Unlike SaveProductDocumentDB, which always stores true, this records the
                // caller's flag. The bulk query reads it back into IsLoaded.
                wrapper.ExtendedProperties.Add("IsActive", IsActive);

                // Chooses create or replace based on whether the earlier GetItem found a document
                // under this id.
                if (tProductDocumentDB == null)
                {                    
                    rep.CreateItemAsync(wrapper).ContinueWith(document =>
                    {
                        if (document.Exception != null)
                        {
                            // Replaces the task's AggregateException with a plain Exception
                            // carrying only the first inner message. Wait then surfaces that
                            // exception wrapped in a new AggregateException.
                            throw new Exception(document.Exception.InnerExceptions.FirstOrDefault().Message);
                        }
                    }).Wait();
                }
                else
                {                   
                    rep.UpdateItemAsync(Identifier.ToString(), wrapper).ContinueWith(document =>
                    {
                        if (document.Exception != null)
                        {
                            throw new Exception(document.Exception.InnerExceptions.FirstOrDefault().Message);
                        }
                    }).Wait();
                }
            }
            catch (AggregateException aex)
            {
                // Only AggregateException is caught and rethrown as is; other exception types
                // propagate directly.
                throw aex;
            }
        }



        /// <summary>
        /// Saves a product to document db.
        /// </summary>
        /// <param name="TProduct">Product to save.</param>
        /// <param name="companyCode">Company Code Config.</param>
        public void SaveProductDocumentDB(TEntity TProduct, string companyCode)
        {

            Product product = null;
            

            // Saving requires TEntity to be Product; the id, type and name below are all read
            // through this cast.
            product = TProduct as Product;

            
            DocumentDBRepository<DocumentWrapper<Product>> rep = new DocumentDBRepository<DocumentWrapper<Product>>("ProductCatalog");
            try
            {
                // Identifier is read through .Value, so the product must carry an identifier, and
                // its string form becomes the document id.
                var tProductDocumentDB = rep.GetItem(s => s.Id == product.Identifier.Value.ToString());


                // The company code goes into the wrapper, where the queries filter on
                // c.CompanyCode.
                DocumentWrapper<Product> wrapper = new DocumentWrapper<Product>(product.Identifier.Value.ToString(), product, companyCode);
                wrapper.ExtendedProperties = new Dictionary<string, Object>();
                if (product.ProductType.Id.ToString() == "4")
                {
                    wrapper.ExtendedProperties.Add("ProductTypeCode", "BK");
                } 
                else
                {
                    wrapper.ExtendedProperties.Add("ProductTypeCode", product.ProductType.Code);
                }
                wrapper.ExtendedProperties.Add("IntegrationCode", product.IntegrationCode);
                wrapper.ExtendedProperties.Add("ProductName", product.Name);
                wrapper.ExtendedProperties.Add("LifeCycle", 0);
                wrapper.ExtendedProperties.Add("ProductTypeId", product.ProductType.Id.ToString());
                // Saving always marks the product active, so re-saving a product previously set
                // inactive by UpdateProductDocumentDB makes it active again.
                wrapper.ExtendedProperties.Add("IsActive", true);
                
                // Same create-or-replace choice as UpdateProductDocumentDB, keyed on the product
                // identifier, so repeated saves of one product keep a single document.
                if (tProductDocumentDB == null)
                {
                    rep.CreateItemAsync(wrapper).ContinueWith(document =>
                   {
                       if (document.Exception != null)
                       {
                           throw new Exception(document.Exception.InnerExceptions.FirstOrDefault().Message);
                       }
                   }).Wait();
                }
                else
                {
                    rep.UpdateItemAsync(product.Identifier.Value.ToString(), wrapper).ContinueWith(document =>
                        {
                            if (document.Exception != null)
                            {
                                throw new Exception(document.Exception.InnerExceptions.FirstOrDefault().Message);
                            }
                        }).Wait();
                }
            }
            catch (AggregateException aex)
            {
                throw aex;
            }
        } 


        /// <summary>
        /// Gets the bulk product from document db.
        /// </summary>
        /// <returns>The bulk product from document db.</returns>
        /// <param name="CompanyCode">Company code.</param>
        /// <param name="LifeCycle">Life cycle.</param>
        /// <param name="ProductTypeCode">Product type code.</param>
        /// <param name="ProductName">Product name.</param>
        /// <param name="IntegrationCode">Integration code.</param>
        /// <param name="Status">Status.</param>
        public List<TEntity> GetBulkProductsFromDocumentDB(string CompanyCode, string LifeCycle, string ProductTypeCode, string ProductName, string IntegrationCode, string Status)
        {

            DocumentDBRepository<DocumentWrapper<Product>> rep = new DocumentDBRepository<DocumentWrapper<Product>>("ProductCatalog");

            List<TEntity> itemProducts = new List<TEntity>();

            Product currentProduct = null;

            var productTypeId = string.Empty;
            string maxlength = "4";

            // Only "BK" is mapped here. Any other code leaves productTypeId empty, so the query
            // then matches only documents with an empty stored ProductTypeId.
            if (ProductTypeCode == "BK")
            {
                productTypeId = "4";
            }

            var docs = string.Empty;

            // As in GetProductsFromDocumentDB, results are limited to the given company. The
            // LifeCycle argument is not used.
            docs = " SELECT * FROM c WHERE c.CompanyCode = '" + EscapeQueryValue(CompanyCode) + "'" +
                " AND c.ExtendedProperties.LifeCycle = 0 " +
                "AND c.ExtendedProperties.ProductTypeId = '" + productTypeId + "'" ;
            if (ProductName != "")
            {
                // Exact, trimmed match: " Cabinet " finds only a stored name equal to "Cabinet",
                // whereas GetProductsFromDocumentDB matches by prefix.
                docs = docs + "AND c.ExtendedProperties.ProductName = '" + EscapeQueryValue(ProductName.Trim()) + "'";
            }
            if (IntegrationCode != "")
            {
                docs = docs + "AND c.ExtendedProperties.IntegrationCode = '" + EscapeQueryValue(IntegrationCode.Trim()) + "'";
            }
            // Keeps only integration codes of exactly four characters, the complement of the "> 4"
            // rule in GetProductsFromDocumentDB.
            docs = docs + " AND LENGTH(c.ExtendedProperties.IntegrationCode) = " + maxlength;

            foreach (var row in rep.GetItems(docs).ToArray())
            {
                currentProduct = row.GetContent();
                // IsLoaded carries the active state for the Status filter below. It defaults to
                // true, so a document with no IsActive property counts as active.
                currentProduct.IsLoaded = true;
                // Copies the wrapper's modification time onto the product, which the stored
                // content would not otherwise expose.
                currentProduct.DateModified = row.LastDateModified;
                foreach (var item in row.ExtendedProperties)
                {
                    if (item.Key == "IsActive")
                    {
                        // ExtendedProperties values are typed as object, so the dynamic cast makes
                        // the comparison with true resolve against the stored value's runtime
                        // type.
                        if ((dynamic)item.Value == true)
                        {
                            currentProduct.IsLoaded = true;
                        }
                        else
                        {
                            currentProduct.IsLoaded = false;
                        }
                    }
                }
                // Status "1" keeps active products, "2" keeps inactive ones, and any other value,
                // including null or empty, keeps all of them. For example, with Status "2", a
                // document whose IsActive is false is returned and one whose IsActive is true is
                // dropped.
                if (Status == "1")
                {
                    if (currentProduct.IsLoaded==true)
                    {
                        itemProducts.Add(currentProduct as TEntity);
                    }
                } else if (Status == "2")
                {
                    if (currentProduct.IsLoaded == false)
                    {
                        itemProducts.Add(currentProduct as TEntity);
                    }
                } else
                {
                    itemProducts.Add(currentProduct as TEntity);
                }

            }

            return itemProducts;
        }


        /// <summary>
        /// Not implemented
        /// </summary>
        /// <param name="partitionKey">Partition key not applicable</param>
        /// <param name="rowKey">Row key not applicable</param>
        /// <returns>Not applicable</returns>
        public string GetMessagesFromTableStorage(string partitionKey, string rowKey)
        {
            throw new NotImplementedException();
        }


        /// <summary>
        /// Escapes a value for use inside a quoted document db query literal
        /// </summary>
        /// <param name="value">Value to escape</param>
        /// <returns>Escaped value; null when the value is null</returns>
        private static string EscapeQueryValue(string value)
        {
            // A null value stays null. When it is concatenated into a query it becomes an empty
            // literal, so the filter compares against ''.
            if (value == null)
            {
                return value;
            }
            // Backslashes are doubled before quotes are escaped, so the backslash added for a
            // quote is not doubled in turn. For example, O'Brien becomes O\'Brien, and a\b becomes
            // a\\b.
            return value.Replace("\\", "\\\\").Replace("'", "\\'");
        }
    }
}
