// Part of the PDF document engine that 053 writes its documents with.
namespace GalviNor.EnterpriseLibrary.Documents.BusinessEntities
{
    /// <summary>
    /// A line of text; Left and Top (points from the page's top left corner) place the top of the line,
    /// Size is the font size and ResourceKey names the document's font resource.
    /// </summary>
    public class TextElement
    {
        public string Text { get; set; }

        public float Left { get; set; }

        public float Top { get; set; }

        public float Size { get; set; }

        public string ResourceKey { get; set; }
    }
}
