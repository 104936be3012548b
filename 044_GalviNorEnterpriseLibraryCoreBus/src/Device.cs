/*
 * Describes a device by code, name, model and brand, each a plain string, and links it to a named
 * set. No setter validates, so null and duplicate values pass through unchanged.
 */
namespace GalviNor.EnterpriseLibrary.Core.BusinessEntities
{
    public class Device : BusinessObject
    {

        private string _code;

        private string _name;

        private string _model;

        private string _brand;

        public string Code
        {
            get { return _code; }
            set { _code = value; }
        }

        public string Name
        {
            get { return _name; }
            set { _name = value; }
        }

        public string Model
        {
            get { return _model; }
            set { _model = value; }
        }

        public string Brand
        {
            get { return _brand; }
            set { _brand = value; }
        }

        /// <summary>
        /// Held by reference and stays null until assigned.
        /// </summary>
        private BusinessObjectSet _set;

        public BusinessObjectSet Set
        {
            get { return _set; }
            set { _set = value; }
        }
    }
}
