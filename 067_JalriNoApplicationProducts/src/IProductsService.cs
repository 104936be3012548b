/*
 * Declares the product operations the application layer offers: filtered and single-product reads
 * from a document store, saving a product and setting its active flag, queuing products for
 * transfer, and reading a message string from table storage by partition and row key.
 */
using System.Collections.Generic;
using JalriNo.Application.Core;
using JalriNo.Products.BusinessEntities;

namespace JalriNo.Application.Products
{
    public interface IProductsService : IService
    {
        List<Product> GetProductsFromDocumentDB(string CompanyCode, string LifeCycle, string ProductTypeCode,
            string ProductName, string IntegrationCode);
        void SendProductsToTransfer(List<string> ids, string companyCode, string requiredBy);
        Product GetProductByIntegrationCodeFromDocumentDB(string IntegrationCode);
        void SaveProductDocumentDB(Product product, string companyCode);
        void UpdateProductDocumentDB(string identifier, string companyCode, bool isActive);
        Product GetProductByProductIdFromDocumentDB(string ProductId);
        string GetMessagesFromTableStorage(string partitionKey, string rowKey);

        /// <summary>
        /// Takes the same filters as GetProductsFromDocumentDB plus a Status filter.
        /// </summary>
        List<Product> GetBulkProductsFromDocumentDB(string CompanyCode, string LifeCycle,
            string ProductTypeCode, string ProductName,
            string IntegrationCode, string Status);

    }
}
