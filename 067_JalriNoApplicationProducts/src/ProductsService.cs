using System.Collections.Generic;
using System.Linq;
using JalriNo.Application.Core;
using JalriNo.Domain.Products;
using JalriNo.Infra.Data.Products;
using JalriNo.Products.BusinessEntities;

namespace JalriNo.Application.Products
{
    /// <summary>
    /// Application-facing product service that delegates every call to one of three repositories:
    /// the document database, the background worker queue and table storage.
    /// </summary>
    public class ProductsService : Service, IProductsService
    {
        protected IProductsRepository<Product> ProductsRepository;
        protected IProductsRepository<Product> ProductsWorkerRoleRepository;
        protected IProductsRepository<Product> ProductsTableStorageRepository;

        public ProductsService(string ConnectionStringName) : base(ConnectionStringName)
        {
            Initialize();
        }

        /// <summary>
        /// Hides the base Initialize with new, so a call through a Service reference runs only the
        /// base version and leaves the three repositories unset.
        /// </summary>
        public new void Initialize()
        {
            // The base runs first so that ConnectionStringName and any shared state exist before
            // the repositories are built from them.
            base.Initialize();
            ProductsRepository = new ProductsDocumentDBRepository<Product>(ConnectionStringName);
            ProductsWorkerRoleRepository = new ProductsWorkerRoleRepository<Product>(ConnectionStringName);
            ProductsTableStorageRepository = new ProductsTableStorageRepository<Product>(ConnectionStringName);
        }

        public List<Product> GetProductsFromDocumentDB(string CompanyCode, string LifeCycle, string ProductTypeCode,
            string ProductName, string IntegrationCode)
        {
            var oProducts = new List<Product>();
            // The initial empty list is replaced by the repository result, so this method adds no
            // empty-list fallback of its own.
            oProducts = ProductsRepository.GetProductsFromDocumentDB(CompanyCode, LifeCycle, ProductTypeCode,
                ProductName, IntegrationCode).ToList();
            return oProducts;
        }

        public Product GetProductByIntegrationCodeFromDocumentDB(string IntegrationCode)
        {
            var oProduct = new Product();
            // The result replaces the new Product, so whatever the repository returns for an
            // unknown code is passed on as is.
            oProduct = ProductsRepository.GetProductByIntegrationCodeFromDocumentDB(IntegrationCode);
            return oProduct;
        }

        public Product GetProductByProductIdFromDocumentDB(string ProductId)
        {
            var oProduct = new Product();
            oProduct = ProductsRepository.GetProductByProductIdFromDocumentDB(ProductId);
            return oProduct;
        }

        /// <summary>
        /// Only queues the ids for the background worker, so the transfer has not happened when
        /// this returns.
        /// </summary>
        public void SendProductsToTransfer(List<string> ids, string companyCode, string requiredBy)
        {
            ProductsWorkerRoleRepository.SendProductsToTransfer(ids, companyCode, requiredBy);
        }

        /// <summary>
        /// Queued like a transfer; isActive is passed along so the worker can set the active state
        /// on every listed product.
        /// </summary>
        public void SendProductsToUpdate(List<string> ids, string companyCode, string requiredBy, bool isActive)
        {
            ProductsWorkerRoleRepository.SendProductsToUpdate(ids, companyCode, requiredBy, isActive);
        }

        public void SaveProductDocumentDB(Product product, string companyCode)
        {
            ProductsRepository.SaveProductDocumentDB(product, companyCode);
        }

        /// <summary>
        /// Writes directly to the document database, unlike SendProductsToUpdate, which goes
        /// through the worker.
        /// </summary>
        public void UpdateProductDocumentDB(string identifier,string companyCode, bool isActive)
        {
            ProductsRepository.UpdateProductDocumentDB(identifier, companyCode, isActive);
        }

        public string GetMessagesFromTableStorage(string partitionKey, string rowKey)
        {
            string message = string.Empty;
            message = ProductsTableStorageRepository.GetMessagesFromTableStorage(partitionKey, rowKey);
            return message;
        }

        public List<Product> GetBulkProductsFromDocumentDB(string CompanyCode, string LifeCycle,
            string ProductTypeCode, string ProductName,
            string IntegrationCode, string Status)
        {
            var oProducts = new List<Product>();
            oProducts = ProductsRepository.GetBulkProductsFromDocumentDB(CompanyCode, LifeCycle, ProductTypeCode,
                ProductName, IntegrationCode, Status).ToList();
            return oProducts;
        }
    }
}
