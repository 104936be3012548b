using Microsoft.WindowsAzure.Storage.Table;
using Newtonsoft.Json;
using System;

namespace JalriNo.Infra.AzureStorage
{
    /// <summary>
    /// Wraps a Json object as a Table Entity
    /// </summary>
    /// <typeparam name="TEntity">Entity type</typeparam>
    public class TableEntityWrapper<TEntity>: TableEntity where TEntity:class
    {
        private TEntity _content;
        public TableEntityWrapper(string partitionKey, 
                string rowKey, 
                TEntity content)
        {
            base.PartitionKey = partitionKey;
            base.RowKey = rowKey;
            this.Content = content;
            // CreationDate is set only by this constructor. Entities read back through the
            // parameterless constructor keep the stored value.
            this.CreationDate = DateTime.UtcNow;
        }

        /// <summary>
        /// The parameterless constructor lets the table client create instances when reading rows.
        /// </summary>
        public TableEntityWrapper()
        { }

        /// <summary>
        /// Object that represents the json content
        /// </summary>
        public TEntity Content
        {
            get
            {
                // Every read deserializes SerializedContent again, so each get returns a new
                // object. Changes to that object are not stored unless it is assigned back to
                // Content.
                _content = JsonConvert.DeserializeObject<TEntity>(SerializedContent);
                return _content;
            }
            set
            {
                _content = value;
                //serialize the content as a Json object
                SerializedContent = JsonConvert.SerializeObject(value);
            }
        }

        /// <summary>
        /// Json serialized content
        /// </summary>
        public string SerializedContent { get; set; }
        public DateTime CreationDate { get; set; }
    }
}
