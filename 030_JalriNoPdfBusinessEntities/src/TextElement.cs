using System;

namespace JalriNo.Pdf.BusinessEntities
{
    /// <summary>
    /// Elemento a Testo
    /// </summary>
    [Serializable]
    public class TextElement : XmlDocumentTemplateItem
    {
        /// <summary>
        /// Nothing ties DefaultText to MaxLength; a default longer than MaxLength is kept as is.
        /// </summary>
        private string _defaultText;
        /// <summary>
        /// MaxLength starts at zero, and FontName and FontSize start unset, unlike
        /// RectangleElement, which supplies font defaults in its constructor.
        /// </summary>
        private int _maxLength;
        private string _fontName;
        private int _fontSize;

        /// <summary>
        /// Default text
        /// </summary>
        public string DefaultText { get { return _defaultText; } set { _defaultText = value; } }

        /// <summary>
        /// Max length char
        /// </summary>
        public int MaxLength { get { return _maxLength; } set { _maxLength = value; } }

        /// <summary>
        /// FontName
        /// </summary>
        public string FontName { get { return _fontName; } set { _fontName = value; } }

        /// <summary>
        /// FontSize
        /// </summary>
        public int FontSize { get { return _fontSize; } set { _fontSize = value; } }

        /// <summary>
        /// Constructor
        /// </summary>
        public TextElement() { }
    }
}
