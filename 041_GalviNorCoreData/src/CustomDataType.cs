/*
 * Extends BaseCustomDataType with the list of values defined for the type; the list is null until
 * a caller assigns one.
 */
using System.Collections.Generic;

namespace GalviNor.Core.Data
{
    public class CustomDataType : BaseCustomDataType
    {
        #region Properties

        private List<CustomDataTypeValue> values;
        public List<CustomDataTypeValue> Values
        {
            get
            {
                return values;
            }
            set
            {
                values = value;
            }
        }
        #endregion
    }
}
