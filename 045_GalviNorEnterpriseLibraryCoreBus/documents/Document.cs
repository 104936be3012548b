// Part of the PDF document engine that 053 writes its documents with.
namespace GalviNor.EnterpriseLibrary.Documents.BusinessEntities
{
    using System;
    using System.Collections.Generic;

    /// <summary>
    /// A document: its pages and the resources (fonts, images) that their elements name by key.
    /// A resource named "Background" is drawn under every page.
    /// </summary>
    public class Document : IDisposable
    {
        public List<Page> Pages { get; } = new List<Page>();

        public Dictionary<string, object> ResourceDictionary { get; } = new Dictionary<string, object>();

        /// <summary>
        /// Releases the resources that hold images.
        /// </summary>
        public void Dispose()
        {
            foreach (object resource in ResourceDictionary.Values)
            {
                (resource as IDisposable)?.Dispose();
            }
        }
    }
}
