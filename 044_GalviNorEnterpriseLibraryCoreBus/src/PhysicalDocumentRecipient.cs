/*
 * Document recipient that adds a path to the inherited name and base fields.
 */
namespace GalviNor.EnterpriseLibrary.Core.BusinessEntities
{
    public class PhysicalDocumentRecipient : DocumentRecipient
    {

        private string _path;
        public string Path
        {
            get { return _path; }
            set { _path = value; }
        }
    }
}
