/*
 * Implements IProductsService as a thin pass-through in which each method forwards its arguments
 * unchanged to one of three repositories, all built from the same connection string name. Document
 * store reads and writes go to ProductsRepository, transfer and update requests go to the
 * worker-role repository, and message lookups go to the table-storage repository. The constructor
 * calls Initialize, so the repository fields are set before any method can use them. The two list
 * queries copy the repository result into a List with ToList.
 */
using System.Collections.Generic;
using System.Linq;
using JalriNo.Application.Core;
using JalriNo.Domain.Products;
using JalriNo.Infra.Data.Products;
using JalriNo.Products.BusinessEntities;

namespace JalriNo.Application.Products
{
    public class ProductsService : Service, IProductsService
    {
        /// <summary>
        /// The three fields share one declared type, but Initialize gives each a different concrete
        /// repository, and each method uses only the field that matches its store.
        /// </summary>
        protected IProductsRepository<Product> ProductsRepository;
        protected IProductsRepository<Product> ProductsWorkerRoleRepository;
        protected IProductsRepository<Product> ProductsTableStorageRepository;

        public ProductsService(string ConnectionStringName) : base(ConnectionStringName)
        {
            Initialize();
        }

        /// <summary>
        /// The new modifier hides the base Initialize, so a call made through a Service-typed
        /// reference runs only the base version and does not recreate these repositories.
        /// </summary>
        public new void Initialize()
        {
            // The base setup runs first, and the repositories are then created from
            // ConnectionStringName.
            base.Initialize();
            ProductsRepository = new ProductsDocumentDBRepository<Product>(ConnectionStringName);
            ProductsWorkerRoleRepository = new ProductsWorkerRoleRepository<Product>(ConnectionStringName);
            ProductsTableStorageRepository = new ProductsTableStorageRepository<Product>(ConnectionStringName);
        }

        public List<Product> GetProductsFromDocumentDB(string CompanyCode, string LifeCycle, string ProductTypeCode,
            string ProductName, string IntegrationCode)
        {
            // ToList builds a List from the repository's sequence, so any deferred query runs here
            // rather than in the caller.
            return ProductsRepository.GetProductsFromDocumentDB(CompanyCode, LifeCycle, ProductTypeCode,
                ProductName, IntegrationCode).ToList();
        }

        public Product GetProductByIntegrationCodeFromDocumentDB(string IntegrationCode)
        {
            // Whatever the repository returns for an unknown code is passed on as is.
            return ProductsRepository.GetProductByIntegrationCodeFromDocumentDB(IntegrationCode);
        }

        public Product GetProductByProductIdFromDocumentDB(string ProductId)
        {
            return ProductsRepository.GetProductByProductIdFromDocumentDB(ProductId);
        }

        public void SendProductsToTransfer(List<string> ids, string companyCode, string requiredBy)
        {
            ProductsWorkerRoleRepository.SendProductsToTransfer(ids, companyCode, requiredBy);
        }

        /// <summary>
        /// This method is not declared on IProductsService, so callers holding only the interface
        /// cannot reach it.
        /// </summary>
        public void SendProductsToUpdate(List<string> ids, string companyCode, string requiredBy, bool isActive)
        {
            ProductsWorkerRoleRepository.SendProductsToUpdate(ids, companyCode, requiredBy, isActive);
        }

        public void SaveProductDocumentDB(Product product, string companyCode)
        {
            ProductsRepository.SaveProductDocumentDB(product, companyCode);
        }

        public void UpdateProductDocumentDB(string identifier,string companyCode, bool isActive)
        {
            ProductsRepository.UpdateProductDocumentDB(identifier, companyCode, isActive);
        }

        public string GetMessagesFromTableStorage(string partitionKey, string rowKey)
        {
            return ProductsTableStorageRepository.GetMessagesFromTableStorage(partitionKey, rowKey);
        }

        public List<Product> GetBulkProductsFromDocumentDB(string CompanyCode, string LifeCycle,
            string ProductTypeCode, string ProductName,
            string IntegrationCode, string Status)
        {
            // As with the other list query, ToList runs the query and hands the caller a List.
            return ProductsRepository.GetBulkProductsFromDocumentDB(CompanyCode, LifeCycle, ProductTypeCode,
                ProductName, IntegrationCode, Status).ToList();
        }
    }
}
