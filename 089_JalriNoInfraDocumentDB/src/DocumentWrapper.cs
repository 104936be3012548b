/*
 * Wraps an entity for storage as a JSON document, recording its type names, company code and UTC
 * modification time. The constructor serializes the entity and, when that JSON is too large,
 * stores compact GZip-compressed JSON flagged by ContentType and Compression; otherwise it keeps
 * the entity object itself. GetContent reverses this, decompressing and deserializing as needed,
 * and rewrites the wrapper's fields so later calls find TEntity directly.
 */
using Microsoft.Azure.Documents;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Text;
using JalriNo.Infra.Common;

namespace JalriNo.Infra.DocumentDB
{
    /// <summary>
    /// Holds the content of an actual Document OR a string with the json of an actual Document if the
    /// Document is Gzipped or its size is greater than 512Kb
    /// </summary>
    /// <typeparam name="TEntity"></typeparam>
    public class DocumentWrapper<TEntity> where TEntity : class
    {
        const Int32 maxDocumentSizeInBytes = 522000; //512Kb

        /// <summary>
        /// Unique Identifier for the Document. (GUID)
        /// </summary>
        [JsonProperty(PropertyName = "id")]
        public String Id;
        public String CompanyCode;
        public String ContentType;
        public String Compression;
        public String TypeName;
        public String TypeFullName;
        public DateTime LastDateModified;
        public DateTime? LastDateProcessed;
        public Dictionary<String, Object> ExtendedProperties;
        public dynamic DocumentContent;

        public DocumentWrapper(
            String documentId,
            TEntity documentContent,
            String companyCode = null)
        {
            this.Id = documentId;
            this.LastDateModified = DateTime.UtcNow;
            this.CompanyCode = companyCode;

            var objectType = typeof(TEntity);

            // Produces "Namespace.Type, AssemblyName", the assembly-qualified form Type.GetType
            // can resolve.
            this.TypeFullName = String.Format("{0}, {1}", objectType.FullName, objectType.Assembly.GetName().Name);
            this.TypeName = String.Format("{0}", objectType.FullName);

            var documentJson = JsonConvert.SerializeObject(documentContent, Formatting.Indented);
            // Encoding.Unicode counts two bytes per character, so indented JSON of 261,001
            // characters (522,002 bytes) takes the compressed path.
            if (Encoding.Unicode.GetByteCount(documentJson) > maxDocumentSizeInBytes)
            {
                this.ContentType = "Json";
                this.DocumentContent = JsonConvert.SerializeObject(documentContent, Formatting.None);
                GZip.CompressContent(this.DocumentContent);
                this.DocumentContent = GZip.CompressContent(this.DocumentContent);
                this.Compression = "GZip";
            }
            else
            {
                this.ContentType = null;
                this.Compression = null;
                this.DocumentContent = documentContent;
            }
        }

        /// <summary>
        /// Lets a serializer create an empty wrapper and fill its public fields.
        /// </summary>
        public DocumentWrapper()
        {
        }

        public TEntity GetContent()
        {
            if (this.DocumentContent != null)
            {
                if (this.Compression == "GZip")
                {
                    this.Compression = null;
                    // Compressed content must be held as a Base64 string here; clearing
                    // Compression first keeps a later call from decompressing again.
                    this.DocumentContent = GZip.UncompressContent(Convert.FromBase64String(this.DocumentContent));
                }

                var objectType = typeof(TEntity);

                if (this.ContentType == null || this.ContentType == "Json")
                {
                    // Content that is not already TEntity, such as decompressed text or a
                    // deserialized object, is re-parsed from its string form.
                    if (this.DocumentContent.GetType() != objectType)
                    {
                        this.ContentType = null;
                        this.DocumentContent = JsonConvert.DeserializeObject<TEntity>(this.DocumentContent.ToString());
                    }
                }
            }

            // Returns null when there is no content.
            return (TEntity)this.DocumentContent;
        }
    }
}
