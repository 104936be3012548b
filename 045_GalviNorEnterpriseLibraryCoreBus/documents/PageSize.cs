// Part of the PDF document engine:
// 030's XmlDocumentTemplate keeps a PageSize that 053 gives to each Page.
namespace GalviNor.EnterpriseLibrary.Documents.BusinessEntities
{
    using System;

    /// <summary>
    /// The size of a page in points (1/72 inch).
    /// </summary>
    [Serializable]
    public class PageSize
    {
        public float Width { get; set; }

        public float Height { get; set; }
    }
}
