// The products repository contract that 085's three repositories implement
// and 067's ProductsService calls; its members are the ones they share.
using System;
using System.Collections.Generic;
using System.Linq.Expressions;
using JalriNo.Domain.Core;

namespace JalriNo.Domain.Products
{
    /// <summary>
    /// TEntity must be a reference type, and every member of IRepository&lt;TEntity&gt; is
    /// inherited alongside the ones declared here.
    /// </summary>
    public interface IProductsRepository<TEntity> : IRepository<TEntity> where TEntity : class
    {
        /// <summary>
        /// Takes an expression tree rather than a compiled delegate, so an implementation can
        /// inspect or translate the filter instead of only invoking it.
        /// </summary>
        List<TEntity> GetItems(Expression<Func<TEntity, bool>> predicate);
        List<TEntity> GetProductsFromDocumentDB(string CompanyCode, string LifeCycle, string ProductTypeCode, string ProductName, string IntegrationCode);
        /// <summary>
        /// Takes the same five filter arguments as GetProductsFromDocumentDB, in the same order,
        /// plus a trailing Status argument.
        /// </summary>
        List<TEntity> GetBulkProductsFromDocumentDB(string CompanyCode, string LifeCycle, string ProductTypeCode, string ProductName, string IntegrationCode, string Status);
        TEntity GetProductByIntegrationCodeFromDocumentDB(string IntegrationCode);
        TEntity GetProductByProductIdFromDocumentDB(string ProductId);
        void SaveProductDocumentDB(TEntity TProduct, string companyCode);
        void UpdateProductDocumentDB(string identifier, string companyCode, bool IsActive);
        /// <summary>
        /// Takes a list of ids, so one call carries several products with a single company code,
        /// requester and flag.
        /// </summary>
        void SendProductsToUpdate(List<string> ids, string companyCode, string requiredBy, bool isActive);
        void SendProductsToTransfer(List<string> ids, string companyCode, string requiredBy);
        string GetMessagesFromTableStorage(string partitionKey, string rowKey);
    }
}
