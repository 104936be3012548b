using Microsoft.WindowsAzure.Storage;
using Microsoft.WindowsAzure.Storage.Table;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Configuration;
using System.Linq;

namespace JalriNo.Infra.AzureStorage
{
    /// <summary>
    /// Provides basic Azure table operations 
    /// </summary>
    /// <typeparam name="TEntity">Entity type</typeparam>
    public class TableStorageRepository<TEntity> where
        TEntity : class, ITableEntity, new()
    {
        private string tableName;
        private string connectionString;
        internal CloudTableClient tableClient;
        internal CloudTable table;

        public TableStorageRepository(string tableName)
        {
            this.tableName = tableName;

            // The same app setting is read again below. Both reads must use the identical key.
            if (ConfigurationManager.AppSettings["Microsoft.WindowsAzure.Storage.ConnectionString"] == null)
            {
                throw new Exception("Microsoft.WindowsAzure.Storage.ConnectionString is not defined.");
            }

            connectionString = ConfigurationManager.AppSettings["Microsoft.WindowsAzure.Storage.ConnectionString"];

            var account = CloudStorageAccount.Parse(connectionString);
            tableClient = account.CreateCloudTableClient();
            table = tableClient.GetTableReference(tableName);

            //create the table if not exists
            table.CreateIfNotExists();
        }

        /// <summary>
        /// Get items by row key if exists
        /// </summary>
        /// <param name="rowKey">Row key</param>
        /// <returns>Item list</returns>
        public List<TEntity> GetByRowKey(string rowKey)
        {
            var query = new TableQuery<TEntity>().Where(TableQuery.GenerateFilterCondition("RowKey", QueryComparisons.Equal, rowKey));

            // ExecuteQuery pages through results lazily, and ToList pulls every matching row at
            // once.
            var result = table.ExecuteQuery<TEntity>(query);

            return result.ToList();
        }

        /// <summary>
        /// Get items by partition key if exists
        /// </summary>
        /// <param name="partitionKey">Partition key</param>
        /// <returns>Item list</returns>
        public List<TEntity> GetByPartitionKey(string partitionKey)
        {
            var query = new TableQuery<TEntity>().Where(TableQuery.GenerateFilterCondition("PartitionKey", QueryComparisons.Equal, partitionKey));

            var result = table.ExecuteQuery<TEntity>(query);

            return result.ToList();
        }

        /// <summary>
        /// Get an item by partition key and row key if exists
        /// </summary>
        /// <param name="partitionKey">Partition key</param>
        /// <param name="rowKey">Row key</param>
        /// <returns>Item</returns>
        public TEntity GetSingleEntity(string partitionKey, string rowKey)
        {
            TableOperation retrieveOperation = TableOperation.Retrieve<TEntity>(partitionKey, rowKey);

            TableResult result = table.Execute(retrieveOperation);

            // A missing entity is reported as a 404 status on the result rather than by an
            // exception, so it becomes null here.
            if (result.HttpStatusCode == 404)
            {
                return null;
            }

            // If the stored row cannot be read as TEntity, the cast yields null as well.
            return result.Result as TEntity;
        }

        /// <summary>
        /// Insert new entity or replace existing one
        /// </summary>
        /// <param name="entity">Entity to process</param>
        /// <returns>TableResult</returns>
        public TableResult InsertOrReplace(TEntity entity)
        {
            TableOperation insertOrReplaceOperation = TableOperation.InsertOrReplace(entity);

            return table.Execute(insertOrReplaceOperation);
        }

        /// <summary>
        /// Insert a list of entities or replace existing one as a batch, Azure imposes some batch processing restrictions
        /// see: https://docs.microsoft.com/pt-br/rest/api/storageservices/performing-entity-group-transactions
        /// </summary>
        /// <param name="items">List of entities to ínsert or replace</param>
        /// <param name="pageSize">Page size for batch processing. The maximum size is 100</param>
        public void InsertOrReplaceBatch(List<TEntity> items, int pageSize)
        {
            // pageSize must be greater than zero, or this division throws. For example, 250 items
            // with pageSize 100 gives 2 full pages and a remainder of 50.
            int totalPages = (items.Count / pageSize);
            int addRestPages = (items.Count % pageSize);

            //process all pages except the last one
            if (totalPages > 0)
            {
                int skip = 0;
                for (int i = 1; i <= totalPages; i++)
                {
                    // Full pages start at 0, pageSize, 2*pageSize and so on. After the loop, skip
                    // holds the start of the last full page.
                    skip = pageSize * (i - 1);

                    var batchList = items.Skip(skip).Take(pageSize).ToList();

                    ExecuteInsertOrReplaceBatch(batchList);
                }

                //import the last page results
                if (addRestPages > 0)
                {
                    // The remainder starts right after the last full page. In the 250/100 example
                    // that is 100 + 100 = 200, so items 200 to 249 are sent.
                    var batchList = items.Skip(skip + pageSize).Take(addRestPages).ToList();

                    ExecuteInsertOrReplaceBatch(batchList);
                }
            }
            else if (items.Count > 0)
            {
                // Fewer items than pageSize fit in one batch, so the whole list is sent as is; an
                // empty list sends nothing, as the table service refuses an empty batch.
                ExecuteInsertOrReplaceBatch(items);
            }
        }

        private void ExecuteInsertOrReplaceBatch(List<TEntity> items)
        {
            try
            {
                var batch = new TableBatchOperation();

                foreach (var item in items)
                {
                    batch.InsertOrReplace(item);
                }

                table.ExecuteBatch(batch);
            }
            catch(StorageException ex)
            {
                throw ex;
            }
            catch(Exception ex)
            {
                throw ex;
            }
        }
    }
}
