// The storage-provider contracts that BlobsManager implements and that
// 068's QualityService and 072's DBManagerSales call (Upload, Download, Delete, GetBlobUri). Every caller
// passes false as the fifth argument of Upload, and BlobsManager reads none.
namespace GalviNor.Azure.CrossCutting
{
    public interface IStorageProvider
    {
        void Upload(string fileName, byte[] content, string contentType, string containerName, bool flag);

        byte[] Download(string fileName, string containerName);

        bool Delete(string fileName, string containerName);
    }

    /// <summary>A blob store that also tells the address of a container (072's DBManagerSales).</summary>
    public interface IStorageBlobProvider : IStorageProvider
    {
        string GetBlobUri(string containerName);
    }

    /// <summary>Where a provider runs.</summary>
    public enum RuntimeEnvironment
    {
        Azure
    }
}
