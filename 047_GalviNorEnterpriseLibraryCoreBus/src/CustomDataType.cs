/*
 * Extends the base custom data type definition with a list of CustomDataTypeValue items.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Ink;
using System.Windows.Media.Animation;
using System.Collections.Generic;

namespace GalviNor.EnterpriseLibrary.Core.BusinessEntities.Data
{
    public class CustomDataType : BaseCustomDataType
    {


        /// <summary>
        /// Starts as null and nothing in this class creates it, so callers must assign Values
        /// before adding to it.
        /// </summary>
        private List<CustomDataTypeValue> values;


        #region Public Properties


        public List<CustomDataTypeValue> Values
        {
            get
            {
                return this.values;
            }
            set
            {
                this.values = value;
            }
        }


        #endregion Public Properties
    }
}
