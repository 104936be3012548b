/*
 * Named grouping entity; Device points to one through its Set property.
 */
namespace GalviNor.EnterpriseLibrary.Core.BusinessEntities
{
    public class BusinessObjectSet : BusinessObject
    {

        private string _name;

        public string Name
        {
            get { return _name; }
            set { _name = value; }
        }

    }
}
