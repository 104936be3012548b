/*
 * Describes a custom property by name, basic data type and entry mode, as plain state on a
 * business object with no checks of its own. It has the same three fields as BaseCustomDataType
 * but derives from BusinessObject instead.
 */
using System;

namespace GalviNor.EnterpriseLibrary.Core.BusinessEntities.Data
{
    public class CustomProperty : BusinessObject
    {

        private string name;


        private BasicDataTypes type;


        /// <summary>
        /// Defaults to FreeValue, the first member of CustomDataTypeEntryModes, until it is set.
        /// </summary>
        private CustomDataTypeEntryModes entryMode;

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



        public BasicDataTypes Type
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



        public CustomDataTypeEntryModes EntryMode
        {
            get
            {
                return this.entryMode;
            }
            set
            {
                this.entryMode = value;
            }
        }
    }
}
