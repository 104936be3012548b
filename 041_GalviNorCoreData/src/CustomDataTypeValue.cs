/*
 * Holds one value of a custom data type as a string and normalises it on assignment by parsing it
 * according to the type's basic kind, then writing it back out as text.
 */
using System;
using GalviNor.Core.BusinessEntities;

namespace GalviNor.Core.Data
{
    public class CustomDataTypeValue : BaseBusinessEntity
    {
        #region Properties

        private BaseCustomDataType dataType;
        private string value;
        public BaseCustomDataType DataType
        {
            get
            {
                return dataType;
            }

            set
            {
                dataType = value;
            }
        }
        public string Value
        {
            get
            {
                return value;
            }

            set
            {
                // DataType must be set before Value, or this throws NullReferenceException.
                // Unparsable input throws from Parse and keeps the old value, and a kind not
                // listed leaves the value unchanged. Parsing uses the current culture, so in an
                // invariant-style culture Number "2.50" becomes "2.5" and Boolean "TRUE" becomes
                // "True".
                switch(dataType.Type)
                {
                    case BasicDataTypes.Text:
                        this.value = value;
                        break;
                    case BasicDataTypes.Number:
                        this.value = float.Parse(value).ToString();
                        break;
                    case BasicDataTypes.Date:
                        this.value = DateTime.Parse(value).ToString();
                        break;
                    case BasicDataTypes.Boolean:
                        this.value = bool.Parse(value).ToString();
                        break;
                }
            }
        }
        #endregion
    }
}
