/*
 * Ties a shrink range to a customer-group product category item. It derives from BusinessEntity
 * and exposes plain get/set properties.
 */
using JalriNo.BusinessEntities;
using JalriNo.Common.BusinessEntities;

namespace JalriNo.VendorManagement.BusinessEntities
{
    public class StoreCategoryItemShrinkLimit : BusinessEntity
    {
        private ThinCustomerGroupProductCategoryItem _customerGroupProductCategoryItem;
        /// <summary>
        /// Both bounds are nullable, so either may be unset. The setters do not compare them, so
        /// nothing here keeps the minimum at or below the maximum.
        /// </summary>
        private decimal? _shrinkMinLimit;
        private decimal? _shrinkMaxLimit;

        public ThinCustomerGroupProductCategoryItem CustomerGroupProductCategoryItem
        {
            get { return _customerGroupProductCategoryItem; }
            set { _customerGroupProductCategoryItem = value; }
        }

        public decimal? ShrinkMinLimit
        {
            get { return _shrinkMinLimit; }
            set { _shrinkMinLimit = value; }
        }

        public decimal? ShrinkMaxLimit
        {
            get { return _shrinkMaxLimit; }
            set { _shrinkMaxLimit = value; }
        }
    }
}
