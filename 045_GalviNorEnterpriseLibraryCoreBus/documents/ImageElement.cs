// Part of the PDF document engine that 053 writes its documents with.
namespace GalviNor.EnterpriseLibrary.Documents.BusinessEntities
{
    /// <summary>
    /// An image placed by its top left corner (points from the page's top left corner) and drawn at
    /// Width by Height; ResourceKey names the document's image resource.
    /// </summary>
    public class ImageElement
    {
        public float Left { get; set; }

        public float Top { get; set; }

        public float Width { get; set; }

        public float Height { get; set; }

        public string ResourceKey { get; set; }
    }
}
