using System;

namespace JalriNo.Pdf.BusinessEntities
{
    /// <summary>
    /// Image
    /// </summary>
    [Serializable]
    public class ImageElement : XmlDocumentTemplateItem
    {
        /// <summary>
        /// Image width and height use separate fields from the base item.
        /// </summary>
        private int _height;

        private int _width;

        private string _path;

        /// <summary>
        /// Altezza max img
        /// </summary>
        public new int Height { get { return _height; } set { _height = value; } }

        /// <summary>
        /// Larghezza max img
        /// </summary>
        public new int Width { get { return _width; } set { _width = value; } }

        /// <summary>
        /// Percorso img
        /// </summary>
        public string Path { get { return _path; } set { _path = value; } }

        /// <summary>
        /// Constructor
        /// </summary>
        public ImageElement()
        { }
    }
}
