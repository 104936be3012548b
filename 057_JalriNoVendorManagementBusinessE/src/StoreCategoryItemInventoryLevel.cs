/*
 * Holds a unit level for one store slot and derives from BusinessEntity. Units is nullable, so
 * null can mark a slot with no level, as distinct from zero.
 */
using JalriNo.Common.BusinessEntities;

namespace JalriNo.VendorManagement.BusinessEntities
{
    public class StoreCategoryItemInventoryLevel : BusinessEntity
    {
        private int _storeId;
        private string _slot;
        private decimal? _units;

        public int StoreId
        {
            get { return _storeId; }
            set { _storeId = value; }
        }

        public string Slot
        {
            get { return _slot; }
            set { _slot = value; }
        }

        public decimal? Units
        {
            get { return _units; }
            set { _units = value; }
        }
    }
}
