/*
 * Unit of measure identified by a name and a code, both free strings with no check for uniqueness
 * or format.
 */
namespace GalviNor.EnterpriseLibrary.Core.BusinessEntities
{
    public class MeasureUnit : BusinessObject
    {

        private string _name;
        public string Name
        {
            get { return _name; }
            set { _name = value; }
        }


        private string _code;
        public string Code
        {
            get { return _code; }
            set { _code = value; }
        }
    }
}
