/*
 * Handles harvest labels and harvest receptions in SQL Server: it deletes labels through a stored
 * procedure, reports label counts per day, employee, block and variety, and saves or deletes
 * receptions together with the boxes and inventory items created for them. The label report
 * combines two item queries, one that takes variety and block from the harvest zone and one that
 * takes them from the item, and counts printed items against those that have a box. Saving a
 * reception runs in one transaction: the reception row is written, then LoadFLowersInventory
 * creates one box per Boxes value, with an inventory item and a harvest link for each, and moves
 * the box and identifier counters forward in the inventory settings. Updating a reception first
 * removes its boxes with DeleteFlowersInventory, and DeleteHarvestReceptions removes a reception
 * and its boxes together. Methods that take a SqlCommand run their statements on its connection
 * and transaction and may replace its CommandText.
 */
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.Data;
using JalriNo.BusinessEntities;
using JalriNo.Products.BusinessEntities;
using JalriNo.Hardgoods.BusinessEntities;
using JalriNo.Hardgoods.DataAccess;
using IxbeRa.JalreRia.Flowers.BusinessEntities;
using JalriNo.Common.DataAccess;
using JalriNo.DataAccess;
using IxbeRa.JalreRia.Flowers.DataAccess;
using JalriNo.Farming.OptimizationModel;
using JalriNo.General.BusinessEntities;
using JalriNo.Flowers.DataAccess;
using JalriNo.Localization;
using JalriNo.PostHarvest.BusinessEntities;
using JalriNo.SupplyChain.DataAccess;
using JalriNo.SupplyChain.BusinessEntities;


namespace JalriNo.PostHarvest.DataAccess
{
    public partial class DBManagerPostHarvest : DBManagerCommon
    {
        /// <summary>
        /// Removes the labels listed in listToDelete for the dateFrom to dateTo range by calling
        /// DeleteFarmHarvestLabels, with the session and user details passed as further parameters.
        /// It opens its own connection, so it never joins a caller's transaction. If one of the six
        /// columns is missing, Columns[name] returns null and SetOrdinal throws before any
        /// connection is opened.
        /// </summary>
        public void DeleteLabes(DateTime dateFrom, DateTime dateTo, DataTable listToDelete, string SessionId, string UserFullName, string UserPcName, string UserIpPc)
        {
            SqlConnection sqlConnection = new SqlConnection();
            sqlConnection.ConnectionString = connectionString;
            SqlCommand sqlCommand = new SqlCommand();
            sqlCommand.Connection = sqlConnection;
            sqlCommand.CommandText = "DeleteFarmHarvestLabels";
            // Gives the procedure up to 300 seconds instead of the 30-second ADO.NET default.
            sqlCommand.CommandTimeout = 300;
            sqlCommand.CommandType = CommandType.StoredProcedure;
            // The table-valued parameter is matched by column position, not by name, so the
            // columns are moved into the order the procedure expects. The caller's DataTable is
            // reordered in place. It must contain all six columns.
            var arrColumns = new string[] { "InventoryItemId", "DateCreated", "FlowerVarietyId", "EmployeeId", "FarmHarvestBlockId", "TypeId" };
            for (int i = 0; i < arrColumns.Length; i++)
            {
                listToDelete.Columns[arrColumns[i]].SetOrdinal(i);
            }
            sqlCommand.Parameters.Add(new SqlParameter("@DateFrom", dateFrom));
            sqlCommand.Parameters.Add(new SqlParameter("@DateTo", dateTo));
            // A DataTable value makes ADO.NET send @Labels as a structured, table-valued
            // parameter.
            sqlCommand.Parameters.Add(new SqlParameter("@Labels", listToDelete));
            sqlCommand.Parameters.Add(new SqlParameter("@SessionId", SessionId));
            sqlCommand.Parameters.Add(new SqlParameter("@UserFullName", UserFullName));
            sqlCommand.Parameters.Add(new SqlParameter("@UserPcName", UserPcName));
            sqlCommand.Parameters.Add(new SqlParameter("@UserIpPc", UserIpPc));
            try
            {
                // The connection is opened only after every parameter is set. The finally block
                // closes it even when the procedure fails.
                sqlConnection.Open();
                sqlCommand.ExecuteNonQuery();
            }
            catch (SqlException ex)
            {
                throw ex;
            }
            finally
            {
                sqlCommand.Dispose();
                sqlConnection.Close();
            }
        }

        /// <summary>
        /// Used for every SessionId and userName that is placed into SQL text in this file.
        /// Example: a'b becomes a''b.
        /// </summary>
        private static string EscapeSqlText(string value)
        {
            // Doubles single quotes so the value can sit inside a SQL string literal.
            return value == null ? null : value.Replace("'", "''");
        }

        /// <summary>
        /// Variety and block are taken from the harvest zone, and only items that have a zone are
        /// included.
        /// </summary>
        private string GetStringLargeCycle()
        {
            // Returns a SELECT with no WHERE clause, and callers append their own date filter. Its
            // six columns must keep the same order and types as those of GetStringShortCycle,
            // because the two are combined with UNION ALL.
            string sql = string.Empty;
            sql += " SELECT  ";
            sql += " tblFarmHarvestInventoryItems.FarmHarvestZoneId, ";
            sql += " InventoryItemId, ";
            sql += " tblFarmHarvestInventoryItems.DateCreated AS [Date] , ";
            sql += " tblFarmHarvestZones.EmployeeId, ";
            sql += " tblFarmHarvestZones.FlowerVarietyId, ";
            sql += " tblFarmHarvestZones.FarmHarvestBlockId ";
            sql += " FROM tblFarmHarvestInventoryItems ";
            // The inner join drops items that have no matching zone row, including items whose
            // FarmHarvestZoneId is NULL.
            sql += " INNER JOIN tblFarmHarvestZones ON  tblFarmHarvestInventoryItems.FarmHarvestZoneId = tblFarmHarvestZones.FarmHarvestZoneId ";

            return sql;
        }
        /// <summary>
        /// Variety and block are taken from the item itself. The zone is optional, so EmployeeId
        /// may be NULL.
        /// </summary>
        private string GetStringShortCycle()
        {
            // Uses the same six columns, in the same order, as GetStringLargeCycle.
            string sql = string.Empty;
            sql += " SELECT  ";
            sql += " tblFarmHarvestInventoryItems.FarmHarvestZoneId, ";
            sql += " InventoryItemId, ";
            sql += " tblFarmHarvestInventoryItems.DateCreated AS [Date], ";
            sql += " tblFarmHarvestZones.EmployeeId, ";
            sql += " tblFarmHarvestInventoryItems.FlowerVarietyId, ";
            sql += " tblFarmHarvestInventoryItems.FarmHarvestBlockId ";
            sql += " FROM tblFarmHarvestInventoryItems ";
            // The left join keeps items that have no zone, and their EmployeeId comes back NULL.
            sql += " LEFT OUTER JOIN tblFarmHarvestZones ON tblFarmHarvestInventoryItems.FarmHarvestZoneId = tblFarmHarvestZones.FarmHarvestZoneId ";
            // This join and the join to tblFlowers keep only items whose block and variety exist.
            // No columns are read from either table.
            sql += " INNER JOIN tblFarmHarvestBlocks ON  tblFarmHarvestInventoryItems.FarmHarvestBlockId = tblFarmHarvestBlocks.FarmHarvestBlockId ";
            sql += " INNER JOIN tblFlowers ON tblFarmHarvestInventoryItems.FlowerVarietyId = tblFlowers.FlowerId ";
            // Adds no columns, and as a left join it keeps rows that have no employee.
            sql += " LEFT OUTER  JOIN  tblEmployees ON tblFarmHarvestZones.EmployeeId = tblEmployees.EmployeeId ";

            return sql;
        }

        /// <summary>
        /// Fills tblFarmHarvestLabelsTemporaly with one row per harvested item for this session,
        /// then returns pending, received and printed counts per day, flower type, block, employee
        /// and variety from those rows. Everything runs as one SQL batch through base.GetDataTable.
        /// Only the final grouped SELECT returns rows, because DELETE and INSERT produce none. The
        /// optional lists limit which rows are stored.
        /// </summary>
        public DataTable GetDataForLabelManagement(
            string SessionId,
            DateTime dateFrom,
            DateTime dateTo,
            List<int> varieties = null,
            List<int> flowers = null,
            List<int> blocks = null,
            List<int> employees = null)
        {

            string sql = string.Empty;
            // Clears this session's earlier rows and any session row older than ten minutes, so
            // that repeated calls do not add to each other.
            sql = " DELETE from tblFarmHarvestLabelsTemporaly where SessionId = '" + EscapeSqlText(SessionId) + "'";
            // Removes rows of every session, not only this one. Example: a row stamped 09:00 is
            // gone on any call made at 09:10 or later.
            sql += " DELETE FROM tblFarmHarvestLabelsTemporaly where DateCreateSession <= DATEADD(MINUTE,-10, GETDATE())  ";
            sql += " DECLARE @SessionId VARCHAR(50); ";
            // The statement ends with a semicolon because SQL Server requires the statement before
            // a WITH clause to be terminated.
            sql += " SET @SessionId = '" + EscapeSqlText(SessionId) + "'; ";

            // The CTEs build on each other: FarmHarvestInventoryItems holds the dated items from
            // both queries, Inventory adds their box ids, DataItems joins the two per item, and
            // Summary removes repeats.
            sql += " WITH FarmHarvestInventoryItems AS ( ";
            sql += GetStringLargeCycle();
            // Covers whole days, from 00:00 on dateFrom to 23:59 on dateTo.
            sql += " WHERE tblFarmHarvestInventoryItems.DateCreated >= '" + dateFrom.ToString("yyyy-MM-dd") + " 00:00' and tblFarmHarvestInventoryItems.DateCreated <= '" + dateTo.ToString("yyyy-MM-dd") + " 23:59'";
            sql += " UNION ALL ";
            sql += GetStringShortCycle();
            sql += " WHERE tblFarmHarvestInventoryItems.DateCreated >= '" + dateFrom.ToString("yyyy-MM-dd") + " 00:00' and tblFarmHarvestInventoryItems.DateCreated <= '" + dateTo.ToString("yyyy-MM-dd") + " 23:59'";
            sql += "), Inventory AS ( ";
            sql += " SELECT ";
            sql += " BoxId, ";
            sql += " FarmHarvestInventoryItems.InventoryItemId ";
            sql += " FROM tblFlowersInventory ";
            // The inner join keeps only items that have a row in tblFlowersInventory, each paired
            // with its BoxId.
            sql += " INNER JOIN FarmHarvestInventoryItems ON tblFlowersInventory.InventoryItemId = FarmHarvestInventoryItems.InventoryItemId ";
            sql += "), DataItems AS ( ";
            sql += " SELECT ";
            sql += " FarmHarvestInventoryItems.InventoryItemId, ";
            // Casting to date drops the time, so all items from one calendar day fall into the
            // same group later.
            sql += " CAST([Date] as Date) as 'Date', ";
            sql += " FlowerVarietyId, ";
            sql += " FarmHarvestBlockId, ";
            sql += " EmployeeId, BoxId ";
            sql += " FROM FarmHarvestInventoryItems ";
            // The left join keeps items with no box. Their BoxId is NULL, which the final counts
            // treat as not received.
            sql += " LEFT OUTER JOIN Inventory ON FarmHarvestInventoryItems.InventoryItemId = Inventory.InventoryItemId ";
            sql += "), Summary AS ( ";
            sql += " SELECT ";
            sql += " A.[Date], ";
            sql += " A.EmployeeId, ";
            sql += " A.FarmHarvestBlockId, ";
            sql += " A.FlowerVarietyId, ";
            // Received and Printed are written as 0 here, and each row keeps its own InventoryItem
            // and BoxId. The real counts come from the grouping query that follows the insert.
            sql += " 0 AS 'Received', ";
            sql += " 0 AS 'Printed', ";
            sql += " A.InventoryItemId as 'InventoryItem', BoxId as BoxId ";
            sql += " FROM DataItems AS A ";
            // Grouping also by InventoryItemId and BoxId leaves one row per distinct item and box
            // pair, so this step acts like a DISTINCT.
            sql += " GROUP BY A.[Date], A.EmployeeId, A.FarmHarvestBlockId, A.FlowerVarietyId, A.InventoryItemId, a.BoxId  ";
            // The INSERT has no column list, so the SELECT list below must follow the column order
            // of tblFarmHarvestLabelsTemporaly. Aliases are ignored and only position counts.
            sql += ") INSERT INTO tblFarmHarvestLabelsTemporaly";
            sql += " SELECT";
            sql += " @SessionId as SessionId,";
            sql += " getdate() as DataCreateSession,";
            // Summary writes both counts as 0, so the stored Pending is 0 on every row. The
            // returned Pending is computed again by the final query.
            sql += " printed-received as 'Pending', ";
            sql += " tblFlowerTypes.TypeId as 'TypeId', ";
            sql += " tblFarmHarvestBlocks.Code As 'Block', ";
            sql += " tblEmployees.FullName as 'Employee', ";
            sql += " tblFlowers.Variety as 'Variety', ";
            sql += " tblFlowerTypes.Name AS 'Flower', ";
            // Summary.* expands to Date, EmployeeId, FarmHarvestBlockId, FlowerVarietyId,
            // Received, Printed, InventoryItem and BoxId, in that order.
            sql += " Summary.* ";
            sql += " FROM Summary ";
            // Rows with no employee are kept, with a NULL Employee.
            sql += " LEFT OUTER  JOIN tblEmployees on tblEmployees.EmployeeId = Summary.EmployeeId ";
            // These inner joins drop rows whose block is not in tblFarmHarvestBlocks or whose
            // variety has no flower type.
            sql += " INNER JOIN tblFarmHarvestBlocks ON tblFarmHarvestBlocks.FarmHarvestBlockId = Summary.FarmHarvestBlockId ";
            sql += " LEFT OUTER  JOIN tblFlowers ON Summary.FlowerVarietyId = tblFlowers.FlowerId ";
            sql += " INNER JOIN tblFlowerTypes ON tblFlowerTypes.TypeId = tblFlowers.TypeId ";
            // WHERE 1=1 lets each optional filter below start with AND, whichever of them are
            // present.
            sql += " WHERE 1=1 ";
            // A null list means no filter on that field.
            if (varieties != null && varieties.Count > 0)
            {
                // Joins the ids with commas. Example: a list of 4, 9 and 12 gives IN(4,9,12). An
                // empty list is skipped, the same as null.
                string flowersIds = "";
                foreach (int variety in varieties)
                {
                    if (flowersIds != "")
                        flowersIds += ",";
                    flowersIds += variety;
                }
                sql += " AND Summary.FlowerVarietyId IN(" + flowersIds + ") ";
            }
            if (flowers != null && flowers.Count > 0)
            {
                string flowerTypesIds = "";
                foreach (int flower in flowers)
                {
                    if (flowerTypesIds != "")
                        flowerTypesIds += ",";
                    flowerTypesIds += flower;
                }
                // Filters on the flower type through tblFlowerTypes, not on a Summary column.
                sql += " AND tblFlowerTypes.TypeId IN(" + flowerTypesIds + ") ";
            }
            if (blocks != null && blocks.Count > 0)
            {
                string blockIds = "";
                foreach (int block in blocks)
                {
                    if (blockIds != "")
                        blockIds += ",";
                    blockIds += block;
                }
                sql += " AND Summary.FarmHarvestBlockId IN(" + blockIds + ") ";
            }
            if (employees != null && employees.Count > 0)
            {
                string employeeIds = "";
                foreach (int employee in employees)
                {
                    if (employeeIds != "")
                        employeeIds += ",";
                    employeeIds += employee;
                }
                // With this filter, rows whose EmployeeId is NULL are excluded, because NULL never
                // matches IN.
                sql += " AND Summary.EmployeeId IN(" + employeeIds + ") ";
            }

            // COUNT skips NULL, so an item with no box row counts as printed but not received.
            // Example: 5 items with 3 BoxIds give Printed 5, Received 3 and Pending 2. Only groups
            // that still have pending labels are returned.
            sql +=@"SELECT (COUNT(InventoryItemId)-COUNT(BoxId)) as Pending, COUNT(BoxId) AS 'Received',  COUNT(InventoryItemId) AS 'Printed',[Date],TypeId, Block, Employee, EmployeeId, FarmHarvestBlockId, Flower, FlowerVarietyId, Variety FROM tblFarmHarvestLabelsTemporaly where SessionId = '"+EscapeSqlText(SessionId)+"'";
            // Grouping by each name together with its id gives one row per day, flower type,
            // block, employee and variety.
            sql += " GROUP BY [Date],TypeId, Block, Employee, EmployeeId, FarmHarvestBlockId, Flower, FlowerVarietyId, Variety having (COUNT(InventoryItemId)-COUNT(BoxId))>0 ";
            return base.GetDataTable(sql, 100);
        }
        /// <summary>
        /// Builds the same counts as the session overload, but groups them directly in the query
        /// and does not use the temporary table.
        /// </summary>
        public DataTable GetDataForLabelManagement(
            DateTime dateFrom,
            DateTime dateTo,
            List<int> varieties = null,
            List<int> flowers = null,
            List<int> blocks = null,
            List<int> employees = null)
        {

            string sql = string.Empty;
            // With no statement before it, the WITH clause can begin the batch. Nothing is written
            // to the database in this overload.
            sql += " WITH FarmHarvestInventoryItems AS ( ";
            sql += GetStringLargeCycle();
            sql += " WHERE tblFarmHarvestInventoryItems.DateCreated >= '" + dateFrom.ToString("yyyy-MM-dd") + " 00:00' and tblFarmHarvestInventoryItems.DateCreated <= '" + dateTo.ToString("yyyy-MM-dd") + " 23:59'";
            sql += " UNION ALL ";
            sql += GetStringShortCycle();
            sql += " WHERE tblFarmHarvestInventoryItems.DateCreated >= '" + dateFrom.ToString("yyyy-MM-dd") + " 00:00' and tblFarmHarvestInventoryItems.DateCreated <= '" + dateTo.ToString("yyyy-MM-dd") + " 23:59'";
            sql += "), Inventory AS ( ";
            sql += " SELECT ";
            sql += " BoxId, ";
            sql += " FarmHarvestInventoryItems.InventoryItemId ";
            sql += " FROM tblFlowersInventory ";
            sql += " INNER JOIN FarmHarvestInventoryItems ON tblFlowersInventory.InventoryItemId = FarmHarvestInventoryItems.InventoryItemId ";
            sql += "), DataItems AS ( ";
            sql += " SELECT ";
            sql += " FarmHarvestInventoryItems.InventoryItemId, ";
            sql += " CAST([Date] as Date) as 'Date', ";
            sql += " FlowerVarietyId, ";
            sql += " FarmHarvestBlockId, ";
            sql += " EmployeeId, BoxId ";
            sql += " FROM FarmHarvestInventoryItems ";
            sql += " LEFT OUTER JOIN Inventory ON FarmHarvestInventoryItems.InventoryItemId = Inventory.InventoryItemId ";
            sql += "), Summary AS ( ";
            sql += " SELECT ";
            sql += " A.[Date], ";
            sql += " A.EmployeeId, ";
            sql += " A.FarmHarvestBlockId, ";
            sql += " A.FlowerVarietyId, ";
            // Because the counting happens here, each group already has its real numbers. Example:
            // one day, employee, block and variety with 4 items, 3 of them with a BoxId, gives
            // Received 3, Printed 4 and Pending 1.
            sql += " COUNT(BoxId) AS 'Received', ";
            sql += " COUNT(A.InventoryItemId) AS 'Printed' ";
            sql += " FROM DataItems AS A ";
            // The item and box are not grouped here, so each row covers all items of one day,
            // employee, block and variety.
            sql += " GROUP BY A.[Date], A.EmployeeId, A.FarmHarvestBlockId, A.FlowerVarietyId ";
            sql += ") SELECT";
            // Summary.* here yields Date, EmployeeId, FarmHarvestBlockId, FlowerVarietyId,
            // Received and Printed. The column order differs from the session overload, so readers
            // should look up columns by name.
            sql += " printed-received as 'Pending', ";
            sql += " tblFlowerTypes.TypeId as 'TypeId', ";
            sql += " tblFarmHarvestBlocks.Code As 'Block', ";
            sql += " tblEmployees.FullName as 'Employee', ";
            sql += " tblFlowers.Variety as 'Variety', ";
            sql += " tblFlowerTypes.Name AS 'Flower', ";
            sql += " Summary.* ";
            sql += " FROM Summary ";
            sql += " LEFT OUTER  JOIN tblEmployees on tblEmployees.EmployeeId = Summary.EmployeeId ";
            sql += " INNER JOIN tblFarmHarvestBlocks ON tblFarmHarvestBlocks.FarmHarvestBlockId = Summary.FarmHarvestBlockId ";
            sql += " LEFT OUTER  JOIN tblFlowers ON Summary.FlowerVarietyId = tblFlowers.FlowerId ";
            sql += " INNER JOIN tblFlowerTypes ON tblFlowerTypes.TypeId = tblFlowers.TypeId ";
            // Leaves out groups where every printed label already has a box.
            sql += " where received<>printed ";
            // Each filter is appended with AND after the received<>printed condition, in the same
            // comma-joined form as in the session overload.
            if (varieties != null && varieties.Count > 0)
            {
                string flowersIds = "";
                foreach (int variety in varieties)
                {
                    if (flowersIds != "")
                        flowersIds += ",";
                    flowersIds += variety;
                }
                sql += " AND Summary.FlowerVarietyId IN(" + flowersIds + ") ";
            }
            if (flowers != null && flowers.Count > 0)
            {
                string flowerTypesIds = "";
                foreach (int flower in flowers)
                {
                    if (flowerTypesIds != "")
                        flowerTypesIds += ",";
                    flowerTypesIds += flower;
                }
                sql += " AND tblFlowerTypes.TypeId IN(" + flowerTypesIds + ") ";
            }
            if (blocks != null && blocks.Count > 0)
            {
                string blockIds = "";
                foreach (int block in blocks)
                {
                    if (blockIds != "")
                        blockIds += ",";
                    blockIds += block;
                }
                sql += " AND Summary.FarmHarvestBlockId IN(" + blockIds + ") ";
            }
            if (employees != null && employees.Count > 0)
            {
                string employeeIds = "";
                foreach (int employee in employees)
                {
                    if (employeeIds != "")
                        employeeIds += ",";
                    employeeIds += employee;
                }
                sql += " AND Summary.EmployeeId IN(" + employeeIds + ") ";
            }

            return base.GetDataTable(sql, 100);
        }

        /// <summary>
        /// Runs in a single transaction. It returns true, or rolls back and rethrows.
        /// </summary>
        public bool DeleteHarvestReceptions(int farmHarvestReceptionId)
        {
            string sql;
            SqlCommand command = new SqlCommand();
            DataTable InvItems = new DataTable();
            command.Connection = new SqlConnection(this.ConnString);
            command.Connection.Open();
            // Every statement below runs on this one command, so all of them share the
            // transaction.
            command.Transaction = command.Connection.BeginTransaction();
            bool result;
            try
            {
                // Deleting the reception first does not affect the box lookup that follows, which
                // filters tblFlowersInventory only by POLineId and BoxType.
                sql = @"DELETE FROM tblFarmHarvestReceptions WHERE FarmHarvestReceptionId=" + farmHarvestReceptionId.ToString();
                command.CommandText = sql;
                command.ExecuteNonQuery();

                // Reception boxes are stored with BoxType 2 and the reception id in POLineId,
                // which matches what LoadFLowersInventory inserts.
                sql = @" SELECT InventoryItemId FROM tblFlowersInventory WHERE POLineId = " + farmHarvestReceptionId.ToString() + " AND BoxType = 2";
                InvItems = GetDataTable(sql, command);
                // If the reception has no boxes, the loop does nothing and the method still
                // commits and returns true. An id that matches no reception also ends in true.
                foreach (DataRow row in InvItems.Rows)
                {
                    // Each item is deleted from the box table first, then from the harvest link
                    // table, and last from the item table itself.
                    sql = @" DELETE FROM tblFlowersInventory WHERE InventoryItemId = " + FormatSQLString(row["InventoryItemId"].ToString());
                    command.CommandText = sql;
                    command.ExecuteNonQuery();

                    sql = @" DELETE FROM tblFarmHarvestInventoryItems WHERE InventoryItemId = " + FormatSQLString(row["InventoryItemId"].ToString());
                    command.CommandText = sql;
                    command.ExecuteNonQuery();

                    sql = @" DELETE FROM tblInventoryItems WHERE InventoryItemId = " + FormatSQLString(row["InventoryItemId"].ToString());
                    command.CommandText = sql;
                    command.ExecuteNonQuery();
                }

                command.Transaction.Commit();
                result = true;
            }
            catch (Exception ex)
            {
                // The rollback undoes the reception delete and any item deletes made before the
                // failure.
                command.Transaction.Rollback();
                result = false;
                throw ex;
            }
            finally
            {
                // The connection and command are closed and disposed whether the commit succeeded
                // or not.
                command.Connection.Close();
                command.Connection.Dispose();
                command.Dispose();
            }
            return result;
        }

        /// <summary>
        /// Runs on the caller's command and transaction and never commits or rolls back. It either
        /// returns true or rethrows.
        /// </summary>
        public bool DeleteFlowersInventory(int farmHarvestReceptionId, SqlCommand command)
        {
            string sql;
            DataTable InvItems = new DataTable();
            bool result;
            try
            {
                // Uses the same POLineId and BoxType 2 rule as DeleteHarvestReceptions, but leaves
                // the tblFarmHarvestReceptions row in place.
                sql = @" SELECT InventoryItemId FROM tblFlowersInventory WHERE POLineId = " + farmHarvestReceptionId.ToString() + " AND BoxType = 2";
                InvItems = GetDataTable(sql, command);
                // The three deletes for each item run in the same order as in
                // DeleteHarvestReceptions. When no boxes match, nothing is deleted and true is
                // returned.
                foreach (DataRow row in InvItems.Rows)
                {
                    sql = @" DELETE FROM tblFlowersInventory WHERE InventoryItemId = " + FormatSQLString(row["InventoryItemId"].ToString());
                    command.CommandText = sql;
                    command.ExecuteNonQuery();

                    sql = @" DELETE FROM tblFarmHarvestInventoryItems WHERE InventoryItemId = " + FormatSQLString(row["InventoryItemId"].ToString());
                    command.CommandText = sql;
                    command.ExecuteNonQuery();

                    sql = @" DELETE FROM tblInventoryItems WHERE InventoryItemId = " + FormatSQLString(row["InventoryItemId"].ToString());
                    command.CommandText = sql;
                    command.ExecuteNonQuery();
                }
                result = true;
            }
            catch (Exception ex)
            {
                // The caller must roll back its own transaction when this throws, as
                // SaveThinHarvestReceptions does in its catch block.
                result = false;
                throw ex;

            }
            return result;
        }

        /// <summary>
        /// Inserts or updates a reception and rebuilds its boxes, all in one transaction on a new
        /// connection, and returns the item with its Id set. zoneId, companyId and userName are
        /// passed unchanged to LoadFLowersInventory for the box rows. On any failure the
        /// transaction is rolled back and the exception is rethrown, so the caller never receives
        /// the null that is assigned.
        /// </summary>
        public ThinHarvestReceptions SaveThinHarvestReceptions(ThinHarvestReceptions item, int zoneId, string companyId, string userName)
        {
            SqlCommand command = new SqlCommand();
            command.Connection = new SqlConnection(this.ConnString);
            command.Connection.Open();

            try
            {
                command.Transaction = command.Connection.BeginTransaction();

                // An Id of -1 marks a new reception.
                if (item.Id == -1)
                {
                    // Property and column names differ in places: EmployeeRoleId fills EmployeeId,
                    // BoxSizeCode fills FarmHarvestReceptionPackCode, and GramsPerBuch fills
                    // GramsPerBunch. DateCreated comes from the server's GetDate().
                    command.CommandText = " INSERT INTO [dbo].[tblFarmHarvestReceptions] ("
                            + "  [FlowerVarietyId], [EmployeeId], [ReceptionDate], [StemsPerBunch], [BunchesPerBox], [Boxes], [FarmHarvestReceptionPackCode], [FarmHarvestBlockId], [UserId], [GramsPerBox], [GramsPerBunch], [ReceptionBy], [DateCreated], [FarmHarvestZoneEmployeeId] ) VALUES ( "
                            + DBManagerCommon.FormatSQLString(item.FlowerVarietyId) + "," + DBManagerCommon.FormatSQLString(item.EmployeeRoleId) + "," + DBManagerCommon.FormatSQLString(item.ReceptionDate) + ","
                            + DBManagerCommon.FormatSQLString(item.StemsPerBunch) + "," + DBManagerCommon.FormatSQLString(item.BunchesPerBox) + "," + DBManagerCommon.FormatSQLString(item.Boxes) + "," + DBManagerCommon.FormatSQLString(item.BoxSizeCode) + ","
                            + DBManagerCommon.FormatSQLString(item.FarmHarvestBlockId.ToString()) + "," + DBManagerCommon.FormatSQLString(item.UserId) + "," + DBManagerCommon.FormatSQLString(item.GramsPerBox) + "," + DBManagerCommon.FormatSQLString(item.GramsPerBuch) + "," + DBManagerCommon.FormatSQLString(item.ReceptionBy) + ",GetDate(),"
                            + DBManagerCommon.FormatSQLString(item.FarmHarvestZoneEmployeeId) + ")";
                    command.ExecuteNonQuery();

                    // Runs on the same connection and transaction as the insert. The new id
                    // becomes the POLineId of the boxes.
                    command.CommandText = "SELECT @@IDENTITY";
                    object result;
                    result = command.ExecuteScalar();
                    // If no identity comes back, item.Id stays -1 and the boxes below are created
                    // with POLineId -1.
                    if (result != null && result != DBNull.Value)
                        item.Id = Convert.ToInt32(result);

                    // The boxes are created only after the Id is known, because each box row
                    // stores it as POLineId.
                    LoadFLowersInventory(item, zoneId, companyId, userName, command);
                }
                else
                {
                    // The update rewrites every reception field except DateCreated and
                    // FarmHarvestZoneEmployeeId, which keep their inserted values.
                    command.CommandText = " UPDATE [dbo].[tblFarmHarvestReceptions] SET "
                        + " [FlowerVarietyId] = " + DBManagerCommon.FormatSQLString(item.FlowerVarietyId) + ", [EmployeeId]= " + DBManagerCommon.FormatSQLString(item.EmployeeRoleId) + ", [ReceptionDate]= " + DBManagerCommon.FormatSQLString(item.ReceptionDate) + ", [StemsPerBunch]= "
                        + DBManagerCommon.FormatSQLString(item.StemsPerBunch) + ", [BunchesPerBox]= " + DBManagerCommon.FormatSQLString(item.BunchesPerBox) + ", [Boxes]= " + DBManagerCommon.FormatSQLString(item.Boxes) + ", [FarmHarvestReceptionPackCode]= "
                        + DBManagerCommon.FormatSQLString(item.BoxSizeCode) + ", [FarmHarvestBlockId]= " + DBManagerCommon.FormatSQLString(item.FarmHarvestBlockId) + ", [GramsPerBox]= "
                        + DBManagerCommon.FormatSQLString(item.GramsPerBox) + ", [GramsPerBunch]= " + DBManagerCommon.FormatSQLString(item.GramsPerBuch) + ", [UserId]= "
                        + DBManagerCommon.FormatSQLString(item.UserId) + ", [ReceptionBy]= " + DBManagerCommon.FormatSQLString(item.ReceptionBy) + " WHERE [FarmHarvestReceptionId] = " + DBManagerCommon.FormatSQLString(item.Id);
                    // An Id that matches no row updates nothing, but boxes are still deleted and
                    // created again for that Id.
                    command.ExecuteNonQuery();

                    // On update, the reception's existing boxes are removed and created again, so
                    // the box count follows the new Boxes value.
                    DeleteFlowersInventory(item.Id, command);
                    LoadFLowersInventory(item, zoneId, companyId, userName, command);
                }

                // The commit covers everything run on this command: the reception row, any deleted
                // boxes, and all new boxes and items.
                command.Transaction.Commit();
            }
            catch (Exception ex)
            {
                command.Transaction.Rollback();
                item = null;
                throw ex;
            }

            finally
            {
                command.Connection.Close();
                command.Connection.Dispose();
                command.Dispose();
            }

            return item;
        }

        /// <summary>
        /// Creates item.Boxes boxes for a reception on the caller's command and transaction. For
        /// each box it inserts a tblFlowersInventory row, saves a new inventory item with a
        /// formatted identifier, links the item to the harvest zone of the reception's variety and
        /// block, and points the box at that item. It then writes the last BoxId and identifier
        /// counter back to the inventory settings, and it returns true or rethrows.
        /// </summary>
        public bool LoadFLowersInventory(ThinHarvestReceptions item, int ZoneId, string companyId, string userName, SqlCommand command)
        {
            int num;
            int boxesPerBox;
            bool operationOK = true;
            long inventoryItemId;
            long identifiernum = 0;
            string identifierFormat = "";
            long identifierMaxValue = 0;

            DataRow row;
            // The helper managers are built from this instance's connection string. settingsDb and
            // scDb are then given the caller's command.
            DBManagerSettings settingsDb = new DBManagerSettings(this.ConnString);
            DBManagerSupplyChain scDb = new DBManagerSupplyChain(this.ConnString);
            DBManagerProcurement poDb = new DBManagerProcurement(this.ConnString);

            try
            {
                row = settingsDb.GetInventorySettings(command);
                // The settings hold the last BoxId used, so numbering starts one above it.
                // Example: 100 stored and 3 boxes give BoxIds 101, 102 and 103, and 103 is written
                // back.
                num = int.Parse(row["FlowersInventoryBoxId"].ToString());
                num += 1;

                // The identifier counter works like the box counter, because the stored value is
                // the last one used. Example: a stored counter of 41 with the format 0000 gives
                // 0042 as the first identifier.
                identifiernum = long.Parse(row["BoxIdentifierCounter"].ToString());
                identifierFormat = row["BoxIdentifierFormat"].ToString();
                identifierMaxValue = long.Parse(row["BoxIdentifierMaxValue"].ToString());
                identifiernum += 1;

                boxesPerBox = item.Boxes;
                // The same inventory type applies to every box in this call.
                int inventoryType = GetInventorySettings();

                // A Boxes value of 0 or less runs no iterations and leaves the settings unchanged.
                for (int i = 1; i <= boxesPerBox; i++)
                {
                    // Type 1 leaves the box unapproved. Any other type stamps it as approved now
                    // by userName. In both cases inventoryType is also stored as StatusId.
                    if (inventoryType == 1)
                    {
                        // The box is written with BoxType 2 and the reception Id as POLineId,
                        // which are the values DeleteFlowersInventory searches by. Pack is
                        // BunchesPerBox and InPhysicalInventory is 1. companyId must parse as an
                        // integer, or int.Parse throws and the whole call fails.
                        command.CommandText = "  INSERT INTO tblFlowersInventory (BoxId, CompanyId, POLineId, BoxType, InPhysicalInventory, Pack, ZoneId, StatusId, DateApproved, ApprovedBy) VALUES ("
                            + num.ToString() + "," + int.Parse(companyId).ToString() + "," + item.Id + ",2,1," + item.BunchesPerBox + "," + ZoneId.ToString() + "," + inventoryType.ToString() + @",NULL,NULL)";
                    }
                    else
                    {
                        // Same row as the type 1 branch, except that DateApproved and ApprovedBy
                        // are filled.
                        command.CommandText = "  INSERT INTO tblFlowersInventory (BoxId, CompanyId, POLineId, BoxType, InPhysicalInventory, Pack, ZoneId, StatusId, DateApproved, ApprovedBy) VALUES ("
                            + num.ToString() + "," + int.Parse(companyId).ToString() + "," + item.Id + ",2,1," + item.BunchesPerBox + "," + ZoneId.ToString() + "," + inventoryType.ToString() + ",GETDATE(),'" + EscapeSqlText(userName) + "')";
                    }

                    command.ExecuteNonQuery();

                    InventoryItem invItem = new InventoryItem();
                    // identifierFormat is applied as a .NET numeric format string to the counter.
                    object obj = identifiernum.ToString(identifierFormat);
                    // A backtick in the identifier format comes out as an apostrophe in the
                    // identifier.
                    obj = obj.ToString().Replace("`", "'").Trim();
                    invItem.Identifier = obj.ToString();
                    invItem.Pack = item.BunchesPerBox;
                    invItem.ContainerCode = item.BoxSizeCode;
                    invItem.DateCreated = DateTime.Now;
                    // SaveInventoryItem runs on the same command. The InventoryItemId of the
                    // returned item is used twice below, for the harvest link and for the box.
                    invItem = scDb.SaveInventoryItem(invItem, ref command);

                    // The zone lookup replaces command.CommandText, so each later statement sets
                    // CommandText again. If no zone matches, the link row gets zone 0, and if the
                    // lookup throws, it gets -1.
                    int farmHarvestZoneId = GetFarmHarvestZoneId(item.FlowerVarietyId, item.FarmHarvestBlockId, command);

                    inventoryItemId = -1;
                    // The -1 set just before is replaced at once by the key from GetNextID, which
                    // becomes FarmHarvestInventoryItemId.
                    inventoryItemId = GetNextID("tblFarmHarvestInventoryItems", "FarmHarvestInventoryItemId", command);

                    // Only the zone is stored on the link row, so GetStringLargeCycle later reads
                    // variety and block through that zone. The item's own FlowerVarietyId and
                    // FarmHarvestBlockId columns are not filled here.
                    command.CommandText = " INSERT INTO tblFarmHarvestInventoryItems (FarmHarvestInventoryItemId, FarmHarvestZoneId, InventoryItemId, DateCreated)";
                    command.CommandText += " VALUES(" + inventoryItemId.ToString() + "," + farmHarvestZoneId.ToString() + "," + FormatSQLString(invItem.InventoryItemId.ToString()) + ", GETDATE() )";
                    command.ExecuteNonQuery();

                    // The box row is inserted before its inventory item exists, and is linked to
                    // that item here by BoxId.
                    command.CommandText = " UPDATE tblFlowersInventory SET InventoryItemId = " + FormatSQLString(invItem.InventoryItemId);
                    command.CommandText += " WHERE BoxId = " + num.ToString();
                    command.ExecuteNonQuery();

                    // The box number and the identifier advance together, one step per box.
                    num += 1;
                    identifiernum += 1;
                    // The identifier counter wraps to 1 once it passes the maximum. Example: with
                    // a maximum of 999, the identifier after 999 is 1.
                    if (identifiernum > identifierMaxValue)
                    {
                        identifiernum = 1;
                    }
                }

                if (boxesPerBox > 0)
                {
                    num = num - 1;
                    // Both counters were advanced one past the last value used, so they are
                    // stepped back before saving. After a wrap to 1 this stores 0, and the next
                    // call starts at 1 again.
                    identifiernum = identifiernum - 1;
                    // Only the settings row with Id 0 is updated, and the update runs in the
                    // caller's transaction, so a rollback also restores both counters.
                    command.CommandText = " UPDATE [Settings.Inventory] SET FlowersInventoryBoxId = " + num.ToString();
                    command.CommandText += " ,BoxIdentifierCounter = " + identifiernum.ToString();
                    command.CommandText += " WHERE Id = 0";
                    command.ExecuteNonQuery();
                }
            }
            catch (Exception ex)
            {
                operationOK = false;
                throw ex;
            }

            return operationOK;
        }

        /// <summary>
        /// Finds the harvest zone for a variety and block using the caller's command, and replaces
        /// that command's CommandText.
        /// </summary>
        public int GetFarmHarvestZoneId(int flowerVarietyId, int farmHarvestBlockId, SqlCommand command)
        {
            int result = -1;
            // When several zones match, the oldest one is used.
            command.CommandText = " SELECT TOP(1) FarmHarvestZoneId FROM tblFarmHarvestZones WHERE FlowerVarietyId = " + flowerVarietyId.ToString() + " AND FarmHarvestBlockId = " + farmHarvestBlockId.ToString() + " ORDER BY DateCreated ASC";
            try
            {
                // When no zone matches, ExecuteScalar returns null and Convert.ToInt32 turns that
                // into 0. The value -1 comes back only when the query throws.
                result = Convert.ToInt32(command.ExecuteScalar());
            }
            catch
            {
                // Every exception is swallowed here. That includes a NULL FarmHarvestZoneId, which
                // Convert.ToInt32 cannot convert to a number.
                result = -1;
            }

            return result;

        }
    }
}
