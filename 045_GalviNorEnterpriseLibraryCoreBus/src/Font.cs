namespace GalviNor.EnterpriseLibrary.Core.BusinessEntities.Drawing
{
    using System;
    using System.Collections.Generic;

#if PocketPC
    /// <summary>
    /// A font.
    /// </summary>
#endif
    public class Font
    {
        // Private variables

        private string name;

        private FontTypes type;

        private FontDescriptor descriptor;

        private string encoder;

        private List<double> widths = new List<double>();

        // Public getters and setters

#if PocketPC
        /// <summary>
        /// The name of this font.
        /// </summary>
#endif
        public string Name
        {
            get
            {
                return this.name;
            }

            set
            {
                this.name = value;
            }
        }

#if PocketPC
        /// <summary>
        /// The type of this font.
        /// </summary>
#endif
        public FontTypes Type
        {
            get
            {
                return this.type;
            }

            set
            {
                this.type = value;
            }
        }

#if PocketPC
        /// <summary>
        /// The descriptor of this font.
        /// </summary>
#endif

        public FontDescriptor Descriptor
        {
            get
            {
                return this.descriptor;
            }

            set
            {
                this.descriptor = value;
            }
        }

#if PocketPC
        /// <summary>
        /// The encoder of this font.
        /// </summary>
#endif

        public string Encoder
        {
            get
            {
                return this.encoder;
            }

            set
            {
                this.encoder = value;
            }
        }

#if PocketPC
        /// <summary>
        /// A list widths of the glyphs used by this font.
        /// </summary>
#endif
        public List<double> Widths
        {
            get
            {
                return this.widths;
            }
        }
    }
}
