using System;

namespace JalriNo.Pdf.BusinessEntities
{
    /// <summary>
    /// Item base xml
    /// </summary>
    [Serializable]
    public class XmlDocumentTemplateItem
    {
        /// <summary>
        /// Fields default to null and zero, so an item created without setters sits at the origin
        /// with no size and no bound data field.
        /// </summary>
        private string _dataMember;
        /// <summary>
        /// Positions and sizes are plain integers with no range check; negative values are stored
        /// as given.
        /// </summary>
        private int _left;
        private int _top;
        private int _width;
        private int _height;

        /// <summary>
        /// Constructor
        /// </summary>
        public XmlDocumentTemplateItem() { }

        /// <summary>
        /// Viene popolata da stampa
        /// </summary>
        public string DataMember { get { return _dataMember; } set { _dataMember = value; } }

        /// <summary>
        /// Posiziona da sinistra
        /// </summary>
        public int Left { get { return _left; } set { _left = value; } }

        /// <summary>
        /// Posiziona dall'alto
        /// </summary>
        public int Top { get { return _top; } set { _top = value; } }

        /// <summary>
        /// Larghezza elemento
        /// </summary>
        public int Width { get { return _width; } set { _width = value; } }

        /// <summary>
        /// Alezza elemento
        /// </summary>
        public int Height { get { return _height; } set { _height = value; } }
    }
}
