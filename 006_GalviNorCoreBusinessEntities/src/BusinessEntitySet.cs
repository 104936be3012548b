/*
 * Named entity; identifier and creation date come from the base entity class.
 */
namespace GalviNor.Core.BusinessEntities {
    public class BusinessEntitySet : BaseBusinessEntity {
        private string _name;

        public string Name {
            get {
                return _name;
            }
            set {
                _name = value;
            }
        }
    }
}
