/*
 * Holds the definition of a custom data type as plain state: a name, the basic type its values
 * must take and the way those values are entered. It adds no logic to the base entity;
 * CustomDataTypeValue reads its Type to check each value it is given.
 */
using System;

namespace GalviNor.Core.Data
{
    public class BaseCustomDataType : GalviNor.Core.BusinessEntities.BaseBusinessEntity
    {

        private string name;




        private BasicDataTypes type;


        private CustomDataTypeEntryModes entryMode;





        #region Public Properties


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






        #endregion Public Properties





    }
}
