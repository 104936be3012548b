/*
 * A generic repository that stores and queries entities in one DocumentDB collection. The database
 * and collection ids come from the constructor or from the "Microsoft.DocumentDB.ConnectionString"
 * app setting, which is parsed as semicolon-separated key=value pairs. The client, database and
 * collection are each created on first use and then cached. Touching Collection resolves Database
 * first, and both go through Client, so the first data call may read or create the database and
 * collection before the entity operation runs.
 */
namespace JalriNo.Infra.DocumentDB
{
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using System.Linq.Expressions;
    using System.Threading.Tasks;
    using System.Configuration;
    using System.Collections.Specialized;
    using System.Text.RegularExpressions;

    using Microsoft.Azure.Documents;
    using Microsoft.Azure.Documents.Client;
    using Microsoft.Azure.Documents.Linq;
    using Microsoft.Practices.EnterpriseLibrary.TransientFaultHandling;
    using Microsoft.Azure.Documents.Client.TransientFaultHandling;
    using Microsoft.Azure.Documents.Client.TransientFaultHandling.Strategies;
    public class DocumentDBRepository<TEntity> : IDisposable where TEntity : class
    {
        /// <summary>
        /// Set by the constructor, or filled from the connection string the first time DatabaseId
        /// is read.
        /// </summary>
        private string databaseId;

        private string collectionId;

        /// <summary>
        /// Cached after the first read-or-create and never refreshed for the life of this instance.
        /// </summary>
        private Database database;

        private DocumentCollection collection;

        private IReliableReadWriteDocumentClient client;

        public DocumentDBRepository() { }

        public DocumentDBRepository(string collection)
        {
            this.collectionId = collection;
        }

        public DocumentDBRepository(string database, string collection)
        {
            this.collectionId = collection;
            this.databaseId = database;
        }

        private string DatabaseId
        {
            get
            {
                // An empty string passed to the constructor is treated like a missing one and
                // falls back to the connection string.
                if (String.IsNullOrEmpty(this.databaseId))
                {
                    var cnn = ConfigurationManager.AppSettings["Microsoft.DocumentDB.ConnectionString"];                    
                    var cnnConfig = this.ParseQueryString(cnn);

                    // The default NameValueCollection ignores case, so "Database=x" and
                    // "database=x" both match here.
                    if (cnnConfig["database"] == null)
                    {
                        throw new Exception("Error: Invalid DocumentDB ConnectionString. 'Database' was not specified.");
                    }

                    this.databaseId = cnnConfig["database"];
                }

                return this.databaseId;
            }
        }

        private string CollectionId
        {
            get
            {
                if (String.IsNullOrEmpty(this.collectionId))
                {
                    var cnn = ConfigurationManager.AppSettings["Microsoft.DocumentDB.ConnectionString"];
                    var cnnConfig = this.ParseQueryString(cnn);

                    if (cnnConfig["collection"] == null)
                    {
                        throw new Exception("Error: Invalid DocumentDB ConnectionString. 'Collection' was not especified.");
                    }

                    this.collectionId = cnnConfig["collection"];
                }

                return this.collectionId;
            }
        }

        private Database Database
        {
            get
            {
                if (this.database == null)
                {
                   this.database = this.ReadOrCreateDatabase();
                }

                return this.database;
            }
        }

        private DocumentCollection Collection
        {
            get
            {
                if (this.collection == null)
                {
                    // Reading Database.SelfLink resolves the database first, so the first access
                    // can make up to four service calls: database query, database create,
                    // collection query and collection create.
                    this.collection = this.ReadOrCreateCollection(Database.SelfLink);
                }

                return this.collection;
            }
        }

        private IReliableReadWriteDocumentClient Client
        {
            get
            {
                if (this.client == null)
                {
                    // AccountEndpoint and AccountKey are read from the same setting on every lazy
                    // build. A missing setting gives a null string, and Regex.Split then throws
                    // ArgumentNullException.
                    var cnn = ConfigurationManager.AppSettings["Microsoft.DocumentDB.ConnectionString"];
                    var cnnConfig = this.ParseQueryString(cnn);

                    if (cnnConfig["AccountEndpoint"] == null)
                    {
                        throw new Exception("Error: Invalid DocumentDB ConnectionString. 'AccountEndpoint' was not especified.");
                    }

                    if (cnnConfig["AccountKey"] == null)
                    {
                        throw new Exception("Error: Invalid DocumentDB ConnectionString. 'AccountKey' was not especified.");
                    }

                    string endpointUri = cnnConfig["AccountEndpoint"];
                    string primaryKey = cnnConfig["AccountKey"];

                    var docClient = new DocumentClient(new Uri(endpointUri), primaryKey);

                    // Exponential backoff with FastFirstRetry, so the first retry runs at once and
                    // later retries wait longer.
                    RetryStrategy retryStrategy = new DocumentDbRetryStrategy(RetryStrategy.DefaultExponential)
                    {
                        FastFirstRetry = true
                    };

                    // Every later call through Client uses the retrying wrapper rather than the
                    // raw DocumentClient.
                    this.client = docClient.AsReliable(retryStrategy);

                }
                return this.client;
            }
        }

        public async Task<Document> CreateItemAsync(TEntity item)
        {
            return await this.Client.CreateDocumentAsync(Collection.SelfLink, item, null, false);
        }

        public TEntity GetItem(Expression<Func<TEntity, bool>> predicate)
        {
            // The predicate becomes part of the service query. FirstOrDefault returns null when no
            // document matches.
            return this.Client.CreateDocumentQuery<TEntity>(Collection.DocumentsLink).Where(predicate).AsEnumerable().FirstOrDefault();
        }

        public IEnumerable<TEntity> GetItems(Expression<Func<TEntity, bool>> predicate)
        {
            return this.Client.CreateDocumentQuery<TEntity>(Collection.DocumentsLink).Where(predicate).AsEnumerable();
        }

        public IEnumerable<TEntity> GetItems(string query)
        {
            // The SQL text goes to the service unchanged. Nothing runs until the caller enumerates
            // the result.
            return this.Client.CreateDocumentQuery<TEntity>(Collection.DocumentsLink, query);
        }

        public Document GetDocument(string id)
        {
            // The query is untyped, so this returns the stored Document with its SelfLink rather
            // than a TEntity.
            return this.Client.CreateDocumentQuery(Collection.DocumentsLink)
                .Where(d => d.Id == id)
                .AsEnumerable()
                .FirstOrDefault();
        }

        public async Task<Document> UpdateItemAsync(string id, TEntity item)
        {
            // Replace needs the document's self link, so the id is first looked up with a query.
            Document doc = this.GetDocument(id);
            return await this.Client.ReplaceDocumentAsync(doc.SelfLink, item);

        }

        public async Task DeleteItemAsync(string id)
        {
            Document doc = this.GetDocument(id);
            if (doc != null)
            {
                // GetDocument has already gone through Client, so the client field is set by this
                // point. An id with no document does nothing.
                await this.client.DeleteDocumentAsync(doc.SelfLink);
            }
        }

        public void Dispose()
        {
            // Only a client that was actually built is disposed. The cached database and
            // collection objects are kept.
            if (this.client != null)
            {
                this.client.Dispose();
            }
        }

        private NameValueCollection ParseQueryString(string s)
        {
            NameValueCollection nvc = new NameValueCollection();

            foreach (string vp in Regex.Split(s, ";"))
            {
                string[] singlePair = Regex.Split(vp, "=");
                if (singlePair.Length >= 2)
                {
                    var firstEqual = vp.IndexOf("=");
                    // A repeated key is appended, and the indexer then returns all of its values
                    // joined by commas.
                    nvc.Add(vp.Substring(0, firstEqual), vp.Substring(firstEqual + 1));
                }
                else
                {
                    // A part without '=' becomes a key with an empty value, so a trailing ';' adds
                    // an empty key.
                    nvc.Add(singlePair[0], String.Empty);
                }
            }

            return nvc;
        }

        private DocumentCollection ReadOrCreateCollection(string databaseLink)
        {
            var col = this.Client.CreateDocumentCollectionQuery(databaseLink).Where(c => c.Id == this.CollectionId).AsEnumerable().FirstOrDefault();

            if (col == null)
            {
                // .Result blocks the calling thread until the collection is created.
                col = this.Client.CreateDocumentCollectionAsync(databaseLink, new DocumentCollection { Id = CollectionId }).Result;
            }

            return col;
        }

        private Database ReadOrCreateDatabase()
        {
            // The database is matched by id across the account and is created with .Result, which
            // blocks, if none matches.
            var db = this.Client.CreateDatabaseQuery().Where(d => d.Id == DatabaseId).AsEnumerable().FirstOrDefault();

            if (db == null)
            {
                db = this.Client.CreateDatabaseAsync(new Database { Id = DatabaseId }).Result;
            }

            return db;
        }
    }
}
