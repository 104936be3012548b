/*
 * Wraps Azure Blob storage behind IStorageBlobProvider. Each method builds its own storage account
 * and blob client from the ConnectionString field, so no client is kept between calls. Upload
 * ensures the container exists, opens it to anonymous blob reads, writes the bytes, then sets
 * metadata and content type. Download and Delete address one block blob by name, and
 * DeleteTemporary sweeps a container for matching blobs last changed before today.
 * ConnectionString is public and read on every call, so changing it redirects later calls.
 */
using System;
using System.Linq;
using System.Text;
using GalviNor.Azure.CrossCutting;
using System.IO;
using Microsoft.WindowsAzure.Storage;
using Microsoft.WindowsAzure.Storage.Blob;

namespace GalviNor.Azure.Storage
{
    public class BlobsManager : IStorageBlobProvider
    {
        public string ConnectionString;
        public BlobsManager(string connectionString)
        {
            this.ConnectionString = connectionString;
        }
        public void Upload(string fileName, byte[] content, string contentType,string containerName, bool flag = false)
        {
            CloudStorageAccount account;

            // Only Upload maps this exact literal to the local emulator account; the other methods
            // hand the string straight to Parse.
            if (ConnectionString == "UseDevelopmentStorage=true")
            {
                 account = CloudStorageAccount.DevelopmentStorageAccount;
            }
            else
            {
                account = CloudStorageAccount.Parse(ConnectionString);
            }
            
            CloudBlobClient client = account.CreateCloudBlobClient();

            CloudBlobContainer container = client.GetContainerReference(containerName);
            try
            {
                container.CreateIfNotExists();
                // Blob-level public access lets anyone read a blob by its URI but not list the
                // container; this is reapplied on every upload.
                container.SetPermissions(new BlobContainerPermissions { PublicAccess = BlobContainerPublicAccessType.Blob });

                var blob = container.GetBlockBlobReference(fileName);
                var memoryStream = new MemoryStream(content);
                blob.UploadFromStream(memoryStream);
                // Metadata and content type are sent with separate service calls after the
                // content, so a failure here leaves the blob uploaded without them.
                blob.Metadata["FileName"] = fileName;
                blob.Metadata["Submitter"] = "Atomated Encoder";
                blob.SetMetadata();
                blob.Properties.ContentType = contentType;
                blob.SetProperties();
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }
        public byte[] Download(string fileName, string containerName)
        {
            CloudStorageAccount account = CloudStorageAccount.Parse(this.ConnectionString);
            var blobClient = account.CreateCloudBlobClient();
            CloudBlobContainer container = blobClient.GetContainerReference(containerName);

            var blob = container.GetBlockBlobReference(fileName);
            var memoryStream = new MemoryStream();
            blob.DownloadToStream(memoryStream);
            return memoryStream.ToArray();
        }
        public bool Delete(string fileName, string containerName)
        {
            CloudStorageAccount account = CloudStorageAccount.Parse(this.ConnectionString);
            var blobClient = account.CreateCloudBlobClient();
            CloudBlobContainer container = blobClient.GetContainerReference(containerName);

            var blob = container.GetBlockBlobReference(fileName);
            // Any exception, including a missing blob, is reported as false rather than thrown.
            bool deleted = false;

            try
            {
                blob.Delete();
                deleted = true;
            }
            catch (Exception)
            {
                deleted = false;
            }
            return deleted;
        }
        public bool DeleteTemporary(string containerName, string find, string ContentType)
        {
            CloudStorageAccount account = CloudStorageAccount.Parse(this.ConnectionString);
            var blobClient = account.CreateCloudBlobClient();
            CloudBlobContainer container = blobClient.GetContainerReference(containerName);
            var day = DateTime.UtcNow;

            // Dates are compared as yyyyMMdd integers in UTC, so a blob changed late yesterday
            // gives a smaller number and is deleted, while one changed earlier today is equal and
            // kept.
            string today = day.ToString("yyyyMMdd");

            foreach (var item in container.ListBlobs())
            {
                // Case-sensitive substring test on the full URI, so the account or container part
                // can also match.
                if (item.Uri.ToString().IndexOf(find) != -1)
                {
                    // The fresh reference has no properties loaded, so FetchAttributes must run
                    // before LastModified and ContentType are read.
                    var blob = new CloudBlockBlob(item.Uri, account.Credentials);
                    blob.FetchAttributes();
                    BlobProperties properties = null;
                    properties = blob.Properties;

                    var lastmodified = properties.LastModified;
                    string LastModification = lastmodified.Value.UtcDateTime.ToString("yyyyMMdd");

                    // Content type must match exactly, case included.
                    if (Convert.ToInt32(LastModification) < Convert.ToInt32(today) && properties.ContentType.ToString()==ContentType)
                    {
                        blob.Delete();  
                    }
                    
                }
            }
            // Returns true whether or not anything was deleted.
            return true;
        }
        /// <summary>Address of the container (written for 072, which returns it for an uploaded document).</summary>
        public string GetBlobUri(string containerName)
        {
            CloudStorageAccount account = CloudStorageAccount.Parse(this.ConnectionString);
            // Builds the address locally without checking that the container exists.
            return account.CreateCloudBlobClient().GetContainerReference(containerName).Uri.ToString();
        }
        public RuntimeEnvironment GetCurrentRuntimeEnvironment()
        {
            return RuntimeEnvironment.Azure;
        }

    }
}
