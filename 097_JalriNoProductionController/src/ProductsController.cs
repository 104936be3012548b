// The products controller that the work-order documents read recipes through (098's DBManagerProducts, 081's DBManagerHardgoods).
using System.Collections.Generic;
using System.Data;
using JalriNo.Hardgoods.DataAccess;
using JalriNo.Products.BusinessEntities;
using JalriNo.Products.DataAccess;

namespace JalriNo.Products.Controller
{
    /// <summary>
    /// Holds only a connection string, and each call builds a fresh data manager from it, so no
    /// connection or manager is kept between calls.
    /// </summary>
    public class ProductsController
    {
        public ProductsController(string connectionString)
        {
            ConnectionString = connectionString;
        }

        /// <summary>
        /// This is settable after construction, and every later call reads its current value, so
        /// changing it sends later queries to that database.
        /// </summary>
        public string ConnectionString { get; set; }

        public virtual List<ThinRecipeComponent> GetRecipeComponents(int recipeId, bool isCombo)
        {
            return new DBManagerProducts(ConnectionString).GetRecipeComponents(recipeId, isCombo);
        }

        public virtual DataTable GetProductExplosion(int recipeId, bool isCombo)
        {
            return new DBManagerProducts(ConnectionString).GetProductExplosion(recipeId, isCombo);
        }

        /// <summary>
        /// Unlike the two recipe methods above, this one goes through the hardgoods data manager,
        /// with the same recipe id and combo flag.
        /// </summary>
        public virtual DataTable GetHardgoodsExplosion(int recipeId, bool isCombo)
        {
            return new DBManagerHardgoods(ConnectionString).GetHardgoodsExplosion(recipeId, isCombo);
        }
    }
}
