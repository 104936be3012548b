#region UsingDirectives
using System;
using System.Collections.Generic;
using System.Linq.Expressions;
using Microsoft.Azure.Documents;
using Microsoft.Azure.Documents.Client;
using Microsoft.Azure.Documents.Linq;
using Microsoft.Practices.TransientFaultHandling;
using JalriNo.Infra.ServiceBus;
using JalriNo.Domain.Core;
using JalriNo.Domain.Products;
using Microsoft.WindowsAzure.Storage;
using Microsoft.WindowsAzure.Storage.Blob;
using Microsoft.WindowsAzure.Storage.Queue;
using Microsoft.WindowsAzure.Storage.Table;
using System.Threading;
using JalriNo.Infra.Data.Shared;
using JalriNo.Infra.DocumentDB;
using JalriNo.Common.BusinessEntities;
using JalriNo.Products.BusinessEntities;
using Microsoft.WindowsAzure.ServiceRuntime;
using System.Data.SqlClient;
using System.Data.Entity.Infrastructure;
#endregion

namespace JalriNo.Infra.Data.Products
{
    public class ProductsWorkerRoleRepository<TEntity> : IProductsRepository<TEntity>
      where TEntity : class
    {
        /// <summary>
        /// Defines the connection string name
        /// </summary>
        protected string connectionStringName;

        /// <summary>
        /// Defines the string connection
        /// </summary>
        protected string stringConnection;

        /// <summary>
        /// Defines the current type
        /// </summary>
        protected TEntity currentType;

        #region Constructors

        /// <summary>
        /// Initializes a new instance of the <see cref="ProductsWorkerRoleRepository{TEntity}"/> class.
        /// </summary>
        /// <param name="ConnectionStringName">The connection string name<see cref="string"/></param>
       public ProductsWorkerRoleRepository(string ConnectionStringName)
        {
            connectionStringName = ConnectionStringName;
            stringConnection = "";
            // TEntity must have a public parameterless constructor. Otherwise Activator throws and
            // the repository cannot be constructed.
            currentType = Activator.CreateInstance<TEntity>();
        }

        #endregion

        #region IRepository implementation

        /// <summary>
        /// The Save
        /// </summary>
        /// <param name="item">The item <see cref="TEntity"/></param>
        /// <returns>The <see cref="int"/></returns>
        public int Save(TEntity item)
        {
            throw new NotImplementedException();
        }
        #endregion

        #region Public methods

        /// <summary>
        /// The Get
        /// </summary>
        /// <param name="id">The id <see cref="string"/></param>
        /// <returns>The <see cref="TEntity"/></returns>
        public TEntity Get(string id)
        {
            throw new NotImplementedException();
        }

        /// <summary>
        /// The GetItems
        /// </summary>
        /// <param name="ids">The ids <see cref="List{string}"/></param>
        /// <returns>The <see cref="List{TEntity}"/></returns>
        public List<TEntity> GetItems(List<string> ids)
        {
            throw new NotImplementedException();
        }

        /// <summary>
        /// The GetItems
        /// </summary>
        /// <param name="predicate">The predicate <see cref="Expression{Func{TEntity, bool}}"/></param>
        /// <returns>The <see cref="List{TEntity}"/></returns>
        public List<TEntity> GetItems(Expression<Func<TEntity, bool>> predicate)
        {
            throw new NotImplementedException();
        }
        /// <summary>
        /// The GetProductsFromDocumentDB
        /// </summary>
        /// <param name="CompanyCode">The CompanyCode <see cref="string"/></param>
        /// <param name="LifeCycle">The LifeCycle <see cref="string"/></param>
        /// <param name="ProductTypeCode">The ProductTypeCode <see cref="string"/></param>
        /// <param name="ProductName">The ProductName <see cref="string"/></param>
        /// <param name="IntegrationCode">The IntegrationCode <see cref="string"/></param>
        /// <returns>The <see cref="List{TEntity}"/></returns>
        public List<TEntity> GetProductsFromDocumentDB(string CompanyCode, string LifeCycle, string ProductTypeCode, string ProductName, string IntegrationCode)
        {
            throw new NotImplementedException();
        }

        /// <summary>
        /// The GetProductByIntegrationCodeFromDocumentDB
        /// </summary>
        /// <param name="IntegrationCode">The IntegrationCode <see cref="string"/></param>
        /// <returns>The <see cref="TEntity"/></returns>
        public TEntity GetProductByIntegrationCodeFromDocumentDB(string IntegrationCode)
        {
            throw new NotImplementedException();
        }

        /// <summary>
        /// The GetProductByProductIdFromDocumentDB
        /// </summary>
        /// <param name="ProductId">The ProductId <see cref="string"/></param>
        /// <returns>The <see cref="TEntity"/></returns>
        public TEntity GetProductByProductIdFromDocumentDB(string ProductId)
        {
            throw new NotImplementedException();
        }

        /// <summary>
        /// The SaveProductDocumentDB
        /// </summary>
        /// <param name="TProduct">The TProduct <see cref="TEntity"/></param>
        /// <param name="companyCode">The companyCode <see cref="string"/></param>
        public void SaveProductDocumentDB(TEntity TProduct, string companyCode)
        {
            throw new NotImplementedException();
        }

        /// <summary>
        /// The UpdateProductDocumentDB
        /// </summary>
        /// <param name="identifier">The identifier <see cref="string"/></param>
        /// <param name="companyCode">The companyCode <see cref="string"/></param>
        /// <param name="IsActive">The IsActive <see cref="bool"/></param>
        public void UpdateProductDocumentDB(string identifier, string companyCode, bool IsActive)
        {
            throw new NotImplementedException();
        }

        /// <summary>
        /// The SendProductsToUpdate
        /// </summary>
        /// <param name="ids">The ids <see cref="List{string}"/></param>
        /// <param name="companyCode">The companyCode <see cref="string"/></param>
        /// <param name="requiredBy">The requiredBy <see cref="string"/></param>
        /// <param name="isActive">The isActive <see cref="bool"/></param>
        public void SendProductsToUpdate(List<string> ids, string companyCode, string requiredBy, bool isActive)
        {
            QueueManager queueManager;
            int attempts = 0;
            bool messageSent = false;
            // Update and transfer requests share this one queue name. The message shape is the
            // only difference between them: transfer messages have no IsActive field.
            queueManager = new QueueManager("productsintegration");
            //if queue does not exists, we create the queue
            if (!queueManager.QueueExists())
            {
                Console.WriteLine("Creating Queue");
                queueManager.CreateQueue();
            }
            // An empty list sends nothing, but the queue check and creation above still run. A
            // null list throws once the loop starts.
            foreach (var id in ids)
            {
                //We create a queue message
                dynamic queueMessage = new System.Dynamic.ExpandoObject();
                try
                {
                    queueMessage.Id = Guid.NewGuid();
                    queueMessage.CompanyCode = companyCode;
                    queueMessage.ProductId = id;
                    queueMessage.IsActive = isActive;
                    queueMessage.RequestedBy = requiredBy;
                    // RequestedDate uses local server time, not UTC, so its value depends on the
                    // machine's time zone.
                    queueMessage.RequestedDate = DateTime.Now;
                    //we put into an envelope to manage it inside the bus
                    var envelope = new Microsoft.ServiceBus.Messaging.BrokeredMessage(queueMessage);
                    // MessageId is a second GUID, independent of the body Id. Each envelope
                    // therefore has two different identifiers.
                    envelope.MessageId = System.Guid.NewGuid().ToString();

                    //We send the message to the bus
                    queueManager.QueueMessage(envelope);
                }


                catch (Exception ex_sb)
                {
                    // When companyCode is null, a failed send is not retried and no exception
                    // reaches the caller. That id is skipped silently and the loop continues with
                    // the next one.
                    if (queueMessage != null && queueManager != null && companyCode != null)
                    {
                        attempts = 0;
                        messageSent = false;
                        // The first send has already failed here, so each id gets at most four
                        // sends: the original plus three retries. A success on any retry ends the
                        // loop and moves on to the next id.
                        while (!messageSent && attempts < 3)
                        {
                            attempts += 1;
                            // Each retry builds a brand-new message and envelope instead of
                            // resending the failed one, so every attempt carries its own Id and
                            // MessageId. Receivers cannot rely on these values to spot duplicates
                            // of the same product request.
                            queueMessage = new System.Dynamic.ExpandoObject();
                            queueMessage.Id = Guid.NewGuid();
                            queueMessage.CompanyCode = companyCode;
                            queueMessage.ProductId = id;
                            queueMessage.IsActive = isActive;
                            queueMessage.RequestedBy = requiredBy;
                            queueMessage.RequestedDate = DateTime.Now;
                            //we put into an envelope to manage it inside the bus
                            var envelope = new Microsoft.ServiceBus.Messaging.BrokeredMessage(queueMessage);
                            envelope.MessageId = System.Guid.NewGuid().ToString();
                            try
                            {
                                //We send the message to the bus
                                queueManager.QueueMessage(envelope);
                                messageSent = true;
                            }
                            catch (Exception ex_sb2)
                            {
                                messageSent = false;
                                //We try again: Network glitches
                                if (attempts >= 3)
                                {
                                    throw ex_sb2;
                                }
                                else System.Threading.Thread.Sleep(2000);                                
                            }
                        }
                    }

                }
            }
        }

         /// <summary>
        /// The SendProductsToTransfer
        /// </summary>
        /// <param name="ids">The ids <see cref="List{string}"/></param>
        /// <param name="companyCode">The companyCode <see cref="string"/></param>
        /// <param name="requiredBy">The requiredBy <see cref="string"/></param>
        public void SendProductsToTransfer(List<string> ids, string companyCode, string requiredBy)
        {
            QueueManager queueManager = null; int attempts = 0;
            bool messageSent = false;
            queueManager = new QueueManager("productsintegration");
            //if queue does not exists, we create the queue
            if (!queueManager.QueueExists())
            {
                Console.WriteLine("Creating Queue");
                queueManager.CreateQueue();
            }
            // Each id is queued as its own message, in list order. Duplicate ids in the list
            // produce duplicate messages.
            foreach (var id in ids)
            {

                //We create a queue message
                dynamic queueMessage = new System.Dynamic.ExpandoObject();
                try
                {
                    queueMessage.Id = Guid.NewGuid();
                    queueMessage.CompanyCode = companyCode;
                    queueMessage.ProductId = id;
                    queueMessage.RequestedBy = requiredBy;
                    // Transfer requests carry no IsActive flag, unlike update requests.
                    queueMessage.RequestedDate = DateTime.Now;
                    //we put into an envelope to manage it inside the bus
                    var envelope = new Microsoft.ServiceBus.Messaging.BrokeredMessage(queueMessage);
                    envelope.MessageId = System.Guid.NewGuid().ToString();

                    //We send the message to the bus
                    queueManager.QueueMessage(envelope);
                    
                }


                catch (Exception ex_sb)
                {
                    // With a null companyCode, a failed transfer send is dropped silently rather
                    // than retried.
                    if (queueMessage != null && queueManager != null && companyCode != null) {
                        attempts = 0;
                        messageSent = false;
                        // Same rule as the update path: after the first failure, at most three
                        // more sends, each with a fresh message and new Ids.
                        while (!messageSent && attempts < 3)
                        {
                            attempts += 1;
                            queueMessage = new System.Dynamic.ExpandoObject();
                            queueMessage.Id = Guid.NewGuid();
                            queueMessage.CompanyCode = companyCode;
                            queueMessage.ProductId = id;
                            queueMessage.RequestedBy = requiredBy;
                            queueMessage.RequestedDate = DateTime.Now;
                            //we put into an envelope to manage it inside the bus
                            var envelope = new Microsoft.ServiceBus.Messaging.BrokeredMessage(queueMessage);
                            envelope.MessageId = System.Guid.NewGuid().ToString();
                            try
                            {
                                //We send the message to the bus
                                queueManager.QueueMessage(envelope);
                                messageSent = true;
                            }
                            catch (Exception ex_sb2)
                            {
                                messageSent = false;
                                //We try again: Network glitches
                                if (attempts >= 3)
                                {
                                    throw ex_sb2;
                                }
                                else System.Threading.Thread.Sleep(2000);
                            }
                        }
                    }

                }
            }
        }

        /// <summary>
        /// The GetMessagesFromTableStorage
        /// </summary>
        /// <param name="partitionKey">The partitionKey <see cref="string"/></param>
        /// <param name="rowKey">The rowKey <see cref="string"/></param>
        /// <returns>The <see cref="string"/></returns>
         public string GetMessagesFromTableStorage(string partitionKey, string rowKey)
        {
            throw new NotImplementedException();
        }

        /// <summary>
        /// The GetBulkProductsFromDocumentDB
        /// </summary>
        /// <param name="CompanyCode">The CompanyCode <see cref="string"/></param>
        /// <param name="LifeCycle">The LifeCycle <see cref="string"/></param>
        /// <param name="ProductTypeCode">The ProductTypeCode <see cref="string"/></param>
        /// <param name="ProductName">The ProductName <see cref="string"/></param>
        /// <param name="IntegrationCode">The IntegrationCode <see cref="string"/></param>
        /// <param name="Status">The Status <see cref="string"/></param>
        /// <returns>The <see cref="List{TEntity}"/></returns>
        public List<TEntity> GetBulkProductsFromDocumentDB(string CompanyCode, string LifeCycle, string ProductTypeCode, string ProductName, string IntegrationCode, string Status)
        {
            throw new NotImplementedException();
        }
        #endregion
    }
}
