using System;
using System.Collections.Generic;
using System.Linq;
using System.Linq.Expressions;

using JalriNo.Domain.Core;
using JalriNo.Domain.Products;

using JalriNo.Infra.DocumentDB;

using JalriNo.Infra.AzureStorage;

namespace JalriNo.Infra.Data.Products
{
    /// <summary>
    /// Products repository using table storage
    /// </summary>
    /// <typeparam name="TEntity">Product entity</typeparam>
    public class ProductsTableStorageRepository<TEntity> : IProductsRepository<TEntity>
        where TEntity : class
    {
        //Internal properties
        protected string connectionStringName;
        protected string stringConnection;
        protected TEntity currentType;

        /// <summary>
        /// Table storage repository constructor
        /// </summary>
        /// <param name="ConnectionStringName">Connection string name</param>
        public ProductsTableStorageRepository(string ConnectionStringName)
        {
            this.connectionStringName = ConnectionStringName;
            this.stringConnection = "";
            // Requires TEntity to have a public parameterless constructor; otherwise construction
            // of the repository throws. The instance is kept in currentType.
            this.currentType = Activator.CreateInstance(typeof(TEntity)) as TEntity;
        }

        /// <summary>
        /// Not implemented
        /// </summary>
        /// <param name="item">TEntity not applicable</param>
        /// <returns>Not applicable</returns>
        public int Save(TEntity item)
        {
            throw new NotImplementedException();
        }


        /// <summary>
        /// Not implemented
        /// </summary>
        /// <param name="id">ids not applicable</param>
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
        /// <param name="ProductId">ProductId not applicable</param>
        /// <returns>Not applicable</returns>
        public TEntity GetProductByProductIdFromDocumentDB(string ProductId)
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
        /// Not impelemented
        /// </summary>
        /// <param name="TProduct">Product not applicable</param>
        /// <param name="companyCode">Company code not applicable</param>
        public void SaveProductDocumentDB(TEntity TProduct, string companyCode)
        {
            throw new NotImplementedException();
        }

        /// <summary>
        /// Not implemented
        /// </summary>
        /// <param name="identifier">Product id not applicable</param>
        /// <param name="IsActive">Is a Active product not applicable</param>
        public void UpdateProductDocumentDB(string identifier, string companyCode,  bool IsActive)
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
        /// Not implemented
        /// </summary>
        /// <param name="CompanyCode">Not applicable</param>
        /// <param name="LifeCycle">Not applicable</param> 
        /// <param name="ProductTypeCode">Not applicable</param>
        /// <param name="ProductName">Not applicable</param>
        /// <param name="IntegrationCode">Not applicable</param>
        /// <returns>Not applicable</returns>
        public List<TEntity> GetProductsFromDocumentDB(string CompanyCode, string LifeCycle, string ProductTypeCode, string ProductName, string IntegrationCode)
        {
            throw new NotImplementedException();
        }


        /// <summary>
        /// Not implemented
        /// </summary>
        /// <param name="IntegrationCode">Not applicable</param>
        /// <returns>Not applicable</returns>
        public TEntity GetProductByIntegrationCodeFromDocumentDB(string IntegrationCode)
        {
            throw new NotImplementedException();
        }

        /// <summary>
        /// Gets messages from table storage
        /// </summary>
        /// <param name="partitionKey">Partition key</param>
        /// <param name="rowKey">Row key</param>
        /// <returns>Message if query is successful; otherwise, empty string</returns>
        public string GetMessagesFromTableStorage(string partitionKey, string rowKey)
        {
            // Reads from the "ProductsIntegrationCache" table, whatever connection string name was
            // passed to the constructor.
            TableStorageRepository<TableEntityWrapper<string>> rep3 = new TableStorageRepository<TableEntityWrapper<string>>(@"ProductsIntegrationCache");

            // The partition key and row key together identify a single entity. A lookup that finds
            // nothing yields null, which becomes the empty string below.
            TableEntityWrapper<string> message = rep3.GetSingleEntity(partitionKey, rowKey);

            if (message != null)
            {               
                // Content must not be null when the entity exists, or ToString() throws
                // NullReferenceException.
                return message.Content.ToString();
            }
            else
            {
                // The empty string stands for "no entity found", so callers cannot tell a missing
                // entity from one whose content is empty.
                return "";
            }
            
        }



        /// <summary>
        /// Every document-database method on this class throws NotImplementedException. Only
        /// GetMessagesFromTableStorage does any work.
        /// </summary>
        public List<TEntity> GetBulkProductsFromDocumentDB(string CompanyCode, string LifeCycle, string ProductTypeCode, string ProductName, string IntegrationCode, string Status)
        {
            throw new NotImplementedException();
        }

    }

}
