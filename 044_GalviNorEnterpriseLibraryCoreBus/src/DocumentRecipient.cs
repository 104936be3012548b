/*
 * Recipient entity with only a name; PhysicalDocumentRecipient extends it with a path.
 */
namespace GalviNor.EnterpriseLibrary.Core.BusinessEntities
{
    public class DocumentRecipient : BusinessObject
    {

        private string _name;
        public string Name
        {
            get { return _name; }
            set { _name = value; }
        }
    }
}
