/*
 * Holds one value of a custom data type as a string, tied to the definition that says which basic
 * type the value must have. The Value setter checks incoming text against that type before storing
 * it.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Ink;
using System.Windows.Media.Animation;

namespace GalviNor.EnterpriseLibrary.Core.BusinessEntities.Data
{
    public class CustomDataTypeValue : BusinessObject
    {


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

                // DataType must be assigned before Value, because this line reads its Type and
                // throws if it is unset. For Number, Date and Boolean, the Parse calls throw on
                // text that does not fit the type, for example "abc" as a Number, so such text is
                // never stored. Text accepts any string.
                if (this.dataType.Type == BasicDataTypes.Text)
                {
                    this.value = value;
                }
                else if (this.dataType.Type == BasicDataTypes.Number)
                {
                    this.value = float.Parse(value).ToString();
                }
                else if (this.dataType.Type == BasicDataTypes.Date)
                {
                    this.value = DateTime.Parse(value).ToString();
                }
                else if (this.dataType.Type == BasicDataTypes.Boolean)
                {
                    this.value = bool.Parse(value).ToString();
                }

                this.value = value;
            }
        }
    }
}
