// Stand-in for the DocumentDB transient-fault-handling package (outside code, not served):
// IReliableReadWriteDocumentClient, DocumentClient.AsReliable and DocumentDbRetryStrategy, with only the
// members 089's DocumentDBRepository calls. Writes are retried by the given strategy; every call is handed
// on to the real DocumentClient.
using System;
using System.Linq;
using System.Net;
using System.Threading.Tasks;
using Microsoft.Azure.Documents.Client.TransientFaultHandling.Strategies;
using Microsoft.Practices.EnterpriseLibrary.TransientFaultHandling;

namespace Microsoft.Azure.Documents.Client.TransientFaultHandling
{
    public interface IReliableReadWriteDocumentClient : IDisposable
    {
        Task<ResourceResponse<Document>> CreateDocumentAsync(string collectionLink, object document, RequestOptions options = null, bool disableAutomaticIdGeneration = false);
        Task<ResourceResponse<Document>> ReplaceDocumentAsync(string documentLink, object document, RequestOptions options = null);
        Task<ResourceResponse<Document>> DeleteDocumentAsync(string documentLink, RequestOptions options = null);
        Task<ResourceResponse<Database>> CreateDatabaseAsync(Database database, RequestOptions options = null);
        Task<ResourceResponse<DocumentCollection>> CreateDocumentCollectionAsync(string databaseLink, DocumentCollection documentCollection, RequestOptions options = null);
        IOrderedQueryable<T> CreateDocumentQuery<T>(string collectionLink, FeedOptions feedOptions = null);
        IQueryable<T> CreateDocumentQuery<T>(string collectionLink, string sqlExpression, FeedOptions feedOptions = null);
        IOrderedQueryable<Document> CreateDocumentQuery(string collectionLink, FeedOptions feedOptions = null);
        IOrderedQueryable<DocumentCollection> CreateDocumentCollectionQuery(string databaseLink, FeedOptions feedOptions = null);
        IOrderedQueryable<Database> CreateDatabaseQuery(FeedOptions feedOptions = null);
    }

    public static class DocumentClientExtensions
    {
        public static IReliableReadWriteDocumentClient AsReliable(this DocumentClient client, RetryStrategy retryStrategy)
        {
            return new ReliableReadWriteDocumentClient(client, retryStrategy);
        }
    }

    internal sealed class ReliableReadWriteDocumentClient : IReliableReadWriteDocumentClient
    {
        private readonly DocumentClient client;
        private readonly RetryStrategy retryStrategy;

        public ReliableReadWriteDocumentClient(DocumentClient client, RetryStrategy retryStrategy)
        {
            this.client = client ?? throw new ArgumentNullException(nameof(client));
            this.retryStrategy = retryStrategy ?? throw new ArgumentNullException(nameof(retryStrategy));
        }

        public Task<ResourceResponse<Document>> CreateDocumentAsync(string collectionLink, object document, RequestOptions options = null, bool disableAutomaticIdGeneration = false)
        {
            return ExecuteAsync(() => client.CreateDocumentAsync(collectionLink, document, options, disableAutomaticIdGeneration));
        }

        public Task<ResourceResponse<Document>> ReplaceDocumentAsync(string documentLink, object document, RequestOptions options = null)
        {
            return ExecuteAsync(() => client.ReplaceDocumentAsync(documentLink, document, options));
        }

        public Task<ResourceResponse<Document>> DeleteDocumentAsync(string documentLink, RequestOptions options = null)
        {
            return ExecuteAsync(() => client.DeleteDocumentAsync(documentLink, options));
        }

        public Task<ResourceResponse<Database>> CreateDatabaseAsync(Database database, RequestOptions options = null)
        {
            return ExecuteAsync(() => client.CreateDatabaseAsync(database, options));
        }

        public Task<ResourceResponse<DocumentCollection>> CreateDocumentCollectionAsync(string databaseLink, DocumentCollection documentCollection, RequestOptions options = null)
        {
            return ExecuteAsync(() => client.CreateDocumentCollectionAsync(databaseLink, documentCollection, options));
        }

        public IOrderedQueryable<T> CreateDocumentQuery<T>(string collectionLink, FeedOptions feedOptions = null)
        {
            return client.CreateDocumentQuery<T>(collectionLink, feedOptions);
        }

        public IQueryable<T> CreateDocumentQuery<T>(string collectionLink, string sqlExpression, FeedOptions feedOptions = null)
        {
            return client.CreateDocumentQuery<T>(collectionLink, sqlExpression, feedOptions);
        }

        public IOrderedQueryable<Document> CreateDocumentQuery(string collectionLink, FeedOptions feedOptions = null)
        {
            return client.CreateDocumentQuery(collectionLink, feedOptions);
        }

        public IOrderedQueryable<DocumentCollection> CreateDocumentCollectionQuery(string databaseLink, FeedOptions feedOptions = null)
        {
            return client.CreateDocumentCollectionQuery(databaseLink, feedOptions);
        }

        public IOrderedQueryable<Database> CreateDatabaseQuery(FeedOptions feedOptions = null)
        {
            return client.CreateDatabaseQuery(feedOptions);
        }

        public void Dispose()
        {
            client.Dispose();
        }

        private async Task<T> ExecuteAsync<T>(Func<Task<T>> action)
        {
            ShouldRetry shouldRetry = retryStrategy.GetShouldRetry();
            for (int retryCount = 0; ; retryCount++)
            {
                try
                {
                    return await action().ConfigureAwait(false);
                }
                catch (Exception ex)
                {
                    TimeSpan delay;
                    if (!shouldRetry(retryCount, ex, out delay)) throw;
                    if (retryCount == 0 && retryStrategy.FastFirstRetry) delay = TimeSpan.Zero;
                    await Task.Delay(delay).ConfigureAwait(false);
                }
            }
        }
    }
}

namespace Microsoft.Azure.Documents.Client.TransientFaultHandling.Strategies
{
    /// <summary>
    /// Retries only what the service reports as passing (429 too many requests, 503 unavailable),
    /// waiting as the service asks where it says, and otherwise as the inner strategy says.
    /// </summary>
    public class DocumentDbRetryStrategy : RetryStrategy
    {
        private readonly RetryStrategy inner;

        public DocumentDbRetryStrategy(RetryStrategy inner) : base(inner.FastFirstRetry)
        {
            this.inner = inner;
        }

        public override ShouldRetry GetShouldRetry()
        {
            ShouldRetry innerShouldRetry = inner.GetShouldRetry();
            return delegate (int retryCount, Exception lastException, out TimeSpan delay)
            {
                Exception ex = lastException is AggregateException ? lastException.GetBaseException() : lastException;
                DocumentClientException dce = ex as DocumentClientException;
                delay = TimeSpan.Zero;
                if (dce == null || (dce.StatusCode != (HttpStatusCode)429 && dce.StatusCode != HttpStatusCode.ServiceUnavailable))
                    return false;
                if (!innerShouldRetry(retryCount, lastException, out delay))
                    return false;
                if (dce.RetryAfter > TimeSpan.Zero) delay = dce.RetryAfter;
                return true;
            };
        }
    }
}
