namespace GalviNor.EnterpriseLibrary.Core.BusinessEntities.Drawing
{
#if PocketPC
    /// <summary>
    /// A font descriptor.
    /// </summary>
#endif
    public class FontDescriptor
    {
        // Private variables

        private string family;

        private FontStretches stretch;

        private FontWeights weight;

        private FontFlags flags;

        private Rectangle boundingBox;

        private double italicAngle;

        private double ascent;

        private double descent;

        private double leading;

        private double capHeight;

        private double xHeight;

        private double stemV;

        private double stemH;

        private double avgWidth;

        private double maxWidth;

        private double defaultWidth;

        // Public getters and setters

#if PocketPC
        /// <summary>
        /// The font family name of this font.
        /// </summary>
#endif
        public string Family
        {
            get
            {
                return this.family;
            }

            set
            {
                this.family = value;
            }
        }

#if PocketPC
        /// <summary>
        /// The relative aspect (left, wide, right, narrow, etc.) of the glyphs in this font.
        /// </summary>
#endif
        public FontStretches Stretch
        {
            get
            {
                return this.stretch;
            }

            set
            {
                this.stretch = value;
            }
        }

#if PocketPC
        /// <summary>
        /// The level of the font’s stroke.
        /// </summary>
#endif
        public FontWeights Weight
        {
            get
            {
                return this.weight;
            }

            set
            {
                this.weight = value;
            }
        }

#if PocketPC
        /// <summary>
        /// A collection of flags to be used when the font is selected.
        /// </summary>
#endif
        public FontFlags Flags
        {
            get
            {
                return this.flags;
            }

            set
            {
                this.flags = value;
            }
        }

#if PocketPC
        /// <summary>
        /// A rectangle that is aligned with the current baseline, and that fits all character glyphs in the font.
        /// </summary>
#endif
        public Rectangle BoundingBox
        {
            get
            {
                return this.boundingBox;
            }

            set
            {
                this.boundingBox = value;
            }
        }

#if PocketPC
        /// <summary>
        /// The clockwise angle between the vertical axis of the font, and the font’s baseline.
        /// </summary>
#endif
        public double ItalicAngle
        {
            get
            {
                return this.italicAngle;
            }

            set
            {
                this.italicAngle = value;
            }
        }

#if PocketPC
        /// <summary>
        /// The height above the baseline of the highest font character glyph, not including characters with accent marks.
        /// </summary>
#endif
        public double Ascent
        {
            get
            {
                return this.ascent;
            }

            set
            {
                this.ascent = value;
            }
        }

#if PocketPC
        /// <summary>
        /// The height below the baseline of the lowest font character glyph, not including characters with accent marks.
        /// </summary>
#endif
        public double Descent
        {
            get
            {
                return this.descent;
            }

            set
            {
                this.descent = value;
            }
        }

#if PocketPC
        /// <summary>
        /// The desired amount of space between lines, measured from the bottom of the lowest glyph in one line to the top of the highest glyph in another.
        /// </summary>
#endif
        public double Leading
        {
            get
            {
                return this.leading;
            }

            set
            {
                this.leading = value;
            }
        }

#if PocketPC
        /// <summary>
        /// The height above the baseline to the top of capital letters within this font.
        /// </summary>
#endif
        public double CapHeight
        {
            get
            {
                return this.capHeight;
            }

            set
            {
                this.capHeight = value;
            }
        }

#if PocketPC
        /// <summary>
        /// The height above the baseline to the top of small letters within this font, excluding letters with ascenders.
        /// </summary>
#endif
        public double XHeight
        {
            get
            {
                return this.xHeight;
            }

            set
            {
                this.xHeight = value;
            }
        }

#if PocketPC
        /// <summary>
        /// The thickness of the dominant vertical stem of the font’s glyphs.
        /// </summary>
#endif
        public double StemV
        {
            get
            {
                return this.stemV;
            }

            set
            {
                this.stemV = value;
            }
        }

#if PocketPC
        /// <summary>
        /// The thickness of the dominant horizontal stem of the font’s glyphs.
        /// </summary>
#endif
        public double StemH
        {
            get
            {
                return this.stemH;
            }

            set
            {
                this.stemH = value;
            }
        }

#if PocketPC
        /// <summary>
        /// The average width of all character glyphs in this font.
        /// </summary>
#endif
        public double AvgWidth
        {
            get
            {
                return this.avgWidth;
            }

            set
            {
                this.avgWidth = value;
            }
        }

#if PocketPC
        /// <summary>
        /// The maximum width of any character glyph in this font.
        /// </summary>
#endif
        public double MaxWidth
        {
            get
            {
                return this.maxWidth;
            }

            set
            {
                this.maxWidth = value;
            }
        }

#if PocketPC
        /// <summary>
        /// The width, in glyph space units, to be used when no width is listed for a particular glyph in this font.
        /// </summary>
#endif
        public double DefaultWidth
        {
            get
            {
                return this.defaultWidth;
            }

            set
            {
                this.defaultWidth = value;
            }
        }
    }
}
