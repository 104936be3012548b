/*
 * Reads and writes vendor-management data in SQL Server through ADO.NET: customer inventory
 * snapshot items, store inventory levels, daily store allocations and weekly flower farm
 * estimates. Most read methods open their own SqlConnection and run one or a few queries. They map
 * each row to an entity through the Load functions near the top, then close and dispose everything
 * in a finally block. The save methods for snapshot items and allocations treat an Id of -1 as new
 * and take the next id as the table maximum plus one. They run all items in one transaction that
 * commits only after every row succeeds. The farm estimate save has no transaction and opens and
 * closes one shared connection around each statement.
 */
namespace JalriNo.VendorManagement.DataAccess
{
    #region Usings

    using System;
    using System.Collections.Generic;
    using System.Data;
    using System.Data.SqlClient;
    using System.Linq;

    using JalriNo.Common.BusinessEntities;
    using JalriNo.VendorManagement.BusinessEntities;
    using JalriNo.Common.DataAccess;

    #endregion Usings

    /// <summary>
    /// Data access class for the vendor management area. It inherits the connection string and
    /// helpers such as Cast and GetDataTable from DBManagerCommon and declares no fields of its
    /// own, so each call is independent.
    /// </summary>
    public class DBManagerVendorManagement : DBManagerCommon
    {
        /// <summary>
        /// The connection string is handed to the base class; every method here reads it back
        /// through ConnString and opens its own connection with it.
        /// </summary>
        public DBManagerVendorManagement(string connectionString) :
            base(connectionString)
        {
        }

        #region Load Objects Functions
        /// <summary>
        /// Convert the SQLDataReader Record to an Customer Inventory Snapshot Item Object
        /// </summary>
        /// <param name="reader"></param>
        /// <returns></returns>
        public CustomerInventorySnapshotItem LoadCustomerInventorySnapshotItem(SqlDataReader reader)
        {
            // Column names below must match tblCustomerInventorySnapshotItems exactly, because
            // every snapshot query here selects * from that table and passes the reader here; a
            // renamed column fails at the indexer.
            CustomerInventorySnapshotItem item = new CustomerInventorySnapshotItem();
            item.Id = (int)reader["CustomerInventorySnapshotItemId"];
            // A boxed value can only be unboxed to its exact type, so the CustomerId value is
            // unboxed as short first and then widened to int; unboxing straight to int would throw
            // InvalidCastException. StoreId uses the same pattern below.
            item.CustomerId = (int)(short)reader["CustomerId"];
            item.SnapshotDate = (DateTime)reader["SnapshotDate"];
            // Trim strips padding so callers compare Code, Identifier and Description without
            // trailing spaces; the direct string casts mean a NULL in any of these three columns
            // throws InvalidCastException instead of giving null.
            item.Code = ((string)reader["Code"]).Trim();
            item.Identifier = ((string)reader["Identifier"]).Trim();
            item.Description = ((string)reader["Description"]).Trim();
            // Quantity is read with a direct unbox, so it must hold a value, while the three
            // quantity columns after it go through the inherited Cast helper and end up as
            // decimal? values.
            item.Quantity = (decimal)reader["Quantity"];
            item.QuantityDelivery = (decimal?)Cast(reader["QuantityDelivery"], TypeCode.Decimal, true);
            item.QuantityReported = (decimal?)Cast(reader["QuantityReported"], TypeCode.Decimal, true);
            item.QuantityDumped = (decimal?)Cast(reader["QuantityDumped"], TypeCode.Decimal, true);

            return item;
        }

        /// <summary>
        /// Convert the SQLDataReader Record to an Customer Inventory Item Object
        /// </summary>
        /// <param name="reader"></param>
        /// <returns></returns>
        public CustomerInventoryItem LoadCustomerInventoryItem(SqlDataReader reader)
        {
            // Only the three text columns are read, so any query feeding this method must return
            // columns named Code, Identifier and Description;
            // GetAvailableCustomerInventoryItemByName does this by aliasing Slot, UPC and Name.
            CustomerInventoryItem item = new CustomerInventoryItem();
            item.Code = ((string)reader["Code"]).Trim();
            item.Identifier = ((string)reader["Identifier"]).Trim();
            item.Description = ((string)reader["Description"]).Trim();

            return item;
        }

        /// <summary>
        /// Converta SqlDataReader record to an StoreCategoryItemInventoryLevel Object
        /// </summary>
        /// <param name="reader">The SqlDataReader</param>
        /// <returns>The StoreCategoryItemInventoryLevel object</returns>
        public StoreCategoryItemInventoryLevel LoadStoreCategoryItemInventoryLevel(SqlDataReader reader)
        {
            StoreCategoryItemInventoryLevel item = new StoreCategoryItemInventoryLevel();
            // Mapped from tblVendorManagementStoreInventoryLevels; the BuyerItemCode column
            // becomes Slot, matching the RTRIM(BuyerItemCode) = @Slot filter used when this row is
            // fetched.
            item.Id = (int)reader["VendorManagementStoreInventoryLevelId"];
            item.StoreId = (int)(short)reader["StoreId"];
            item.Slot = ((string)reader["BuyerItemCode"]).Trim();
            // Units goes through Cast into a decimal? rather than through a direct unbox like the
            // id columns.
            item.Units = (Decimal?)Cast(reader["Units"], TypeCode.Decimal, true);

            return item;
        }

        /// <summary>
        /// Create Store Allocation Object from database Fields
        /// </summary>
        /// <param name="reader"></param>
        /// <returns></returns>
        public StoreAllocation LoadStoreAllocation(SqlDataReader reader)
        {
            StoreAllocation item = new StoreAllocation();
            // Column names follow tblVendorManagementStoreAllocation, including DateCreated
            // feeding CreationDate; CustomerGroupId is unboxed straight to int while StoreId goes
            // through short.
            item.Id = (int)reader["VendorManagementStoreAllocationId"];
            item.CustomerGroupId = (int)reader["CustomerGroupId"];
            item.StoreId = (int)(short)reader["StoreId"];
            item.Date = (DateTime)reader["Date"];
            // The three workflow dates and the ExecutedBy, ApprovedBy and ClosedBy names are read
            // through Cast, whereas Date, DateCreated and CreatedBy use direct casts and so must
            // hold values.
            item.DateExecuted = (DateTime?)Cast(reader["DateExecuted"], TypeCode.DateTime, true);
            item.DateApproved = (DateTime?)Cast(reader["DateApproved"], TypeCode.DateTime, true);
            item.DateClosed = (DateTime?)Cast(reader["DateClosed"], TypeCode.DateTime, true);
            item.CreationDate = (DateTime)reader["DateCreated"];
            item.CreatedBy = (string)reader["CreatedBy"];
            item.ExecutedBy = (string)Cast(reader["ExecutedBy"], TypeCode.String, true);
            item.ApprovedBy = (string)Cast(reader["ApprovedBy"], TypeCode.String, true);
            item.ClosedBy = (string)Cast(reader["ClosedBy"], TypeCode.String, true);

            return item;
        }
        #endregion Load Objects Functions


        #region VendorManagement Inventory Snapshot Table

        /// <summary>
        /// Returns Customer Last Inventory Snapshot Item for a given CustomerId, SnapshotDate To the specificated slot
        /// </summary>
        /// <param name="customerId">The Customer Id</param>
        /// <param name="snapshotDateTo"> The Snapshot Date To</param>
        /// <param name="slot">The Item Slot</param>
        /// <returns>Customer Inventory Snapshot Item Byte</returns>
        public List<CustomerInventorySnapshotItem> GetLastCustomerInventorySnapshotItems(int customerId, DateTime snapshotDateTo, string slot)
        {
            // The connection is opened before the try. The finally block closes the reader if it
            // is still open, then closes and disposes the connection and the command. The same
            // layout repeats in the other query methods of this class.
            SqlCommand cmd = new SqlCommand();
            SqlDataReader reader = null;
            List<CustomerInventorySnapshotItem> list = new List<CustomerInventorySnapshotItem>();
            cmd.Connection = new SqlConnection(this.ConnString);
            cmd.Connection.Open();

            try
            {
                object ret;
                // Step one finds the newest snapshot date on or before snapshotDateTo that has a
                // row for this slot.
                cmd.CommandText = " SELECT TOP 1 SnapshotDate FROM dbo.tblCustomerInventorySnapshotItems " +
                        " WHERE CustomerId = " + customerId.ToString() + " AND SnapshotDate <= @SnapshotDateTo " +
                        "  AND RTrim(Code) = @Slot " +
                        "  ORDER BY SnapshotDate DESC ";
                cmd.Parameters.AddWithValue("@SnapshotDateTo", snapshotDateTo);
                // slot is trimmed here and the SQL side uses RTrim(Code), so a slot passed as "A1
                // " matches rows stored as "A1" or "A1   ". A null slot throws
                // NullReferenceException before any query runs.
                cmd.Parameters.AddWithValue("@Slot", slot.Trim());
                ret = cmd.ExecuteScalar();

                // ExecuteScalar gives null when no row matches and DBNull.Value when the first
                // column is NULL; either case skips the second query and the method returns an
                // empty list.
                if ((ret != null) && (ret != System.DBNull.Value))
                {
                    // Step two keeps the @Slot parameter from step one and adds @SnapshotDate, so
                    // both statements filter on the same trimmed slot; @SnapshotDateTo stays on
                    // the command but the second statement does not reference it.
                    DateTime snapshotDate = (DateTime)ret;
                    cmd.CommandText = " SELECT * FROM dbo.tblCustomerInventorySnapshotItems " +
                        " WHERE CustomerId = " + customerId.ToString() + " AND SnapshotDate = @SnapshotDate " +
                        "  AND RTrim(Code) = @Slot ";
                    cmd.Parameters.AddWithValue("@SnapshotDate", snapshotDate);

                    // Only rows sharing that one newest date are returned; older snapshots for the
                    // slot are not merged in.
                    reader = cmd.ExecuteReader();
                    while (reader.Read())
                    {
                        list.Add(this.LoadCustomerInventorySnapshotItem(reader));
                    }
                }
            }

            catch (Exception ex)
            {
                throw ex;
            }

            finally
            {
                if (reader != null && !reader.IsClosed)
                    reader.Close();

                cmd.Connection.Close();
                cmd.Connection.Dispose();
                cmd.Dispose();
            }

            // An empty list, not null, comes back when nothing matches.
            return list;
        }

        /// <summary>
        /// Returns Customer Inventory Snapshot Items for a given CustomerId, SnapshotDate and specificated slot
        /// </summary>
        /// <param name="customerId">The Customer Id</param>
        /// <param name="snapshotDate"> The Snapshot Date</param>
        /// <param name="slot">The Item Slot</param>
        /// <returns>A List of the Customer Inventory Snapshot Items byte</returns>
        public List<CustomerInventorySnapshotItem> GetCustomerInventorySnapshotItems(int customerId, DateTime snapshotDate, string slot)
        {
            SqlCommand cmd = new SqlCommand();
            SqlDataReader reader = null;
            List<CustomerInventorySnapshotItem> list = new List<CustomerInventorySnapshotItem>();
            cmd.Connection = new SqlConnection(this.ConnString);
            cmd.Connection.Open();

            try
            {
                // Unlike GetLastCustomerInventorySnapshotItems, this overload matches the snapshot
                // date exactly, so a value whose time part differs from the stored one returns an
                // empty list.
                cmd.CommandText = " SELECT * FROM dbo.tblCustomerInventorySnapshotItems " +
                    " WHERE CustomerId = " + customerId.ToString() + " AND SnapshotDate = @SnapshotDate " +
                    "  AND RTrim(Code) = @Slot ";
                cmd.Parameters.AddWithValue("@SnapshotDate", snapshotDate);
                cmd.Parameters.AddWithValue("@Slot", slot.Trim());

                reader = cmd.ExecuteReader();
                while (reader.Read())
                {
                    list.Add(this.LoadCustomerInventorySnapshotItem(reader));
                }
            }

            catch (Exception ex)
            {
                throw ex;
            }

            finally
            {
                if (reader != null && !reader.IsClosed)
                    reader.Close();

                cmd.Connection.Close();
                cmd.Connection.Dispose();
                cmd.Dispose();
            }

            return list;
        }

        /// <summary>
        /// Returns Customer Inventory Snapshot Items for a given CustomerId and SnapshotDate
        /// </summary>
        /// <param name="customerId">The Customer Id</param>
        /// <param name="snapshotDate"> The Snapshot Date</param>
        /// <returns>A List of the Customer Inventory Snapshot Items byte</returns>
        public List<CustomerInventorySnapshotItem> GetCustomerInventorySnapshotItems(int customerId, DateTime snapshotDate)
        {
            SqlCommand cmd = new SqlCommand();
            SqlDataReader reader = null;
            List<CustomerInventorySnapshotItem> list = new List<CustomerInventorySnapshotItem>();
            cmd.Connection = new SqlConnection(this.ConnString);
            cmd.Connection.Open();


            try
            {

                // Same exact-date filter without the slot condition, so every code recorded for
                // the customer on that date is returned.
                cmd.CommandText = " SELECT * FROM dbo.tblCustomerInventorySnapshotItems " +
                    " WHERE CustomerId = " + customerId.ToString() + " AND SnapshotDate = @SnapshotDate ";
                cmd.Parameters.AddWithValue("@SnapshotDate", snapshotDate);
                reader = cmd.ExecuteReader();
                while (reader.Read())
                {
                    list.Add(this.LoadCustomerInventorySnapshotItem(reader));
                }

            }

            catch (Exception ex)
            {
                throw ex;
            }

            finally
            {
                if (reader != null && !reader.IsClosed)
                    reader.Close();

                cmd.Connection.Close();
                cmd.Connection.Dispose();
                cmd.Dispose();
            }

            return list;
        }

        /// <summary>
        /// The UNION is utilizated in order to consolidate the Inventory and the real Orders made for the customer. 
        /// 
        /// </summary>
        /// <param name="storeId"></param>
        /// <param name="snapshotDate"></param>
        /// <returns></returns>
        public DataTable GetCustomerExpectedInventoryItemsDataTable(int storeId, DateTime snapshotDate)
        {
            // The first half lists the store's snapshot rows for the exact date at midnight,
            // reporting CustomerId as StoreId and Code as Slot. Its RIGHT OUTER JOIN keeps
            // snapshot rows that have no category item and leaves CategoryItemCode NULL. The
            // second half lists products from store order lines whose EstimatedDelivery falls from
            // 14 days before the snapshot date through the end of that day, so a snapshot on the
            // 15th looks back to the 1st at 00:00. UNION drops rows repeated across both halves.
            string SQLcommand = " SELECT DISTINCT dbo.tblCustomerInventorySnapshotItems.CustomerId AS StoreId, dbo.tblCustomerInventorySnapshotItems.Code AS Slot, " +
                "  dbo.tblCustomerInventorySnapshotItems.Identifier AS UPC, dbo.tblCustomerGroupProductCategoryItems.Code AS CategoryItemCode,  " +
                " ItemNumber = (SELECT Max(ItemNumber) FROM dbo.tblCustomerRecipeIdentifiers WHERE CustomerGroupId = dbo.tblCustomers.CustomerGroupId" +
                "                AND RTrim(UPC) = RTrim(dbo.tblCustomerInventorySnapshotItems.Identifier)) " +
                "  FROM dbo.tblCustomers INNER JOIN dbo.tblCustomerGroupProductCategoryItems  " +
                "  ON dbo.tblCustomers.CustomerGroupId = dbo.tblCustomerGroupProductCategoryItems.CustomerGroupId  " +
                "  RIGHT OUTER JOIN dbo.tblCustomerInventorySnapshotItems  " +
                "  ON dbo.tblCustomerGroupProductCategoryItems.BuyerItemCode = dbo.tblCustomerInventorySnapshotItems.Code   " +
                "   AND dbo.tblCustomers.CustomerId = dbo.tblCustomerInventorySnapshotItems.CustomerId  " +
                "  WHERE dbo.tblCustomerInventorySnapshotItems.SnapshotDate = '" + snapshotDate.ToString("MM/dd/yyyy") + " 00:00'  " +
                "  AND dbo.tblCustomerInventorySnapshotItems.CustomerId = " + storeId.ToString() + " " +
                "  AND dbo.tblCustomerInventorySnapshotItems.Identifier IS NOT NULL  " +
                "  AND dbo.tblCustomerInventorySnapshotItems.Code IS NOT NULL " +
                "  UNION " +
                " SELECT DISTINCT dbo.qryStoreOrderLinesProducts.StoreId, dbo.qryStoreOrderLinesProducts.Slot,  " +
                "  dbo.qryStoreOrderLinesProducts.UpcNumber AS UPC, dbo.tblCustomerGroupProductCategoryItems.Code AS CategoryItemCode,  " +
                " ItemNumber = (SELECT Max(ItemNumber) FROM dbo.tblCustomerRecipeIdentifiers WHERE CustomerGroupId = dbo.qryStoreOrderLinesProducts.CustomerGroupId" +
                "                AND RTrim(UPC) = RTrim(dbo.qryStoreOrderLinesProducts.UpcNumber)) " +
                "  FROM dbo.qryStoreOrderLinesProducts LEFT OUTER JOIN dbo.tblCustomerGroupProductCategoryItems  " +
                "  ON dbo.qryStoreOrderLinesProducts.CustomerGroupId = dbo.tblCustomerGroupProductCategoryItems.CustomerGroupId  " +
                "  AND dbo.qryStoreOrderLinesProducts.Slot = dbo.tblCustomerGroupProductCategoryItems.BuyerItemCode " +
                "  WHERE dbo.qryStoreOrderLinesProducts.EstimatedDelivery BETWEEN '" + snapshotDate.AddDays(-14).ToString("MM/dd/yyyy") + " 00:00'  " +
                "  AND '" + snapshotDate.ToString("MM/dd/yyyy") + " 23:59' " +
                "  AND dbo.qryStoreOrderLinesProducts.StoreId = " + storeId.ToString() + " " +
                "  AND dbo.qryStoreOrderLinesProducts.UpcNumber IS NOT NULL  " +
                "  AND dbo.qryStoreOrderLinesProducts.Slot IS NOT NULL  " +
                "  ORDER BY CategoryItemCode ASC, ItemNumber ASC, UPC ASC ";

            // The combined rows are sorted by category code, ItemNumber and UPC. In each half
            // ItemNumber is the largest ItemNumber in tblCustomerRecipeIdentifiers for the same
            // customer group and trimmed UPC, or NULL when none matches. The inherited
            // GetDataTable runs the text.
            return this.GetDataTable(SQLcommand);
        }

        /// <summary>
        /// Return the Item Name given the Customer, Code and Identifier values
        /// </summary>
        /// <param name="customerGroupId">Customer Group Id</param>
        /// <param name="customerId">The Customer Id</param>
        /// <param name="code">Item Code</param>
        /// <param name="Identifier">Item Identifier</param>
        /// <returns>The item Description</returns>
        public string GetCustomerInventoryItemName(int customerGroupId, int customerId, string code, string Identifier)
        {
            // Three lookups are tried in order, each only when the one before found nothing or
            // NULL. The first takes the newest snapshot description for the code and identifier
            // from any customer in the group. The second takes the recipe identifier name for this
            // customer within the group, and the third any recipe identifier name in the group.
            // The result is trimmed, or null when all three miss.
            SqlCommand cmd = new SqlCommand();
            string ret = null;
            object result = null;
            cmd.Connection = new SqlConnection(ConnString);
            cmd.Connection.Open();

            try
            {
                // customerId is not used here; the subquery widens the search to every customer in
                // customerGroupId, and ORDER BY SnapshotDate DESC takes the description from the
                // most recent snapshot.
                cmd.CommandText = " SELECT TOP 1 Description FROM dbo.tblCustomerInventorySnapshotItems " +
                    " WHERE RTrim(Code) = @Code " +
                    "  AND RTrim(Identifier) = @Identifier " +
                    "  AND CustomerId IN (SELECT CustomerId FROM dbo.tblCustomers WHERE CustomerGroupId = " + customerGroupId.ToString() + ") " +
                    " ORDER BY SnapshotDate DESC ";
                cmd.Parameters.AddWithValue("@Code", code.Trim());
                cmd.Parameters.AddWithValue("@Identifier", Identifier.Trim());
                result = cmd.ExecuteScalar();

                if ((result != null) && (result != System.DBNull.Value))
                {
                    ret = ((string)result).Trim();
                }

                else
                {
                    // The same command is reused, so the @Code and @Identifier parameters added
                    // for the first query still apply; here Slot and UPC are compared against
                    // them.
                    cmd.CommandText = " SELECT TOP 1 Name FROM dbo.tblCustomerRecipeIdentifiers " +
                        " WHERE RTrim(Slot) = @Code " +
                        "  AND RTrim(UPC) = @Identifier " +
                        "  AND CustomerId = " + customerId.ToString() + " AND CustomerGroupId = " + customerGroupId.ToString();

                        result = cmd.ExecuteScalar();
                    if ((result != null) && (result != System.DBNull.Value))
                    {
                        ret = ((string)result).Trim();
                    }

                    else
                    {
                        // The last fallback drops the customer filter and accepts a name recorded
                        // for any customer in the group.
                        cmd.CommandText = " SELECT TOP 1 Name FROM dbo.tblCustomerRecipeIdentifiers " +
                            " WHERE RTrim(Slot) = @Code " +
                            "  AND RTrim(UPC) = @Identifier " +
                        "  AND CustomerGroupId = " + customerGroupId.ToString();
                        result = cmd.ExecuteScalar();
                        if ((result != null) && (result != System.DBNull.Value))
                            ret = ((string)result).Trim();
                        else
                            ret = null;
                    }
                }
            }

            catch (Exception ex)
            {
                throw ex;
            }

            finally
            {
                cmd.Connection.Close();
                cmd.Connection.Dispose();
                cmd.Dispose();
            }

            return ret;
        }

        /// <summary>
        /// Return the last snapshotdate for the given customer
        /// </summary>
        /// <param name="customerId">The Customer Id</param>
        /// <param name="snapshotDateTo">The Snapshot Date To</param>
        /// <param name="slot">The slot</param>
        /// <returns>The Snapshot Date</returns>
        public DateTime? GetLastCustomerInventorySnapshotDate(int customerId, DateTime snapshotDateTo, string slot)
        {
            // Same first query as GetLastCustomerInventorySnapshotItems, but only the date is
            // returned: the newest SnapshotDate not later than snapshotDateTo for this trimmed
            // slot, or null when none exists.
            SqlCommand cmd = new SqlCommand();
            cmd.Connection = new SqlConnection(ConnString);
            cmd.Connection.Open();

            try
            {
                object ret = null;
                cmd.CommandText = " SELECT TOP 1 SnapshotDate FROM dbo.tblCustomerInventorySnapshotItems " +
                        " WHERE CustomerId = " + customerId.ToString() + " AND SnapshotDate <= @SnapshotDateTo " +
                        "  AND RTrim(Code) = @Slot " +
                        "  ORDER BY SnapshotDate DESC ";
                cmd.Parameters.AddWithValue("@SnapshotDateTo", snapshotDateTo);
                cmd.Parameters.AddWithValue("@Slot", slot.Trim());
                ret = cmd.ExecuteScalar();

                // Returning inside try still runs the finally block, so the connection is closed
                // and disposed on both the value path and the null path.
                if ((ret != null) && (ret != System.DBNull.Value))
                {
                    return (DateTime)ret;
                }

                else
                {
                    return null;
                }
            }

            catch (Exception ex)
            {
                throw ex;
            }

            finally
            {
                cmd.Connection.Close();
                cmd.Connection.Dispose();
                cmd.Dispose();
            }
        }

        /// <summary>
        /// Return the last snapshotdate for the given customer
        /// </summary>
        /// <param name="customerId">The Customer Id</param>
        /// <param name="slot">The slot</param>
        /// <returns>The Snapshot Date</returns>
        public DateTime? GetLastCustomerInventorySnapshotDate(int customerId, string slot)
        {
            SqlCommand cmd = new SqlCommand();
            cmd.Connection = new SqlConnection(ConnString);
            cmd.Connection.Open();

            try
            {
                object ret = null;
                // With no upper bound, this overload returns the newest snapshot date ever
                // recorded for the customer and slot.
                cmd.CommandText = " SELECT TOP 1 SnapshotDate FROM dbo.tblCustomerInventorySnapshotItems " +
                        " WHERE CustomerId = " + customerId.ToString() +
                        "  AND RTrim(Code) = @Slot " +
                        "  ORDER BY SnapshotDate DESC ";
                cmd.Parameters.AddWithValue("@Slot", slot.Trim());
                ret = cmd.ExecuteScalar();

                if ((ret != null) && (ret != System.DBNull.Value))
                {
                    return (DateTime)ret;
                }

                else
                {
                    return null;
                }
            }

            catch (Exception ex)
            {
                throw ex;
            }

            finally
            {
                cmd.Connection.Close();
                cmd.Connection.Dispose();
                cmd.Dispose();
            }
        }

        /// <summary>
        /// Return the last snapshotdate for the given customer
        /// </summary>
        /// <param name="customerId">The Customer Id</param>
        /// <returns>The Snapshot Date</returns>
        public DateTime? GetLastCustomerInventorySnapshotDate(int customerId)
        {
            SqlCommand cmd = new SqlCommand();
            cmd.Connection = new SqlConnection(ConnString);
            cmd.Connection.Open();

            try
            {
                object ret = null;
                // This overload also drops the slot filter, giving the newest snapshot date across
                // every code for the customer.
                cmd.CommandText = " SELECT TOP 1 SnapshotDate FROM dbo.tblCustomerInventorySnapshotItems " +
                        " WHERE CustomerId = " + customerId.ToString() +
                        " ORDER BY SnapshotDate DESC ";
                ret = cmd.ExecuteScalar();

                if ((ret != null) && (ret != System.DBNull.Value))
                {
                    return (DateTime)ret;
                }

                else
                {
                    return null;
                }
            }

            catch (Exception ex)
            {
                throw ex;
            }

            finally
            {
                cmd.Connection.Close();
                cmd.Connection.Dispose();
                cmd.Dispose();
            }
        }


        /// <summary>
        /// Return the SUM of the Item Quantities given the customer, date and slot values
        /// </summary>
        /// <param name="customerId">The Customer Id</param>
        /// <param name="snapshotDate">The SnapShot Date</param>
        /// <param name="slot">The slot</param>
        /// <returns>SUM of the Item Quantities</returns>
        public decimal? GetCustomerInventorySnapshotQuantityBySlot(int customerId, DateTime snapshotDate, string slot)
        {
            SqlCommand cmd = new SqlCommand();
            object result;
            decimal? ret = null;
            cmd.Connection = new SqlConnection(ConnString);
            cmd.Connection.Open();

            try
            {
                // SUM over no matching rows yields NULL, so a customer, date and slot with no
                // snapshot rows return null instead of zero.
                cmd.CommandText = " SELECT SUM(Quantity) FROM dbo.tblCustomerInventorySnapshotItems " +
                    " WHERE CustomerId = " + customerId.ToString() + " AND SnapshotDate = @SnapshotDate " +
                    "  AND RTrim(Code) = @Slot ";
                cmd.Parameters.AddWithValue("@SnapshotDate", snapshotDate);
                cmd.Parameters.AddWithValue("@Slot", slot.Trim());
                result = cmd.ExecuteScalar();

                if ((result != null) && (result != System.DBNull.Value))
                {
                    // The scalar arrives boxed as decimal, and unboxing to decimal? accepts it.
                    ret = (decimal?)result; ;
                }

            }

            catch (Exception ex)
            {
                throw ex;
            }

            finally
            {
                cmd.Connection.Close();
                cmd.Connection.Dispose();
                cmd.Dispose();
            }

            return ret;
        }
        #endregion VendorManagement Inventory Snapshot Table

        /// <summary>
        /// Returns a List or Active Category Item Ids for a given CustomerGroupId
        /// </summary>
        /// <param name="customergroupId">The CustomerGroupId Id</param>
        /// <returns>A List of Items Ids</returns>
        public List<int> GetActiveCustomerCategoryItemIds(int customergroupId)
        {
            return null;
        }

        /// <summary>
        /// Returns available Customer Inventory Items given the Customer Group and a part of the item name
        /// </summary>
        /// <param name="customerGroupId">Customer Group Id</param>
        /// <param name="name">Part of the Item Name</param>
        /// <returns>The list of Customer Inventory Items</returns>
        public List<CustomerInventoryItem> GetAvailableCustomerInventoryItemByName(int customerGroupId, string name)
        {
            SqlCommand cmd = new SqlCommand();
            SqlDataReader reader = null;
            List<CustomerInventoryItem> list = new List<CustomerInventoryItem>();

            cmd.Connection = new SqlConnection(ConnString);
            cmd.Connection.Open();

            try
            {
                // The aliases Code, Identifier and Description are what LoadCustomerInventoryItem
                // reads. Rows with NULL Slot or UPC are excluded, and Name cannot be NULL in a
                // result because LIKE against NULL never matches, so the loader's string casts
                // never see DBNull. DISTINCT collapses repeats of the same slot, UPC and name
                // across customers in the group.
                cmd.CommandText = " SELECT DISTINCT Slot AS Code, UPC AS Identifier, Name AS Description  " +
                    " FROM dbo.tblCustomerRecipeIdentifiers " +
                    " WHERE CustomerGroupId = " + customerGroupId.ToString() +
                    " AND RTRIM(Name) Like '%' + @Name + '%' " +
                    " AND (Slot IS NOT NULL) AND (UPC IS NOT NULL) " +
                    " ORDER BY Code ASC, Description ASC, Identifier ASC ";
                // The name is trimmed and wrapped in % wildcards on the SQL side, so "abc" matches
                // any trimmed name containing it. A blank name becomes the pattern %% and matches
                // every named row. A % or _ inside the name acts as a LIKE wildcard.
                cmd.Parameters.AddWithValue("@Name", name.Trim());

                reader = cmd.ExecuteReader();

                while (reader.Read())
                {
                    list.Add(this.LoadCustomerInventoryItem(reader));
                }
            }

            catch (Exception ex)
            {
                throw ex;
            }

            finally
            {
                if (reader != null && !reader.IsClosed)
                    reader.Close();

                cmd.Connection.Close();
                cmd.Connection.Dispose();
                cmd.Dispose();
            }

            // An empty list comes back when no name matches.
            return list;
        }
        #region Vendor Inventory Administration Functions

        /// <summary>
        /// Looks up the inventory level stored for one store and trimmed slot in BuyerItemCode.
        /// Only the first row read is mapped, and the result is null when the store has no level
        /// for that slot.
        /// </summary>
        public StoreCategoryItemInventoryLevel GetStoreCategoryItemInventoryLevel(int storeId, string slot)
        {
            SqlCommand cmd = new SqlCommand();
            SqlDataReader reader = null;

            StoreCategoryItemInventoryLevel returnList = null;

            cmd.Connection = new SqlConnection(ConnString);
            cmd.Connection.Open();

            try
            {
                cmd.CommandText = " SELECT TOP 1 * FROM dbo.tblVendorManagementStoreInventoryLevels " +
                    " WHERE StoreId = " + storeId.ToString() + " AND RTRIM(BuyerItemCode) = @Slot ";
                cmd.Parameters.AddWithValue("@Slot", slot.Trim());

                reader = cmd.ExecuteReader();
                if (reader.Read())
                    returnList = this.LoadStoreCategoryItemInventoryLevel(reader);

            }

            catch (Exception ex)
            {
                throw ex;
            }

            finally
            {
                if (reader != null && !reader.IsClosed)
                    reader.Close();

                cmd.Connection.Close();
                cmd.Connection.Dispose();
                cmd.Dispose();
            }

            return returnList;
        }

        /// <summary>
        /// Gets the Store Allocation of a store for a given day.
        /// </summary>
        /// <param name="storeId">The Store Id.</param>
        /// <param name="date">The allocation date.</param>
        /// <returns>Returns the Store Allocation.</returns>
        public StoreAllocation GetStoreAllocation(int storeId, DateTime date)
        {
            SqlCommand cmd = new SqlCommand();
            SqlDataReader reader = null;

            StoreAllocation returnList = null;

            cmd.Connection = new SqlConnection(ConnString);
            cmd.Connection.Open();

            try
            {
                // The filter covers the whole calendar day from 00:00 to 23:59, with the date
                // written month first as elsewhere in this class. Only the first matching row
                // becomes the result, and the result is null when none match.
                cmd.CommandText = " SELECT * FROM dbo.tblVendorManagementStoreAllocation " +
                    " WHERE StoreId = " + storeId.ToString() + " AND Date >= '" + date.ToString("MM/dd/yyyy") + " 00:00' " +
                    " AND Date <= '" + date.ToString("MM/dd/yyyy") + " 23:59' ";

                reader = cmd.ExecuteReader();
                if (reader.Read())
                    returnList = this.LoadStoreAllocation(reader);

            }

            catch (Exception ex)
            {
                throw ex;
            }

            finally
            {
                if (reader != null && !reader.IsClosed)
                    reader.Close();

                cmd.Connection.Close();
                cmd.Connection.Dispose();
                cmd.Dispose();
            }

            return returnList;
        }
        #endregion Vendor Inventory Administration Functions

        #region Save functions

        /// <summary>
        /// Upserts snapshot items in one transaction. For each item, an existing row with the same
        /// customer, snapshot date, trimmed code and trimmed identifier supplies its id, so that
        /// match, not only the caller's Id, decides between update and insert. Items still at Id -1
        /// are inserted with a new id, and the same list is returned with ids filled in.
        /// </summary>
        public List<CustomerInventorySnapshotItem> SaveCustomerInventorySnapshotItems(List<CustomerInventorySnapshotItem> items, string userName)
        {
            SqlCommand cmd = new SqlCommand();
            cmd.Connection = new SqlConnection(ConnString);
            cmd.Connection.Open();

            try
            {
                // All statements below run on this transaction. A failure on any item rolls back
                // every row written earlier in the call, but ids already copied into earlier items
                // stay set in memory.
                cmd.Transaction = cmd.Connection.BeginTransaction();

                foreach (CustomerInventorySnapshotItem item in items)
                {
                    cmd.CommandText = " SELECT CustomerInventorySnapshotItemId FROM [dbo].[tblCustomerInventorySnapshotItems] " +
                     " WHERE [CustomerId] = " + item.CustomerId.ToString() + " AND [SnapshotDate] = @FoundSnapshotDate " +
                     "AND RTrim([Code]) = @Code AND RTrim([Identifier]) = @Identifier";
                    // Parameters are cleared per item so each item starts with a fresh set;
                    // otherwise the previous item's parameters would remain alongside the new
                    // ones.
                    cmd.Parameters.Clear();
                    cmd.Parameters.AddWithValue("@Code", item.Code.Trim());
                    cmd.Parameters.AddWithValue("@Identifier", item.Identifier.Trim());
                    cmd.Parameters.AddWithValue("@FoundSnapshotDate", item.SnapshotDate);
                    object obj = cmd.ExecuteScalar();

                    // When a match is found the caller's Id is overwritten, so an item passed in
                    // as -1 still updates the existing row. When none is found the caller's Id is
                    // kept, and any value other than -1 sends the item to the update branch keyed
                    // on that id.
                    if (obj != null && obj != System.DBNull.Value)
                        item.Id = (int)obj;

                    if (item.Id == -1)
                    {
                        // The next id is the current maximum plus one, or 1 for an empty table. It
                        // is read inside the transaction, so earlier inserts in this call count
                        // and consecutive new items get consecutive ids, for example 42 and 43
                        // after a maximum of 41.
                        cmd.CommandText = " SELECT IsNull(Max(CustomerInventorySnapshotItemId),0)+1 FROM [dbo].[tblCustomerInventorySnapshotItems] ";
                        int id = (int)cmd.ExecuteScalar();

                        // DateCreated comes from the server clock through GetDate(), and CreatedBy
                        // comes from userName; the lookup parameters @Code, @Identifier and
                        // @FoundSnapshotDate are still on the command but this statement does not
                        // use them.
                        cmd.CommandText = " INSERT INTO [dbo].[tblCustomerInventorySnapshotItems] " +
                        " (   [CustomerInventorySnapshotItemId],  [CustomerId],  [SnapshotDate],  [Code],  [Identifier],  [Description],  [Quantity],  [QuantityDelivery],  [QuantityReported],  [QuantityDumped],  [DateCreated],  [CreatedBy] ) " +
                        " VALUES ( @Id" +
                        ", @CustomerId, @SnapshotDate" +
                        ", @ItemCode, @ItemIdentifier" +
                        ", @Description, @Quantity" +
                        ", @QuantityDelivery, @QuantityReported" +
                        ", @QuantityDumped" +
                        ",GetDate(), @CreatedBy)";
                        cmd.Parameters.AddWithValue("@Id", id);
                        cmd.Parameters.AddWithValue("@CustomerId", item.CustomerId);
                        cmd.Parameters.AddWithValue("@SnapshotDate", item.SnapshotDate);
                        // DbValue turns a C# null into DBNull.Value so the column receives SQL
                        // NULL, and a nullable decimal with no value boxes to null and takes the
                        // same path. Code and Identifier were trimmed only for the lookup and are
                        // stored here as given.
                        cmd.Parameters.AddWithValue("@ItemCode", DbValue(item.Code));
                        cmd.Parameters.AddWithValue("@ItemIdentifier", DbValue(item.Identifier));
                        cmd.Parameters.AddWithValue("@Description", DbValue(item.Description));
                        cmd.Parameters.AddWithValue("@Quantity", item.Quantity);
                        cmd.Parameters.AddWithValue("@QuantityDelivery", DbValue(item.QuantityDelivery));
                        cmd.Parameters.AddWithValue("@QuantityReported", DbValue(item.QuantityReported));
                        cmd.Parameters.AddWithValue("@QuantityDumped", DbValue(item.QuantityDumped));
                        cmd.Parameters.AddWithValue("@CreatedBy", DbValue(userName));
                        cmd.ExecuteNonQuery();
                        item.Id = id;
                    }

                    else
                    {
                        // The update rewrites every data column, including the values used for
                        // matching, but leaves DateCreated and CreatedBy alone, so userName is not
                        // recorded on updates.
                        cmd.CommandText = " UPDATE [dbo].[tblCustomerInventorySnapshotItems] SET " +
                            "   [CustomerId] = @CustomerId" +
                            ",  [SnapshotDate] = @SnapshotDate" +
                            ",  [Code] = @ItemCode" +
                            ",  [Identifier] = @ItemIdentifier" +
                            ",  [Description] = @Description" +
                            ",  [Quantity] = @Quantity" +
                            ",  [QuantityDelivery] = @QuantityDelivery" +
                            ",  [QuantityReported] = @QuantityReported" +
                            ",  [QuantityDumped] = @QuantityDumped" +
                            " WHERE [CustomerInventorySnapshotItemId] = @Id";
                        cmd.Parameters.AddWithValue("@CustomerId", item.CustomerId);
                        cmd.Parameters.AddWithValue("@SnapshotDate", item.SnapshotDate);
                        cmd.Parameters.AddWithValue("@ItemCode", DbValue(item.Code));
                        cmd.Parameters.AddWithValue("@ItemIdentifier", DbValue(item.Identifier));
                        cmd.Parameters.AddWithValue("@Description", DbValue(item.Description));
                        cmd.Parameters.AddWithValue("@Quantity", item.Quantity);
                        cmd.Parameters.AddWithValue("@QuantityDelivery", DbValue(item.QuantityDelivery));
                        cmd.Parameters.AddWithValue("@QuantityReported", DbValue(item.QuantityReported));
                        cmd.Parameters.AddWithValue("@QuantityDumped", DbValue(item.QuantityDumped));
                        cmd.Parameters.AddWithValue("@Id", item.Id);

                        cmd.ExecuteNonQuery();
                    }

                }

                cmd.Transaction.Commit();
            }

            catch (Exception ex)
            {
                // Rollback undoes every insert and update of this call before the exception is
                // rethrown; the finally block then closes and disposes the connection.
                cmd.Transaction.Rollback();
                throw ex;
            }

            finally
            {
                cmd.Connection.Close();
                cmd.Connection.Dispose();
                cmd.Dispose();
            }

            // The same list instance is returned, with each item's Id now set to its row id.
            return items;
        }

        /// <summary>
        /// Inserts or updates store allocations in one transaction, choosing purely by Id. An Id of
        /// -1 means insert with the table maximum plus one as the new id, and any other value
        /// updates the row with that id. There is no lookup by store and date, so saving a second
        /// -1 allocation for the same store and day adds another row.
        /// </summary>
        public List<StoreAllocation> SaveStoreAllocation(List<StoreAllocation> items)
        {
            SqlCommand cmd = new SqlCommand();
            cmd.Connection = new SqlConnection(ConnString);
            cmd.Connection.Open();

            try
            {
                cmd.Transaction = cmd.Connection.BeginTransaction();

                foreach (StoreAllocation item in items)
                {
                    // Cleared at the top of each item so each statement sees only its own
                    // parameters.
                    cmd.Parameters.Clear();
                    if (item.Id == -1)
                    {
                        // Same id rule as for snapshot items: the maximum plus one, read within
                        // the transaction, with 1 for an empty table.
                        cmd.CommandText = " SELECT IsNull(Max(VendorManagementStoreAllocationId),0)+1 FROM [dbo].[tblVendorManagementStoreAllocation] ";
                        int id = (int)cmd.ExecuteScalar();

                        // DateCreated is set to server time by GETDATE(), and CreatedBy is stored
                        // from the item on insert only.
                        cmd.CommandText = " INSERT INTO [dbo].[tblVendorManagementStoreAllocation] " +
                        " ( [VendorManagementStoreAllocationId],  [CustomerGroupId],  [StoreId],  [Date],  [DateExecuted],  [DateApproved],  [DateClosed],  [DateCreated],  [ExecutedBy],  [ApprovedBy],  [ClosedBy],  [CreatedBy] ) " +
                        " VALUES ( "
                        + "@Id, @CustomerGroupId" +
                        ", @StoreId, @Date" +
                        ", @DateExecuted, @DateApproved" +
                        ", @DateClosed" +
                        ",GETDATE(), @ExecutedBy" +
                        ", @ApprovedBy, @ClosedBy" +
                        ", @CreatedBy)";
                        cmd.Parameters.AddWithValue("@Id", id);
                        cmd.Parameters.AddWithValue("@CustomerGroupId", item.CustomerGroupId);
                        cmd.Parameters.AddWithValue("@StoreId", item.StoreId);
                        cmd.Parameters.AddWithValue("@Date", item.Date);
                        cmd.Parameters.AddWithValue("@DateExecuted", DbValue(item.DateExecuted));
                        cmd.Parameters.AddWithValue("@DateApproved", DbValue(item.DateApproved));
                        cmd.Parameters.AddWithValue("@DateClosed", DbValue(item.DateClosed));
                        cmd.Parameters.AddWithValue("@ExecutedBy", DbValue(item.ExecutedBy));
                        cmd.Parameters.AddWithValue("@ApprovedBy", DbValue(item.ApprovedBy));
                        cmd.Parameters.AddWithValue("@ClosedBy", DbValue(item.ClosedBy));
                        cmd.Parameters.AddWithValue("@CreatedBy", DbValue(item.CreatedBy));
                        cmd.ExecuteNonQuery();
                        item.Id = id;
                    }

                    else
                    {
                        // The update does not touch DateCreated or CreatedBy, so the creation
                        // fields set at insert time remain.
                        cmd.CommandText = " UPDATE [dbo].[tblVendorManagementStoreAllocation] SET " +
                            "   [CustomerGroupId] = @CustomerGroupId" +
                            ",  [StoreId] = @StoreId" +
                            ",  [Date] = @Date" +
                            ",  [DateExecuted] = @DateExecuted" +
                            ",  [DateApproved] = @DateApproved" +
                            ",  [DateClosed] = @DateClosed" +
                            ",  [ExecutedBy] = @ExecutedBy" +
                            ",  [ApprovedBy] = @ApprovedBy" +
                            ",  [ClosedBy] = @ClosedBy" +

                            " WHERE [VendorManagementStoreAllocationId] = @Id";
                        cmd.Parameters.AddWithValue("@CustomerGroupId", item.CustomerGroupId);
                        cmd.Parameters.AddWithValue("@StoreId", item.StoreId);
                        cmd.Parameters.AddWithValue("@Date", item.Date);
                        cmd.Parameters.AddWithValue("@DateExecuted", DbValue(item.DateExecuted));
                        cmd.Parameters.AddWithValue("@DateApproved", DbValue(item.DateApproved));
                        cmd.Parameters.AddWithValue("@DateClosed", DbValue(item.DateClosed));
                        cmd.Parameters.AddWithValue("@ExecutedBy", DbValue(item.ExecutedBy));
                        cmd.Parameters.AddWithValue("@ApprovedBy", DbValue(item.ApprovedBy));
                        cmd.Parameters.AddWithValue("@ClosedBy", DbValue(item.ClosedBy));
                        cmd.Parameters.AddWithValue("@Id", item.Id);

                        cmd.ExecuteNonQuery();
                    }

                }

                cmd.Transaction.Commit();
            }

            catch (Exception ex)
            {
                // Any failure rolls back all allocation rows written in this call; ids already
                // assigned to earlier items are not reset.
                cmd.Transaction.Rollback();
                throw ex;
            }

            finally
            {
                cmd.Connection.Close();
                cmd.Connection.Dispose();
                cmd.Dispose();
            }

            return items;
        }

        /// <summary>
        /// Saves weekly stem estimates from nested string dictionaries. Each inner dictionary must
        /// carry typeId, colorId, gradeId and varietyId. It may also hold keys starting with an
        /// underscore whose value is "stems;weekId", each paired with an "isDirty" + key flag. Only
        /// flagged entries are written: a row for the same four ids and week is updated, otherwise
        /// one is inserted. The outer keys are unused, the method returns true whenever it
        /// finishes, and failures surface as exceptions that leave rows already written in place.
        /// </summary>
        public bool SaveVendorFlowerFarmEstimates(Dictionary<string, Dictionary<string, string>> args, string createdBy, int estimationWeekId)
        {
            string connectionString = this.ConnString;

            // The select matches on the four flower ids and the week only; the looked-up codes and
            // the estimation week play no part in the match.
            string selectFarmEstimateByWeekStatement = "SELECT * FROM tblVendorFlowerFarmEstimates WHERE FlowerTypeId = @FlowerTypeId AND FlowerGradeId = @FlowerGradeId AND FlowerColorId = @FlowerColorId AND FlowerVarietyId = @FlowerVarietyId AND WeekId = @WeekId;";

            // Both DateCreated and DateModified get server time on insert, and FlowerCode,
            // ColorCode and ColorCode1 carry the codes found by
            // GetFlowerAndColorCodeFromDictionary.
            string insertFarmEstimateStatement = "INSERT INTO tblVendorFlowerFarmEstimates (FlowerTypeId, FlowerGradeId, FlowerColorId, FlowerVarietyId, WeekId, EstimationWeekId, CreatedBy, DateCreated, DateModified, EstimatedStems, FlowerCode, ColorCode, ColorCode1) VALUES (@FlowerTypeId, @FlowerGradeId, @FlowerColorId, @FlowerVarietyId, @WeekId, @EstimationWeekId, @CreatedBy, GETDATE(), GETDATE(), @EstimatedStems, @FlowerCode, @ColorCode, @ColorCode1);";

            // The update changes only the stem count, estimation week, modification time and
            // ModifiedBy; the codes and CreatedBy keep their inserted values.
            string updateFarmEstimateStatement = "UPDATE tblVendorFlowerFarmEstimates " +
            " SET EstimatedStems = @EstimatedStems, " +
            " EstimationWeekId = @EstimationWeekId, " +
            " DateModified = GETDATE(), ModifiedBy = @ModifiedBy " +
            " WHERE VendorFlowerFarmEstimateId = @VendorFlowerFarmEstimateId " +
            " ; ";

            // One connection and one command serve the whole call and stay closed between
            // statements. The data adapter wraps the same command, so changing its text and
            // parameter values changes what Fill runs.
            SqlConnection connection = new SqlConnection(connectionString);
            SqlCommand command = new SqlCommand("", connection);
            SqlDataAdapter da = new SqlDataAdapter(command);
            DataTable dt = new DataTable();
            foreach (KeyValuePair<string, Dictionary<string, string>> item in args)
            {
                // Keys beginning with "_" hold the per-week values, and each one needs a matching
                // flag entry, for example "_3" with "isDirty_3".
                var ideas = item.Value.Where(x => x.Key.StartsWith("_")).ToList();

                // A missing key makes the indexer throw KeyNotFoundException, and non-numeric text
                // makes int.Parse throw FormatException. Either stops the whole save at this
                // entry.
                int typeId = int.Parse(item.Value["typeId"]);
                int colorId = int.Parse(item.Value["colorId"]);
                int gradeId = int.Parse(item.Value["gradeId"]);
                int varietyId = int.Parse(item.Value["varietyId"]);

                string codeFV;
                string codeCC;
                // This call must come before the parameter setup below, because it clears the
                // command's parameters. It also opens and closes the connection itself, which
                // works only while the connection is closed.
                GetFlowerAndColorCodeFromDictionary(command, typeId, colorId, gradeId, varietyId, out codeFV, out codeCC);

                object valueFlowerCode = DBNull.Value;
                object valueColorCode = DBNull.Value;
                object valueColorCode1 = DBNull.Value;

                // An empty code, including the "" left when the lookup finds no row, is stored as
                // NULL.
                if (!String.IsNullOrEmpty(codeFV))
                {
                    valueFlowerCode = codeFV;
                }

                if (!String.IsNullOrEmpty(codeCC))
                {
                    // A non-empty color code is split after its first two characters: "ABCD"
                    // stores "AB" in ColorCode and "CD" in ColorCode1. A two-character code leaves
                    // ColorCode1 as an empty string, and a one-character code throws
                    // ArgumentOutOfRangeException.
                    valueColorCode = codeCC.Substring(0, 2);
                    valueColorCode1 = codeCC.Substring(2);
                }

                command.CommandText = selectFarmEstimateByWeekStatement;
                // Every parameter used by the select, insert and update statements is created once
                // per entry with placeholder values, so each later step only assigns Value. Each
                // placeholder -1 or "" is replaced before any statement that reads it runs.
                command.Parameters.Clear();
                command.Parameters.AddWithValue("@FlowerTypeId", typeId);
                command.Parameters.AddWithValue("@FlowerColorId", colorId);
                command.Parameters.AddWithValue("@FlowerGradeId", gradeId);
                command.Parameters.AddWithValue("@FlowerVarietyId", varietyId);
                command.Parameters.AddWithValue("@FlowerCode", valueFlowerCode);
                command.Parameters.AddWithValue("@ColorCode", valueColorCode);
                command.Parameters.AddWithValue("@ColorCode1", valueColorCode1);
                command.Parameters.AddWithValue("@WeekId", -1);
                command.Parameters.AddWithValue("@EstimatedStems", -1);
                command.Parameters.AddWithValue("@EstimationWeekId", -1);
                command.Parameters.AddWithValue("@VendorFlowerFarmEstimateId", -1);
                command.Parameters.AddWithValue("@CreatedBy", "");
                command.Parameters.AddWithValue("@ModifiedBy", "");

                foreach (KeyValuePair<string, string> idea in ideas)
                {
                    // A missing flag entry for the key throws KeyNotFoundException, and only the
                    // exact text "1" marks the week for saving.
                    bool isDirty = item.Value["isDirty" + idea.Key] == "1" ? true : false;
                    if (!isDirty)
                        continue;
                    // The value splits on ';' into stems, then week id, so "120;37" saves 120
                    // stems for week 37 and ";37" saves 0 stems. Text with no ';' leaves vals with
                    // one element, and vals[1] throws IndexOutOfRangeException.
                    string[] vals = idea.Value.Split(';');
                    int stems = 0;
                    if (vals[0] == "")
                        stems = 0;
                    else
                        stems = int.Parse(vals[0]);
                    command.Parameters["@WeekId"].Value = int.Parse(vals[1]);
                    // CommandText is reset here because the previous week's pass left the insert
                    // or update text on the command.
                    command.CommandText = selectFarmEstimateByWeekStatement;
                    dt = new DataTable();
                    // Fill opens the closed connection for the select and closes it again. A fresh
                    // DataTable keeps rows from the previous week out of this check.
                    da.Fill(dt);
                    command.Parameters["@EstimatedStems"].Value = stems;
                    command.Parameters["@EstimationWeekId"].Value = estimationWeekId;
                    // Any matching row means update, and only the first row's id is used even if
                    // several rows match.
                    if (dt.Rows.Count > 0)
                    {
                        command.CommandText = updateFarmEstimateStatement;
                        command.Parameters["@ModifiedBy"].Value = createdBy;
                        command.Parameters["@VendorFlowerFarmEstimateId"].Value = dt.Rows[0]["VendorFlowerFarmEstimateId"];
                        try
                        {
                            // The connection is opened for exactly one statement and closed in
                            // finally. It is therefore closed again when the next week's Fill runs
                            // and when the next entry's dictionary lookup opens it.
                            connection.Open();
                            command.ExecuteNonQuery();
                        }
                        catch (Exception ex)
                        {
                            throw ex;
                        }
                        finally
                        {
                            connection.Close();
                        }
                    }
                    else
                    {
                        // The insert uses the parameter values set above: the ids, codes, week,
                        // stems and estimation week, with createdBy as CreatedBy.
                        command.CommandText = insertFarmEstimateStatement;
                        command.Parameters["@CreatedBy"].Value = createdBy;
                        try
                        {
                            connection.Open();
                            command.ExecuteNonQuery();
                        }
                        catch (Exception ex)
                        {
                            throw ex;
                        }
                        finally
                        {
                            connection.Close();
                        }
                    }
                }
            }
            return true;
        }

        /// <summary>
        /// Maps a C# null to DBNull.Value for parameters and passes non-null values through
        /// unchanged; a Nullable&lt;T&gt; with no value boxes to null and so maps too.
        /// </summary>
        private static object DbValue(object value)
        {
            return value ?? DBNull.Value;
        }

        /// <summary>
        /// Looks up the flower code and color code for one type, grade, color and variety in the
        /// flowers dictionary table, limited to the code type whose Code equals the literal in the
        /// query. Both outputs start as "" and keep that when no row matches, which the caller
        /// stores as NULL. The command's parameters are replaced, and its connection must be closed
        /// on entry because it is opened here and closed at the end.
        /// </summary>
        private void GetFlowerAndColorCodeFromDictionary(SqlCommand command, int typeId, int colorId, int gradeId, int varietyId, out string dictFlowerCode, out string dictColorCode)
        {
            dictFlowerCode = "";
            dictColorCode = "";
            string selectColorCodeStatement = "SELECT     tblCodeTypes.CodeTypeId, tblJalreRiaFlowersDictionary.TypeId, tblJalreRiaFlowersDictionary.GradeId, tblJalreRiaFlowersDictionary.ColorId, " +
                                     "tblJalreRiaFlowersDictionary.VarietyId, tblJalreRiaFlowersDictionary.FlowerCode, tblJalreRiaFlowersDictionary.ColorCode " +
                    " FROM        tblCodeTypes INNER JOIN " +
                " tblJalreRiaFlowersDictionary ON tblCodeTypes.CodeTypeId = tblJalreRiaFlowersDictionary.CodeTypeId " +
                    " WHERE     (tblCodeTypes.Code = 'EVRIZO') AND (tblJalreRiaFlowersDictionary.TypeId = @TypeId) AND (tblJalreRiaFlowersDictionary.GradeId = @GradeId) AND " +
                              " (tblJalreRiaFlowersDictionary.ColorId = @ColorId) AND (tblJalreRiaFlowersDictionary.VarietyId = @VarietyId)";
            
            command.CommandText = selectColorCodeStatement;
            command.Parameters.Clear();
            command.Parameters.AddWithValue("@TypeId", typeId);
            command.Parameters.AddWithValue("@ColorId", colorId);
            command.Parameters.AddWithValue("@GradeId", gradeId);
            command.Parameters.AddWithValue("@VarietyId", varietyId);

            command.Connection.Open();
            // Only the first row is read, because of the break, and GetString throws when either
            // column is NULL in that row.
            using (SqlDataReader results = command.ExecuteReader())
            {
                while (results.Read())
                {
                    dictFlowerCode = results.GetString(results.GetOrdinal("FlowerCode"));
                    dictColorCode = results.GetString(results.GetOrdinal("ColorCode"));
                    break;
                }
            }
            // The connection is closed after the reader is disposed so the caller can open it
            // again for its next statement.
            command.Connection.Close();
        }
        #endregion Save functions
    }
}
