/*
 * Describes a rectangle to print: the inherited DataMember, position and size place it, and the
 * fields below hold a Code string, two colour names and a font. The constructor presets the
 * colours and font, so a rectangle left unconfigured gets a white background, black foreground and
 * Arial at size 12.
 */
using System;

namespace JalriNo.Pdf.BusinessEntities
{
    /// <summary>
    /// Rettangolo
    /// </summary>
    [Serializable]
    public class RectangleElement : XmlDocumentTemplateItem
    {
        private string _code;
        private string _backGroundColor;
        /// <summary>
        /// Backs the ForeColor property, despite its shorter name.
        /// </summary>
        private string _forColor;
        private string _fontName;
        private int _fontSize;

        /// <summary>
        /// Constructor
        /// </summary>
        public RectangleElement()
        {
            // The defaults are assigned through the properties, so any later assignment replaces
            // them, while Code stays null until it is set.
            BackGroundColor = "White";
            ForeColor = "Black";
            FontName = "Arial";
            FontSize = 12;
        }

        /// <summary>
        /// Testo da stampare
        /// </summary>
        public string Code
        {
            get { return _code; }
            set { _code = value; }
        }

        /// <summary>
        /// BackGround
        /// </summary>
        public string BackGroundColor
        {
            get { return _backGroundColor; }
            set { _backGroundColor = value; }
        }

        /// <summary>
        /// ForeColor (del font)
        /// </summary>
        public string ForeColor
        {
            get { return _forColor; }
            set { _forColor = value; }
        }

        /// <summary>
        /// FontName
        /// </summary>
        public string FontName
        {
            get { return _fontName; }
            set { _fontName = value; }
        }

        /// <summary>
        /// FontSize
        /// </summary>
        public int FontSize
        {
            get { return _fontSize; }
            set { _fontSize = value; }
        }
    }
}
