/*
 * Provides SQL Server data access through ADO.NET for post-harvest inventory boxes and for farm
 * harvest blocks and zones. Boxes are inserted one row per box on a command the caller supplies.
 * MoveBoxesInventory moves boxes inside one transaction: it freezes the chosen box ids in a temp
 * table, updates those boxes, then rewrites their employee links. Blocks can be inserted, updated,
 * deleted and looked up. Zone rows are mapped by LoadFarmHarvestZones, which runs further queries
 * per row to load the employee and the block code. Methods that build their own SqlCommand open a
 * new connection and close it in finally.
 */
using System;
using System.Collections.Generic;
using System.Text;
using JalriNo.PostHarvest.BusinessEntities;
using JalriNo.Common.DataAccess;
using System.Data.SqlClient;
using System.Data;
using JalriNo.Farming.OptimizationModel;
using JalriNo.DataAccess;
using IxbeRa.JalreRia.Flowers.DataAccess;
using System.Linq;

namespace JalriNo.PostHarvest.DataAccess
{
    public partial class DBManagerPostHarvest: DBManagerCommon
    {
        /// <summary>
        /// Inserts item.Boxes rows into tblFlowersInventory using the caller's command, so the rows
        /// join whatever connection and transaction the caller set on it. The caller opens, commits
        /// and disposes that command. Each row gets POLineId item.Id, Pack item.BunchesPerBox, the
        /// given ZoneId and company, and the fixed literals 2 and 1 for BoxType and
        /// InPhysicalInventory. A failure reaches the caller as an exception, not as a false
        /// result.
        /// </summary>
        public bool InsertFlowersInventory(ThinHarvestReceptions item, int ZoneId, string companyId, string userName, SqlCommand command)
        {
            long BoxId = 0;
            int InventorySetting;
            bool IsInserted = true;
            int totalBoxes = 0;
            int counter = 0;

            try
            {
                // If item.Boxes is zero or negative, the loop body never runs, nothing is
                // inserted, and true is still returned.
                totalBoxes = item.Boxes;
                // The setting is read once, before the loop, so every box in one call gets the
                // same StatusId and the same approval handling.
                InventorySetting = GetInventorySettings();

                // The counter runs from 1 through totalBoxes inclusive. For example, Boxes = 3
                // gives iterations 1, 2 and 3, which is three INSERTs.
                counter = 1;

                while (counter <= totalBoxes)
                {
                    // A fresh id is requested for every box on the same command, so the lookup
                    // runs on the caller's connection and transaction before each INSERT.
                    BoxId = GetNextID("tblFlowersInventory", "BoxId", command);
                    // When the setting is 1, the row is stored with StatusId 1 and NULL
                    // DateApproved and ApprovedBy. Any other value is written as the StatusId, and
                    // the row is stamped approved at server time by userName.
                    if (InventorySetting == 1)
                    {
                        // All values are concatenated into the SQL as literals. companyId is
                        // placed unquoted, so it has to be numeric text for the statement to
                        // parse.
                        command.CommandText =
                        "  INSERT INTO tblFlowersInventory " +
                        "(BoxId," +
                        "CompanyId," +
                        "POLineId," +
                        "BoxType," +
                        "InPhysicalInventory," +
                        "Pack," +
                        "ZoneId," +
                        "StatusId," +
                        "DateApproved," +
                        "ApprovedBy)" +
                            " VALUES (" +
                        BoxId.ToString() + "," +
                        companyId.ToString() + "," +
                        item.Id + ",2,1," +
                        item.BunchesPerBox + "," +
                        ZoneId.ToString() + "," + InventorySetting +
                        ",NULL,NULL)";
                    }
                    else
                    {
                        // A null userName becomes an empty string, and single quotes are doubled.
                        // For example, O'Neil is written as 'O''Neil' inside the literal.
                        command.CommandText =
                        "  INSERT INTO tblFlowersInventory " +
                        "(BoxId," +
                        "CompanyId," +
                        "POLineId," +
                        "BoxType," +
                        "InPhysicalInventory," +
                        "Pack," +
                        "ZoneId," +
                        "StatusId," +
                        "DateApproved," +
                        "ApprovedBy)" +
                            " VALUES (" +
                        BoxId.ToString() + "," +
                        companyId.ToString() + "," +
                        item.Id + ",2,1," +
                        item.BunchesPerBox + "," +
                        ZoneId.ToString() + "," + InventorySetting + ",GETDATE(),'" + (userName ?? "").Replace("'", "''") + "')";
                    }
                    // CommandText is overwritten on every pass, so when the method returns, the
                    // caller's command still holds the last INSERT text.
                    command.ExecuteNonQuery();
                    counter++;
                }
            }
            catch (Exception e)
            {
                IsInserted = false;
                throw e;
            }
            return IsInserted;
        }

        /// <summary>
        /// Moves up to `boxes` boxes matching a box size, product, color and stem count, all in one
        /// transaction on its own connection. dumpingReasonId selects the action. -1 puts boxes
        /// back in physical inventory in zoneId. -2 returns dumped boxes to zoneId and clears their
        /// picking and planning links. Any other value dumps the boxes with that reason id. Code
        /// controls the employee-link step.
        /// </summary>
        public bool MoveBoxesInventory(string typeBoxId, 
                                       string boxSizeId, 
                                       string productId, 
                                       string colorId, 
                                       string stemsPerBox, 
                                       string boxes, 
                                       int dumpingReasonId, 
                                       int zoneId,
                                       string BoxId,
                                       int Code
                                       )
        {
            var result = true;
            var commandText = "";
            var subCommand = "";

            var command = new SqlCommand();
            command.Connection = new SqlConnection(ConnString);
            command.Connection.Open();
            // The transaction begins before any statement runs. This makes the temp-table fill,
            // the UPDATE and the employee statement commit or roll back together.
            var dbTran = command.Connection.BeginTransaction();
            command.Transaction = dbTran;

            try
            {

                // The temp table exists only for this connection's session. It holds the ids
                // selected once by the TOP query, so the UPDATE and the employee statement both
                // read that same frozen set. Neither statement re-runs the query against rows that
                // have just been changed.
                command.CommandText = "CREATE TABLE #MoveBoxIds (BoxId bigint)";
                command.ExecuteNonQuery();

                // -1 restores the box to inventory, clears the dump reason, customer group and
                // DateOut, and sets the new zone. It leaves DateReturned and the picking-order
                // columns untouched.
                if (dumpingReasonId == -1)
                {
                   
                    commandText = "UPDATE tblFlowersInventory SET";
                    commandText += " InPhysicalInventory = 1";
                    commandText += ", DumpingReasonId = NULL";
                    commandText += ", CustomerGroupId = NULL";
                    commandText += ", DateOut = NULL";
                    commandText += ", ZoneId = " + zoneId.ToString();

                }
                else if (dumpingReasonId == -2)
                {
                    // -2 clears everything -1 clears. It also stamps DateReturned with the
                    // database time and clears the picking-order line, the picking-order date and
                    // the production-planning batch before setting the zone.
                    commandText = " UPDATE tblFlowersInventory SET ";
                    commandText += " InPhysicalInventory = 1 ";
                    commandText += ", DumpingReasonId =  NULL";
                    commandText += ", CustomerGroupId =  NULL";

                    commandText += ", DateOut = NULL";

                    commandText += ", DateReturned = GetDate() ";

                    commandText += ", InventoryPickingOrderLineBoxesPickedId = NULL";
                    commandText += ", DateAssignedToPickingOrder = NULL";

                    commandText += ", ProductionPlanningOrderBatchId = NULL";
                    commandText += ", ZoneId =" + zoneId.ToString();

                }
                else
                {
                    // Any other value is written as DumpingReasonId, and InPhysicalInventory
                    // becomes NULL. DateOut comes from the application clock through
                    // FormatSQLString, not from the server's GetDate(). ZoneId is not changed.
                    commandText = " UPDATE tblFlowersInventory SET ";
                    commandText += " InPhysicalInventory = NULL ";
                    commandText += ", DumpingReasonId = " + dumpingReasonId.ToString();
                    commandText += ", DateOut = " + DBManagerCommon.FormatSQLString(DateTime.Now);
                    commandText += ", CustomerGroupId = NULL";
                }
                // The IN list is left open here. It is completed with the temp-table SELECT and a
                // closing parenthesis after the temp table is filled.
                commandText += " WHERE BoxId IN (";

                // The filter values are bound as parameters, and a null argument becomes DBNull. A
                // `column = NULL` comparison matches no rows in SQL Server, so a null size,
                // product, color or stem value selects nothing.
                command.Parameters.AddWithValue("@BoxSizeId", (object)boxSizeId ?? DBNull.Value);
                // @Boxes arrives as text and is cast to bigint inside TOP. For example, "5"
                // selects at most five boxes. Text that cannot convert raises a SQL error, which
                // rolls the transaction back.
                command.Parameters.AddWithValue("@Boxes", (object)boxes ?? DBNull.Value);
                command.Parameters.AddWithValue("@ProductId", (object)productId ?? DBNull.Value);
                command.Parameters.AddWithValue("@ColorId", (object)colorId ?? DBNull.Value);
                command.Parameters.AddWithValue("@StemsPerBox", (object)stemsPerBox ?? DBNull.Value);

                // typeBoxId has to parse as an integer. If it matches none of the three cases,
                // subCommand stays empty, the INSERT sent to SQL Server has no source query, and
                // the resulting error rolls back the transaction.
                switch (int.Parse(typeBoxId.ToString()))
                {
                    // Flowers read from the dumped view when returning dumped boxes and from the
                    // inventory view otherwise. They are matched on box size code, variety, color
                    // and stems. Only the non-return case orders by DateReceived ascending, so the
                    // oldest boxes go first.
                    case (int)Enums.Commercial_ProductType.Flowers:
                       
                        if(dumpingReasonId == -2)
                           subCommand = subCommand + " SELECT TOP (CAST(@Boxes AS bigint)) BoxId FROM qryFlowersDumped  INNER JOIN tblBoxSizes ON qryFlowersDumped.BoxCode = tblBoxSizes.BoxSizeCode ";
                        else
                            subCommand = subCommand + " SELECT TOP (CAST(@Boxes AS bigint)) BoxId FROM qryFlowersInventory INNER JOIN tblBoxSizes ON qryFlowersInventory.BoxCode = tblBoxSizes.BoxSizeCode ";
                        
                        subCommand = subCommand + " WHERE tblBoxSizes.BoxSizeCode = @BoxSizeId";
                        subCommand = subCommand + " AND VarietyId = @ProductId";
                        subCommand = subCommand + " AND ColorId = @ColorId";
                        subCommand = subCommand + " AND Stems = @StemsPerBox";

                        if (dumpingReasonId != -2)
                            subCommand += " ORDER BY DateReceived ASC";

                        break;

                    // Products match only the box size code and StemsPerBunch, which is compared
                    // with stemsPerBox. The product and color parameters are bound but not
                    // referenced in this query.
                    case (int)Enums.Commercial_ProductType.Products:

                        if (dumpingReasonId == -2)
                            subCommand = subCommand + " SELECT TOP (CAST(@Boxes AS bigint)) BoxId FROM qryProductsDumped  INNER JOIN tblBoxSizes ON qryProductsDumped.BoxCode = tblBoxSizes.BoxSizeCode  ";
                        else
                            subCommand = subCommand + " SELECT TOP (CAST(@Boxes AS bigint)) BoxId FROM qryProductsInventory INNER JOIN tblBoxSizes ON qryProductsInventory.BoxCode = tblBoxSizes.BoxSizeCode  ";
                        
                        subCommand = subCommand + " WHERE tblBoxSizes.BoxSizeCode = @BoxSizeId";
                        subCommand = subCommand + " AND StemsPerBunch = @StemsPerBox";

                        if (dumpingReasonId != -2)
                            subCommand += " ORDER BY DateReceived ASC";
                        
						break;

                    // Farm harvest boxes match the pack code, variety, primary color and stems per
                    // box. Returns take the newest reception first; other moves take the oldest.
                    // For example, returning 2 of 5 dumped boxes brings back the two most recently
                    // received.
                    case (int)Enums.Commercial_ProductType.FarmHarvest:

                        if(dumpingReasonId == -2)
                          subCommand = subCommand + " SELECT TOP (CAST(@Boxes AS bigint)) BoxId FROM qryPostHarvestDumped  INNER JOIN tblFarmHarvestReceptionPacks ON qryPostHarvestDumped.FarmHarvestReceptionPackCode = tblFarmHarvestReceptionPacks.FarmHarvestReceptionPackCode  ";
                        else
                          subCommand = subCommand + " SELECT TOP (CAST(@Boxes AS bigint)) BoxId FROM qryPostHarvestInventory INNER JOIN tblFarmHarvestReceptionPacks ON qryPostHarvestInventory.FarmHarvestReceptionPackCode = tblFarmHarvestReceptionPacks.FarmHarvestReceptionPackCode  ";
                        
                        subCommand = subCommand + " WHERE tblFarmHarvestReceptionPacks.FarmHarvestReceptionPackCode = @BoxSizeId";
                        subCommand = subCommand + " AND FlowerVarietyId = @ProductId";
                        subCommand = subCommand + " AND PrimaryColorId = @ColorId";
                        subCommand = subCommand + " AND StemsPerBox = @StemsPerBox";
                        
                        if(dumpingReasonId != -2)
                           subCommand = subCommand + " ORDER BY ReceptionDate ASC";
                        else
                           subCommand = subCommand + " ORDER BY ReceptionDate DESC";

                        break;
                }

                // The SELECT is appended directly after the column list, which forms INSERT ...
                // SELECT into the temp table.
                command.CommandText = "INSERT INTO #MoveBoxIds (BoxId)" + subCommand;
                command.ExecuteNonQuery();
                // From here on, subCommand is the temp-table read, reused by both the UPDATE and
                // the employee statement.
                subCommand = " SELECT BoxId FROM #MoveBoxIds";

                // Appending the temp-table SELECT and a parenthesis closes the WHERE BoxId IN (
                // clause opened earlier.
                commandText = commandText + subCommand + ")";

                command.CommandText = commandText;
                command.ExecuteNonQuery();

                // When this is not a dumped-box return and Code is not -1, employee-role rows with
                // this Code are linked to every moved box. Otherwise, the existing links of the
                // moved boxes are deleted. The FULL OUTER JOIN condition tests only Code, so each
                // matching role row pairs with every inventory row, and the WHERE keeps the moved
                // boxes. For example, 2 role rows and 3 boxes insert 6 links. With no role row for
                // Code, the boxes still come through, with NULL employee columns.
                if(dumpingReasonId != -2 && Code != -1)
                    commandText = " INSERT INTO tblFlowersInventoryEmployees (BoxId, EmployeeId, EmployeeRoleTypeId, EmployeeFullName, DateCreated) " +
                                  " SELECT tblFlowersInventory.BoxId, tblEmployeesRoles.EmployeeId, tblEmployeesRoles.EmployeeRoleTypeId," +
                                  "RTRIM(tblEmployees.FirstName) + ' ' + RTRIM(tblEmployees.LastName) as EmployeeFullName, getDate() as DateCreated " +
                                  " FROM tblEmployees INNER JOIN tblEmployeesRoles ON tblEmployees.EmployeeId = tblEmployeesRoles.EmployeeId" +
                                  " FULL OUTER JOIN tblFlowersInventory ON tblEmployeesRoles.Code = " + Code +
				                  " WHERE (tblFlowersInventory.BoxId IN (" + subCommand + "))";
                else
                    commandText = "DELETE FROM tblFlowersInventoryEmployees WHERE BoxId IN(" + subCommand + ")";
                
                command.CommandText = commandText;
                command.ExecuteNonQuery();

                // The commit happens only after the temp-table fill, the UPDATE and the employee
                // statement have all succeeded.
                dbTran.Commit();
            }
            catch (Exception ex)
            {
                // Any failure after the transaction began undoes all of its statements, and the
                // exception is then rethrown.
                dbTran.Rollback();
                result = false;
                throw ex;
            }
            finally
            {
                // Closing the connection also drops #MoveBoxIds, because it is a session temp
                // table.
                command.Connection.Close();
                command.Connection.Dispose();
                command.Dispose();
            }

            return result;
        }

        /// <summary>
        /// Saves a block by id. -1 inserts a new block with the code, the server time and userName
        /// as creator. Any other id updates only Code; an id with no matching row changes nothing
        /// and raises no error. Returns true unless an exception is thrown.
        /// </summary>
        public bool SaveBlock(string code, int farmHarvestBlockId, string userName)
        {
            bool saved = true;
            SqlCommand command = new SqlCommand();

            command.Connection = new SqlConnection(ConnString);
            command.Connection.Open();

            try
            {
                if (farmHarvestBlockId == -1)
                {
                    command.CommandText = " INSERT INTO [dbo].[tblFarmHarvestBlocks] (  [Code], [DateCreated], [CreatedBy] ) VALUES ( " +
                        DBManagerCommon.FormatSQLString(code) + ",GetDate()," + DBManagerCommon.FormatSQLString(userName) + ")";
                }
                else
                {
                    command.CommandText = " UPDATE [dbo].[tblFarmHarvestBlocks] SET [Code] = " +
                        DBManagerCommon.FormatSQLString(code) +
                        "  WHERE FarmHarvestBlockId = " + farmHarvestBlockId.ToString();
                }
                command.ExecuteNonQuery();
            }
            catch (Exception e)
            {
                saved = false;
                throw e;
            }
            finally
            {
                command.Connection.Close();
                command.Connection.Dispose();
                command.Dispose();
            }

            return saved;
        }

        /// <summary>
        /// Works like SaveBlock but takes and returns the entity itself. CreatedBy comes from the
        /// entity, and for a new block the generated id is written back into the same object.
        /// </summary>
        public ThinFarmHarvestBlocks SaveThinFarmHarvestBlock(ThinFarmHarvestBlocks thiFarmHarvestBlock)
        {
            SqlCommand command = new SqlCommand();

            command.Connection = new SqlConnection(ConnString);
            command.Connection.Open();

            try
            {
                if (thiFarmHarvestBlock.Id == -1)
                {
                    command.CommandText = " INSERT INTO [dbo].[tblFarmHarvestBlocks] (  [Code], [DateCreated], [CreatedBy] ) VALUES ( " +
                        DBManagerCommon.FormatSQLString(thiFarmHarvestBlock.Code) + ",GetDate()," + DBManagerCommon.FormatSQLString(thiFarmHarvestBlock.CreatedBy) + ")";

                    command.ExecuteNonQuery();

                    // @@IDENTITY is read on the same open connection right after the INSERT. It
                    // returns the last identity value generated on that connection, so the INSERT
                    // and this read have to share the connection.
                    command.CommandText = "SELECT @@IDENTITY";

                    // The scalar is converted through its string form to int. For example, an
                    // identity of 42 sets Id to 42.
                    thiFarmHarvestBlock.Id = int.Parse(command.ExecuteScalar().ToString());
                }
                else
                {
                    command.CommandText = " UPDATE [dbo].[tblFarmHarvestBlocks] SET [Code] = " +
                        DBManagerCommon.FormatSQLString(thiFarmHarvestBlock.Code) +
                        "  WHERE FarmHarvestBlockId = " + thiFarmHarvestBlock.Id.ToString();

                    command.ExecuteNonQuery();
                }
                
            }
            catch (Exception e)
            {
                throw e;
            }
            finally
            {
                command.Connection.Close();
                command.Connection.Dispose();
                command.Dispose();
            }
            return thiFarmHarvestBlock;
        }

        /// <summary>
        /// Treats -1 as a block that was never saved: it returns false without touching the
        /// database. Any other id issues a DELETE and returns true even when no row matched.
        /// </summary>
        public bool DeleteBlock(int farmHarvestBlockId)
        {
            bool deleted = true;
            SqlCommand command = new SqlCommand();

            command.Connection = new SqlConnection(ConnString);
            command.Connection.Open();

            try
            {
                if (farmHarvestBlockId != -1)
                {
                    command.CommandText = " DELETE FROM tblFarmHarvestBlocks WHERE FarmHarvestBlockId = " + farmHarvestBlockId.ToString();
                    command.ExecuteNonQuery();
                }
                else
                {
                    deleted = false;
                }
            }
            catch (Exception e)
            {
                deleted = false;
                throw e;
            }
            finally
            {
                command.Connection.Close();
                command.Connection.Dispose();
                command.Dispose();
            }

            return deleted;
        }

        /// <summary>
        /// Counts zone rows joined to their blocks, for paging or totals. A list argument of "-1"
        /// means no filter on it, and an empty SearchText means no text filter. searchBy "0", "1",
        /// "2" and "3" search zone code, zone name, block code and ShipCode. Any other searchBy
        /// adds no text condition, and a null searchBy with non-empty text throws.
        /// </summary>
        public int GetTotalItems(string SearchText, string varietyIds, string blockCodeIds,string searchBy)
        {
            string queryFilter = "";

            SqlCommand queryCommand = new SqlCommand();
            queryCommand.Connection = new SqlConnection(ConnString);
            queryCommand.Connection.Open();

            string query = " select count(*) from dbo.tblFarmHarvestZones INNER JOIN tblFarmHarvestBlocks ON tblFarmHarvestZones.FarmHarvestBlockId = tblFarmHarvestBlocks.FarmHarvestBlockId ";
            // For example, varietyIds "3, 7" produces WHERE ( tblFarmHarvestZones.FlowerVarietyId
            // IN ( @VarietyId0,@VarietyId1)).
            if (varietyIds != "-1")
            {

                queryFilter += " Where ";
                queryFilter += "(";
                queryFilter = queryFilter + " tblFarmHarvestZones.FlowerVarietyId IN ( " + AddInListParameters(queryCommand, "@VarietyId", varietyIds) + ")";
                queryFilter += ")";
            }

            if (blockCodeIds != "-1")
            {
                // The connector depends on whether the variety filter already opened the WHERE
                // clause. The search branches below check both earlier filters the same way.
                if (varietyIds != "-1")
                {
                    queryFilter += " AND ";
                }
                else
                {
                    queryFilter += " WHERE ";
                }
                queryFilter += "(";
                queryFilter = queryFilter + " tblFarmHarvestZones.FarmHarvestBlockId IN (" + AddInListParameters(queryCommand, "@BlockCodeId", blockCodeIds) + ")";
                queryFilter += ")";

            }
            if (SearchText != "")
            {
                // The search text is bound as a parameter, and the pattern '%' + @SearchText + '%'
                // makes it a contains match. For example, "12" matches "A120".
                queryCommand.Parameters.AddWithValue("@SearchText", SearchText ?? "");

                if (searchBy.Equals("0"))
                {
                    if (varietyIds != "-1" || blockCodeIds != "-1")
                    {
                        queryFilter += " AND ";

                    }
                    else
                    {
                        queryFilter += " WHERE ";
                    }
                    queryFilter += "(";
                    queryFilter = queryFilter + " tblFarmHarvestZones.Code LIKE '%' + @SearchText + '%' ";
                    queryFilter += ")";
                }
                if (searchBy.Equals("1"))
                {
                    if (varietyIds != "-1" || blockCodeIds != "-1")
                    {
                        queryFilter += " AND ";
                    }
                    else
                    {
                        queryFilter += " WHERE ";
                    }
                    queryFilter += "(";
                    queryFilter = queryFilter + " tblFarmHarvestZones.Name LIKE '%' + @SearchText + '%' ";
                    queryFilter += ")";
                }
                if (searchBy.Equals("2"))
                {
                    if (varietyIds != "-1" || blockCodeIds != "-1")
                    {
                        queryFilter += " AND ";
                    }
                    else
                    {
                        queryFilter += " WHERE ";
                    }
                    queryFilter += "(";
                    queryFilter = queryFilter + " tblFarmHarvestBlocks.Code LIKE '%' + @SearchText + '%' ";
                    queryFilter += ")";
                }
                if (searchBy.Equals("3"))
                {
                    if (varietyIds != "-1" || blockCodeIds != "-1")
                    {
                        queryFilter += " AND ";
                    }
                    else
                    {
                        queryFilter += " WHERE ";
                    }
                    queryFilter += "(";
                    queryFilter = queryFilter + " ShipCode LIKE '%' + @SearchText + '%' ";
                    queryFilter += ")";
                }
            }


            query += queryFilter;

            int totalItems = 0;
            queryCommand.CommandText = query;
            try
            {

                // COUNT(*) returns 0 rather than NULL when nothing matches, so an empty result
                // yields 0. The value is read with a second execution of the same query.
                if (queryCommand.ExecuteScalar() != DBNull.Value)
                {
                    totalItems = int.Parse(queryCommand.ExecuteScalar().ToString());
                }
            }
            catch (Exception e)
            {
                throw e;
            }
            finally
            {
                queryCommand.Connection.Close();
                queryCommand.Connection.Dispose();
                queryCommand.Dispose();
            }

            return totalItems;
        }

        private static string AddInListParameters(SqlCommand command, string prefix, string values)
        {
            List<string> names = new List<string>();
            foreach (string value in values.Split(','))
            {
                string name = prefix + names.Count.ToString();
                command.Parameters.AddWithValue(name, value.Trim());
                names.Add(name);
            }
            return string.Join(",", names.ToArray());
        }

        /// <summary>
        /// Id is parsed to int before being concatenated, so only integer text reaches the SQL;
        /// non-numeric input throws FormatException. When no block row exists, "-" is returned
        /// instead of an empty string.
        /// </summary>
        public string GetBlockName(string Id)
        {
            string query;
            DataTable dt;

            string blockName = "";
            query = " SELECT Code FROM tblFarmHarvestBlocks WHERE FarmHarvestBlockId = " + int.Parse(Id).ToString();
            dt = GetDataTable(query);
            if (dt.Rows.Count > 0)
            {
                blockName = dt.Rows[0]["Code"].ToString();
            }
            else
            {
                blockName = "-";
            }
            dt.Dispose();
            return blockName;
        }

        /// <summary>
        /// Gets all the FarmHarvestBlocks by VarietyId code
        /// </summary>
        /// <param name="VarietyId">VarietyId to search</param>
        /// <returns>The list of FarmHarvestBlocks found. An empty list is returned if FarmHarvestBlocks are not found</returns>
        public List<ThinFarmHarvestBlocks> GetFarmHarvestBlocksByVarietyId(string VarietyId)
        {
            SqlCommand command = new SqlCommand();

            SqlDataReader reader = null;
            List<ThinFarmHarvestBlocks> results = new List<ThinFarmHarvestBlocks>();

            command.Connection = new SqlConnection(ConnString);
            command.Connection.Open();

            try
            {

                // DISTINCT over block code and id collapses the many zone rows of one block into a
                // single result. Each row is mapped by LoadFarmHarvestBlocks, which reads exactly
                // these two columns.
                command.CommandText = " SELECT DISTINCT BlockCode,FarmHarvestBlockId FROM qryFarmHarvestZone WHERE FlowerId = @VarietyId";
                command.Parameters.AddWithValue("@VarietyId", VarietyId.ToString());
                reader = command.ExecuteReader();


                while (reader.Read())
                {
                    results.Add(LoadFarmHarvestBlocks(reader));
                }
            }
            catch (Exception e)
            {
                throw e;
            }
            finally
            {
                if (reader != null && !reader.IsClosed)
                    reader.Close();

                command.Connection.Close();
                command.Connection.Dispose();
                command.Dispose();
            }

            return results;
        }
        /// <summary>
        /// Gets all the active FarmHarvestBlocks by VarietyId code
        /// </summary>
        /// <param name="VarietyId">VarietyId to search</param>
        /// <returns>The list of active FarmHarvestBlocks found. An empty list is returned if FarmHarvestBlocks are not found</returns>
        public List<ThinFarmHarvestBlocks> GetActiveFarmHarvestBlocksByVarietyId(string VarietyId)
        {
            SqlCommand command = new SqlCommand();

            SqlDataReader reader = null;
            List<ThinFarmHarvestBlocks> results = new List<ThinFarmHarvestBlocks>();

            command.Connection = new SqlConnection(ConnString);
            command.Connection.Open();

            try
            {

                // Same as the unfiltered version, except that only rows with Active = 1 are
                // considered.
                command.CommandText = " SELECT DISTINCT BlockCode,FarmHarvestBlockId FROM qryFarmHarvestZone WHERE FlowerId = @VarietyId AND Active = 1";
                command.Parameters.AddWithValue("@VarietyId", VarietyId.ToString());
                reader = command.ExecuteReader();


                while (reader.Read())
                {
                    results.Add(LoadFarmHarvestBlocks(reader));
                }
            }
            catch (Exception e)
            {
                throw e;
            }
            finally
            {
                if (reader != null && !reader.IsClosed)
                    reader.Close();

                command.Connection.Close();
                command.Connection.Dispose();
                command.Dispose();
            }

            return results;
        }
        /// <summary>
        /// gets all the active blocks
        /// </summary>
        /// <returns>datatable containing the blocks</returns>
        public DataTable GetActiveFarmHarvestBlocksDataTable()
        {
            // DISTINCT covers all six columns, so one block can appear more than once when its
            // zones differ in type, flower type or variety.
            string query = " SELECT DISTINCT BlockCode,FarmHarvestBlockId,TypeId,FlowerType,Active,FlowerVarietyId FROM qryFarmHarvestZone " +
                " WHERE " +
                " Active = 1";

            return GetDataTable(query);
        }

        /// <summary>
        /// Maps the current reader row to a block with only Id and Code set. FarmHarvestBlockId has
        /// to be a non-null int for the cast to succeed, and surrounding spaces are trimmed from
        /// BlockCode.
        /// </summary>
        public ThinFarmHarvestBlocks LoadFarmHarvestBlocks(SqlDataReader reader)
        {
            ThinFarmHarvestBlocks block = new ThinFarmHarvestBlocks();
            block.Id = (int)reader["FarmHarvestBlockId"];
            block.Code = reader["BlockCode"].ToString().Trim();

            return block;

        }

        /// <summary>
        /// Maps the current reader row over tblFarmHarvestZones columns into a zone. Nullable
        /// columns are checked for DBNull before they are cast. A row with an employee opens a
        /// DBManagerHumanResources to load that employee, and a row with a block runs GetBlockName.
        /// So each row can issue up to two more queries while the caller's reader is still open on
        /// its own connection.
        /// </summary>
        public FarmHarvestZone LoadFarmHarvestZones(SqlDataReader reader)
        {
            FarmHarvestZone zone = new FarmHarvestZone();
            zone.Id = (int)reader["FarmHarvestZoneId"];
            zone.Code = reader["Code"].ToString();
            zone.Name = reader["Name"].ToString();
            zone.CreationDate = (DateTime)reader["DateCreated"];
            zone.CreatedBy = reader["CreatedBy"].ToString();
            if (reader["FlowerVarietyId"] != DBNull.Value)
            {
                zone.FlowerVarietyId = (int?)Convert.ToInt32(reader["FlowerVarietyId"]);
            }
            if (reader["EmployeeId"] != DBNull.Value)
            {
                DBManagerHumanResources db = new DBManagerHumanResources(connectionString);

                zone.EmployeeId = (int?)Convert.ToInt32(reader["EmployeeId"]);
                zone.Employee = db.GetThinEmployee(Convert.ToInt32(reader["EmployeeId"]));
            }
            if (reader["FarmHarvestBlockId"] != DBNull.Value)
            {
                zone.FarmHarvestBlockId = (int?)reader["FarmHarvestBlockId"];
            }
            zone.ShipCode = reader["ShipCode"].ToString();
            if (reader["DateHarvested"] != DBNull.Value)
            {
                zone.DateHarvested = (DateTime?)reader["DateHarvested"];
            }
            if (reader["NumberOfPlants"] != DBNull.Value)
            {
                zone.NumberOfPlants = (int?)reader["NumberOfPlants"]; 
            }
            zone.FacilityId = (int?)reader["FacilityId"];
            if (reader["DateModified"] != DBNull.Value)
            {
                zone.DateModified = (DateTime)reader["DateModified"];
            }
            zone.BlockSide = reader["BlockSide"].ToString();
            zone.IntegrationCode = reader["IntegrationCode"].ToString();
            if (reader["FarmHarvestBlockId"] != DBNull.Value)
            {
                // Only the Code of the zone's FarmHarvestBlock object is filled, through a
                // separate query. It is "-" when the block row does not exist.
                zone.FarmHarvestBlock.Code = GetBlockName(reader["FarmHarvestBlockId"].ToString());
            }

            // The reader may lack a FlowerVariety_GR_UK column, or hold text that does not parse.
            // Either way the exception is swallowed and FlowerVarietyStandardCodeId keeps its
            // default.
            try
            {
                if (reader["FlowerVariety_GR_UK"] != DBNull.Value)
                {
                    zone.FlowerVarietyStandardCodeId = (int?)Convert.ToInt32(reader["FlowerVariety_GR_UK"].ToString());
                }
            }
            catch
            {
            }
            

            return zone;
        }
        
        /// <summary>
        /// Moves a number of boxes from inventory
        /// </summary>
        /// <param name="FlowerVarietyId">FlowerVarietyId to search for boxes</param>
        /// <param name="FarmHarvestZoneId">FarmHarvestZoneId to search for boxes</param>
        /// <param name="FarmHarvestBlockId">FarmHarvestBlockId to search for boxes</param>
        /// <param name="BoxesToMove">Boxes to be moved</param>
        /// <returns>Boxes actually moved. In case of error, a -1 is returned</returns>
        public int MoveFarmHarvestInventoryBoxes(int FlowerVarietyId, int FarmHarvestZoneId, int FarmHarvestBlockId, string UserName, int BoxesToMove, int tableCode)
        {
            // Runs the MoveFarmHarvestInventoryBoxes stored procedure and fills any result set it
            // returns into dt. It returns the procedure's @MovedBoxes output, or -1 when that
            // output is NULL. tableCode is not sent to the procedure; it is used only when saving
            // employee links afterwards.
            SqlCommand command = new SqlCommand();

            command.CommandText = "MoveFarmHarvestInventoryBoxes";
            command.CommandType = CommandType.StoredProcedure;

            // The output parameters are declared with explicit SQL types and sizes so their values
            // can be read back after the call.
            SqlParameter paramMovedBoxes = new SqlParameter("@MovedBoxes", SqlDbType.Int, 4);
            paramMovedBoxes.Direction = ParameterDirection.Output;
            SqlParameter paramMessage = new SqlParameter("@Message", SqlDbType.VarChar, 500);
            paramMessage.Direction = ParameterDirection.Output;

            command.Parameters.AddWithValue("@FlowerVarietyId", FlowerVarietyId);
            command.Parameters.AddWithValue("@FarmHarvestZoneId", FarmHarvestZoneId);
            command.Parameters.AddWithValue("@FarmHarvestBlockId", FarmHarvestBlockId);
            command.Parameters.AddWithValue("@UserName", UserName);
            command.Parameters.AddWithValue("@BoxesToMove", BoxesToMove);
            command.Parameters.Add(paramMovedBoxes);
            command.Parameters.Add(paramMessage);

            command.Connection = new SqlConnection(ConnString);
            command.Connection.Open();

            SqlDataAdapter sqlda = new SqlDataAdapter(command);

            DataTable dt = new DataTable();

            try
            {
                // Fill uses the already open connection and leaves it open. The output parameter
                // values are available once Fill has consumed the results.
                sqlda.Fill(dt);
            }
            catch (Exception e)
            {
                throw e;
            }
            finally
            {
                command.Connection.Close();
                command.Connection.Dispose();
                command.Dispose();
            }

            // Employee links are saved only when a moved count came back and the procedure
            // returned rows. The save runs through a separate DBManagerHumanResources after this
            // connection has closed, so it is not part of the procedure's work.
            int movedBoxes = -1;
            if (paramMovedBoxes.Value != DBNull.Value)
            {
                movedBoxes = (int)paramMovedBoxes.Value;
                if (dt.Rows.Count > 0)
                {
                    DBManagerHumanResources dbHumanResources = new DBManagerHumanResources(this.connectionString);
                    dbHumanResources.SaveFlowersInventoryEmployees( tableCode, dt);
                }
            }

            return movedBoxes;
        }

        /// <summary>
        /// Reads all employee-link rows for the role code, newest first. It takes the first
        /// boxesToReturn distinct BoxIds, deletes every link row for those boxes, and puts those
        /// boxes back in inventory. It returns the number of boxes handled, or -1 when the role
        /// code has no link rows.
        /// </summary>
        public int ReturnFarmHarvestInventoryBoxes(int boxesToReturn, int employeeRoleCode)
        {
            var boxesAffected = -1;
            var connection = new SqlConnection(connectionString);
            var sqlCommand = new SqlCommand(
                @"SELECT   FlowerInventoryEmployeeId, BoxId 
				FROM     tblFlowersInventoryEmployees
				WHERE   (EmployeeRoleCode = @employeeRoleCode)
				ORDER BY FlowerInventoryEmployeeId DESC;",
            connection);
            sqlCommand.Parameters.AddWithValue("@employeeRoleCode", employeeRoleCode);

            var sqlDataTable = new DataTable();
            var sqlAdapter = new SqlDataAdapter(sqlCommand);
            // Fill opens the closed connection itself and closes it again after reading.
            sqlAdapter.Fill(sqlDataTable);

            if (sqlDataTable.Rows.Count >= 1)
            {
                var dataRows = sqlDataTable.AsEnumerable();

                // Distinct keeps the first row seen for each BoxId, in the newest-first order. For
                // example, link rows (9, box A), (8, box B), (7, box A) with boxesToReturn 1
                // select box A. ToList fixes the selection so it is not re-evaluated.
                var boxIds = (
                    from dataRow in dataRows.Distinct(new DataRowListComparer("BoxId"))
                    select dataRow
                ).Take(boxesToReturn).ToList().AsEnumerable();

                // Collects every link row whose BoxId was selected, not just the newest one. In
                // the example above, that is rows 9 and 7.
                var remainingRows = (
                    from dataRow in dataRows
                    where boxIds.Contains(dataRow, new DataRowListComparer("BoxId"))
                    select dataRow
                ).ToList();

                var deleteSqlBuilder = new StringBuilder();
                foreach (var row in remainingRows)
                {
                    // The ids come from the query just read and are written into the batch as
                    // numbers.
                    deleteSqlBuilder.AppendFormat("DELETE FROM tblFlowersInventoryEmployees WHERE FlowerInventoryEmployeeId = {0}; ", row["FlowerInventoryEmployeeId"]);
                }

                var updateSqlBuilder = new StringBuilder();
                foreach (var row in boxIds)
                {
                    updateSqlBuilder.AppendFormat(
                        "UPDATE tblFlowersInventory SET " +
                        " InPhysicalInventory = 1, " +
                        " DumpingReasonId = NULL, " +
                        " DateReturned = GETDATE(), " +
                        " MoveBoxesBy = NULL " +
                        " WHERE BoxId = {0}; ", row["BoxId"]);
                }

                // The deletes come before the updates, and both go to SQL Server as a single batch
                // on the reopened connection.
                var sql = (deleteSqlBuilder.ToString() + updateSqlBuilder.ToString()).Trim();
                if (!string.IsNullOrEmpty(sql))
                {
                    // The batch references no parameters, so the @employeeRoleCode binding from
                    // the read query is removed.
                    sqlCommand.Parameters.Clear();

                    sqlCommand.CommandText = sql;
                    
                    connection.Open();
                    try
                    {
                        sqlCommand.ExecuteNonQuery();
                    } catch (Exception ex)
                    {
                        throw ex;
                    } finally
                    {
                        connection.Close();
                    }
                }

                // The count is the number of distinct boxes taken, at most boxesToReturn. With
                // boxesToReturn 0, both builders stay empty, nothing is executed, and 0 is
                // returned.
                boxesAffected = boxIds.Count();
            }

            return boxesAffected;
        }

        /// <summary>
        /// Returns the first zone whose IntegrationCode matches, or null. A null code is bound as
        /// DBNull, which matches no rows. The loop breaks after one row, and with several matches
        /// the query has no ORDER BY to fix which one that is.
        /// </summary>
        public FarmHarvestZone GetFarmHarvestZonesByIntegrationCode(string integrationCode)
        {
            SqlCommand query = new SqlCommand();
            SqlDataReader reader = null;
            FarmHarvestZone zone = null;
            query.Connection = new SqlConnection(ConnString);
            query.Connection.Open();

            try
            {

                query.CommandText = " SELECT * FROM dbo.tblFarmHarvestZones WHERE IntegrationCode = (@IntegrationCode)";
                query.Parameters.AddWithValue("@IntegrationCode", (object)integrationCode ?? DBNull.Value);
                reader = query.ExecuteReader();
                while (reader.Read())
                {
                    zone = LoadFarmHarvestZones(reader);
                    break;
                }
            }
            catch (Exception e)
            {
                throw e;
            }
            finally
            {
                if (reader != null && !reader.IsClosed)
                    reader.Close();

                query.Connection.Close();
                query.Connection.Dispose();
                query.Dispose();
            }
            return zone;
        }
        /// <summary>
        /// Gets all the FarmHarvestZones by blockId
        /// </summary>
        /// <param name="FarmHarvestBlockId">blockId to search</param>
        /// <returns></returns>
        public List<FarmHarvestZone> GetFarmHarvestZonesByFarmHarvestBlockId(string FarmHarvestBlockId)
        {
            // An empty string returns every zone. Otherwise, the argument is a comma list of block
            // ids, each bound as its own parameter through AddInListParameters.
            SqlCommand query = new SqlCommand();

            SqlDataReader reader = null;
            List<FarmHarvestZone> results = new List<FarmHarvestZone>();

            query.Connection = new SqlConnection(ConnString);
            query.Connection.Open();

            try
            {

                query.CommandText = " SELECT * FROM dbo.tblFarmHarvestZones ";

                if (FarmHarvestBlockId != "")
                {
                    query.CommandText += " WHERE FarmHarvestBlockId IN (" + AddInListParameters(query, "@FarmHarvestBlockId", FarmHarvestBlockId) + ")";
                }

                reader = query.ExecuteReader();
                while (reader.Read())
                {
                    results.Add(LoadFarmHarvestZones(reader));
                }
            }
            catch (Exception e)
            {
                throw e;
            }
            finally
            {
                if (reader != null && !reader.IsClosed)
                    reader.Close();

                query.Connection.Close();
                query.Connection.Dispose();
                query.Dispose();
            }

            return results;
        }


    }
}
