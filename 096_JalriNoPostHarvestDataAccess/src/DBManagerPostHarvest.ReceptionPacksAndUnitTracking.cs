/*
 * Reads and writes post-harvest records: packing definitions per flower variety and reception pack
 * code, lookup lists returned as DataViews, production unit tracking rows, and flower downgrades
 * with their quality issues. Most read methods build SQL text and pass it to BuildDataView,
 * GetScalar or a SqlDataReader, then map the rows to entities. Each public write method that does
 * not take a command gets a command with an open connection and starts one transaction. It runs
 * all its statements through that command, then commits, or rolls back and rethrows on an
 * exception. UpdateOrderLineBoxesProduced and the command-taking SavePostHarvestFlowersDowngrade
 * overload run inside their caller's transaction. New keys come from SELECT @@IDENTITY on the same
 * command right after the insert and are written back onto the entity.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Linq;

using GalviNor.Core.Data;
using DataView = GalviNor.Core.Data.DataView;

using JalriNo.Common.DataAccess;

using JalriNo.PostHarvest.BusinessEntities;

namespace JalriNo.PostHarvest.DataAccess
{
    public partial class DBManagerPostHarvest : DBManagerCommon
    {
        #region FarmHarvestReceptionPack

        /// <summary>
        /// Vigencia: 22/02/2010
        /// Obtiene la Presentación de Planta pasando por Parámetro el Tipo y la Variedad. 
        /// </summary>
        /// <param name="boxSizeCode"></param>
        /// <param name="flowerTypeId"></param>
        /// <param name="flowerVarietyId"></param>
        /// <returns></returns>
        public List<FarmHarvestReceptionProductPacking> GetFarmHarvestReceptionProductPackages(string boxSizeCode, int flowerTypeId, int flowerVarietyId)
        {
            SqlCommand commandSelect = new SqlCommand();
            SqlDataReader reader = null;

            List<FarmHarvestReceptionProductPacking> farmHarvestReceptionProductPackings = new List<FarmHarvestReceptionProductPacking>();

            // The connection is opened before the try block, so a failure to open it throws
            // straight to the caller without reaching the finally cleanup.
            commandSelect.Connection = new SqlConnection(this.ConnString);
            commandSelect.Connection.Open();
            try
            {
                // The packing columns come from tblFarmHarvestReceptionProductPacking.*, and
                // LoadFarmHarvestReceptionProductPacking reads them by name, so that table must
                // keep those column names.
                commandSelect.CommandText = " SELECT  qryFlowers.FlowerId, qryFlowers.TypeId, qryFlowers.Variety, qryFlowers.FlowerType, qryFlowers.PrimaryColor, ";
                commandSelect.CommandText += " tblFarmHarvestReceptionProductPacking.* ";
                commandSelect.CommandText += " FROM qryFlowers RIGHT OUTER JOIN ";
                commandSelect.CommandText += " tblFarmHarvestReceptionProductPacking ON qryFlowers.FlowerId = tblFarmHarvestReceptionProductPacking.FlowerVarietyId ";
                // The WHERE clause filters on qryFlowers columns, so only packing rows with a
                // matching flower survive even though the join is a right outer join.
                commandSelect.CommandText += " WHERE qryFlowers.TypeId = " + flowerTypeId.ToString() + " AND FarmHarvestReceptionPackCode = @FarmHarvestReceptionPackCode";
                commandSelect.CommandText += " AND FlowerId = " + flowerVarietyId.ToString();
                // Only the pack code goes in as a parameter; calling ToString on a null
                // boxSizeCode throws before the query runs.
                commandSelect.Parameters.AddWithValue("@FarmHarvestReceptionPackCode", boxSizeCode.ToString());

                reader = commandSelect.ExecuteReader();
                while (reader.Read())
                {
                    farmHarvestReceptionProductPackings.Add(LoadFarmHarvestReceptionProductPacking(reader));
                }
            }
            catch (Exception exc)
            {
                throw exc;
            }
            finally
            {
                // The reader is closed before the connection, and the check skips it when
                // ExecuteReader failed and left it null.
                if ((reader != null) && (!reader.IsClosed))
                    reader.Close();

                commandSelect.Connection.Close();
                commandSelect.Connection.Dispose();
                commandSelect.Dispose();
            }
            // With no matching rows, the caller gets an empty list rather than null.
            return farmHarvestReceptionProductPackings;
        }

        public FarmHarvestReceptionProductPacking LoadFarmHarvestReceptionProductPacking(SqlDataReader reader)
        {
            // Maps one row of the current reader position and does not advance the reader; the
            // caller drives Read.
            FarmHarvestReceptionProductPacking farmHarvestReceptionProductPacking = new FarmHarvestReceptionProductPacking();

            // These columns are cast directly, so a DBNull in any of them throws
            // InvalidCastException; only DateModified and ModifiedBy are allowed to be null.
            farmHarvestReceptionProductPacking.Id = (Int32)reader["FarmHarvestReceptionProductPackingId"];
            farmHarvestReceptionProductPacking.FlowerVarietyId = (Int32)reader["FlowerVarietyId"];
            farmHarvestReceptionProductPacking.FarmHarvestReceptionPackCode = (string)reader["FarmHarvestReceptionPackCode"];
            farmHarvestReceptionProductPacking.PackUnit = (Int32)reader["PackUnit"];
            farmHarvestReceptionProductPacking.UnitsPerBox = (Int32)reader["UnitsPerBox"];

            farmHarvestReceptionProductPacking.CreationDate = (DateTime)reader["DateCreated"];
            farmHarvestReceptionProductPacking.CreatedBy = (string)reader["CreatedBy"];

            // A null DateModified or ModifiedBy leaves the entity's default value in place.
            if (reader["DateModified"] != DBNull.Value)
            {
                farmHarvestReceptionProductPacking.DateModified = (DateTime)reader["DateModified"];
            }

            if (reader["ModifiedBy"] != DBNull.Value)
            {
                farmHarvestReceptionProductPacking.ModifiedBy = (string)reader["ModifiedBy"];
            }

            farmHarvestReceptionProductPacking.IsBuiltIn = (Boolean)reader["IsBuiltIn"];

            return farmHarvestReceptionProductPacking;
        }

        /// <summary>
        /// Saves the whole list in one transaction, so one failing item undoes every insert and
        /// update before it. The same list is returned with new Ids filled in.
        /// </summary>
        public List<FarmHarvestReceptionProductPacking> SaveFarmHarvestReceptionProductPacking(List<FarmHarvestReceptionProductPacking> farmHarvestReceptionProductPackages)
        {
            SqlCommand command = new SqlCommand();
            command.Connection = new SqlConnection(this.ConnString);

            command.Connection.Open();

            int UnitsPerBoxOld = 0;
            int PackUnit = 0;

            try
            {
                // The transaction is set on the command once, and each statement below reuses that
                // command, so all of them join it.
                command.Transaction = command.Connection.BeginTransaction();

                foreach (FarmHarvestReceptionProductPacking farmHarvestReceptionProductPack in farmHarvestReceptionProductPackages)
                {
                    // An Id of -1 marks an entity not yet stored; any other Id is treated as an
                    // existing row to update.
                    if (farmHarvestReceptionProductPack.Id == -1)
                    {
                        // A new item is inserted only if it carries data. For example, UnitsPerBox
                        // 0 with PackUnit -1 is skipped and keeps Id -1, while UnitsPerBox 0 with
                        // PackUnit 5 is inserted.
                        if ((farmHarvestReceptionProductPack.UnitsPerBox > 0) || (farmHarvestReceptionProductPack.PackUnit != -1))
                        {
                            command.CommandText = " INSERT INTO [dbo].[tblFarmHarvestReceptionProductPacking] (  [FlowerVarietyId], [FarmHarvestReceptionPackCode], [PackUnit], [UnitsPerBox], [DateCreated], [CreatedBy], [IsBuiltIn]  ) VALUES ( " + DBManagerCommon.FormatSQLString(farmHarvestReceptionProductPack.FlowerVarietyId) + "," + DBManagerCommon.FormatSQLString(farmHarvestReceptionProductPack.FarmHarvestReceptionPackCode) + "," + DBManagerCommon.FormatSQLString(farmHarvestReceptionProductPack.PackUnit) + "," + DBManagerCommon.FormatSQLString(farmHarvestReceptionProductPack.UnitsPerBox) + ",GETDATE()," + DBManagerCommon.FormatSQLString(farmHarvestReceptionProductPack.CreatedBy) + "," + DBManagerCommon.FormatSQLString(farmHarvestReceptionProductPack.IsBuiltIn) + ")";
                            command.ExecuteNonQuery();

                            // Run on the same connection and transaction right after the insert,
                            // so it returns the key just generated; it is parsed through ToString
                            // because the value comes back as a numeric type.
                            command.CommandText = "SELECT @@IDENTITY";
                            farmHarvestReceptionProductPack.Id = int.Parse(command.ExecuteScalar().ToString());
                        }
                    }
                    else
                    {
                        // If no row has this Id, ExecuteScalar returns null and ToString throws,
                        // which rolls back the whole batch.
                        command.CommandText = " SELECT UnitsPerBox FROM  tblFarmHarvestReceptionProductPacking WHERE FarmHarvestReceptionProductPackingId = " + farmHarvestReceptionProductPack.Id.ToString();
                        UnitsPerBoxOld = int.Parse(command.ExecuteScalar().ToString());

                        command.CommandText = " SELECT packUnit FROM  tblFarmHarvestReceptionProductPacking WHERE FarmHarvestReceptionProductPackingId = " + farmHarvestReceptionProductPack.Id.ToString();
                        PackUnit = int.Parse(command.ExecuteScalar().ToString());

                        // The entity's CreatedBy is written as ModifiedBy, and the row's creation
                        // fields are left unchanged.
                        command.CommandText = " UPDATE tblFarmHarvestReceptionProductPacking " +
                                              " SET UnitsPerBox = " + DBManagerCommon.FormatSQLString(farmHarvestReceptionProductPack.UnitsPerBox) +
                                                 ", PackUnit = " + DBManagerCommon.FormatSQLString(farmHarvestReceptionProductPack.PackUnit) +
                                                 ", DateModified = GETDATE()" +
                                                 ", ModifiedBy = " + DBManagerCommon.FormatSQLString(farmHarvestReceptionProductPack.CreatedBy) +
                                                 ", IsBuiltIn = " + DBManagerCommon.FormatSQLString(farmHarvestReceptionProductPack.IsBuiltIn) +
                                              " WHERE FarmHarvestReceptionProductPackingId = " + DBManagerCommon.FormatSQLString(farmHarvestReceptionProductPack.Id);

                        command.ExecuteNonQuery();
                    }
                }

                command.Transaction.Commit();
            }
            catch (Exception exc)
            {
                // Rollback runs before the rethrow, so the caller sees the error with nothing from
                // the batch persisted.
                command.Transaction.Rollback();
                throw exc;
            }
            finally
            {
                command.Connection.Close();
                command.Connection.Dispose();
                command.Dispose();
            }
            // The Ids of inserted items have been updated in place on the caller's own objects.
            return farmHarvestReceptionProductPackages;
        }
        #endregion

        #region FarmHarvestReception

        public decimal GetFarmHarvestVarietyGramsAverage(DateTime ReferenceDate, int VarietyId)
        {
            // Cálculo del Promedio de Gramaje para los últimos 7 días.
            string sql = " SELECT ISNULL(AVG(GramsPerBox),0) FROM  tblFarmHarvestReceptions ";
            // BETWEEN includes both ends. A reference of noon on day 10 covers noon on day 3
            // through noon on day 10. ISNULL turns "no rows" into 0 instead of NULL.
            sql += " WHERE GramsPerBox  IS NOT NULL AND receptionDate BETWEEN  " + DBManagerCommon.FormatSQLString(ReferenceDate.AddDays(-7)) + " AND " + DBManagerCommon.FormatSQLString(ReferenceDate);
            sql += " AND FlowerVarietyId =" + DBManagerCommon.FormatSQLString(VarietyId);

            // The cast unboxes the scalar, so it must come back as a decimal; any other boxed type
            // throws InvalidCastException.
            return (decimal)GetScalar(sql);
        }

        public DataView GetFlowerTypes()
        {
            string sql = " SELECT Name, TypeId FROM dbo.tblFlowerTypes WHERE Active = 1 ORDER BY Name ASC ";

            return BuildDataView(sql);
        }

        public DataView GetFlowerGrades()
        {
            // Nemonic and BarCodeId are looked up per grade as scalar subqueries, picking the code
            // whose code type is NEM or BAR under the GR standard. Each is NULL when no code row
            // matches. Only grades of active flower types are listed.
            string sql = " SELECT TypeId, GradeId, Grade, Type, " +
                         "   Nemonic = (SELECT Code FROM dbo.tblFlowerGradesCodes WHERE FlowerGradeId = dbo.qryFlowerTypesAndGrades.GradeId " +
                         "                AND CodeTypeId IN (SELECT CodeTypeId FROM dbo.tblCodeTypes WHERE Code = 'NEM' " +
                         "                AND StandardId IN (SELECT StandardId FROM dbo.tblStandards WHERE Code = 'GR') " +
                         "                )" +
                         "              ), " +
                         "   BarCodeId = (SELECT Code FROM dbo.tblFlowerGradesCodes WHERE FlowerGradeId = dbo.qryFlowerTypesAndGrades.GradeId " +
                         "                AND CodeTypeId IN (SELECT CodeTypeId FROM dbo.tblCodeTypes WHERE Code = 'BAR' " +
                         "                AND StandardId IN (SELECT StandardId FROM dbo.tblStandards WHERE Code = 'GR') " +
                         "                )" +
                         "              ) " +
                         " FROM dbo.qryFlowerTypesAndGrades " +
                         " WHERE TypeId IN (SELECT TypeId FROM dbo.tblFlowerTypes WHERE Active = 1) " +
                         " ORDER BY Type ASC, Grade ASC";

            return BuildDataView(sql);
        }

        public DataView GetFlowerColors()
        {
            // Colors are limited to active flower types, the same filter used for grades.
            string sql = " SELECT TypeId, ColorId, Color, Type FROM dbo.qryFlowerTypesAndColors " +
                         " WHERE TypeId IN (SELECT TypeId FROM dbo.tblFlowerTypes WHERE Active = 1) " +
                         " ORDER BY Type ASC, Color ASC";

            return BuildDataView(sql);
        }

        public DataView GetFlowerVarieties()
        {
            // FlowerId is returned under the name VarietyId. Both the variety and its flower type
            // must be active.
            string sql = " SELECT TypeId, FlowerId AS VarietyId, Variety, PrimaryColorId FROM dbo.tblFlowers " +
                         " WHERE Active = 1 " +
                         "   AND TypeId IN (SELECT TypeId FROM dbo.tblFlowerTypes WHERE Active = 1) " +
                         " ORDER BY TypeId ASC, Variety ASC";

            return BuildDataView(sql);
        }

        public DataView GetEmployeesByRoleType(string roleType)
        {
            // A null role type becomes an empty string, and single quotes are doubled so the name
            // stays inside the SQL literal; for example, Grower's becomes 'Grower''s'.
            string sql = " SELECT FullName, EmployeeId, EmployeeCode, Code FROM dbo.qryEmployeesRoles " +
                         "  WHERE IsActive = 1 And EmployeeRoleTypeId IN " +
                         "   (SELECT EmployeeRoleTypeId FROM dbo.tblEmployeeRoleTypes WHERE Name = '" + (roleType ?? string.Empty).Replace("'", "''") + "') " +
                         "  ORDER BY Code ASC, FullName ASC ";

            return BuildDataView(sql);
        }

        public DataView GetFacilities()
        {
            string sql = " SELECT FacilityId, Code, Name FROM dbo.tblFacilities " +
                         " ORDER BY Code ASC, Name ASC ";

            return BuildDataView(sql);
        }

        public DataView GetFarmHarvestReceptionPacks()
        {
            string sql = " SELECT * FROM dbo.tblFarmHarvestReceptionPacks ";

            return BuildDataView(sql);
        }

        public DataViewRow GetFarmHarvestZone(int facilityId, string integrationCode)
        {
            // int.Parse throws FormatException on a non-numeric code before any query runs. The
            // column is converted to int, so the match is numeric: a code of 007 matches 7.
            string sql = " SELECT *" +
                         " FROM dbo.tblFarmHarvestZones " +
                         " WHERE Convert(int,IntegrationCode) = " + int.Parse(integrationCode).ToString() +
                         " AND FacilityId = " + facilityId.ToString();

            DataView view = BuildDataView(sql);

            // Exactly one zone must match; zero rows or several rows both end in the same
            // exception.
            if (view != null && view.Rows != null && view.Rows.Count == 1)
                return view.Rows[0];
            else
                throw new Exception("Farm Harvest Zone could not be retrieve.");
        }

        public DataViewRow GetFlowerVariety(string standardCode, string codeType, string code)
        {
            return null;
        }

        public DataView GetFarmHarvestBlocks()
        {
            string sql = " SELECT FarmHarvestBlockId, Code FROM tblFarmHarvestBlocks ";

            return BuildDataView(sql);
        }

        public DataView GetProductionPlanningOrderLinesProductPrimaryFlowers()
        {
            // This query and the one below split the same view on IsPrimary, 1 for primary flowers
            // and 0 for secondary.
            string sql = " SELECT * " +
                         " FROM qryProductionPlanningOrderLinesProductFlowers " +
                         " WHERE IsPrimary = 1 ";

            return BuildDataView(sql);
        }

        public DataView GetProductionPlanningOrderLinesProductSecondaryFlowers()
        {
            string sql = " SELECT * " +
                         " FROM qryProductionPlanningOrderLinesProductFlowers " +
                         " WHERE IsPrimary = 0 ";

            return BuildDataView(sql);
        }
        #endregion

        #region Production Units Tracking

        /// <summary>
        /// Writes one tracking header and one primary flower row, then refreshes the order line's
        /// produced boxes, all in one transaction. It returns the new tracking Id.
        /// </summary>
        public int SaveProductionUnitTracking(int useReasonId, int flowerTypeId, int? flowerClasificationGradeId, int? flowerGradeId, int? flowerVarietyId, int stemsPerBunch, int totalBunches
            , int? orderLineProductId, string Composition, string hardgoodsSleeves, string hardgoodsNonSleeves, string manufacturing)
        {
            IDbCommand command = null;
            int? orderLineId = null, recipeId = null;
            int flowerColorId = -1, productionUnitTrackingId = -1;

            try
            {
                // The command from CreateCommand may arrive with an open connection, so it is
                // opened only when closed.
                command = base.CreateCommand();
                if (command.Connection.State == ConnectionState.Closed)
                    command.Connection.Open();
                command.Transaction = command.Connection.BeginTransaction();

                // With an order line product, its line and recipe are looked up so the header can
                // point to all three. Without one, both stay null.
                if (orderLineProductId != null)
                {
                    orderLineId = (int)ExecuteScalar("SELECT LineId FROM [dbo].[tblOrderLinesProducts] WHERE OrderLineProductId = " + ValueToSqlCommandText(orderLineProductId));
                    recipeId = (int)ExecuteScalar("SELECT RecipeId FROM [dbo].[tblOrderLinesProducts] WHERE OrderLineProductId = " + ValueToSqlCommandText(orderLineProductId));
                }

                // The color is not passed in; it is taken from the variety's primary color.
                flowerColorId = (int)ExecuteScalar("SELECT PrimaryColorId FROM [dbo].[tblFlowers] WHERE FlowerId = " + ValueToSqlCommandText(flowerVarietyId));

                // totalBunches is stored as the header's Units, which UpdateOrderLineBoxesProduced
                // later sums.
                command.CommandText = " INSERT INTO [dbo].[tblProductionUnitsTracking] (  [OrderLineId], [RecipeId], [OrderLineProductId], [Units], [UsedReasonId] ) VALUES ( " + ValueToSqlCommandText(orderLineId) + "," + ValueToSqlCommandText(recipeId) + "," + ValueToSqlCommandText(orderLineProductId) + "," + ValueToSqlCommandText(totalBunches) + "," + ValueToSqlCommandText(useReasonId) + ")";
                command.ExecuteNonQuery();

                // @@IDENTITY comes back as a decimal, so it is unboxed as decimal before the
                // conversion to int.
                productionUnitTrackingId = (int)(decimal)ExecuteScalar("SELECT @@IDENTITY", command);

                // The flower row is linked to the header just inserted and is always marked
                // primary.
                command.CommandText = " INSERT INTO [dbo].[tblProductionUnitsTrackingFlowers] (  [ProductionUnitTrackingId], [FlowerTypeId], [FlowerGradeId], [FlowerColorId], [FlowerVarietyId], [StemsPerBunch], [IsPrimary] ) VALUES ( " + ValueToSqlCommandText(productionUnitTrackingId) + "," + ValueToSqlCommandText(flowerTypeId) + "," + ValueToSqlCommandText(flowerGradeId) + "," + ValueToSqlCommandText(flowerColorId) + "," + ValueToSqlCommandText(flowerVarietyId) + "," + ValueToSqlCommandText(stemsPerBunch) + "," + ValueToSqlCommandText(true) + ")";
                command.ExecuteNonQuery();

                // Only tracking tied to an order line changes a BoxesProduced total.
                if (orderLineId != null && orderLineId >= 0)
                {
                    UpdateOrderLineBoxesProduced(orderLineId.Value, command);
                }

                command.Transaction.Commit();
            }
            catch (Exception exc)
            {
                command.Transaction.Rollback();
                throw exc;
            }
            finally
            {
                CloseCommand(command);
            }

            return productionUnitTrackingId;
        }

        private void UpdateOrderLineBoxesProduced(int orderLineId, IDbCommand command)
        {
            // The command is shared with the caller, so the type is reset to text in case it was
            // changed earlier.
            command.CommandType = CommandType.Text;

            // BoxesProduced is recomputed from the full sum rather than adjusted by a delta, so
            // the same call is correct after an insert or a delete. For example, Units of 30 and
            // 20 with Bunches 10 give 50 / 10 = 5. ISNULL makes an order line with no tracking
            // rows give 0.
            command.CommandText = " UPDATE [dbo].[tblOrderLines] " +
                                  " SET BoxesProduced = " +
                                  "         (SELECT ISNULL(SUM(Units),0) FROM [dbo].[tblProductionUnitsTracking] WHERE OrderLineId = " + ValueToSqlCommandText(orderLineId) +
                                  "         ) / Bunches " +
                                  " WHERE LineId = " + ValueToSqlCommandText(orderLineId);

            command.ExecuteNonQuery();
        }

        public void DeleteProductionUnitTracking(int productionUnitTrackingId)
        {
            IDbCommand command = null;

            try
            {
                command = base.CreateCommand();
                if (command.Connection.State == ConnectionState.Closed)
                    command.Connection.Open();
                command.Transaction = command.Connection.BeginTransaction();

                // The order line is read before the delete, because afterwards the header row
                // holding it is gone.
                int orderLineId = (int)ExecuteScalar("SELECT OrderLineId FROM [dbo].[tblProductionUnitsTracking] WHERE ProductionUnitTrackingId = " + ValueToSqlCommandText(productionUnitTrackingId));

                // The flower rows are removed before the header they reference, inside the same
                // transaction.
                command.CommandText = " DELETE FROM [dbo].[tblProductionUnitsTrackingFlowers] WHERE ProductionUnitTrackingId = " + ValueToSqlCommandText(productionUnitTrackingId);
                command.ExecuteNonQuery();

                command.CommandText = " DELETE FROM [dbo].[tblProductionUnitsTracking] WHERE ProductionUnitTrackingId = " + ValueToSqlCommandText(productionUnitTrackingId);
                command.ExecuteNonQuery();

                // The sum is recomputed after the delete, so the removed Units no longer count.
                UpdateOrderLineBoxesProduced(orderLineId, command);

                command.Transaction.Commit();
            }
            catch (Exception exc)
            {
                command.Transaction.Rollback();
                throw exc;
            }
            finally
            {
                CloseCommand(command);
            }
        }
        #endregion

        #region PostHarvest Flowers Downgrade
        /// <summary>
        /// Vigencia 02/03/2010
        /// Inserta los registros para el descarte de planta
        /// </summary>
        /// <param name="postHarvestFlowersDowngrade"></param>
        /// <returns></returns>
        public int SavePostHarvestFlowersDowngrade(List<PostHarvestFlowersDowngrade> postHarvestFlowersDowngrade)
        {
            // Uses the connectionString field rather than ConnString.
            SqlCommand command = new SqlCommand();
            command.Connection = new SqlConnection(connectionString);
            command.Connection.Open();
            // The transaction begins before the try block, so a failure here is not rolled back or
            // closed by the handlers below.
            SqlTransaction transaction = command.Connection.BeginTransaction();
            command.Transaction = transaction;
            // Stays -1 when the list is empty. Otherwise it ends as the Id of the last downgrade
            // processed.
            int postHarvestFlowerDowngradeId = -1;
            int summatory = 0, stems = 0;
            decimal issuePercentage = 0, issueStems = 0;

            try
            {
                foreach (PostHarvestFlowersDowngrade downgrade in postHarvestFlowersDowngrade)
                {
                    // The sum of issue stems is checked before anything for this downgrade is
                    // written. A throw rolls back the downgrades already saved in this call too.
                    if ((downgrade.PostHarvestFlowersDownGradesQualityIssuesLines != null) && (downgrade.PostHarvestFlowersDownGradesQualityIssuesLines.Count > 0))
                    {
                        summatory = downgrade.PostHarvestFlowersDownGradesQualityIssuesLines.Select(item => item.Stems).Sum();
                        stems = downgrade.Stems;

                        // For example, with SampleStems 10, a sum of 40 passes and 41 throws.
                        if (summatory > downgrade.SampleStems * 4)
                        {
                            throw new Exception(" La Sumatoria de Tallos en la variedad " + downgrade.FlowerVariety.Name.ToString() + " es 4 veces mayor que la muestra");
                        }
                    }
                    // This inserts or updates the header and leaves downgrade.Id set, which the
                    // delete and inserts below depend on.
                    this.SavePostHarvestFlowersDowngrade(downgrade, command);
                    // Existing issue rows for this downgrade are removed and rebuilt from the
                    // current lines, so saving the same downgrade twice does not duplicate them.
                    command.CommandText = " DELETE FROM tblPostHarvestFlowerDowngradesQualityIssues ";
                    command.CommandText += " WHERE PostHarvestFlowerDowngradeId =" + downgrade.Id.ToString();
                    command.ExecuteNonQuery();

                    if (downgrade.PostHarvestFlowersDownGradesQualityIssuesLines != null)
                    {
                        foreach (PostHarvestFlowersDownGradesQualityIssues productionIssue in downgrade.PostHarvestFlowersDownGradesQualityIssuesLines)
                        {
                            if (summatory != 0)
                            {
                                // Each issue's share of the counted stems is applied to the
                                // downgrade's total stems. With sum 12, an issue of 3 stems and
                                // Stems 200, the share is 0.25 and IssueStems is 50.
                                issuePercentage = Convert.ToDecimal(productionIssue.Stems) / Convert.ToDecimal(summatory);
                                // Formatting with 0.#### and parsing back rounds to four decimals;
                                // for example, 1/3 becomes 0.3333, and times 100 stems gives
                                // 33.33.
                                issuePercentage = Convert.ToDecimal(issuePercentage.ToString("0.####"));
                                issueStems = Convert.ToDecimal(issuePercentage) * Convert.ToDecimal(stems);
                                issueStems = Convert.ToDecimal(issueStems.ToString("0.####"));
                            }

                            command.CommandText = "  INSERT INTO tblPostHarvestFlowerDowngradesQualityIssues " +
                            " (PostHarvestFlowerDowngradeId, QualityIssueId, Stems, DateCreated, CreatedBy, IsBuiltIn, IssuePercentage, IssueStems) " +
                            " VALUES (@PostHarvestFlowerDowngradeId,@QualityIssueId,@Stems,@DateCreated,@CreatedBy,@IsBuiltIn,@IssuePercentage,@IssueStems)";

                            // Values are passed as parameters here, while the header statements
                            // embed values directly in the SQL text.
                            command.Parameters.AddWithValue("@PostHarvestFlowerDowngradeId", downgrade.Id.ToString());
                            command.Parameters.AddWithValue("@QualityIssueId", productionIssue.QualityIssueId.ToString());
                            command.Parameters.AddWithValue("@Stems", productionIssue.Stems.ToString());
                            command.Parameters.AddWithValue("@DateCreated", GetEnvironmentDate());
                            // A missing creator on an issue line falls back to the downgrade's
                            // creator, then to an empty string. The entity object itself is
                            // changed.
                            if (string.IsNullOrEmpty(productionIssue.CreatedBy))
                            {
                                if (!string.IsNullOrEmpty(downgrade.CreatedBy))
                                {
                                    productionIssue.CreatedBy = downgrade.CreatedBy;
                                }
                                else
                                {
                                    productionIssue.CreatedBy = string.Empty;
                                }
                            }
                            command.Parameters.AddWithValue("@CreatedBy", productionIssue.CreatedBy);
                            command.Parameters.AddWithValue("@IsBuiltIn", 0);
                            command.Parameters.AddWithValue("@IssuePercentage", issuePercentage);
                            command.Parameters.AddWithValue("@IssueStems", issueStems);
                            command.ExecuteNonQuery();
                            // Clearing is needed because the next AddWithValue with the same names
                            // would add second copies to this shared command.
                            command.Parameters.Clear();
                        }
                    }
                    postHarvestFlowerDowngradeId = downgrade.Id;
                }
                // A single commit covers every downgrade and issue line in the list.
                transaction.Commit();
            }
            catch (Exception exc)
            {
                transaction.Rollback();
                throw exc;
            }
            finally
            {
                // Only the connection is closed here; the command and transaction objects are not
                // disposed in this method.
                command.Connection.Close();
            }
            return postHarvestFlowerDowngradeId;
        }

        public void SavePostHarvestFlowersDowngrade(PostHarvestFlowersDowngrade postHarvestFlowerDowngrade, SqlCommand command)
        {
            // Runs on the caller's command and transaction. Id -1 inserts and sets Id; any other
            // Id updates that row.
            if (postHarvestFlowerDowngrade.Id == -1)
            {
                // The sample cannot exceed the total stems. This rule applies only when inserting.
                if (postHarvestFlowerDowngrade.SampleStems > postHarvestFlowerDowngrade.Stems)
                {
                    throw new Exception("La cantidad de Tallos no puede ser mayor que la muestra en la variedad: " + postHarvestFlowerDowngrade.FlowerVariety.Name.ToString());
                }
                // The VALUES list is built in pieces that must stay in the column order above.
                // IssueId is fixed at 0, and the next pieces supply DowngradeDate,
                // FarmHarvestBlockId, BlockCode and the two employee fields.
                command.CommandText = " INSERT INTO tblPostHarvestFlowersDowngrade " +
                                      " (  FlowerVarietyId, Stems, DateCreated, IsBuiltIn, CreatedBy, SampleStems, IssueId, DowngradeDate,FarmHarvestBlockId,BlockCode,DowngradeEmployeeId,DowngradeEmployeeTable) VALUES (" +
                                      postHarvestFlowerDowngrade.FlowerVariety.Id.ToString() + ", " +
                                      postHarvestFlowerDowngrade.Stems.ToString() + ", dbo.GetDateApplyingOffsetTimeZone(GetUTCDate()), 0, " +
                                      DBManagerCommon.FormatSQLString(postHarvestFlowerDowngrade.CreatedBy) + ", " +
                                      DBManagerCommon.FormatSQLString(postHarvestFlowerDowngrade.SampleStems) + ", 0, ";

                // When DowngradeDate equals the parsed constant, the earliest DateTime and also
                // the value of an unassigned DateTime field, the database's current local date is
                // stored instead.
                if (postHarvestFlowerDowngrade.DowngradeDate == System.Convert.ToDateTime("1/1/0001 12:00:00 AM"))
                {
                    command.CommandText += "convert(date, dbo.GetDateApplyingOffsetTimeZone(GetUTCDate())), ";
                }
                else
                {
                    command.CommandText += DBManagerCommon.FormatSQLString(postHarvestFlowerDowngrade.DowngradeDate) + ", ";
                }

                // A block Id of -1 stores NULL for both block columns. A real block with an empty
                // code stores the Id and a NULL code.
                if (postHarvestFlowerDowngrade.FarmHarvestBlockId != -1)
                {
                    command.CommandText += postHarvestFlowerDowngrade.FarmHarvestBlockId + ",";
                    if (postHarvestFlowerDowngrade.BlockCode != "")
                    {
                        command.CommandText += "'" + postHarvestFlowerDowngrade.BlockCode.Replace("'", "''") + "', ";
                    }
                    else
                    {
                        command.CommandText += "NULL, ";
                    }
                }
                else
                {
                    command.CommandText += "NULL,NULL, ";
                }

                // The closing parenthesis here ends the VALUES list, and this piece must stay
                // last.
                command.CommandText += DBManagerCommon.FormatSQLString(postHarvestFlowerDowngrade.DowngradeEmployeeId) + ", ";
                command.CommandText += DBManagerCommon.FormatSQLString(postHarvestFlowerDowngrade.DowngradeEmployeeTable) + ")";

                command.ExecuteNonQuery();
                // Reads the new key on the caller's transaction and writes it back onto the entity
                // for the issue-line inserts.
                command.CommandText = "SELECT @@IDENTITY";
                postHarvestFlowerDowngrade.Id = int.Parse(command.ExecuteScalar().ToString());
            }
            else
            {
                // The update maps a block id of -1 and an empty block code to NULL, as the insert
                // path does.
                command.CommandText = "  UPDATE tblPostHarvestFlowersDowngrade " +
                    " SET 	" +
                    " FlowerVarietyId = " + postHarvestFlowerDowngrade.FlowerVariety.Id.ToString() +
                    ", BlockCode=" + ((postHarvestFlowerDowngrade.FarmHarvestBlockId == -1 || postHarvestFlowerDowngrade.BlockCode == "") ? "NULL" : "'" + postHarvestFlowerDowngrade.BlockCode.Replace("'", "''") + "'") +
                    ", FarmHarvestBlockId=" + (postHarvestFlowerDowngrade.FarmHarvestBlockId == -1 ? "NULL" : postHarvestFlowerDowngrade.FarmHarvestBlockId.ToString()) +
                    ", Stems=" + postHarvestFlowerDowngrade.Stems.ToString() +
                    ", SampleStems= " + postHarvestFlowerDowngrade.SampleStems +
                    ", DowngradeEmployeeTable= " + DBManagerCommon.FormatSQLString(postHarvestFlowerDowngrade.DowngradeEmployeeTable) +
                    ", ModifiedBy= " + DBManagerCommon.FormatSQLString(postHarvestFlowerDowngrade.CreatedBy) +
                    ", DateModified= dbo.GetDateApplyingOffsetTimeZone(GetUTCDate()), DowngradeEmployeeId= " + DBManagerCommon.FormatSQLString(postHarvestFlowerDowngrade.DowngradeEmployeeId) +
                    ", DowngradeDate = " + DBManagerCommon.FormatSQLString(postHarvestFlowerDowngrade.DowngradeDate);
                // Unlike the insert path, the update does not run the sample check and does not
                // replace a default DowngradeDate with the current date.
                command.CommandText += " WHERE PostHarvestFlowerDowngradeId = " + postHarvestFlowerDowngrade.Id.ToString();

                command.ExecuteNonQuery();
            }
        }
        #endregion
    }
}
