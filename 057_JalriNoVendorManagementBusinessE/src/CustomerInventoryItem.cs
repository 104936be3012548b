/*
 * Plain data holder for an inventory item's code, identifier and description. It has no base
 * class, and its setters store values without checks, so null or empty strings are kept as given.
 */
using JalriNo.Common.BusinessEntities;

namespace JalriNo.VendorManagement.BusinessEntities
{
    public class CustomerInventoryItem
    {
        private string _code;
        private string _identifier;
        private string _description;

        public string Code
        {
            get { return _code; }
            set { _code = value; }
        }

        public string Identifier
        {
            get { return _identifier; }
            set { _identifier = value; }
        }

        public string Description
        {
            get { return _description; }
            set { _description = value; }
        }
    }
}
