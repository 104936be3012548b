// Part of the PDF document engine that 053 writes its documents with.
namespace GalviNor.EnterpriseLibrary.Documents.BusinessEntities
{
    using System.Collections.Generic;

    /// <summary>
    /// One page: its size and its text and image elements by key, drawn in the order they were added.
    /// </summary>
    public class Page
    {
        public PageSize Size { get; set; }

        public Dictionary<string, object> Elements { get; } = new Dictionary<string, object>();
    }
}
