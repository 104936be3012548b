

namespace GalviNor.Core.Data
{
    /// <summary>
    /// Specifies information about a column to be updated in a data table
    /// </summary>
    public class DataTableUpdateColumn
    {
        private string name;


        /// <summary>
        /// Holds the new value as text for every column type.
        /// </summary>
        private string value;

        public string Name
        {
            get { return name; }
            set { name = value; }
        }




        public string Value
        {
            get { return value; }
            set { this.value = value; }
        }
    }
}
