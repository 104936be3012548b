/*
 * Builds SQL for the post-harvest reception and production tracking tables, on top of the helpers
 * inherited from BaseDataAccess. Read methods concatenate a SELECT and hand it to BuildDataView,
 * or run a scalar query on their own SqlConnection. Write methods take a command from
 * CreateCommand, begin a transaction on its connection, and run every statement and stored
 * procedure through that one command; they commit at the end, roll back in the catch, and call
 * CloseCommand in finally. A reception save inserts a tblFarmHarvestReceptions row, then one
 * tblFlowersInventory row per box, numbered from a counter in [Settings.Inventory] that is written
 * back. A production save calls a stored procedure, adds flower rows and order totals, then calls
 * the procedure again with the id it got back. The offline variants parse semicolon-separated
 * strings and report a status string per item.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Data.SqlClient;
using System.Data.Common;
using System.Data;
using GalviNor.Core.DataAccess;
using GalviNor.Core.Data;
using DataView = GalviNor.Core.Data.DataView;

namespace JalriNo.PostHarvest.SLDataAccess
{
    /// <summary>
    /// Every method builds on members inherited from BaseDataAccess: BuildDataView, GetDataTable,
    /// CreateCommand, CloseCommand, ExecuteScalar, ValueToSqlCommandText and the connectionString
    /// field. The class holds no state of its own beyond what the base constructor stores.
    /// </summary>
    public class PostHarvestDataAccess : BaseDataAccess
    {
        /// <summary>
        /// The schema and connection string go unchanged to the base class, which keeps them for
        /// the inherited helpers.
        /// </summary>
        public PostHarvestDataAccess(string schema, string connectionString) : base(schema, connectionString)
        {
        }

        /// <summary>
        /// Doubles each single quote so the text can sit between single quotes in a SQL literal,
        /// e.g. a'b becomes a''b. Null stays null, and because C# concatenation treats null as
        /// empty, a null value placed between quotes ends up as the empty literal ''.
        /// </summary>
        private static string EscapeSqlText(string value)
        {
            return value == null ? null : value.Replace("'", "''");
        }

        #region INVENTORY SETTINGS

        #region GETTERS/SETTERS

        /// <summary>
        /// This method return all the active Flower Types in the database.
        /// </summary>
        /// <returns>A list with all the active Flower Types.</returns>
        public DataView GetFlowerTypes()
        {
            // Only rows with Active = 1 are returned, sorted by Name. The leading spaces on each
            // fragment keep the SQL keywords apart once the pieces are joined.
            string query = "" + " SELECT Name, TypeId" + " FROM dbo.tblFlowerTypes" + " WHERE Active = 1" + " ORDER BY Name ASC" + " ";

            return BuildDataView(query);
        }

        public DataView GetFlowerGrades()
        {
            // Nemonic and BarCodeId are correlated subqueries into tblFlowerGradesCodes for the
            // current row's GradeId. They are limited to the code types NEM and BAR under the
            // standard whose code is GR. ISNULL(Code,1) only replaces a NULL code on a matching
            // row; when no code row matches, the column is NULL. SQL Server raises an error if
            // such a subquery returns more than one row. Only grades whose TypeId belongs to an
            // active flower type are kept.
            string query = "" + " SELECT" + "   TypeId," + "   GradeId," + "   Grade,"
                                                                    + "   Type, QualityLevel,"

                                        + "   Nemonic ="
                                        + " (" + " 	SELECT Code" + " 	FROM dbo.tblFlowerGradesCodes" + " 	WHERE FlowerGradeId = dbo.qryFlowerTypesAndGrades.GradeId" + " 	AND CodeTypeId" + " 	IN (SELECT CodeTypeId FROM dbo.tblCodeTypes WHERE Code = 'NEM' AND StandardId" + " 	     IN (SELECT StandardId FROM dbo.tblStandards WHERE Code = 'GR')" + " 	    )" + " )" + " ," + " BarCodeId = " + "(" + " 	SELECT ISNULL(Code,1) " + "     FROM dbo.tblFlowerGradesCodes" + " 	WHERE FlowerGradeId = dbo.qryFlowerTypesAndGrades.GradeId" + "		AND CodeTypeId" + " 	IN (SELECT CodeTypeId FROM dbo.tblCodeTypes WHERE Code = 'BAR' AND StandardId" + " 	     IN (SELECT StandardId FROM dbo.tblStandards WHERE Code = 'GR')" + " 	    )" + " )" + " FROM dbo.qryFlowerTypesAndGrades " + " WHERE TypeId IN (SELECT TypeId FROM dbo.tblFlowerTypes WHERE Active = 1) " + " ORDER BY Type ASC, Grade ASC";

            // The result is whatever BuildDataView produces for the query; nothing here checks for
            // an empty result.
            return BuildDataView(query);
        }

        public DataView GetFlowerColors()
        {
            // Colors are limited to active flower types and sorted by type name, then color name.
            string query = "" + " SELECT" + "   TypeId," + "   ColorId," + "   Color,"
                                                        + "   Type" + " FROM dbo.qryFlowerTypesAndColors " + " WHERE TypeId IN (SELECT TypeId FROM dbo.tblFlowerTypes WHERE Active = 1) " + " ORDER BY Type ASC, Color ASC";

            return BuildDataView(query);
        }

        public DataView GetFlowerVarieties()
        {
            // The inner join on tblFlowersCodes with CodeTypeId = 1 drops every variety that has
            // no code of that type. A variety with several such codes appears once per code.
            // FlowerId is renamed VarietyId for callers.
            string query = "" + " SELECT" + "   TypeId,"
                                        + "   tblFlowers.FlowerId AS VarietyId,"
                                        + "   Variety,"
                                        + "   PrimaryColorId, " + "  tblFlowersCodes.Code " + " FROM dbo.tblFlowers " + "  inner join tblFlowersCodes on tblFlowersCodes.FlowerId = tblFlowers.FlowerId "
                                        + " WHERE Active = 1 "
                                        + "   AND TypeId IN (SELECT TypeId FROM dbo.tblFlowerTypes WHERE Active = 1) " + "   AND CodeTypeId=1 "
                                        + " ORDER BY TypeId ASC, Variety ASC " + " ";

            return BuildDataView(query);
        }

        public DataView GetEmployeesByRoleType(string roleType)
        {
            // The role type name is escaped and placed inside a quoted literal. A name that
            // matches no row in tblEmployeeRoleTypes gives an empty view rather than an error.
            // Only active employees are returned, ordered by Code and then FullName.
            string query = ""
                                        + " SELECT" + "   FullName,"
                                        + "   EmployeeId,"
                                        + "   EmployeeCode," + " Code" + " FROM dbo.qryEmployeesRoles " + "  WHERE IsActive = 1"
                                        + "  And EmployeeRoleTypeId IN " + "   (SELECT EmployeeRoleTypeId FROM dbo.tblEmployeeRoleTypes WHERE Name = '" + EscapeSqlText(roleType) + "')" + " ORDER BY Code ASC, FullName ASC ";

            return BuildDataView(query);
        }

        public DataView GetFacilities()
        {
            // Returns all facilities, with no active filter, ordered by Code and then Name.
            string query = ""
                                        + " SELECT" + "   FacilityId,"
                                        + "   Code,"
                                        + "   Name" + " FROM dbo.tblFacilities "
                                        + " ORDER BY Code ASC, Name ASC ";

            return BuildDataView(query);
        }

        public DataView GetFarmHarvestReceptionPacks()
        {
            // Returns every column and row of the pack table. GetBoxSizes reads the same table but
            // only the code and name columns.
            string query = ""
                                        + " SELECT" + "   *" + " FROM dbo.tblFarmHarvestReceptionPacks ";

            return BuildDataView(query);
        }

        public DataViewRow GetFarmHarvestZone(int facilityId, string integrationCode)
        {
            // integrationCode is parsed with Int32.Parse, so a non-numeric string throws
            // FormatException and null throws ArgumentNullException before any query runs. Because
            // the column side is also converted to int, codes compare by number: "007" is sent as
            // 7 and matches a stored "7" or "007". A stored code that cannot be converted makes
            // SQL Server raise a conversion error.
            string query = "" + " SELECT" + "   *" + " FROM dbo.tblFarmHarvestZones " + " WHERE Convert(int,IntegrationCode) = " + Int32.Parse(integrationCode).ToString() + " AND FacilityId = " + facilityId.ToString();

            DataView view = BuildDataView(query);

            // Exactly one matching row is required. Zero rows, or two zones with the same numeric
            // code in one facility, end in the generic exception below.
            if (view != null && view.Rows != null && view.Rows.Count == 1)
            {
                return view.Rows[0];
            }
            throw new Exception("Farm Harvest Zone could not be retrieve.");
        }

        public DataViewRow GetFlowerVariety(string standardCode, string codeType, string code)
        {
            return null;
        } //GetFlowerVariety(*)

        public DataView GetBoxSizes()
        {
            // Returns the pack code and display name from tblFarmHarvestReceptionPacks, for use as
            // box size choices.
            string query = "" + " SELECT" + "   FarmHarvestReceptionPackCode," + "   Name" + " FROM tblFarmHarvestReceptionPacks ";

            return BuildDataView(query);
        }

        public DataView GetFarmHarvestZones(int bedId)
        {
            // bedId is rendered by ValueToSqlCommandText and compared with IntegrationCode. Ahead
            // of all the view's columns, the query adds FlowerVariety_GR_UK, computed by
            // dbo.GetEntityCode for each row's FlowerId.
            string query = "" + " SELECT dbo.GetEntityCode('FlowerVariety', FlowerId, 'GR', 'UK') AS FlowerVariety_GR_UK, * from qryFarmHarvestZone where IntegrationCode = " + ValueToSqlCommandText(bedId);

            return BuildDataView(query);
        }

        public DataView GetBulkFlowerStandard(int FlowerTypeId, int FlowerVarietyId, int FlowerGradeId)
        {
            // The three ids are ints, so they are concatenated directly as arguments to the
            // table-valued function SelectBulkFlowerStandard without quoting. For example, 3, 17
            // and 2 give "SelectBulkFlowerStandard(3,17,2)".
            string query = "" + " SELECT   * from SelectBulkFlowerStandard(" + FlowerTypeId + "," + FlowerVarietyId + "," + FlowerGradeId + ")";
            return BuildDataView(query);
        }

        public DataView GetBulkFlowerStandardComplete()
        {
            // Returns the whole bulk standard table with no filter, unlike GetBulkFlowerStandard,
            // which asks the function for a single type, variety and grade.
            string query = "" + " SELECT   * from tblBulkFlowersStandard ";
            return BuildDataView(query);
        }

        public DataView GetFarmHarvestReceptionProductPacking()
        {
            // Gives, per variety and pack code, how many units one box holds.
            string query = " SELECT     FlowerVarietyId,FarmHarvestReceptionPackCode,UnitsPerBox  from tblFarmHarvestReceptionProductPacking ";
            return BuildDataView(query);
        }

        public DataView GetFlowersCombination()
        {
            // DISTINCT keeps each variety and color pair once, however many rows the view has for
            // it.
            string query = " SELECT  DISTINCT  VarietyId , ColorId from qryFlowersCombination ";
            return BuildDataView(query);
        }

        public DataView GetFarmHarvestBlocks()
        {
            // Returns every farm harvest block id with its code.
            string query = " SELECT   FarmHarvestBlockId, Code FROM tblFarmHarvestBlocks ";
            return BuildDataView(query);
        }

        public DataView GetProductionPlanningOrderLinesProductPrimaryFlowers()
        {
            // Selects today's primary-flower planning lines that still have QuantityToProduced
            // above zero. Style 112 turns both dates into yyyymmdd text, so the comparison ignores
            // the time of day. RowNumber counts from 1 in PlanningLineDayPriority order. ISNULL
            // returns -1 for a missing variety and -2 for a missing primary color. The ';'
            // appended to Sleeves yields NULL when Sleeves is NULL under SQL Server's default
            // null-concatenation setting.
            string query = " SELECT  row_number() over(order by PlanningLineDayPriority ASC) as RowNumber,"
                                        + "   OrderLineProductId, QuantityProduced, QuantityToProduced,OrderLineId as LineId,"
                                        + "   FlowerGradeId, ISNULL(FlowerVarietyId,-1)  AS FlowerVarietyId, "
                                        + "   ProductSequenceNumber, TotalQuantity, OrderId, PONumber, OrderDueDate, ProductionPlanningOrderId, DateTimePlanned, DatePlanned, "
                                        + "   PlanningDayPriority, ProductionPlanningOrderLineId, PlanningLineDayPriority, BoxesPlanned, BunchesPlanned, QuantityPlannedToProduce, "
                                        + "   FlowerType,   SecondaryFlowers, Hardgoods, RecipeId,NonSleevesForTouch,  "
                                        + "   isnull(Comments,'') as Comments, TotalStems, StemsPerBunch, Sleeves+';' Sleeves, NonSleeves,  PrimaryFlowerTypeId AS FlowerTypeId,ISNULL(PrimaryFlowerColorId,-2) AS FlowerColorId,Flowers,Stems,BarCodeId, SequenceNumber"
                                        + " FROM qryProductionPlanningOrderLineProductsPrimaryFlowers "
                                        + " WHERE PrimaryFlowerTypeId  IS NOT NULL  AND (QuantityToProduced > 0) " + "  AND CONVERT(nvarchar(10), DatePlanned,112) =CONVERT(nvarchar(10),GETDATE(),112) "
                                        + " ORDER BY PlanningLineDayPriority ASC ";

            return BuildDataView(query);
        }

        public DataView GetProductionPlanningOrderLinesProductSecondaryFlowers()
        {
            // Secondary flowers are the view rows with IsPrimary = 0. Unlike the primary query,
            // this one has no date filter and no quantity filter, and no ORDER BY, so row order is
            // up to the server.
            string query = " SELECT "
                                        + "  OrderLineProductId, QuantityProduced, QuantityToProduced, OrderLineId as LineId, IsPrimary, FlowerTypeId, FlowerGradeId, FlowerColorId, FlowerVarietyId, "
                                        + " ProductSequenceNumber, TotalQuantity, OrderId, PONumber, OrderDueDate, ProductionPlanningOrderId, DateTimePlanned, DatePlanned, "
                                        + " PlanningDayPriority, ProductionPlanningOrderLineId, PlanningLineDayPriority, BoxesPlanned, BunchesPlanned, QuantityPlannedToProduce, "
                                        + " FlowerCode, ColorCode, FlowerType, FlowerGrade, FlowerColor, isnull(FlowerVariety,-1), Quantity, FlowerColorCode, SecondaryFlowers, Hardgoods, RecipeId, "
                                        + " isnull(Comments,'') as Comments, TotaStems, StemsPerBunch, Sleeves, NonSleeves "
                                        + "   FROM qryProductionPlanningOrderLineProductsFlowers "
                                        + "   WHERE IsPrimary = 0 ";
            return BuildDataView(query);
        }
        #endregion
        #region CRUD METHODS

        public int GetEntryMode()
        {
            // The catch only rethrows, so any failure reaches the caller unchanged in type.
            try
            {
                // With several rows in [Settings.Inventory], ExecuteScalar takes the first column
                // of the first row the server returns.
                string query = "  SELECT   PostHarvestReceptionEntryMode FROM [Settings.Inventory] ";

                // This method opens its own SqlConnection instead of using CreateCommand, so the
                // read never joins a transaction held by another method.
                System.Data.SqlClient.SqlConnection MyConnection = new System.Data.SqlClient.SqlConnection(this.connectionString);

                System.Data.SqlClient.SqlCommand MySqlCommand = new System.Data.SqlClient.SqlCommand(query, MyConnection);

                MyConnection.Open();

                // An empty settings table makes ExecuteScalar return null, and ToString then
                // throws NullReferenceException. A NULL column comes back as DBNull, whose string
                // is empty, so int.Parse throws FormatException.
                int zoneId = int.Parse(MySqlCommand.ExecuteScalar().ToString());

                MyConnection.Close();
                MyConnection.Dispose();

                return zoneId;
            }
            catch (Exception ex)
            {
                throw (ex);
            }
        }

        /// <summary>
        /// Saves one harvest reception and its inventory boxes in one transaction and returns the
        /// new FarmHarvestReceptionId. The steps are a recent-duplicate barcode check, the
        /// reception insert, reading the box counter, one inventory insert per box, and writing the
        /// counter back. A failure at any step rolls back every row written before it.
        /// </summary>
        public int SaveHarvestReceptionItem(int EntryMode, string Barcode, int zoneId, string companyId, string userName,
                                                                                int? dumpingReasonId,
                                                                                int? FlowerVarietyId,
                                                                                int? FarmHarvestZoneId, string EmployeeId,
                                                                                DateTime ReceptionDate, int StemsPerBunch,
                                                                                int BunchesPerBox, int Boxes, string BoxSizeCode,
                                                                                string FarmHarvestBlockId, double? GramsPerBox,
                                                                                double? GramsPerBunch, string ReceptionBy)
        {
            IDbCommand command = null;
            int FarmHarvestReceptionId;
            try
            {
                command = CreateCommand();
                // CreateCommand may hand back a command whose connection is already open, so it is
                // only opened when closed.
                if (command.Connection.State == ConnectionState.Closed)
                {
                    command.Connection.Open();
                }
                // The transaction is set on the shared command, so every statement below,
                // including those run by InsertFlowersInventoryReceptionBox on the same command,
                // belongs to it.
                command.Transaction = command.Connection.BeginTransaction();


                // This is a duplicate check: any inventory row created within the last month
                // (GETDATE minus one month) with the same ForeignBarcode counts as already saved.
                // ExecuteScalar returns null only when no row matches; a row whose first column is
                // NULL still returns DBNull, which is not null, so it also counts as a duplicate.
                command.CommandText = "Select * from  tblFlowersInventory where ForeignBarcode = '" + EscapeSqlText(Barcode) + "' AND  DATEADD(MONTH,-1,GETDATE()) < DateCreated";
                object objBarcode = command.ExecuteScalar();
                if (objBarcode != null)
                {
                    // The throw happens inside the try, so the catch rolls back the empty
                    // transaction and rethrows this message to the caller.
                    throw (new Exception("El código digitado ya ha sido guardado previamente"));
                }


                // The INSERT and SELECT @@Identity run as one batch, so ExecuteScalar returns the
                // identity value produced by the insert as the batch's only result. Nullable ids
                // pass through ValueToSqlCommandText, and DateCreated is set to the server time
                // with GetDate().
                command.CommandText = ""
                                            + " INSERT INTO [dbo].[tblFarmHarvestReceptions] ("
                                                + "  [FlowerVarietyId],"
                                                + " [FarmHarvestZoneId],"
                                                + " [EmployeeId],"
                                                + " [ReceptionDate],"
                                                + " [StemsPerBunch],"
                                                + " [BunchesPerBox],"
                                                + " [Boxes],"
                                                + " [FarmHarvestReceptionPackCode],"
                                                + " [FarmHarvestBlockId],"
                                                + " [GramsPerBox],"
                                                + " [DateCreated],"
                                                + " [GramsPerBunch],"
                                                + " [ReceptionBy]"
                                            + " )"
                                            + " VALUES"
                                            + " ("
                                                + ValueToSqlCommandText(FlowerVarietyId) + ","
                                                + ValueToSqlCommandText(FarmHarvestZoneId) + ","
                                                + ValueToSqlCommandText(EmployeeId) + ","
                                                + ValueToSqlCommandText(ReceptionDate) + ","
                                                + ValueToSqlCommandText(StemsPerBunch) + ","
                                                + ValueToSqlCommandText(BunchesPerBox) + ","
                                                + ValueToSqlCommandText(Boxes) + ","
                                                + ValueToSqlCommandText(BoxSizeCode) + ","
                                                + ValueToSqlCommandText(FarmHarvestBlockId)
                                                + "," + ValueToSqlCommandText(GramsPerBox)
                                                + ",GetDate()" + ","
                                                + ValueToSqlCommandText(GramsPerBunch) + ","
                                                + ValueToSqlCommandText(ReceptionBy)
                                            + ") "
                                            + ""
                                            + " SELECT @@Identity";

                // The identity comes back as a numeric object, so it is turned into text and
                // parsed to get an int.
                FarmHarvestReceptionId = int.Parse(command.ExecuteScalar().ToString());

                //Old EntryMode : Boxes and BoxCode come from html from recieveHarvest
                //EntryMode : General :  Boxes and Boxcode come from Office
                command.CommandText = " SELECT FlowersInventoryBoxId from [Settings.Inventory]   ";
                // Box numbering starts from the stored FlowersInventoryBoxId. The first box reuses
                // that value and each later box adds one. For example, with a counter of 100 and
                // Boxes = 3, the boxes get 100, 101 and 102, and 102 is written back.
                int boxId = int.Parse(command.ExecuteScalar().ToString());

                // Entry mode 0 accepts at most one box. This check runs after the reception row
                // has been inserted, so the rollback in the catch removes that row again.
                if ((EntryMode == 0) && (Boxes > 1))
                {
                    throw new Exception("PostHarvestDataAccess.InsertFlowersInventoryBox Exception. You cannot insert multiples boxes at the same time.");
                }
                // With Boxes = 0 or a negative count, the loop does not run, no inventory rows are
                // written and the counter update below is skipped.
                for (int counter = 1; counter <= Boxes; counter++)
                {
                    if (counter > 1)
                    {
                        boxId = boxId + 1; //Count from [Settings.Inventory]
                    }
                    // The helper accepts only a count of 1, so 1 is passed on each pass. The new
                    // reception id goes into the PoLineId slot, the creation date string is empty
                    // and the inventory item id is Guid.Empty.
                    InsertFlowersInventoryReceptionBox(boxId, Barcode, FarmHarvestReceptionId, zoneId, companyId, userName, dumpingReasonId,
                                                                                                FlowerVarietyId, FarmHarvestZoneId, EmployeeId,
                                                                                                ReceptionDate, StemsPerBunch, BunchesPerBox, 1,
                                                                                                BoxSizeCode, FarmHarvestBlockId, GramsPerBox, "", System.Guid.Empty, command);
                }
                // The counter is written back only when at least one box was numbered. It goes
                // into the settings row with Id = 0, which the earlier SELECT read from without a
                // filter.
                if (Boxes > 0)
                {
                    command.CommandText = " UPDATE [Settings.Inventory] SET FlowersInventoryBoxId = " + boxId.ToString();
                    command.CommandText += " WHERE Id = 0";
                    command.ExecuteNonQuery();
                }


                // Nothing is permanent until this commit. The reception row, the box rows and the
                // counter update become visible together.
                command.Transaction.Commit();
            }
            catch (Exception exc)
            {
                // Any exception from the try, including the duplicate and multi-box checks, undoes
                // all statements sent on this command and is then rethrown.
                command.Transaction.Rollback();
                throw (exc);
            }
            finally
            {
                // CloseCommand runs on success and on failure alike, after the commit or the
                // rollback.
                CloseCommand(command);
            }


            // This is only reached after a successful commit, because the catch always rethrows.
            return FarmHarvestReceptionId;
        }

        /// <summary>
        /// Counts tblProductionUnitsTracking rows that have this id and a NULL OrderLine. It
        /// returns true when the tracking row exists and has no order line, and false when the id
        /// is unknown or the row has an order line.
        /// </summary>
        public bool IsPostHarvestUnitTrackingNN(int ProductionUnitTrackingId)
        {
            // Create the SQL script:
            string query = " SELECT " +
                                        "   count(0) " +
                                        " from tblProductionUnitsTracking " +
                                        " WHERE ProductionUnitTrackingId=" + ProductionUnitTrackingId.ToString() +
                                        "  AND OrderLine IS NULL";

            // This method uses its own connection, outside any transaction held through
            // CreateCommand.
            System.Data.SqlClient.SqlConnection MyConnection = new System.Data.SqlClient.SqlConnection(this.connectionString);
            System.Data.SqlClient.SqlCommand MySqlCommand = new System.Data.SqlClient.SqlCommand(query, MyConnection);

            MyConnection.Open();

            // COUNT always returns one row, so the scalar is never null here. A count of 0 gives
            // false and anything else gives true.
            int result = int.Parse(MySqlCommand.ExecuteScalar().ToString());

            MyConnection.Close();
            MyConnection.Dispose();

            if (result == 0)
            {
                return false;
            }
            return true;
        }

        /// <summary>
        /// Despite the name, this returns the largest BoxId in tblFlowersInventory. On an empty
        /// table MAX yields NULL, which comes back as DBNull; its empty string makes int.Parse
        /// throw FormatException.
        /// </summary>
        public int CheckPostHarvestReceptionEntryMode()
        {
            // Create the SQL script:
            string query = "  SELECT   max(BoxId) from tblFlowersInventory ";

            SqlConnection MyConnection = new SqlConnection(connectionString);
            SqlCommand sqlCommand = new SqlCommand(query, MyConnection);

            MyConnection.Open();

            int maxBoxId = int.Parse(sqlCommand.ExecuteScalar().ToString());

            MyConnection.Close();
            MyConnection.Dispose();

            return maxBoxId;
        }

        private int GetNextTblFlowersInventoryId()
        {
            // Create the SQL script:
            string query = "  SELECT  isnull(max(BoxId),0) from tblFlowersInventory ";

            SqlConnection MyConnection = new SqlConnection(connectionString);
            SqlCommand sqlCommand = new SqlCommand(query, MyConnection);

            MyConnection.Open();

            int flowersInventoryId = int.Parse(sqlCommand.ExecuteScalar().ToString());

            MyConnection.Close();
            MyConnection.Dispose();

            return flowersInventoryId + 1;
        }

        private int GetNextTblFlowersInventoryId(IDbCommand command)
        {
            string query = "  SELECT  isnull(max(BoxId),0) from tblFlowersInventory ";

            command.CommandText = query;

            int flowersInventoryId = int.Parse(command.ExecuteScalar().ToString());

            return flowersInventoryId + 1;
        }


        /// <summary>
        /// Writes one tblFlowersInventory row through the caller's command, so it shares the
        /// caller's transaction and is rolled back with it. Boxes must be exactly 1. Each box row
        /// stores the barcode in both ForeignBarcode and BoxCode, BunchesPerBox as Pack, and the
        /// caller's reception id as POLineId.
        /// </summary>
        private void InsertFlowersInventoryReceptionBox(
                                                            int boxId,
                                                            string Barcode,
                                                            int PoLineId,
                                                            int zoneId, string companyId, string userName,
                                                            int? dumpingReasonId,
                                                            int? FlowerVarietyId,
                                                            int? FarmHarvestZoneId, string EmployeeId,
                                                            DateTime ReceptionDate, int StemsPerBunch,
                                                            int BunchesPerBox, int Boxes, string BoxSizeCode,
                                                            string BlockCode, double? GramsPerBox, string creationDateString, Guid InventoryItemId,
                                                            IDbCommand command)
        {
            int? status = null;
            string sqlFunctionGetDate = "NULL";
            try
            {
                // Callers split multi-box receptions into one call per box. Any other count throws
                // before SQL is sent, so the caller's rollback removes the rows written so far.
                if (Boxes != 1)
                {
                    throw new Exception("PostHarvestDataAccess.InsertFlowersInventoryBox Exception. You cannot insert multiples boxes at same time.");
                }

                // Without a dumping reason, the box is stored as inside (InPhysicalInventory 1)
                // with no DateOut. With a dumping reason, InPhysicalInventory is NULL and DateOut
                // is set to the server's GETDATE().
                if (dumpingReasonId == null)
                {
                    status = 1; //Inside
                    sqlFunctionGetDate = "NULL";
                }
                else
                {
                    status = null;
                    sqlFunctionGetDate = "GETDATE()";
                }


                // BoxType and StatusId are the literal 2. DateApproved gets the escaped creation
                // date string between quotes, so an empty string from the online path is written
                // as ''. InventoryItemId is the Guid in its default hyphenated string form.
                // sqlFunctionGetDate is inserted as raw SQL, either NULL or GETDATE().
                command.CommandText = ""
                                            + " INSERT INTO tblFlowersInventory "
                                                + " ("
                                                + "  BoxId, CompanyId, POLineId,"
                                                + "  BoxType, InPhysicalInventory, Pack, "
                                                + "  ZoneId, StatusId, DateApproved, ApprovedBy, ForeignBarcode, BoxCode, "
                                                + "  DumpingReasonId, DateOut,InventoryItemId "
                                                + " ) "
                                            + " VALUES "
                                                + " ("
                                                + ValueToSqlCommandText(boxId) + ","
                                                + ValueToSqlCommandText(companyId) + ","
                                                + ValueToSqlCommandText(PoLineId) + ","
                                                + "2," + ValueToSqlCommandText(status) + ","
                                                + ValueToSqlCommandText(BunchesPerBox) + ","
                                                + ValueToSqlCommandText(zoneId) + ","
                                                + "2," + "'" + EscapeSqlText(creationDateString) + "'" + ","
                                                + ValueToSqlCommandText(userName) + ","
                                                + ValueToSqlCommandText(Barcode) + ","
                                                + ValueToSqlCommandText(Barcode) + ","
                                                + ValueToSqlCommandText(dumpingReasonId) + "," + sqlFunctionGetDate + ",'" + InventoryItemId.ToString() + "' "
                                                + " )";
                // Errors are not handled here; they reach the caller's catch, which rolls back the
                // whole reception.
                command.ExecuteNonQuery();
            }
            catch (Exception exc)
            {
                throw (exc);
            }
        }


        /// <summary>
        /// Records one produced handwork unit in one transaction. The steps are: optional order
        /// line lookups and the planning line quantity update; the primary color lookup; a first
        /// stored procedure call to create the tracking row; its flower rows; the order line
        /// product total; a second procedure call with the new id; hardgoods; and the order line
        /// BoxesProduced. It returns two numbers: the tracking id and the total units created
        /// today.
        /// </summary>
        public List<int> SaveProductionUnitTrackingHandwork(int useReasonId,
                                                                                int flowerTypeId, int? flowerGradeId,
                                                                                int? flowerVarietyId, int stemsPerBunch, int totalBunches,
                                                                                int? orderLineProductId,
                                                                                string Composition,
                                                                                string hardgoodsSleeves,
                                                                                string hardgoodsNonSleeves, string manufacturing,
                                                                                int ProductionPlanningOrderLineId,
                                                                                string SerialNumber, string hardgoods,
                                                                                int? PrimaryStemsPerBuch,
                                                                                int? ClassificationPrimaryFlowerId, int MadeByEmployee, int MadeByEmployeeRoleCode, DateTime DateProduction)
        {
            IDbCommand command = null;
            int? orderLineId = null;
            int? recipeId = null;
            int primaryColorId = -1;
            int productionUnitTrackingIdHandWork = -1;
            int totalBunchesfromOrderLineProducts = 0;
            int totalBunchesfromProductionUnitsTracking = 0;
            List<int> resultList = new List<int>();

            try
            {
                command = CreateCommand();
                if (command.Connection.State == ConnectionState.Closed)
                {
                    command.Connection.Open();
                }
                command.Transaction = command.Connection.BeginTransaction();

                // The three lookups run only when an order line product is given. They read the
                // order line, the recipe and the current QuantityProduced. The planning line's
                // QuantityProduced then grows by totalBunches, with NULL treated as 0, so NULL
                // plus 5 gives 5.
                if (orderLineProductId != null)
                {
                    //Get OrderLineId:
                    orderLineId = (int)(ExecuteScalar("SELECT LineId FROM [dbo].[tblOrderLinesProducts] WHERE OrderLineProductId = " + ValueToSqlCommandText(orderLineProductId)));
                    //Get Recipe:
                    recipeId = (int)(ExecuteScalar("SELECT RecipeId FROM [dbo].[tblOrderLinesProducts] WHERE OrderLineProductId = " + ValueToSqlCommandText(orderLineProductId)));
                    //GEt OrderLineProducts Totals:
                    totalBunchesfromOrderLineProducts = (int)(ExecuteScalar("SELECT QuantityProduced FROM [dbo].[tblOrderLinesProducts] WHERE OrderLineProductId = " + ValueToSqlCommandText(orderLineProductId)));

                    // A stored procedure call elsewhere on this command may have left CommandType
                    // as StoredProcedure, so it is set back to Text before the UPDATE.
                    command.CommandType = CommandType.Text;
                    command.CommandText = " UPDATE tblProductionPlanningOrderLines " +
                                                    " SET QuantityProduced=ISNULL(QuantityProduced,0) + " + totalBunches.ToString() +
                                                    " WHERE " +
                                                    " ProductionPlanningOrderLineId = " + ProductionPlanningOrderLineId.ToString();
                    command.ExecuteNonQuery();
                }

                // A flowerVarietyId of -2 marks a mixed primary that has no single variety, so no
                // color is looked up. primaryColorId stays -1, which the stored procedure wrapper
                // turns into NULL.
                if (flowerVarietyId != -2)
                {
                    primaryColorId = (int)(ExecuteScalar("SELECT PrimaryColorId FROM [dbo].[tblFlowers] WHERE FlowerId = " + ValueToSqlCommandText(flowerVarietyId)));
                }
                else
                {
                    primaryColorId = -1;
                }

                DateTime DateCreated = DateTime.Now;

                // -1 means no separate primary stem count, so the bunch's stem count is used
                // instead. For example, -1 with stemsPerBunch 10 sends 10.
                if (PrimaryStemsPerBuch == -1)
                {
                    PrimaryStemsPerBuch = stemsPerBunch;
                }

                // Save the ProducrionUnitsTracking Element:
                productionUnitTrackingIdHandWork = SaveProductionUnitTrackingHandwork(command, -1, orderLineId, recipeId, orderLineProductId, totalBunches, useReasonId, SerialNumber,
                    Composition, hardgoods, ProductionPlanningOrderLineId, flowerTypeId, primaryColorId, PrimaryStemsPerBuch,
                    ClassificationPrimaryFlowerId, flowerGradeId, MadeByEmployee, MadeByEmployeeRoleCode, DateProduction);



                // For Mixes Primary we need to Save ProductionUnitstrackingFlowers
                if (flowerVarietyId == -2)
                {
                    // A mix needs a planning line to read its primary flowers from. With
                    // ProductionPlanningOrderLineId = -1, no flower rows are written at all.
                    if (ProductionPlanningOrderLineId != -1)
                    {
                        // Each primary flower row of the planning line becomes one tracking flower
                        // row, carrying that row's color, variety and Stems. A DBNull in any of
                        // the three columns makes the int cast throw, which rolls back the whole
                        // unit.
                        DataTable MyDataTablePrimaryFlowers = GetDataTable("SELECT * FROM  tblProductionPlanningOrderLinesFlowers WHERE isPrimary=1 AND ProductionPlanningOrderLineId=" + ProductionPlanningOrderLineId.ToString());
                        if (MyDataTablePrimaryFlowers != null)
                        {
                            foreach (DataRow MyRow in MyDataTablePrimaryFlowers.Rows)
                            {
                                int flowerColorIdPrimaryMix = (int)(MyRow["FlowerColorId"]);
                                int flowerVarioetyIdPrimaryMix = (int)(MyRow["FlowerVarietyId"]);
                                int stemsPerBunchPrimaryMix = (int)(MyRow["Stems"]);
                                SaveProductionUnitsTrackingFlowers(command, productionUnitTrackingIdHandWork, flowerTypeId, flowerGradeId,
                                                                                flowerColorIdPrimaryMix, flowerVarioetyIdPrimaryMix,
                                                                                stemsPerBunchPrimaryMix, DateCreated, Composition,
                                                                                hardgoodsSleeves, hardgoodsNonSleeves, manufacturing, ClassificationPrimaryFlowerId);

                            }
                        }
                    }
                }
                else
                {
                    // For a single variety, one flower row is written with the looked-up primary
                    // color and the bunch's stem count.
                    SaveProductionUnitsTrackingFlowers(command, productionUnitTrackingIdHandWork, flowerTypeId, flowerGradeId,
                                                                                primaryColorId, flowerVarietyId, stemsPerBunch, DateCreated, Composition,
                                                                                hardgoodsSleeves, hardgoodsNonSleeves, manufacturing, ClassificationPrimaryFlowerId);
                }
                //Update QuantityProduced is tblOrderLinesProducts
                if (orderLineProductId != null)
                {
                    // The new total is the QuantityProduced read at the start plus totalBunches.
                    // For example, 40 read and 5 bunches writes 45.
                    UpdatetblOrderLinesProducts(command, totalBunchesfromOrderLineProducts, totalBunches, orderLineProductId);
                }

                // Save the ProducrionUnitsTracking Element:
                productionUnitTrackingIdHandWork = SaveProductionUnitTrackingHandwork(command, (productionUnitTrackingIdHandWork), orderLineId, recipeId, orderLineProductId, totalBunches, useReasonId, SerialNumber,
                    Composition, hardgoods, ProductionPlanningOrderLineId, flowerTypeId, primaryColorId, PrimaryStemsPerBuch, ClassificationPrimaryFlowerId,
                    flowerGradeId, MadeByEmployee, MadeByEmployeeRoleCode, DateProduction);



                // Hardgoods rows are written only when a hardgoods string is given. They use the
                // id from the second procedure call.
                if (!(string.IsNullOrEmpty(hardgoods)))
                {
                    //Save the ProductionUnitsTrackingHardgoods Elements:
                    SaveProductionUnitsTrackingHardgoods(command, -1, productionUnitTrackingIdHandWork, hardgoods);
                }

                // Update the BoxesProduced back in the tblOrderLines:
                if (orderLineId != null)
                {
                    // Only a non-negative order line id triggers the BoxesProduced recomputation.
                    // That recomputation sums the units already stored, so it has to come after
                    // both procedure calls.
                    if (!((int)orderLineId < 0))
                    {
                        UpdateOrderLineBoxesProduced((int)orderLineId, command);
                    }
                }

                // Update totalBunchesfromProductionUnitsTracking 
                command.CommandType = CommandType.Text;
                // This sums Units over all tracking rows created on the server's current day, not
                // just the ones for this order line. It is passed the command so the sum runs
                // inside the open transaction and includes the unit just saved.
                totalBunchesfromProductionUnitsTracking = (int)(ExecuteScalar("SELECT ISNULL(SUM(UNITS),0) " +
                                                                  " FROM [dbo].[tblProductionUnitsTracking] " +
                                                                  " WHERE CONVERT(Date,DateCreated,103) = CONVERT(Date,Getdate(),103)", command));
                // The commit makes every step above permanent at once.
                command.Transaction.Commit();
            }
            catch (Exception exc)
            {
                // Any failure in the steps above undoes all of them, including the planning line
                // quantity increase, and the exception is rethrown.
                command.Transaction.Rollback();
                throw (exc);
            }
            finally
            {
                CloseCommand(command);
            }

            // The list is only built after a successful commit. Index 0 holds the tracking id and
            // index 1 holds today's unit total.
            resultList.Add(productionUnitTrackingIdHandWork);
            resultList.Add(totalBunchesfromProductionUnitsTracking);

            return resultList;
        } //SaveProductionUnitTrackingHandwork(*)


        /// <summary>
        /// Fills the shared command for the SaveProductionUnitTrackingHandwork stored procedure and
        /// returns the procedure's return value. It leaves CommandType as StoredProcedure, so a
        /// later text statement on the same command must set Text again, as the flower, order line
        /// and BoxesProduced methods do.
        /// </summary>
        public int SaveProductionUnitTrackingHandwork(
                                                                            IDbCommand command,
                                                                            int? ProductionUnitTrackingId,
                                                                            int? orderLineId,
                                                                            int? recipeId,
                                                                            int? orderLineProductId,
                                                                            int? totalBunches,
                                                                            int? useReasonId,
                                                                            string SerialNumber,
                                                                            string Composition,
                                                                            string hardgoods,
                                                                            int? ProductionPlanningOrderLineId,
                                                                            int? PrimaryFlowerTypeId,
                                                                            int? PrimaryFlowerColorId,
                                                                            int? PrimaryStemsPerBunch,
                                                                            int? ClassificationPrimaryGradeId,
                                                                            int? PrimaryGradeId, int MadeByEmployee, int MadeByEmployeeRoleCode, DateTime DateProduction)
        {

            //Reset PrimaryColorId
            if (PrimaryFlowerColorId == -1)
            {
                // -1 is the caller's marker for no color, so it is sent to the procedure as a
                // database NULL.
                PrimaryFlowerColorId = null;
            }

            command.CommandType = CommandType.StoredProcedure;
            // The command is reused across calls, so parameters left over from the previous
            // procedure call are removed first.
            command.Parameters.Clear();

            // The tracking id is both sent and received. Callers send -1 on the first call and the
            // id they got back on the second call.
            SqlParameter sqlParameterProductionUnitTrackingId = new SqlParameter("@ProductionUnitTrackingId", SqlDbType.Int);
            sqlParameterProductionUnitTrackingId.Value = ProductionUnitTrackingId;
            sqlParameterProductionUnitTrackingId.Direction = ParameterDirection.InputOutput;
            command.Parameters.Add(sqlParameterProductionUnitTrackingId);

            // The procedure's RETURN value arrives here after ExecuteNonQuery, and it is what the
            // method returns.
            SqlParameter returnVal = new SqlParameter("@return_value", SqlDbType.Int);
            returnVal.Direction = ParameterDirection.ReturnValue;
            command.Parameters.Add(returnVal);

            SqlParameter sqlParameterOrderLineId = new SqlParameter("@OrderLineId", SqlDbType.Int);
            sqlParameterOrderLineId.Direction = ParameterDirection.Input;
            // A null int? boxes to a null reference, not a database NULL. So each nullable value
            // is mapped to DBNull.Value explicitly, which is what ADO.NET sends as SQL NULL.
            if (orderLineId == null)
            {
                sqlParameterOrderLineId.Value = DBNull.Value;
            }
            else
            {
                sqlParameterOrderLineId.Value = orderLineId;
            }
            command.Parameters.Add(sqlParameterOrderLineId);

            SqlParameter sqlParameterRecipeId = new SqlParameter("@RecipeId", SqlDbType.Int);
            sqlParameterRecipeId.Direction = ParameterDirection.Input;
            if (recipeId == null)
            {
                sqlParameterRecipeId.Value = DBNull.Value;
            }
            else
            {
                sqlParameterRecipeId.Value = recipeId;
            }
            command.Parameters.Add(sqlParameterRecipeId);


            SqlParameter sqlParameterOrderLineProductId = new SqlParameter("@OrderLineProductId", SqlDbType.Int);
            sqlParameterOrderLineProductId.Direction = ParameterDirection.Input;
            if (orderLineProductId == null)
            {
                sqlParameterOrderLineProductId.Value = DBNull.Value;
            }
            else
            {
                sqlParameterOrderLineProductId.Value = orderLineProductId;
            }
            command.Parameters.Add(sqlParameterOrderLineProductId);

            // @Units and @UsedReasonId use the name and value constructor, so their type is taken
            // from the boxed value. They get no DBNull mapping.
            command.Parameters.Add(new SqlParameter("@Units", totalBunches));
            command.Parameters.Add(new SqlParameter("@UsedReasonId", useReasonId));


            SqlParameter sqlParameterSerialNumberId = new SqlParameter("@SerialNumber", SqlDbType.NVarChar);
            sqlParameterSerialNumberId.Direction = ParameterDirection.Input;
            if (SerialNumber == null)
            {
                sqlParameterSerialNumberId.Value = DBNull.Value;
            }
            else
            {
                sqlParameterSerialNumberId.Value = SerialNumber;
            }
            command.Parameters.Add(sqlParameterSerialNumberId);


            // The procedure does not receive the composition text itself, only a bit that is true
            // when Composition is non-empty. The hardgoods flag below follows the same rule.
            SqlParameter sqlParameterSecondaryFlowersCompositionDefined = new SqlParameter("@SecondaryFlowersCompositionDefined", SqlDbType.Bit);
            if (!(string.IsNullOrEmpty(Composition)))
            {
                sqlParameterSecondaryFlowersCompositionDefined.Value = true;
            }
            else
            {
                sqlParameterSecondaryFlowersCompositionDefined.Value = false;
            }
            command.Parameters.Add(sqlParameterSecondaryFlowersCompositionDefined);

            SqlParameter sqlParameterHardgoodCompositionDefined = new SqlParameter("@HardgoodsCompositionDefined", SqlDbType.Bit);
            if (!(string.IsNullOrEmpty(hardgoods)))
            {
                sqlParameterHardgoodCompositionDefined.Value = true;
            }
            else
            {
                sqlParameterHardgoodCompositionDefined.Value = false;
            }
            command.Parameters.Add(sqlParameterHardgoodCompositionDefined);


            SqlParameter sqlParameterProductionPlanningOrderLineId = new SqlParameter("@ProductionPlanningOrderLineId", SqlDbType.Int);
            sqlParameterProductionPlanningOrderLineId.Direction = ParameterDirection.Input;
            if (ProductionPlanningOrderLineId == null)
            {
                sqlParameterProductionPlanningOrderLineId.Value = DBNull.Value;
            }
            else
            {
                sqlParameterProductionPlanningOrderLineId.Value = ProductionPlanningOrderLineId;
            }
            command.Parameters.Add(sqlParameterProductionPlanningOrderLineId);

            SqlParameter sqlParameterPrimaryFlowerTypeId = new SqlParameter("@PrimaryFlowerTypeId", SqlDbType.Int);
            sqlParameterPrimaryFlowerTypeId.Direction = ParameterDirection.Input;
            if (PrimaryFlowerTypeId == null)
            {
                sqlParameterPrimaryFlowerTypeId.Value = DBNull.Value;
            }
            else
            {
                sqlParameterPrimaryFlowerTypeId.Value = PrimaryFlowerTypeId;
            }
            command.Parameters.Add(sqlParameterPrimaryFlowerTypeId);

            SqlParameter sqlParameterPrimaryColorId = new SqlParameter("@PrimaryFlowerColorId", SqlDbType.Int);
            sqlParameterPrimaryColorId.Direction = ParameterDirection.Input;
            if (PrimaryFlowerColorId == null)
            {
                sqlParameterPrimaryColorId.Value = DBNull.Value;
            }
            else
            {
                sqlParameterPrimaryColorId.Value = PrimaryFlowerColorId;
            }
            command.Parameters.Add(sqlParameterPrimaryColorId);

            SqlParameter sqlParameterPrimaryStemsPerBunch = new SqlParameter("@PrimaryStemsPerBunch", SqlDbType.Int);
            sqlParameterPrimaryStemsPerBunch.Direction = ParameterDirection.Input;
            if (PrimaryStemsPerBunch == null)
            {
                sqlParameterPrimaryStemsPerBunch.Value = DBNull.Value;
            }
            else
            {
                sqlParameterPrimaryStemsPerBunch.Value = PrimaryStemsPerBunch;
            }
            command.Parameters.Add(sqlParameterPrimaryStemsPerBunch);

            SqlParameter sqlClassificationPrimaryGradeId = new SqlParameter("@ClassificationPrimaryFlowerGradeId ", SqlDbType.Int);
            sqlClassificationPrimaryGradeId.Direction = ParameterDirection.Input;
            if (ClassificationPrimaryGradeId == null)
            {
                sqlClassificationPrimaryGradeId.Value = DBNull.Value;
            }
            else
            {
                sqlClassificationPrimaryGradeId.Value = ClassificationPrimaryGradeId;
            }
            command.Parameters.Add(sqlClassificationPrimaryGradeId);

            SqlParameter sqlPrimaryGradeId = new SqlParameter("@PrimaryFlowerGradeId ", SqlDbType.Int);
            sqlPrimaryGradeId.Direction = ParameterDirection.Input;
            if (PrimaryGradeId == null)
            {
                sqlPrimaryGradeId.Value = DBNull.Value;
            }
            else
            {
                sqlPrimaryGradeId.Value = PrimaryGradeId;
            }
            command.Parameters.Add(sqlPrimaryGradeId);

            SqlParameter sqlMadeByEmployee = new SqlParameter("@MadeByEmployeeId ", SqlDbType.Int);
            sqlMadeByEmployee.Direction = ParameterDirection.Input;
            // Employee id and role code are plain ints, so they are always sent with a value.
            sqlMadeByEmployee.Value = MadeByEmployee;
            command.Parameters.Add(sqlMadeByEmployee);


            SqlParameter sqlMadeByEmployeeRoleCode = new SqlParameter("@MadeByEmployeeRoleCode ", SqlDbType.Int);
            sqlMadeByEmployeeRoleCode.Direction = ParameterDirection.Input;
            sqlMadeByEmployeeRoleCode.Value = MadeByEmployeeRoleCode;
            command.Parameters.Add(sqlMadeByEmployeeRoleCode);

            SqlParameter sqlDateProduction = new SqlParameter("@DateProduction ", SqlDbType.DateTime);
            sqlDateProduction.Direction = ParameterDirection.Input;
            sqlDateProduction.Value = DateProduction.ToString();
            command.Parameters.Add(sqlDateProduction);


            command.CommandText = "SaveProductionUnitTrackingHandwork";
            command.ExecuteNonQuery();

            // The return value is read as text and parsed. If the procedure leaves it unset, the
            // value is not a number and int.Parse throws, which rolls back the caller's
            // transaction.
            return int.Parse(returnVal.Value.ToString());
        } //SaveProductionUnitTrackingHandwork(*)


        public List<int> SaveProductionUnitTracking(int useReasonId,
                                                                                int flowerTypeId, int? flowerGradeId,
                                                                                int? flowerVarietyId, int stemsPerBunch, int totalBunches,
                                                                                int? orderLineProductId,
                                                                                string Composition,
                                                                                string hardgoodsSleeves,
                                                                                string hardgoodsNonSleeves, string manufacturing,
                                                                                int ProductionPlanningOrderLineId,
                                                                                string SerialNumber, string hardgoods,
                                                                                int? PrimaryStemsPerBuch,
                                                                                int? ClassificationPrimaryFlowerId,
                                                                                int MadeByEmployee, int MadeByEmployeeRoleCode, string User)
        {
            IDbCommand command = null;
            int? orderLineId = null;
            int? recipeId = null;
            int primaryColorId = -1;
            int productionUnitTrackingId = -1;
            int totalBunchesfromOrderLineProducts = 0;
            int totalBunchesfromProductionUnitsTracking = 0;
            List<int> resultList = new List<int>();

            try
            {
                command = CreateCommand();
                if (command.Connection.State == ConnectionState.Closed)
                {
                    command.Connection.Open();
                }
                command.Transaction = command.Connection.BeginTransaction();

                // This block runs only with an order line product. It reads the order line, the
                // recipe and the current product total, then adds totalBunches to the planning
                // line's QuantityProduced.
                if (orderLineProductId != null)
                {
                    //Get OrderLineId:
                    orderLineId = (int)(ExecuteScalar("SELECT LineId FROM [dbo].[tblOrderLinesProducts] WHERE OrderLineProductId = " + ValueToSqlCommandText(orderLineProductId)));
                    //Get Recipe:
                    recipeId = (int)(ExecuteScalar("SELECT RecipeId FROM [dbo].[tblOrderLinesProducts] WHERE OrderLineProductId = " + ValueToSqlCommandText(orderLineProductId)));
                    //GEt OrderLineProducts Totals:
                    totalBunchesfromOrderLineProducts = (int)(ExecuteScalar("SELECT QuantityProduced FROM [dbo].[tblOrderLinesProducts] WHERE OrderLineProductId = " + ValueToSqlCommandText(orderLineProductId)));

                    command.CommandType = CommandType.Text;
                    command.CommandText = " UPDATE tblProductionPlanningOrderLines " +
                                                    " SET QuantityProduced=ISNULL(QuantityProduced,0) + " + totalBunches.ToString() +
                                                    " WHERE " +
                                                    " ProductionPlanningOrderLineId = " + ProductionPlanningOrderLineId.ToString();
                    command.ExecuteNonQuery();
                }

                // -2 marks a mixed primary, so there is no color lookup and -1 stands for no
                // color.
                if (flowerVarietyId != -2)
                {
                    primaryColorId = (int)(ExecuteScalar("SELECT PrimaryColorId FROM [dbo].[tblFlowers] WHERE FlowerId = " + ValueToSqlCommandText(flowerVarietyId)));
                }
                else
                {
                    primaryColorId = -1;
                }

                DateTime DateCreated = DateTime.Now;

                // A primary stem count of -1 falls back to the bunch's stem count.
                if (PrimaryStemsPerBuch == -1)
                {
                    PrimaryStemsPerBuch = stemsPerBunch;
                }

                // Save the ProducrionUnitsTracking Element:
                productionUnitTrackingId = SaveProductionUnitTracking(command, -1, orderLineId, recipeId, orderLineProductId, totalBunches, useReasonId, SerialNumber, Composition, hardgoods, ProductionPlanningOrderLineId,
                    flowerTypeId, primaryColorId, PrimaryStemsPerBuch, ClassificationPrimaryFlowerId, flowerGradeId, MadeByEmployee, MadeByEmployeeRoleCode, User, "");



                // For Mixes Primary we need to Save ProductionUnitstrackingFlowers
                if (flowerVarietyId == -2)
                {
                    // Mixed primaries take their flower rows from the planning line's primary
                    // flowers. Without a planning line, none are written.
                    if (ProductionPlanningOrderLineId != -1)
                    {
                        DataTable MyDataTablePrimaryFlowers = GetDataTable("SELECT * FROM  tblProductionPlanningOrderLinesFlowers WHERE isPrimary=1 AND ProductionPlanningOrderLineId=" + ProductionPlanningOrderLineId.ToString());
                        if (MyDataTablePrimaryFlowers != null)
                        {
                            foreach (DataRow MyRow in MyDataTablePrimaryFlowers.Rows)
                            {
                                int flowerColorIdPrimaryMix = (int)(MyRow["FlowerColorId"]);
                                int flowerVarioetyIdPrimaryMix = (int)(MyRow["FlowerVarietyId"]);
                                int stemsPerBunchPrimaryMix = (int)(MyRow["Stems"]);
                                SaveProductionUnitsTrackingFlowers(command, productionUnitTrackingId, flowerTypeId, flowerGradeId,
                                                                                flowerColorIdPrimaryMix, flowerVarioetyIdPrimaryMix,
                                                                                stemsPerBunchPrimaryMix, DateCreated, Composition,
                                                                                hardgoodsSleeves, hardgoodsNonSleeves, manufacturing, ClassificationPrimaryFlowerId);

                            }
                        }
                    }
                }
                else
                {
                    // A single variety gets one flower row with its primary color and stem count.
                    SaveProductionUnitsTrackingFlowers(command, productionUnitTrackingId, flowerTypeId, flowerGradeId,
                                                                                primaryColorId, flowerVarietyId, stemsPerBunch, DateCreated, Composition,
                                                                                hardgoodsSleeves, hardgoodsNonSleeves, manufacturing, ClassificationPrimaryFlowerId);
                }
                //Update QuantityProduced is tblOrderLinesProducts
                if (orderLineProductId != null)
                {
                    // The product total is set to the value read at the start plus totalBunches.
                    UpdatetblOrderLinesProducts(command, totalBunchesfromOrderLineProducts, totalBunches, orderLineProductId);
                }

                // Save the ProducrionUnitsTracking Element:
                productionUnitTrackingId = SaveProductionUnitTracking(command, (productionUnitTrackingId), orderLineId, recipeId, orderLineProductId, totalBunches, useReasonId, SerialNumber, Composition,
                    hardgoods, ProductionPlanningOrderLineId, flowerTypeId, primaryColorId, PrimaryStemsPerBuch, flowerGradeId, ClassificationPrimaryFlowerId, MadeByEmployee, MadeByEmployeeRoleCode, User, "");



                // The hardgoods string is split into one stored procedure call per entry.
                if (!(string.IsNullOrEmpty(hardgoods)))
                {
                    //Save the ProductionUnitsTrackingHardgoods Elements:
                    SaveProductionUnitsTrackingHardgoods(command, -1, productionUnitTrackingId, hardgoods);
                }

                // Update the BoxesProduced back in the tblOrderLines:
                if (orderLineId != null)
                {
                    // BoxesProduced is recomputed only for a known order line with a non-negative
                    // id.
                    if (!((int)orderLineId < 0))
                    {
                        UpdateOrderLineBoxesProduced((int)orderLineId, command);
                    }
                }

                // Update totalBunchesfromProductionUnitsTracking 
                command.CommandType = CommandType.Text;
                // Today's total covers all tracking rows created on the server's current day. It
                // is read through the command so it includes the uncommitted unit.
                totalBunchesfromProductionUnitsTracking = (int)(ExecuteScalar("SELECT ISNULL(SUM(UNITS),0) " +
                                                                  " FROM [dbo].[tblProductionUnitsTracking] " +
                                                                  " WHERE CONVERT(Date,DateCreated,103) = CONVERT(Date,Getdate(),103)", command));
                command.Transaction.Commit();
            }
            catch (Exception exc)
            {
                // A failure undoes every step above and the exception is rethrown to the caller.
                command.Transaction.Rollback();
                throw (exc);
            }
            finally
            {
                CloseCommand(command);
            }

            resultList.Add(productionUnitTrackingId);
            resultList.Add(totalBunchesfromProductionUnitsTracking);

            return resultList;
        } //SaveProductionUnitTracking(*)

        /// <summary>
        /// Replays production units recorded offline. Each item has semicolon-separated fields: 0
        /// use reason, 1 type, 2 grade, 3 variety, 4 stems, 5 bunches, 6 serial, 7 primary stems, 8
        /// classification, 9 employee, 10 role code. A 13-field item then has 11 creation date and
        /// 12 user; otherwise field 11 is the user. The result holds "serial;Saved;id",
        /// "serial;Saved" or "serial;NoSaved" per item, followed by today's unit total.
        /// </summary>
        public List<string> SaveProductionUnitTrackingFromOffLineMode(List<string> items)
        {
            IDbCommand command = null;
            // Offline items carry no order line, recipe, product or planning line, so these stay
            // null or -1 for every item. No order or planning totals are updated and no mix rows
            // are read.
            int? orderLineId = null;
            int? recipeId = null;
            int primaryColorId = -1;
            int productionUnitTrackingId = -1;
            int totalBunchesfromOrderLineProducts = 0;
            List<string> noSaved = new List<string>();
            int? orderLineProductId = null;
            int ProductionPlanningOrderLineId = -1;
            // The composition and hardgoods strings stay empty, so the procedure receives false
            // for both flags and no hardgoods rows are written.
            string hardgoodsSleeves = "";
            string hardgoodsNonSleeves = "";
            string Composition = "";
            string manufactoring = "";
            string hardgoods = "";


            command = CreateCommand();

            try
            {
                //Getting Serial Numbers not saved:
                foreach (string i in items)
                {
                    // The first pass marks each non-empty item as "serial;NoSaved" before anything
                    // is saved. An item that is never reached keeps that mark.
                    if (!string.IsNullOrEmpty(i.ToString()))
                    {
                        string[] parameters = i.Split(';');
                        string serialNumber = parameters[6];
                        noSaved.Add(serialNumber + ";" + "" + "NoSaved");
                    }
                }

                // One connection is opened for the whole batch, and each item gets its own
                // transaction on it below.
                if (command.Connection.State == ConnectionState.Closed)
                {
                    command.Connection.Open();
                }

                for (int i = 0; i < items.Count; i++)
                {

                    string[] parameters = items[i].Split(';');
                    int useReasonId = int.Parse(parameters[0]);
                    int flowerTypeId = int.Parse(parameters[1]);
                    int? flowerGradeId = int.Parse(parameters[2]);
                    int? flowerVarietyId = int.Parse(parameters[3]);
                    int stemsPerBunch = int.Parse(parameters[4]);
                    int totalBunches = int.Parse(parameters[5]);
                    string SerialNumber = parameters[6];
                    int? PrimaryStemsPerBuch = int.Parse(parameters[7]);
                    int? ClassificationPrimaryFlowerId = int.Parse(parameters[8]);
                    int MadeByEmployee = int.Parse(parameters[9]);
                    int MadeByEmployeeRoleCode = int.Parse(parameters[10]);
                    string user = "";
                    string creationDate = "";

                    // With 13 fields the creation date and user are at indexes 11 and 12. With any
                    // other count the user is at index 11 and the creation date stays empty.
                    if (parameters.Length == 13)
                    {
                        creationDate = parameters[11];
                        user = parameters[12];
                    }
                    else
                    {
                        user = parameters[11];
                    }
                   
                    // Each item commits separately, so items saved before a later failure stay
                    // saved.
                    command.Transaction = command.Connection.BeginTransaction();

                    //Evaluate if serial number has been already used:
                    command.CommandText = " SELECT COUNT(*) FROM tblProductionUnitstracking WHERE RTRIM(SerialNumber) = '" + EscapeSqlText(SerialNumber) + "'";

                    int? flag = (int?)command.ExecuteScalar();

                    if (flag != null)
                    {
                        if (flag > 0 && (flag != null))
                        {
                            noSaved[i] = noSaved[i].Replace("NoSaved", "Saved");
                            command.Transaction.Rollback();
                            continue;
                        }
                    }
                    // -2 marks a mixed primary, so there is no color lookup and -1 stands for no
                    // color.
                    if (flowerVarietyId != -2)
                    {
                        primaryColorId = (int)(ExecuteScalar("SELECT PrimaryColorId FROM [dbo].[tblFlowers] WHERE FlowerId = " + ValueToSqlCommandText(flowerVarietyId)));
                    }
                    else
                    {
                        primaryColorId = -1;
                    }

                    DateTime DateCreated = DateTime.Now;

                    // A primary stem count of -1 falls back to the bunch's stem count.
                    if (PrimaryStemsPerBuch == -1)
                    {
                        PrimaryStemsPerBuch = stemsPerBunch;
                    }

                    // Save the ProducrionUnitsTracking Element:
                    productionUnitTrackingId = SaveProductionUnitTracking(command, -1, orderLineId, recipeId, orderLineProductId, totalBunches, useReasonId, SerialNumber, Composition, hardgoods, ProductionPlanningOrderLineId,
                        flowerTypeId, primaryColorId, PrimaryStemsPerBuch, ClassificationPrimaryFlowerId, flowerGradeId, MadeByEmployee, MadeByEmployeeRoleCode, user, creationDate);

                    // For Mixes Primary we need to Save ProductionUnitstrackingFlowers
                    if (flowerVarietyId != -2)
                    {

                        SaveProductionUnitsTrackingFlowers(command, productionUnitTrackingId, flowerTypeId, flowerGradeId,
                                                                        primaryColorId, flowerVarietyId, stemsPerBunch, DateCreated, Composition,
                                                                        hardgoodsSleeves, hardgoodsNonSleeves, manufactoring, ClassificationPrimaryFlowerId);
                    }
                    // Save the ProducrionUnitsTracking Element:
                    productionUnitTrackingId = SaveProductionUnitTracking(command, (productionUnitTrackingId), orderLineId, recipeId, orderLineProductId, totalBunches, useReasonId, SerialNumber, Composition,
                        hardgoods, ProductionPlanningOrderLineId, flowerTypeId, primaryColorId, PrimaryStemsPerBuch, flowerGradeId, ClassificationPrimaryFlowerId, MadeByEmployee, MadeByEmployeeRoleCode, user, creationDate);


                    if (!(string.IsNullOrEmpty(hardgoods)))
                    {
                        //Save the ProductionUnitsTrackingHardgoods Elements:
                        SaveProductionUnitsTrackingHardgoods(command, -1, productionUnitTrackingId, hardgoods);
                    }

                    // Update the BoxesProduced back in the tblOrderLines:
                    if (orderLineId != null)
                    {
                        if (!((int)orderLineId < 0))
                        {
                            UpdateOrderLineBoxesProduced((int)orderLineId, command);
                        }
                    }

                    // Update totalBunchesfromProductionUnitsTracking 
                    command.CommandType = CommandType.Text;
                    // This variable now holds today's unit total, read inside the item's
                    // transaction. After the loop it is the value from the last item that reached
                    // this point, or 0 if none did.
                    totalBunchesfromOrderLineProducts = (int)(ExecuteScalar("SELECT ISNULL(SUM(UNITS),0) " +
                                                                  " FROM [dbo].[tblProductionUnitsTracking] " +
                                                                  " WHERE CONVERT(Date,DateCreated,103) = CONVERT(Date,Getdate(),103)", command));
                    command.Transaction.Commit();

                    // Saved Serial Number:
                    noSaved[i] = noSaved[i].ToString().Replace("NoSaved", "Saved");
                    noSaved[i] = noSaved[i].ToString() + ";" + productionUnitTrackingId.ToString();
                }
            }
            catch (Exception)
            {
                // Any exception ends the whole batch: the current item is rolled back and the
                // exception is swallowed. Items already committed stay saved, and later items keep
                // NoSaved.
                command.Transaction?.Rollback();
            }
            finally
            {
                CloseCommand(command);
            }

            // The last element is the unit total, after the per-item status strings.
            noSaved.Add(totalBunchesfromOrderLineProducts.ToString());

            return noSaved;
        }

        /// <summary>
        /// The hardgoods string is a comma-separated list of Type_Id_Quantity entries, the same
        /// format GetDefaulHardgoods builds in its Hardgoods column. For example, "A_12_1,B_3_2"
        /// makes two procedure calls. Entries with fewer than three underscore parts, such as an
        /// empty entry after a trailing comma, are skipped, and any parts beyond the third are
        /// ignored.
        /// </summary>
        public void SaveProductionUnitsTrackingHardgoods(
                                                                                                IDbCommand command,
                                                                                                int? ProductionUnitTrackingHardgoodId,
                                                                                                int? ProductionUnitTrackingId,
                                                                                                string Hardgood)
        {
            string[] Hardgoods = Hardgood.Split(',');
            foreach (string HardgoodInfo in Hardgoods)
            {
                // Each entry adds a fresh set of parameters, so the previous entry's parameters
                // are cleared first.
                command.Parameters.Clear();

                command.CommandType = CommandType.StoredProcedure;

                SqlParameter sqlParameterProductionUnitTrackingHardgoodId = new SqlParameter("@ProductionUnitTrackingHardgoodId", SqlDbType.Int);
                // Every entry sends the same input id. Callers pass -1, and the output value is
                // not read.
                sqlParameterProductionUnitTrackingHardgoodId.Value = ProductionUnitTrackingHardgoodId;
                sqlParameterProductionUnitTrackingHardgoodId.Direction = ParameterDirection.InputOutput;
                command.Parameters.Add(sqlParameterProductionUnitTrackingHardgoodId);

                SqlParameter returnVal = new SqlParameter("@return_value", SqlDbType.Int);
                returnVal.Direction = ParameterDirection.ReturnValue;
                command.Parameters.Add(returnVal);

                string[] HardgoodInfoArray = HardgoodInfo.Split('_');
                if (HardgoodInfoArray.Count() > 2)
                {
                    command.Parameters.Add(new SqlParameter("@ProductionUnitTrackingId", ProductionUnitTrackingId));
                    command.Parameters.Add(new SqlParameter("@HardgoodType", HardgoodInfoArray[0].ToString()));
                    command.Parameters.Add(new SqlParameter("@HardgoodId ", HardgoodInfoArray[1].ToString()));
                    command.Parameters.Add(new SqlParameter("@QuantityPerBunch", HardgoodInfoArray[2].ToString()));

                    // The id, quantity and type are sent as strings taken from the split entry;
                    // any conversion to the procedure's parameter types happens on the server.
                    command.CommandText = "SaveProductionUnitsTrackingHardgoods";

                    command.ExecuteNonQuery();

                }
            }
        }


        private int SaveProductionUnitTracking(
                                                                            IDbCommand command,
                                                                            int? ProductionUnitTrackingId,
                                                                            int? orderLineId,
                                                                            int? recipeId,
                                                                            int? orderLineProductId,
                                                                            int? totalBunches,
                                                                            int? useReasonId,
                                                                            string SerialNumber,
                                                                            string Composition,
                                                                            string hardgoods,
                                                                            int? ProductionPlanningOrderLineId,
                                                                            int? PrimaryFlowerTypeId,
                                                                            int? PrimaryFlowerColorId,
                                                                            int? PrimaryStemsPerBunch,
                                                                            int? ClassificationPrimaryGradeId,
                                                                            int? PrimaryGradeId, int MadeByEmployee,
                                                                            int MadeByEmployeeRoleCode, string User, string creationDateString)
        {

            //Reset PrimaryColorId
            if (PrimaryFlowerColorId == -1)
            {
                // -1 means no color and is sent as a database NULL.
                PrimaryFlowerColorId = null;
            }

            command.CommandType = CommandType.StoredProcedure;
            // Parameters from the previous call on this reused command are removed before new ones
            // are added.
            command.Parameters.Clear();

            // Sent as -1 to create a row and as the returned id on the second call. The method's
            // result comes from the return value, not from this parameter.
            SqlParameter sqlParameterProductionUnitTrackingId = new SqlParameter("@ProductionUnitTrackingId", SqlDbType.Int);
            sqlParameterProductionUnitTrackingId.Value = ProductionUnitTrackingId;
            sqlParameterProductionUnitTrackingId.Direction = ParameterDirection.InputOutput;
            command.Parameters.Add(sqlParameterProductionUnitTrackingId);

            SqlParameter returnVal = new SqlParameter("@return_value", SqlDbType.Int);
            returnVal.Direction = ParameterDirection.ReturnValue;
            command.Parameters.Add(returnVal);

            SqlParameter sqlParameterOrderLineId = new SqlParameter("@OrderLineId", SqlDbType.Int);
            sqlParameterOrderLineId.Direction = ParameterDirection.Input;
            // Each nullable value is mapped to DBNull.Value explicitly, because a boxed null int?
            // is a null reference rather than SQL NULL.
            if (orderLineId == null)
            {
                sqlParameterOrderLineId.Value = DBNull.Value;
            }
            else
            {
                sqlParameterOrderLineId.Value = orderLineId;
            }
            command.Parameters.Add(sqlParameterOrderLineId);

            SqlParameter sqlParameterRecipeId = new SqlParameter("@RecipeId", SqlDbType.Int);
            sqlParameterRecipeId.Direction = ParameterDirection.Input;
            if (recipeId == null)
            {
                sqlParameterRecipeId.Value = DBNull.Value;
            }
            else
            {
                sqlParameterRecipeId.Value = recipeId;
            }
            command.Parameters.Add(sqlParameterRecipeId);


            SqlParameter sqlParameterOrderLineProductId = new SqlParameter("@OrderLineProductId", SqlDbType.Int);
            sqlParameterOrderLineProductId.Direction = ParameterDirection.Input;
            if (orderLineProductId == null)
            {
                sqlParameterOrderLineProductId.Value = DBNull.Value;
            }
            else
            {
                sqlParameterOrderLineProductId.Value = orderLineProductId;
            }
            command.Parameters.Add(sqlParameterOrderLineProductId);

            // These two use the constructor that infers the type from the value, and they are not
            // mapped to DBNull.
            command.Parameters.Add(new SqlParameter("@Units", totalBunches));
            command.Parameters.Add(new SqlParameter("@UsedReasonId", useReasonId));


            SqlParameter sqlParameterSerialNumberId = new SqlParameter("@SerialNumber", SqlDbType.NVarChar);
            sqlParameterSerialNumberId.Direction = ParameterDirection.Input;
            if (SerialNumber == null)
            {
                sqlParameterSerialNumberId.Value = DBNull.Value;
            }
            else
            {
                sqlParameterSerialNumberId.Value = SerialNumber;
            }
            command.Parameters.Add(sqlParameterSerialNumberId);


            // Only whether Composition and hardgoods are non-empty reaches the procedure, as two
            // bits.
            SqlParameter sqlParameterSecondaryFlowersCompositionDefined = new SqlParameter("@SecondaryFlowersCompositionDefined", SqlDbType.Bit);
            if (!(string.IsNullOrEmpty(Composition)))
            {
                sqlParameterSecondaryFlowersCompositionDefined.Value = true;
            }
            else
            {
                sqlParameterSecondaryFlowersCompositionDefined.Value = false;
            }
            command.Parameters.Add(sqlParameterSecondaryFlowersCompositionDefined);

            SqlParameter sqlParameterHardgoodCompositionDefined = new SqlParameter("@HardgoodsCompositionDefined", SqlDbType.Bit);
            if (!(string.IsNullOrEmpty(hardgoods)))
            {
                sqlParameterHardgoodCompositionDefined.Value = true;
            }
            else
            {
                sqlParameterHardgoodCompositionDefined.Value = false;
            }
            command.Parameters.Add(sqlParameterHardgoodCompositionDefined);


            SqlParameter sqlParameterProductionPlanningOrderLineId = new SqlParameter("@ProductionPlanningOrderLineId", SqlDbType.Int);
            sqlParameterProductionPlanningOrderLineId.Direction = ParameterDirection.Input;
            if (ProductionPlanningOrderLineId == null)
            {
                sqlParameterProductionPlanningOrderLineId.Value = DBNull.Value;
            }
            else
            {
                sqlParameterProductionPlanningOrderLineId.Value = ProductionPlanningOrderLineId;
            }
            command.Parameters.Add(sqlParameterProductionPlanningOrderLineId);

            SqlParameter sqlParameterPrimaryFlowerTypeId = new SqlParameter("@PrimaryFlowerTypeId", SqlDbType.Int);
            sqlParameterPrimaryFlowerTypeId.Direction = ParameterDirection.Input;
            if (PrimaryFlowerTypeId == null)
            {
                sqlParameterPrimaryFlowerTypeId.Value = DBNull.Value;
            }
            else
            {
                sqlParameterPrimaryFlowerTypeId.Value = PrimaryFlowerTypeId;
            }
            command.Parameters.Add(sqlParameterPrimaryFlowerTypeId);

            SqlParameter sqlParameterPrimaryColorId = new SqlParameter("@PrimaryFlowerColorId", SqlDbType.Int);
            sqlParameterPrimaryColorId.Direction = ParameterDirection.Input;
            if (PrimaryFlowerColorId == null)
            {
                sqlParameterPrimaryColorId.Value = DBNull.Value;
            }
            else
            {
                sqlParameterPrimaryColorId.Value = PrimaryFlowerColorId;
            }
            command.Parameters.Add(sqlParameterPrimaryColorId);

            SqlParameter sqlParameterPrimaryStemsPerBunch = new SqlParameter("@PrimaryStemsPerBunch", SqlDbType.Int);
            sqlParameterPrimaryStemsPerBunch.Direction = ParameterDirection.Input;
            if (PrimaryStemsPerBunch == null)
            {
                sqlParameterPrimaryStemsPerBunch.Value = DBNull.Value;
            }
            else
            {
                sqlParameterPrimaryStemsPerBunch.Value = PrimaryStemsPerBunch;
            }
            command.Parameters.Add(sqlParameterPrimaryStemsPerBunch);


            SqlParameter sqlClassificationPrimaryGradeId = new SqlParameter("@ClassificationPrimaryFlowerGradeId ", SqlDbType.Int);
            sqlClassificationPrimaryGradeId.Direction = ParameterDirection.Input;
            if (ClassificationPrimaryGradeId == null)
            {
                sqlClassificationPrimaryGradeId.Value = DBNull.Value;
            }
            else
            {
                sqlClassificationPrimaryGradeId.Value = ClassificationPrimaryGradeId;
            }
            command.Parameters.Add(sqlClassificationPrimaryGradeId);

            SqlParameter sqlPrimaryGradeId = new SqlParameter("@PrimaryFlowerGradeId ", SqlDbType.Int);
            sqlPrimaryGradeId.Direction = ParameterDirection.Input;
            if (PrimaryGradeId == null)
            {
                sqlPrimaryGradeId.Value = DBNull.Value;
            }
            else
            {
                sqlPrimaryGradeId.Value = PrimaryGradeId;
            }
            command.Parameters.Add(sqlPrimaryGradeId);


            SqlParameter sqlMadeByEmployee = new SqlParameter("@MadeByEmployeeId ", SqlDbType.Int);
            sqlMadeByEmployee.Direction = ParameterDirection.Input;
            sqlMadeByEmployee.Value = MadeByEmployee;
            command.Parameters.Add(sqlMadeByEmployee);

            SqlParameter sqlMadeByEmployeeRoleCode = new SqlParameter("@MadeByEmployeeRoleCode ", SqlDbType.Int);
            sqlMadeByEmployeeRoleCode.Direction = ParameterDirection.Input;
            sqlMadeByEmployeeRoleCode.Value = MadeByEmployeeRoleCode;
            command.Parameters.Add(sqlMadeByEmployeeRoleCode);

            SqlParameter sqlUser = new SqlParameter("@CreatedBy", SqlDbType.VarChar);
            sqlUser.Direction = ParameterDirection.Input;
            // The user and the creation date string go as VarChar. Online callers send an empty
            // creation date string, and offline callers send the stored one or an empty string.
            sqlUser.Value = User;
            command.Parameters.Add(sqlUser);

            SqlParameter SqlCreationDateString = new SqlParameter("@DateCreatedString", SqlDbType.VarChar);
            SqlCreationDateString.Direction = ParameterDirection.Input;
            SqlCreationDateString.Value = creationDateString;
            command.Parameters.Add(SqlCreationDateString);

            command.CommandText = "SaveProductionUnitTracking";
            command.ExecuteNonQuery();

            // The return value is parsed from text. An unset return value cannot be parsed and
            // throws, which rolls back the caller's transaction.
            return int.Parse(returnVal.Value.ToString());
        } //SaveProductionUnitTracking(*)

        /// <summary>
        /// Inserts one tblProductionUnitsTrackingFlowers row through the caller's command and
        /// transaction. The id is the tracking id returned by the first procedure call. IsPrimary
        /// is always sent as true, and DateCreated is the client-side time the caller captured.
        /// </summary>
        public void SaveProductionUnitsTrackingFlowers(
                                                                                       IDbCommand command,
                                                                                       int id,
                                                                                       int? flowerTypeId,
                                                                                       int? flowerGradeId,
                                                                                       int? flowerColorId,
                                                                                       int? flowerVarietyId,
                                                                                       int? stemsPerBunch,
                                                                                       DateTime dateTimeCreated,
                                                                                       string Composition,
                                                                                       string hardgoodsSleeves,
                                                                                       string hardgoodsNonSleeves,
                                                                                       string manufacturing, int? ClassificationFlowerGradeId)
        {
            // The previous procedure call left the command set to StoredProcedure, so it is
            // switched back to Text before the INSERT.
            command.CommandType = CommandType.Text;

            // Create the script:
            command.CommandText = ""
                                                + " INSERT INTO [dbo].[tblProductionUnitsTrackingFlowers] "
                                                + " ("
                                                + "  [ProductionUnitTrackingId], [FlowerTypeId], [FlowerGradeId], [FlowerColorId], [FlowerVarietyId], [StemsPerBunch], [IsPrimary], [DateCreated], [Composition], [hardgoodsSleeves], [hardgoodsNonSleeves], [manufacturing], [ClassificationFlowerGradeId]" + " )"
                                                + " VALUES" + " ("
                                                + ValueToSqlCommandText(id) + ","
                                                + ValueToSqlCommandText(flowerTypeId) + ","
                                                + ValueToSqlCommandText(flowerGradeId) + ","
                                                + ValueToSqlCommandText(flowerColorId) + ","
                                                + ValueToSqlCommandText(flowerVarietyId) + ","
                                                + ValueToSqlCommandText(stemsPerBunch) + ","
                                                + ValueToSqlCommandText(true) + "," + ValueToSqlCommandText(dateTimeCreated) + ","
                                                + ValueToSqlCommandText(Composition) + ","
                                                + ValueToSqlCommandText(hardgoodsSleeves) + ","
                                                + ValueToSqlCommandText(hardgoodsNonSleeves) + ","
                                                + ValueToSqlCommandText(manufacturing) + "," + ValueToSqlCommandText(ClassificationFlowerGradeId) 
                                                + ")";



            command.ExecuteNonQuery();

        }

        /// <summary>
        /// The new QuantityProduced is computed in C# from the value the caller read earlier. With
        /// int? arithmetic, a null on either side makes the sum null, so 40 + 5 writes 45 but null
        /// + 5 writes the rendering of null.
        /// </summary>
        public void UpdatetblOrderLinesProducts(IDbCommand command,
                                                                int? QuantityProduced,
                                                                int? totalBunches, int? orderLineProductId)
        {
            command.CommandType = CommandType.Text;
            command.CommandText = "" +
                                            " UPDATE [dbo].[tblOrderLinesProducts] " +
                                            "  set QuantityProduced = " + ValueToSqlCommandText(QuantityProduced + totalBunches) +
                                            " Where OrderLineProductId = " + ValueToSqlCommandText(orderLineProductId);
            command.ExecuteNonQuery();
        }
        /// <summary>
        /// Sets BoxesProduced to the sum of Units over all tracking rows of the order line, divided
        /// by that order line's Bunches column. A Bunches value of 0 makes SQL Server raise a
        /// divide-by-zero error, which ends in the caller's rollback. Callers run it after their
        /// inserts or deletes, so the sum reflects them.
        /// </summary>
        private void UpdateOrderLineBoxesProduced(int orderLineId, IDbCommand command)
        {
            command.CommandType = CommandType.Text;

            command.CommandText = " UPDATE [dbo].[tblOrderLines] " +
                                            " SET BoxesProduced = " +
                                            "         (SELECT ISNULL(SUM(Units),0) FROM [dbo].[tblProductionUnitsTracking] WHERE OrderLineId = " + ValueToSqlCommandText(orderLineId) +
                                            "         ) / Bunches" +
                                            " WHERE LineId = " + ValueToSqlCommandText(orderLineId);

            command.ExecuteNonQuery();
        }

        /// <summary>
        /// Removes one tracking unit and its flower rows in one transaction, then recomputes
        /// BoxesProduced for the order line it belonged to. The order line is read before the
        /// delete, while the row still exists.
        /// </summary>
        public void DeleteProductionUnitTracking(int productionUnitTrackingId)
        {
            IDbCommand command = null;

            try
            {
                command = CreateCommand();
                command.CommandType = CommandType.Text;
                if (command.Connection.State == ConnectionState.Closed)
                {
                    command.Connection.Open();
                }
                command.Transaction = command.Connection.BeginTransaction();

                // Get the needed information:
                int? orderLineId;

                try
                {
                    // isnull turns a missing order line into -1. Any failure of the lookup, such
                    // as an unknown tracking id, is caught and also gives -1, so the delete still
                    // runs and the recomputation is skipped.
                    orderLineId = (int)(ExecuteScalar("SELECT isnull(OrderLineId,-1) as OrderLineId FROM [dbo].[tblProductionUnitsTracking] WHERE ProductionUnitTrackingId = " + ValueToSqlCommandText(productionUnitTrackingId)));
                }
                catch
                {
                    orderLineId = -1;
                }

                // Warning: Always delete the ProductionUnitsTrackingFlowers first!!!
                command.CommandText = " DELETE FROM [dbo].[tblProductionUnitsTrackingFlowers] " + " WHERE ProductionUnitTrackingId = " + ValueToSqlCommandText(productionUnitTrackingId);

                command.ExecuteNonQuery();

                command.CommandText = " DELETE FROM [dbo].[tblProductionUnitsTracking] " + " WHERE ProductionUnitTrackingId = " + ValueToSqlCommandText(productionUnitTrackingId);

                // An unknown id deletes nothing here and raises no error.
                command.ExecuteNonQuery();

                // Update the BoxesProduced back in the tblOrderLines:
                if (orderLineId == null)
                {
                    orderLineId = -1;
                }
                // Recomputing after the deletes makes the sum exclude the removed unit.
                if ((int)orderLineId > -1)
                {
                    UpdateOrderLineBoxesProduced((int)orderLineId, command);
                }

                command.Transaction.Commit();
            }
            catch (Exception exc)
            {
                // If either delete or the recomputation fails, both deletes are undone and the
                // exception is rethrown.
                command.Transaction.Rollback();
                throw (exc);
            }
            finally
            {
                CloseCommand(command);
            }
        }

        /// <summary>
        /// Deletes the reception row and every inventory box carrying the barcode, in one
        /// transaction. Unlike the save's one-month duplicate check, the box delete has no date
        /// limit.
        /// </summary>
        public int DeleteHarvestReceptionItem(int HarvestReceptionItemId, string BarCode)
        {
            IDbCommand command = null;
            int rowsDeleted;
            try
            {
                command = CreateCommand();
                if (command.Connection.State == ConnectionState.Closed)
                {
                    command.Connection.Open();
                }
                command.Transaction = command.Connection.BeginTransaction();


                command.CommandText = " DELETE FROM [dbo].[tblFarmHarvestReceptions] " + " where FarmHarvestReceptionId = " + HarvestReceptionItemId;
                // This count is replaced by the next statement, so the method returns only the
                // number of inventory rows removed. For example, 1 reception and 3 boxes returns
                // 3.
                rowsDeleted = command.ExecuteNonQuery();
                command.CommandText = " Delete From tblFlowersInventory where ForeignBarCode = '" + EscapeSqlText(BarCode) + "'";
                rowsDeleted = command.ExecuteNonQuery();

                // Both deletes become permanent together, or are rolled back together in the
                // catch.
                command.Transaction.Commit();
            }
            catch (Exception exc)
            {
                command.Transaction.Rollback();
                throw (exc);
            }
            finally
            {
                CloseCommand(command);
            }

            return rowsDeleted;
        }

        /// <summary>
        /// Reports whether any tracking row already has this serial number. The argument is trimmed
        /// and the stored value has its trailing spaces trimmed, so " A1 " matches a stored "A1
        /// ". A null argument throws on Trim. No transaction is used.
        /// </summary>
        public bool IsBunchConsecutiveAlreadyUsed(string serialNumber)
        {
            IDbCommand command = null;
            bool result = false;

            try
            {
                command = CreateCommand();
                if (command.Connection.State == ConnectionState.Closed)
                {
                    command.Connection.Open();
                }
                // COUNT always returns one row, so flag is never null and the result is simply
                // count > 0.
                command.CommandText = " SELECT COUNT(*) FROM tblProductionUnitstracking WHERE RTRIM(SerialNumber) = '" + EscapeSqlText(serialNumber.Trim()) + "'";

                int? flag = (int?)command.ExecuteScalar();
                if (flag != null)
                {
                    if (flag > 0 && (flag != null))
                    {
                        result = true;
                    }
                }
            }
            catch (Exception exc)
            {
                throw (exc);
            }
            finally
            {
                CloseCommand(command);
            }
            return result;
        }

        /// <summary>
        /// Runs ValidateFarmHavestBarCode and returns its outputs as an object list in a fixed
        /// order. The order is: 0 the return value (BoxCount), 1 FarmHarvestBlockId, 2 BlockName, 3
        /// VarietyId, 4 Variety, 5 TypeId, 6 Type, 7 ItemsCount. Callers index into this list, so
        /// the order of the Add calls below must not change.
        /// </summary>
        public List<object> IsFarmsBoxCodeAlreadyUsed(string Barcode)
        {
            IDbCommand command = null;
            List<object> result = new List<object>();

            try
            {
                command = CreateCommand();
                if (command.Connection.State == ConnectionState.Closed)
                {
                    command.Connection.Open();
                }

                command.CommandText = "ValidateFarmHavestBarCode";
                command.CommandType = CommandType.StoredProcedure;

                SqlParameter Barcode1 = new SqlParameter("@Barcode", SqlDbType.VarChar);
                Barcode1.Value = Barcode;
                // With Size 12, ADO.NET truncates a longer input value to its first 12 characters
                // before sending it.
                Barcode1.Size = 12;
                command.Parameters.Add(Barcode1);

                SqlParameter BlockName = new SqlParameter("@BlockName", SqlDbType.VarChar);
                // Variable-length output parameters need a Size, or ADO.NET refuses to execute the
                // command. Values longer than the size come back cut off.
                BlockName.Size = 20;
                BlockName.Direction = ParameterDirection.Output;
                command.Parameters.Add(BlockName);

                SqlParameter FarmHarvestBlockId = new SqlParameter("@FarmHarvestBlockId", SqlDbType.Int);
                FarmHarvestBlockId.Direction = ParameterDirection.Output;
                command.Parameters.Add(FarmHarvestBlockId);

                SqlParameter VarietyId = new SqlParameter("@VarietyId", SqlDbType.Int);
                VarietyId.Direction = ParameterDirection.Output;
                command.Parameters.Add(VarietyId);

                SqlParameter Variety = new SqlParameter("@Variety", SqlDbType.VarChar);
                Variety.Size = 200;
                Variety.Direction = ParameterDirection.Output;
                command.Parameters.Add(Variety);

                SqlParameter TypeId = new SqlParameter("@TypeId", SqlDbType.Int);
                TypeId.Direction = ParameterDirection.Output;
                command.Parameters.Add(TypeId);

                SqlParameter Type = new SqlParameter("@Type", SqlDbType.VarChar);
                Type.Size = 200;
                Type.Direction = ParameterDirection.Output;
                command.Parameters.Add(Type);

                SqlParameter retval = new SqlParameter("@BoxCount", SqlDbType.SmallInt);
                retval.Direction = ParameterDirection.ReturnValue;
                command.Parameters.Add(retval);

                SqlParameter ItemsCount = new SqlParameter("@ItemsCount", SqlDbType.Int);
                ItemsCount.Direction = ParameterDirection.Output;
                command.Parameters.Add(ItemsCount);


                // Output and return parameters are only filled after execution. Any the procedure
                // leaves unset hold DBNull.
                command.ExecuteNonQuery();
                result.Add(retval.Value);
                result.Add(FarmHarvestBlockId.Value);
                result.Add(BlockName.Value);
                result.Add(VarietyId.Value);
                result.Add(Variety.Value);
                result.Add(TypeId.Value);
                result.Add(Type.Value);
                result.Add(ItemsCount.Value);

                return result;
            }
            catch (Exception exc)
            {
                throw (exc);
            }
            finally
            {
                CloseCommand(command);
            }
        }


        /// <summary>
        /// Reads BunchManufacturingMode from the first row of [Settings.Production]. A null table
        /// gives 0. An empty table makes Rows[0] throw IndexOutOfRangeException, and a NULL value
        /// makes the int cast throw InvalidCastException.
        /// </summary>
        public int GetBunchManufacturingMode()
        {
            // Create the SQL script:
            const string query = "" +

                " SELECT " +
                "   * " +
                " from " +
                "   [Settings.Production] ";

            try
            {
                DataTable dataTable = this.GetDataTable(query);
                if (dataTable != null)
                {
                    return (int)dataTable.Rows[0]["BunchManufacturingMode"];
                }
                return 0;

            }
            catch (Exception ex)
            {
                throw (ex);
            }
        }

        public DataView GetDefaulHardgoods()
        {
            // Code is built for display: VendorCode when there is one; otherwise Name (or Type if
            // Name is null) for the type 'Other'; otherwise Type. A space, the quantity and a
            // comma follow, so VendorCode V9 with quantity 2 gives "V9 2,". Hardgoods is
            // Type_Id_Quantity, for example "S_12_2", the format
            // SaveProductionUnitsTrackingHardgoods splits. Only customers with CustomerType 0
            // contribute, and DISTINCT removes duplicates across them.
            string query = " SELECT "
                                        + "   DISTINCT tblDefaultHardgoods.HardGoodId,tblDefaultHardgoods.Type, " +
                                            " RTRIM(CASE WHEN dbo.qryHardgoodItems.VendorCode IS null  " +
                                            " THEN " +
                                            " RTRIM(CASE WHEN dbo.qryHardgoodItems.Type = 'Other' " +
                                            "                   THEN  " +
                                            "                   isnull(dbo.qryHardgoodItems.Name,dbo.qryHardgoodItems.Type) " +
                                            "                    ELSE dbo.qryHardgoodItems.Type " +
                                            "                    END)" +
                                            "ELSE " +
                                            "  qryHardgoodItems.VendorCode " +
                                            "  END) + ' ' + Convert(varchar(3),tblDefaultHardgoods.Quantity) " +
                                            " + ','" +
                                            " Code," +
                                            " tblDefaultHardgoods.Type +'_'+ Convert(varchar(20), tblDefaultHardgoods.HardGoodId) +'_'+ Convert(varchar(3), tblDefaultHardgoods.Quantity) Hardgoods " +
                                            " FROM tblDefaultHardgoods" +
                                            " INNER JOIN qryHardgoodItems " +
                                            " ON tblDefaultHardgoods.HardgoodId=qryHardgoodItems.HardgoodId" +
                                            " AND tblDefaultHardgoods.Type=qryHardgoodItems.Type" +
                                            "  INNER JOIN tblCustomers " +
                                            "  ON tblCustomers.CustomerId=tblDefaultHardgoods.CustomerId" +
                                            "  AND  tblCustomers.CustomerType=0";
            return BuildDataView(query);
        }

        public DataView GetFlowerVarietyFromHarvestZone(string IntegrationCode)
        {
            // The match is on the IntegrationCode text, so "007" and "7" differ here, unlike in
            // GetFarmHarvestZone. TOP 1 without ORDER BY returns whichever matching row the server
            // reads first.
            string query = " SELECT TOP 1  " +
                                        " dbo.GetEntityCode('FlowerVariety', FlowerId, 'GR', 'UK') AS FlowerVariety_GR_UK " +
                                        " FROM dbo.qryFarmHarvestZone " +
                                        " WHERE IntegrationCode='" + EscapeSqlText(IntegrationCode) + "'";
            return BuildDataView(query);
        }

        public DataView GetBlocksAndVarieties()
        {
            // The left join with IS NULL keeps only inventory items of a harvest zone that have no
            // tblFlowersInventory row yet, that is, items not yet received.
            string query = " SELECT " +
                                        " FarmHarvestBlockId,BlockCode, " +
                                        " FlowerVarietyId,Variety, TypeId, FlowerType, "
                                        + " dbo.GetEntityCode('FlowerVariety', FlowerId, 'GR', 'UK') FlowerVarietyCode, "
                                        + " tblInventoryItems.Identifier,tblInventoryItems.InventoryItemId" +
                                        " FROM qryFarmHarvestZone " +
                                        " INNER JOIN tblFarmHarvestInventoryItems ON qryFarmHarvestZone.farmHarvestZoneId = tblFarmHarvestInventoryItems.farmHarvestZoneId " +
                                        " INNER JOIN tblInventoryItems ON tblFarmHarvestInventoryItems.InventoryItemId = tblInventoryItems.InventoryItemId LEFT OUTER JOIN" + "       tblFlowersInventory ON  " +
                                        "  tblFarmHarvestInventoryItems.InventoryItemId =  tblFlowersInventory.InventoryItemId  " +
                                        "  WHERE  tblFlowersInventory.InventoryItemId IS NULL";
            return BuildDataView(query);
        }

        /// <summary>
        /// Runs the same unreceived-items query as GetBlocksAndVarieties, but returns each row as
        /// one string of eight fields. The fields are: block id; block code; variety id; variety;
        /// type id; flower type; identifier; inventory item id. FlowerVarietyCode is selected but
        /// not included in the string.
        /// </summary>
        public List<string> GetBlocksAndVarietiesString()
        {
            SqlConnection sqlConnection = new SqlConnection(connectionString);
            SqlCommand cmd = new SqlCommand();
            SqlDataReader reader = null;
            List<string> resultList = new List<string>();
            // The connection is opened before the try, so a failure to open propagates straight to
            // the caller.
            sqlConnection.Open();
            cmd.Connection = sqlConnection;
            StringBuilder sb = new StringBuilder("");
            try
            {
                // Create the SQL script:
                cmd.CommandText = " SELECT " +
                                            " FarmHarvestBlockId,BlockCode, " +
                                            " FlowerVarietyId,Variety, TypeId, FlowerType, "
                                            + "dbo.GetEntityCode('FlowerVariety', FlowerId, 'GR', 'UK') FlowerVarietyCode, "
                                            + " tblInventoryItems.Identifier,tblInventoryItems.InventoryItemId" +
                                            " FROM qryFarmHarvestZone " +
                                            " INNER JOIN tblFarmHarvestInventoryItems ON qryFarmHarvestZone.farmHarvestZoneId = tblFarmHarvestInventoryItems.farmHarvestZoneId " +
                                            " INNER JOIN tblInventoryItems ON tblFarmHarvestInventoryItems.InventoryItemId = tblInventoryItems.InventoryItemId " +
                                            "        LEFT OUTER JOIN tblFlowersInventory ON "
                                            + " tblFarmHarvestInventoryItems.InventoryItemId =  tblFlowersInventory.InventoryItemId  " +
                                            "  WHERE  tblFlowersInventory.InventoryItemId IS NULL";

                reader = cmd.ExecuteReader();
                while (reader.Read())
                {
                    // The builder is cleared for every row, so each list entry holds exactly one
                    // row.
                    sb.Clear();
                    sb.Append(reader["FarmHarvestBlockId"].ToString() + ";" + reader["BlockCode"] + ";" + reader["FlowerVarietyId"] + ";" + reader["Variety"].ToString()
                                    + ";" + reader["TypeId"] + ";" + reader["FlowerType"] + ";" + reader["Identifier"].ToString() + ";" + reader["InventoryItemId"].ToString());
                    resultList.Add(sb.ToString());
                }
            }
            catch (Exception exc)
            {
                throw (exc);
            }
            finally
            {
                if (!(reader.IsClosed))
                {
                    reader.Close();
                }
                // The connection is closed in finally, whether the read finished or threw.
                sqlConnection.Close();
                cmd.Dispose();
            }
            return resultList;
        }

        public DataView GetReceptionBarcodesSaved()
        {
            // Returns foreign barcodes of inventory rows created in the last 24 hours (now minus
            // one day, time included). Only rows linked to a farm harvest inventory item and with
            // a non-null barcode are returned.
            string query = " SELECT "
                                        + "  ForeignBarcode FROM tblFlowersInventory " +
                                        "   INNER JOIN " +
                                        " tblFarmHarvestInventoryItems " +
                                        " ON tblFlowersInventory.inventoryItemId = tblFarmHarvestInventoryItems.inventoryItemId" +
                                        "   WHERE tblFlowersInventory.DateCreated >= DATEADD (day, -1, GETDATE()) " +
                                        " AND  ForeignBarcode is not null ";
            return BuildDataView(query);
        }

        public DataView GetFlowerStorageZones()
        {
            // Returns every column and row of the storage zone table.
            string query = " SELECT "
                                        + "  * FROM tblpostharvestReceptionFlowerStoragezones";
            return BuildDataView(query);
        }

        public DataView GetSettingsInventory()
        {
            // Returns the whole settings row set, including the FlowersInventoryBoxId counter the
            // reception saves read and update.
            string query = " SELECT "
                                        + "  * FROM [Settings.Inventory]";
            return BuildDataView(query);
        }

        /// <summary>
        /// Replays receptions captured offline, each in its own transaction, and returns one status
        /// per non-empty item: "barcode;Saved", "barcode;AlreadySaved" or "barcode;NoSaved". A
        /// failing item is rolled back and logged through SaveEventLogItem, and the loop carries on
        /// with the next item. This differs from the online save, where the failure reaches the
        /// caller.
        /// </summary>
        public List<object> SaveFlowerRecepcionFromOffLineMode(List<string> items)
        {
            int flag = 0;
            string processing = "";
            int? parsedData;
            int bunchesOrigin;
            int stemsPerBunch;
            string companyId;
            string userName;
            string employeeId;
            DateTime arrivalDate;
            int bunchesPerBox;
            int boxesCount;
            int processedCount;
            string boxSizeCode;
            string farmHarvestBlockId;
            double? gramsPerBox;
            double? gramsPerBunch;
            string receptionBy;
            List<object> resultList = new List<object>();
            int FarmHarvestReceptionId;
            string creationDateString = "";
            Guid inventoryItemId = System.Guid.Empty;

            // The first pass marks every non-empty item "barcode;NoSaved", with the barcode taken
            // from field 1. Only successful or duplicate items are re-marked later.
            foreach (string i in items)
            {
                if (!string.IsNullOrEmpty(i.ToString()))
                {
                    string[] dataSplit = i.Split(';');
                    processing = dataSplit[1];
                    resultList.Add(processing + ";" + "NoSaved");
                }
            }


            for (int z = 0; z < items.Count; z++)
            {

                // Each item gets a fresh command and transaction, so a rollback affects only the
                // item being processed.
                IDbCommand command = CreateCommand();
                if (command.Connection.State == ConnectionState.Closed)
                {
                    command.Connection.Open();
                }
                command.Transaction = command.Connection.BeginTransaction();

                try
                {

                    if (!string.IsNullOrEmpty(items[z].ToString()))
                    {
                        string[] data = items[z].Split(';');
                        // The fields are: 0 entry mode, 1 barcode, 2 bunchesOrigin, 3 company, 4
                        // user, 5 variety id, 6 employee, 7 arrival date, 8 stems per bunch, 9
                        // bunches per box, 10 boxes, 11 box size, 12 block, 13 grams per box, 14
                        // grams per bunch, 15 received by. A 19-field item also has 16 creation
                        // date text and 17 inventory item Guid.
                        flag = int.Parse(data[0]);
                        processing = data[1];
                        bunchesOrigin = int.Parse(data[2]);
                        companyId = data[3];
                        userName = data[4];
                        parsedData = int.Parse(data[5]);
                        employeeId = data[6];
                        // The arrival date is read by position: year from characters 0 to 3, month
                        // from 5 and 6, day from 8 and 9, so field 7 must start with a yyyy?MM?dd
                        // layout. The time part is ignored.
                        arrivalDate = new DateTime(Int32.Parse(data[7].Substring(0, 4)), Int32.Parse(data[7].Substring(5, 2)), Int32.Parse(data[7].Substring(8, 2)));
                        stemsPerBunch = int.Parse(data[8]);
                        bunchesPerBox = int.Parse(data[9]);
                        boxesCount = int.Parse(data[10]);
                        boxSizeCode = data[11];
                        farmHarvestBlockId = data[12];
                        // An empty grams-per-box field becomes null. Grams per bunch has no such
                        // fallback, so an empty field throws, and the item is logged and left
                        // NoSaved.
                        if (data[13].Length > 0)
                        {
                            gramsPerBox = double.Parse(data[13]);
                        }
                        else
                        {
                            gramsPerBox = null;
                        }
                        gramsPerBunch = double.Parse(data[14]);
                        receptionBy = data[15];
                        // Only a 19-field item supplies its own creation date and inventory item
                        // id.
                        if (data.Length == 19)
                        {
                            creationDateString = data[16];
                            inventoryItemId = new Guid(data[17]);
                        }
                        else
                        {
                            // The fallback creation date is yyyy-MM-dd with two-digit month and
                            // day, followed by hour and minute without padding. For example, 9
                            // hours and 5 minutes give "9:5".
                            creationDateString = DateTime.Now.Year.ToString() + "-" + DateTime.Now.Month.ToString("#00") + "-" + DateTime.Now.Day.ToString("#00") + " " + DateTime.Now.Hour + ":" + DateTime.Now.Minute;
                        }

                        // A barcode already stored within the last month is marked AlreadySaved.
                        // Its empty transaction is rolled back and the loop moves on without an
                        // insert.
                        command.CommandText = " Select * from  tblFlowersInventory " +
                                                     " WHERE ForeignBarcode = '" + EscapeSqlText(processing) + "' AND " +
                                                     "  DATEADD(MONTH,-1,GETDATE()) < DateCreated";
                        object objBarcode = command.ExecuteScalar();
                        if (objBarcode != null)
                        {
                            resultList[z] = resultList[z].ToString().Replace("NoSaved", "AlreadySaved");
                            command.Transaction.Rollback();
                            continue;
                        }


                        // The offline insert has no FarmHarvestZoneId column. Both ReceptionDate
                        // and DateCreated receive the creation date text, not the arrival date.
                        command.CommandText = ""
                                                    + " INSERT INTO [dbo].[tblFarmHarvestReceptions] ("
                                                        + "  [FlowerVarietyId],"
                                                        + " [EmployeeId],"
                                                        + " [ReceptionDate],"
                                                        + " [StemsPerBunch],"
                                                        + " [BunchesPerBox],"
                                                        + " [Boxes],"
                                                        + " [FarmHarvestReceptionPackCode],"
                                                        + " [FarmHarvestBlockId],"
                                                        + " [GramsPerBox],"
                                                        + " [DateCreated],"
                                                        + " [GramsPerBunch],"
                                                        + " [ReceptionBy]"
                                                    + " )"
                                                    + " VALUES"
                                                    + " ("
                                                        + ValueToSqlCommandText(parsedData) + ","
                                                        + ValueToSqlCommandText(employeeId) + ","
                                                        + ValueToSqlCommandText(creationDateString) + ","
                                                        + ValueToSqlCommandText(stemsPerBunch) + ","
                                                        + ValueToSqlCommandText(bunchesPerBox) + ","
                                                        + ValueToSqlCommandText(boxesCount) + ","
                                                        + ValueToSqlCommandText(boxSizeCode) + ","
                                                        + ValueToSqlCommandText(farmHarvestBlockId)
                                                        + "," + ValueToSqlCommandText(gramsPerBox) + ","
                                                        + ValueToSqlCommandText(creationDateString) + ","
                                                        + ValueToSqlCommandText(gramsPerBunch) + ","
                                                        + ValueToSqlCommandText(receptionBy)

                                                    + ") "
                                                    + ""
                                                    + " SELECT @@Identity";

                        // The batch ends with SELECT @@Identity, so the scalar is the new
                        // reception id.
                        FarmHarvestReceptionId = int.Parse(command.ExecuteScalar().ToString());

                        command.CommandText = " SELECT FlowersInventoryBoxId from [Settings.Inventory]   ";
                        // Box numbering starts from the stored counter. Here it is increased
                        // before every insert, so a counter of 100 and 2 boxes give ids 101 and
                        // 102, and 102 is written back.
                        int boxId = int.Parse(command.ExecuteScalar().ToString());

                        //Old EntryMode : Boxes and BoxCode come from html from recieveHarvest
                        //EntryMode : General :  Boxes and Boxcode come from Office
                        if ((flag == 0) && (boxesCount > 1))
                        {
                            throw new Exception("PostHarvestDataAccess.InsertFlowersInventoryBox Exception. You cannot insert multiples boxes at the same time.");
                        }

                        for (processedCount = 1; processedCount <= boxesCount; processedCount++)
                        {
                            boxId = boxId + 1; //Count from [Settings.Inventory]
                            // bunchesOrigin fills both the zoneId slot and the FarmHarvestZoneId
                            // slot. No dumping reason is passed, so each box is stored as inside,
                            // and a count of 1 is passed for every box.
                            InsertFlowersInventoryReceptionBox(boxId, processing, FarmHarvestReceptionId, bunchesOrigin,
                                                                                         companyId, userName, null, parsedData, bunchesOrigin, employeeId,
                                                                                         arrivalDate, stemsPerBunch, bunchesPerBox, 1, boxSizeCode, farmHarvestBlockId, gramsPerBox, creationDateString, inventoryItemId, command);
                        }
                        // The item is marked Saved before the counter update and the commit.
                        resultList[z] = resultList[z].ToString().Replace("NoSaved", "Saved");

                        // The counter in the settings row with Id = 0 is updated only when at
                        // least one box was numbered.
                        if (boxesCount > 0)
                        {
                            command.CommandText = " UPDATE [Settings.Inventory] SET FlowersInventoryBoxId = " + boxId.ToString();
                            command.CommandText += " WHERE Id = 0";
                            command.ExecuteNonQuery();
                        }



                        command.Transaction.Commit();

                    }
                }
                catch (Exception exc)
                {
                    // Only the failing item's transaction is undone; earlier items are already
                    // committed.
                    command.Transaction.Rollback();
                    // The log entry uses event type 3, fixed category, source and entity texts,
                    // the item's barcode as the value, and the exception message.
                    SaveEventLogItem(3, "Recepcion", "Escaneo Cajas", "BarCode", processing, exc.Message);
                }
                finally
                {
                    CloseCommand(command);
                }
            }
            return resultList;
        }

        /// <summary>
        /// Writes one tblEventLogItems row on its own command, outside the caller's transaction, so
        /// the entry survives the caller's rollback. Every text value is escaped, the user is the
        /// literal 'Touch Screen' and the recipient id is 1.
        /// </summary>
        protected void SaveEventLogItem(int eventType, string category, string source, string entity, string value, string message)
        {
            // Getting and opening the command happen before the try, so a failure there still
            // reaches the caller.
            IDbCommand cmd = CreateCommand();
            if (cmd.Connection.State == ConnectionState.Closed)
            {
                cmd.Connection.Open();
            }

            try
            {
                // LogDateTime comes from the server's GETDATE(), not from the client.
                cmd.CommandText = "INSERT INTO tblEventLogItems (EventLogRecipientId,EventType,LogDateTime,[User],Category,Source,Entity,Value,Message) VALUES (1," + eventType.ToString() + ", GETDATE(), 'Touch Screen', '" + EscapeSqlText(category) + "', '" + EscapeSqlText(source) + "', '" + EscapeSqlText(entity) + "','" + EscapeSqlText(value) + "','" + EscapeSqlText(message) + "')";
                cmd.ExecuteNonQuery();
            }
            catch
            {
            }
            finally
            {
                // The command is closed whether or not the insert worked.
                CloseCommand(cmd);
            }

        } //SaveEventLogItem(*)

        /// <summary>
        /// Returns the serial numbers of tracking rows created in the last 24 hours (now minus one
        /// day, time included), skipping NULL serials.
        /// </summary>
        public DataView GetProductionBarcodesSaved()
        {
            string query = " SELECT "
                                        + "  SerialNumber " +
                                        "  FROM tblProductionUnitstracking " +
                                        "  WHERE DateCreated >= DATEADD (day, -1, GETDATE()) " +
                                        "  AND SerialNumber IS NOT NULL ";
            return BuildDataView(query);
        }

        #endregion		 
        #endregion

    }

}
