/*
 * Builds SQL text for flower downgrade records, their quality issues, production planning order
 * lines and untracked bunches, runs it through the base class's query helpers, and returns
 * DataTables, entity lists or single values. Most methods build one SELECT by string
 * concatenation: numeric ids and day bounds are inlined, and free-text inputs first pass through
 * EscapeSqlLiteral. GetSimilarProductionPlanningOrdersComposition is the longest path. It reads a
 * work-group row shaped like those GetBunchesNotAssociatedWithOrder returns and narrows that day's
 * planned order lines by type, color, grade, variety, stems per bunch, secondary flowers and
 * hardgood lists. Its list matching uses hardgoodSleevesHaveEqualComposition,
 * hardgoodNonSleevesHaveEqualComposition and findElementInArray. DeletePostHarvestFlowerDowngrade
 * is the only method here that opens its own transaction.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Data.SqlClient;
using System.Data;

using JalriNo.Common.BusinessEntities;
using JalriNo.Common.DataAccess;

using JalriNo.PostHarvest.BusinessEntities;

using JalriNo.Enums;
using JalriNo.BusinessEntities;
using JalriNo.Flowers.DataAccess;
using JalriNo.Flowers.BusinessEntities;
using JalriNo.Hardgoods.DataAccess;
using JalriNo.Hardgoods.BusinessEntities;
using IxbeRa.JalreRia.Flowers.BusinessEntities;
namespace JalriNo.PostHarvest.DataAccess
{



    public partial class DBManagerPostHarvest : DBManagerCommon
    {
        #region FlowerDowngrades

        /// <summary>
        /// Deletes a downgrade record together with its quality issues
        /// </summary>
        public void DeletePostHarvestFlowerDowngrade(int PostHarvestFlowerDowngradeId)
        {
            SqlConnection clConexion = new SqlConnection(connectionString);

            SqlCommand clCommand = new SqlCommand();
            clConexion.Open();
            // Both DELETE statements share this transaction through one command object, so either
            // both take effect on Commit or neither does after Rollback.
            SqlTransaction transaction = clConexion.BeginTransaction();
            clCommand.Connection = clConexion;
            clCommand.Transaction = transaction;

            try
            {
                // Quality-issue rows refer to the downgrade through PostHarvestFlowerDowngradeId,
                // so they are removed before the downgrade row. Reversing the order could fail
                // wherever the database enforces that reference.
                string strQuery = " DELETE FROM tblPostHarvestFlowerDowngradesQualityIssues ";
                strQuery += " WHERE PostHarvestFlowerDowngradeId =" + PostHarvestFlowerDowngradeId.ToString();
                clCommand.CommandText = strQuery;
                clCommand.ExecuteNonQuery();

                strQuery = " DELETE FROM tblPostHarvestFlowersDowngrade ";
                strQuery += " WHERE postHarvestFlowerDowngradeId = " + PostHarvestFlowerDowngradeId.ToString();
                clCommand.CommandText = strQuery;
                clCommand.ExecuteNonQuery();

                clCommand.Transaction.Commit();
            }
            catch(Exception ex)
            {
                // Any failure in either DELETE rolls back both and rethrows to the caller. The
                // finally block then closes the connection, whether the path ended in commit or
                // rollback.
                clCommand.Transaction.Rollback();
                throw ex;
            }
            finally
            {
                clCommand.Connection.Close();
            }
        }


        /// <summary>
        /// Removes one quality-issue row by its own key and leaves the parent downgrade and its
        /// other issues in place. A single statement needs no transaction, so it goes through the
        /// base ExecuteNonQuery.
        /// </summary>
        public void DeletePostHarvestFlowerDownGradesQualityIssue(int IssueId)
        {

            string strQuery = " DELETE FROM tblPostHarvestFlowerDowngradesQualityIssues ";
            strQuery += " WHERE PostHarvestFlowerDowngradeQualityIssueId =" + IssueId.ToString();
            base.ExecuteNonQuery(strQuery);

        }




        /// <summary>
        /// Gets a PostHarvestflowerDowngrade by its flowerId and date
        /// </summary>
        public DataTable GetPostHarvestFlowerDowngradeDataTable(int TypeId, int FlowerVarietyId, DateTime DowngradeDate)
        {
            // Joins downgrades to qryFlowers to add the variety, type id and type name. WeekId is
            // computed from the DowngradeDate argument rather than from each row, so every
            // returned row carries the same WeekId.
            string strQuery = " SELECT tblPostHarvestFlowersDowngrade.PostHarvestFlowerDowngradeId,tblPostHarvestFlowersDowngrade.FlowerVarietyId, qryFlowers.Variety" +
                " , qryFLowers.TypeId,FlowerType,  dbo.GetWeeklyCalendarWeekId (" + DBManagerCommon.FormatSQLString(DowngradeDate) + ") as WeekId," +
                " tblPostHarvestFlowersDowngrade.DowngradeDate, tblPostHarvestFlowersDowngrade.Stems,tblPostHarvestFlowersDowngrade.SampleStems" +
           " FROM tblPostHarvestFlowersDowngrade INNER JOIN qryFlowers ON  tblPostHarvestFlowersDowngrade.flowerVarietyId = qryFlowers.FlowerId  ";
            // A FlowerVarietyId of -1 selects every downgrade of TypeId on that date. Any other
            // value filters by that variety alone, and TypeId is then ignored. Example: (TypeId 3,
            // -1, day D) returns all type-3 varieties downgraded on D, while (3, 17, D) returns
            // only variety 17.
            if(FlowerVarietyId == -1)
                strQuery += " WHERE   qryFlowers.TypeId= " + FormatSQLString(TypeId) + " AND DowngradeDate=" + FormatSQLString(DowngradeDate);
            else
                strQuery += " WHERE  tblPostHarvestFlowersDowngrade.FlowerVarietyId=" + FormatSQLString(FlowerVarietyId) + " AND DowngradeDate=" + FormatSQLString(DowngradeDate);
            return BuildDataTable(strQuery);


        }


        /// <summary>
        /// Returns every quality-issue row for one downgrade, mapped by the base GetEntities into
        /// PostHarvestFlowersDownGradesQualityIssues objects.
        /// </summary>
        public List<PostHarvestFlowersDownGradesQualityIssues> GetPostHarvestFlowersDownGradesQualityIssues(int PostHarvestFlowerDowngradeId)
        {
            string strQuery = " SELECT * FROM tblPostHarvestFlowerDowngradesQualityIssues " +
                " WHERE PostHarvestFlowerDowngradeId= " + FormatSQLString(PostHarvestFlowerDowngradeId);

            return base.GetEntities<PostHarvestFlowersDownGradesQualityIssues>(strQuery);
        }

        #endregion

        /// <summary>
        /// Finds downgrade rows whose variety, block code, employee table, sample stems, stem count
        /// and date all equal those of the given entity. An empty table means no row has that exact
        /// combination. FlowerVariety must be set, because its Id is read directly.
        /// </summary>
        public DataTable GetPostHarverstFlowersDownGrade(PostHarvestFlowersDowngrade PostHarvestFlowerDownGrade, DateTime downGradeDate)
        {
            string strQuery = string.Empty;
            strQuery = " SELECT * FROM tblPostHarvestFlowersDowngrade ";
            strQuery += " WHERE FlowerVarietyId =" + PostHarvestFlowerDownGrade.FlowerVariety.Id.ToString();
            strQuery += " AND BlockCode ='" + EscapeSqlLiteral(PostHarvestFlowerDownGrade.BlockCode.ToString()) + "'";
            strQuery += " AND DownGradeEmployeeTable ='" + EscapeSqlLiteral(PostHarvestFlowerDownGrade.DowngradeEmployeeTable.Value.ToString()) + "'";
            strQuery += " AND SampleStems = " + PostHarvestFlowerDownGrade.SampleStems.ToString();
            strQuery += " AND Stems =" + PostHarvestFlowerDownGrade.Stems.ToString();
            // The date is written with ToShortDateString, so its text follows the current thread
            // culture. The planning queries below use the culture-invariant yyyyMMdd form instead.
            strQuery += " AND DowngradeDate ='" + downGradeDate.ToShortDateString() + "'";

            return GetDataTable(strQuery);
        }
        
        
        public decimal GetFlowerDowngradePercentage(int flowerTypeId, int flowerColorId, int? flowerVarietyId)
        {
            SqlCommand clCommand = new SqlCommand();
            clCommand.Connection = new SqlConnection(ConnString);
            clCommand.Connection.Open();
            decimal sum= 0;

            try
            {
                sum = 1;
            }
            catch (Exception)
            {
                sum = 0;
                
            }
            finally
            {
                clCommand.Connection.Close();
                clCommand.Connection.Dispose();
                clCommand.Dispose();
            }
            return sum;
        }


        public decimal GetManufacturingFlowerProductivity(int flowerTypeId)
        {
            SqlCommand clCommand = new SqlCommand();
            clCommand.Connection = new SqlConnection(ConnString);
            clCommand.Connection.Open();
            decimal sum = 0;

            try
            {
                sum = 1;
            }
            catch (Exception)
            {
                sum = 0;
                
            }
            finally
            {
                clCommand.Connection.Close();
                clCommand.Connection.Dispose();
                clCommand.Dispose();
            }
            return sum;
        }

        /// <summary>
        /// Totals planned stems for one flower type on one day as the union of two grouped result
        /// sets. Order lines at VarietyLevel 0 are summed per type and color, with NULL variety
        /// columns. Lines at VarietyLevel 1 are summed down to each variety.
        /// </summary>
        public DataTable GetPostHarvestWorkGroupsDataTable(int flowerTypeId, DateTime datePlanned, string columns)
        {            
            string strQuery = "";


            strQuery = " SELECT SUM(qryProductionPlanningOrderLineProductsPrimaryFlowers.TotalStems) AS TotalStems, ";
            strQuery += " PrimaryFlowerTypeId, PrimaryFlowerColorId, FlowerType, PrimaryFlowerColor, NULL AS FlowerVarietyId, NULL AS FlowerVariety ";
            strQuery += " FROM  qryProductionPlanningOrderLineProductsPrimaryFlowers ";
            strQuery += " WHERE  qryProductionPlanningOrderLineProductsPrimaryFlowers.PrimaryFlowerTypeId = " + flowerTypeId.ToString() + " AND ";
            // The day window is half-open. A datePlanned at any time of day D becomes DatePlanned
            // >= D and < D+1, both written as yyyyMMdd text. Rows from the whole of day D count,
            // including those late in the evening.
            strQuery += " qryProductionPlanningOrderLineProductsPrimaryFlowers.DatePlanned >= '" + datePlanned.Date.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) + "' AND qryProductionPlanningOrderLineProductsPrimaryFlowers.DatePlanned < '" + datePlanned.Date.AddDays(1).ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) + "' ";
            strQuery += " AND qryProductionPlanningOrderLineProductsPrimaryFlowers.TotalStems > 0 ";
            // Rows with a NULL color are kept, as are rows with color id 0 or above. Only negative
            // color ids are dropped.
            strQuery += " AND (qryProductionPlanningOrderLineProductsPrimaryFlowers.PrimaryFlowerColorId IS NULL OR qryProductionPlanningOrderLineProductsPrimaryFlowers.PrimaryFlowerColorId > -1) ";
            strQuery += " AND VarietyLevel = 0";
            strQuery += " GROUP BY PrimaryFlowerTypeId, PrimaryFlowerColorId, FlowerType, PrimaryFlowerColor";
            // UNION, not UNION ALL, so any fully identical rows across the two halves collapse
            // into one. The first half's NULL variety columns keep its rows distinct from the
            // variety-level rows.
            strQuery += " UNION ";
            strQuery += " SELECT SUM(qryProductionPlanningOrderLineProductsPrimaryFlowers.TotalStems) AS TotalStems, ";
            strQuery += " PrimaryFlowerTypeId, PrimaryFlowerColorId, FlowerType, PrimaryFlowerColor, FlowerVarietyId, FlowerVariety";
            strQuery += " FROM  qryProductionPlanningOrderLineProductsPrimaryFlowers ";
            strQuery += " WHERE  qryProductionPlanningOrderLineProductsPrimaryFlowers.PrimaryFlowerTypeId = " + flowerTypeId.ToString() + " AND ";
            strQuery += " qryProductionPlanningOrderLineProductsPrimaryFlowers.DatePlanned >= '" + datePlanned.Date.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) + "' AND qryProductionPlanningOrderLineProductsPrimaryFlowers.DatePlanned < '" + datePlanned.Date.AddDays(1).ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) + "' ";
            strQuery += " AND qryProductionPlanningOrderLineProductsPrimaryFlowers.TotalStems > 0 ";
            strQuery += " AND (qryProductionPlanningOrderLineProductsPrimaryFlowers.PrimaryFlowerColorId IS NULL OR qryProductionPlanningOrderLineProductsPrimaryFlowers.PrimaryFlowerColorId > -1) ";
            strQuery += " AND VarietyLevel = 1";
            strQuery += " GROUP BY PrimaryFlowerTypeId, PrimaryFlowerColorId, FlowerType, PrimaryFlowerColor, FlowerVarietyId, FlowerVariety ";

            return GetDataTable(strQuery);

        }

     

        /// <summary>
        /// Returns all flower rows of one planning order line, unfiltered and in the order the
        /// database yields them.
        /// </summary>
        public DataTable GetProductionPlanningOrderLinesFlowers(int productionPlanningOrderLineId)
        {
            string strQuery = "";


            strQuery = " SELECT * FROM tblProductionPlanningOrderLinesFlowers WHERE ProductionPlanningOrderLineId = " + productionPlanningOrderLineId.ToString();
            
            return GetDataTable(strQuery);

        }


        public string GetVarietyCodeFromIntegrationCode(string integrationCode)
        {
            // Reads the first farm harvest zone row carrying this integration code and asks
            // dbo.GetEntityCode for its variety code with the 'GR' and 'UK' arguments.
            string strQuery = " SELECT TOP 1  dbo.GetEntityCode('FlowerVariety', FlowerId, 'GR', 'UK') AS FlowerVariety_GR_UK " + 
             " FROM dbo.qryFarmHarvestZone"+
            " WHERE IntegrationCode='" + EscapeSqlLiteral(integrationCode) + "'";

            DataTable dtVariety = GetDataTable(strQuery);
            string varietyCode = "";
            // With no matching zone the method returns an empty string. A NULL code also gives an
            // empty string, because DBNull.ToString() is empty.
            if (dtVariety.Rows.Count > 0) {
                varietyCode = dtVariety.Rows[0][0].ToString();
            }

            return varietyCode;

        }

        
        /// <summary>
        /// Filters the day's planned primary-flower lines with the same half-open day window and
        /// color rule as GetPostHarvestWorkGroupsDataTable, then sorts them in memory rather than
        /// in SQL.
        /// </summary>
        public DataTable GetProductionPlanningOrderLineProductsPrimaryFlowersDataTable(int flowerTypeId, DateTime datePlanned, string orderBy, string sortBy)
        {
            string strQuery = "SELECT * FROM qryProductionPlanningOrderLineProductsPrimaryFlowers WHERE PrimaryFlowerTypeId = " + flowerTypeId.ToString();
            strQuery += " AND DatePlanned >= '" + datePlanned.Date.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) + "' AND DatePlanned < '" + datePlanned.Date.AddDays(1).ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) + "' ";
            strQuery += "  AND (PrimaryFlowerColorId IS NULL OR PrimaryFlowerColorId > -1 ) AND TotalStems > 0";

            DataTable oDataTable = GetDataTable(strQuery);
            DataView oDataView = oDataTable.DefaultView;
            // orderBy and sortBy are joined and trimmed. For example, "TotalStems" and "DESC" give
            // "TotalStems DESC", and two empty strings give an empty Sort, which leaves the rows
            // in query order. ToTable copies the rows out in view order as a new table.
            oDataView.Sort = (orderBy + " " + sortBy).Trim();
            return oDataView.ToTable();
        }


        /// <summary>
        /// Totals bunches made on one day that are tied to no order line, order line product or
        /// recipe. The first half reports them per tracked flower detail with hardgoods. The second
        /// half reports units whose primary color is unset, with the detail columns NULL.
        /// </summary>
        public DataTable GetBunchesNotAssociatedWithOrder(int flowerTypeId, DateTime manufectureDate)
        {
            string strQuery;

           
            
            strQuery = " SELECT SUM(Units) AS TotalBunches, tblFlowerTypes.Name AS FlowerType, ";
            strQuery += " tblFlowerColors.Name AS FlowerColor, tblFlowerGrades.Name AS FlowerGrade, tblFlowers.Variety AS FlowerVariety, tblProductionUnitsTrackingFlowers.StemsPerBunch, ";
            strQuery += " Composition, HardgoodsSleeves, hardgoodsNonSleeves, FlowerTypeId, FlowerColorId, FlowerGradeId, FlowerVarietyId ";
            // The nested join keeps every tracking-flower row even when its FlowerVarietyId
            // matches no tblFlowers row; FlowerVariety is then NULL. The grade is left-joined, so
            // a missing grade also yields NULL rather than dropping the row.
            strQuery += " FROM tblFlowers RIGHT OUTER JOIN ";
            strQuery += " tblProductionUnitsTracking INNER JOIN tblProductionUnitsTrackingFlowers ON ";
            strQuery += " tblProductionUnitsTracking.ProductionUnitTrackingId = tblProductionUnitsTrackingFlowers.ProductionUnitTrackingId INNER JOIN ";
            strQuery += " tblFlowerTypes ON tblProductionUnitsTrackingFlowers.FlowerTypeId = tblFlowerTypes.TypeId INNER JOIN ";
            strQuery += " tblFlowerColors ON tblProductionUnitsTrackingFlowers.FlowerColorId = tblFlowerColors.ColorId ON ";
            strQuery += " tblFlowers.FlowerId = tblProductionUnitsTrackingFlowers.FlowerVarietyId LEFT OUTER JOIN ";
            strQuery += " tblFlowerGrades ON dbo.tblProductionUnitsTrackingFlowers.FlowerGradeId = tblFlowerGrades.GradeId";
            strQuery += " WHERE tblProductionUnitsTracking.OrderLineId IS NULL AND tblProductionUnitsTracking.OrderLineProductId IS NULL AND ";
            // Same half-open day window as the planning queries, applied to the tracking row's
            // DateCreated.
            strQuery += " tblProductionUnitsTracking.RecipeId IS NULL AND FlowerTypeId = " + flowerTypeId.ToString() + " AND tblProductionUnitsTracking.DateCreated >= '" + manufectureDate.Date.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) + "' AND tblProductionUnitsTracking.DateCreated < '" + manufectureDate.Date.AddDays(1).ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) + "'";
            strQuery += " GROUP By tblFlowerTypes.Name, tblFlowerColors.Name, tblFlowerGrades.Name, tblFlowers.Variety, tblProductionUnitsTrackingFlowers.StemsPerBunch, Composition, ";
            strQuery += " HardgoodsSleeves, hardgoodsNonSleeves, FlowerTypeId, FlowerColorId, FlowerGradeId, FlowerVarietyId";
            strQuery += " UNION ";
            strQuery += " SELECT  SUM(tblProductionUnitsTracking.Units) AS totalBunches, tblFlowerTypes.Name AS FlowerType,";
            // PrimaryStemsPerBunch sits in the StemsPerBunch position. A UNION takes its column
            // names from the first SELECT, so callers read this value as StemsPerBunch too.
            strQuery += " NULL As FlowerColor, Null AS FlowerGrade, NULL as FlowerVariety, tblProductionUnitsTracking.PrimaryStemsPerBunch, ";
            strQuery += " NULL AS Composition, NULL AS HardgoodsSleeves, NULL AS hardgoodsNonSleeves,  tblProductionUnitsTracking.PrimaryFlowerTypeId AS FlowerTypeId, ";
            strQuery += "\tNULL AS FlowerColorId, NULL AS FlowerGradeId, NULL AS FlowerVarietyId ";

            strQuery += " FROM tblProductionUnitsTracking INNER JOIN ";
            strQuery += " tblFlowerTypes ON tblProductionUnitsTracking.PrimaryFlowerTypeId = tblFlowerTypes.TypeId ";
            strQuery += " WHERE tblProductionUnitsTracking.OrderLineId IS NULL AND tblProductionUnitsTracking.OrderLineProductId IS NULL AND ";
            strQuery += " tblProductionUnitsTracking.RecipeId IS NULL AND tblProductionUnitsTracking.PrimaryFlowerTypeId = " + flowerTypeId.ToString() + " AND tblProductionUnitsTracking.DateCreated >= '" + manufectureDate.Date.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) + "' AND tblProductionUnitsTracking.DateCreated < '" + manufectureDate.Date.AddDays(1).ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) + "'";
            // Only units with no primary color enter this half. Colored units are reported per
            // flower detail by the first half.
            strQuery += " AND tblProductionUnitsTracking.PrimaryFlowerColorId IS NULL ";
            strQuery += " GROUP BY  tblFlowerTypes.Name, tblProductionUnitsTracking.PrimaryStemsPerBunch, tblProductionUnitsTracking.PrimaryFlowerTypeId ";
           
            return GetDataTable(strQuery);

        }


        /// <summary>
        /// ProgrammedDate is text that SQL Server must parse as a date, because " 00:00" and "
        /// 23:59" are appended to it. It is escaped first, since it is inlined between quotes.
        /// </summary>
        public DataTable GetPlanningOrdersByProgrammedDate(int flowerTypeId, int? flowerColorId, int? flowerVarietyId, string ProgrammedDate, int? stemsPerBunch)
        {
            string strQuery = "";
            ProgrammedDate = EscapeSqlLiteral(ProgrammedDate);

            strQuery = " SELECT * FROM qryProductionPlanningOrderLineProductsPrimaryFlowers WHERE";
            strQuery = strQuery + " DatePlanned >= '" + ProgrammedDate.ToString() + " 00:00' AND DatePlanned <= '" + ProgrammedDate.ToString() + " 23:59'";
            strQuery = strQuery + " AND PrimaryFlowerTyPeId = " + flowerTypeId.ToString();

            // The color filter has three modes: null adds no color filter, -1 asks for a NULL
            // color, and any other value asks for that exact color. Example: flowerColorId 5 adds
            // "PrimaryFlowerColorId = 5".
            if (flowerColorId.HasValue)
            {                
                if (flowerColorId == -1)
                {
                    strQuery += " AND PrimaryFlowerColorId IS NULL";                    
                }
                else {
                    strQuery = strQuery + " AND PrimaryFlowerColorId = " + flowerColorId.ToString();                
                }
            }

            // Variety and stems-per-bunch filters are added only when given, so passing null
            // widens the match.
            if (flowerVarietyId.HasValue)
            {
                strQuery = strQuery + " AND FlowerVarietyId = " + flowerVarietyId.ToString();
            }

            if (stemsPerBunch.HasValue)
            {
                strQuery = strQuery + " AND StemsPerBunch = " + stemsPerBunch.ToString();
            }

            // Lines with nothing left to produce are excluded whatever other filters apply.
            strQuery += " AND QuantityPlannedToProduce > 0";

            return GetDataTable(strQuery);
        }


        /// <summary>
        /// drComposition must provide FlowerTypeId, FlowerColorId, StemsPerBunch, Composition,
        /// HardgoodsSleeves and HardgoodsNonSleeves. FlowerGradeId and FlowerVarietyId are also
        /// needed when a color is set. ManufactureDate is a date string used like ProgrammedDate
        /// above. The result has the schema of qryProductionPlanningOrderLineProductsPrimaryFlowers
        /// and holds only the lines that match.
        /// </summary>
        public DataTable GetSimilarProductionPlanningOrdersComposition(DataRow drComposition, string ManufactureDate)
        {

            DataTable resultDataTable = new DataTable();


            DataTable allDataTable = new DataTable();

            
            //Data source
            DBManagerFlowers dbManagerFlowers = new DBManagerFlowers(connectionString);

            string strQuery;
            int flowerTypeIdFind;
            int gradeFind; int varietyFind; int stemsPerBunch;          
            // -1 stands for "no color". It stays -1 when the row's FlowerColorId is DBNull, which
            // routes the work group to the colorless queries below.
            int? flowerColorIdFind = -1;


            string dateFormat = DateTime.Now.ToShortDateString();
            // Escaped because the date text is inlined between quotes in every query this method
            // builds.
            ManufactureDate = EscapeSqlLiteral(ManufactureDate);


            bool foundHardgoodSleeves = false;
            bool foundHardgoodNonSleeves = false;

            bool hasMultipleVarietyTypes = false;



            // Convert.ToInt32 throws InvalidCastException on DBNull, so FlowerTypeId and
            // StemsPerBunch must be filled in the work-group row.
            flowerTypeIdFind = Convert.ToInt32(drComposition["FlowerTypeId"]);

            if (drComposition["FlowerColorId"] != System.DBNull.Value)
                flowerColorIdFind = Convert.ToInt32(drComposition["FlowerColorId"]);

            stemsPerBunch = Convert.ToInt32(drComposition["StemsPerBunch"]);

            // This branch matches only order lines whose SecondaryFlowers is exactly an empty
            // string.
            if (drComposition["Composition"] is System.DBNull)
            {
                //it means the Work Group is not primary
                if ((flowerColorIdFind != null) && (flowerColorIdFind != -1))
                {
                     // When the flowers manager reports variety-level handling for this type and
                     // color, the query also pins FlowerVarietyId. Otherwise any variety of that
                     // grade and color matches.
                     hasMultipleVarietyTypes = dbManagerFlowers.GetFlowerTypeAndColorVarietyLevel(flowerTypeIdFind, flowerColorIdFind);

                     // With a color present, grade and variety must also be non-null, or the
                     // conversion throws before any query runs.
                     gradeFind = Convert.ToInt32(drComposition["FlowerGradeId"]);
                     varietyFind = Convert.ToInt32(drComposition["FlowerVarietyId"]);
                     strQuery = " SELECT * FROM qryProductionPlanningOrderLineProductsPrimaryFlowers WHERE DatePlanned >= '" + ManufactureDate + " 00:00' AND ";
                     strQuery = strQuery + " DatePlanned <= '" + ManufactureDate + " 23:59' AND PrimaryFlowerTypeId = " + flowerTypeIdFind.ToString() + " AND FlowerGradeId = " + gradeFind.ToString() + " AND PrimaryFlowerColorId =" + flowerColorIdFind.ToString();

                     if (hasMultipleVarietyTypes)
                     {
                         strQuery = strQuery + " AND FlowerVarietyId = " + varietyFind.ToString() + " AND StemsPerBunch = " + stemsPerBunch.ToString() + " AND QuantityPlannedToProduce > 0 AND SecondaryFlowers = '' ";                      
                     }
                     else {
                         strQuery = strQuery + " AND StemsPerBunch = " + stemsPerBunch.ToString() + " AND QuantityPlannedToProduce > 0 AND SecondaryFlowers = '' ";
                     }
                }
                else {
                    // A colorless work group matches order lines whose color is NULL or -1, the
                    // two forms of "no color" this code accepts.
                    strQuery = " SELECT * FROM qryProductionPlanningOrderLineProductsPrimaryFlowers WHERE DatePlanned >= '" + ManufactureDate + " 00:00' AND ";
                    strQuery = strQuery + " DatePlanned <= '" + ManufactureDate + " 23:59' AND PrimaryFlowerTypeId = " + flowerTypeIdFind.ToString();
                    strQuery = strQuery + " AND (PrimaryFlowerColorId IS NULL OR PrimaryFlowerColorId = -1) AND StemsPerBunch = " + stemsPerBunch.ToString() + " AND QuantityPlannedToProduce > 0 AND SecondaryFlowers = ''" ;
                }

                allDataTable = GetDataTable(strQuery);
                // Clone copies only the schema, so resultDataTable starts empty and receives just
                // the rows that pass the hardgood check.
                resultDataTable = allDataTable.Clone();

                // Hardgood filtering applies only when the work group lists sleeves or
                // non-sleeves. Otherwise every queried row is returned.
                if ( (drComposition["HardgoodsSleeves"] != System.DBNull.Value) || (drComposition["HardgoodsNonSleeves"] != System.DBNull.Value))
                {
                    string hardgoodSleeves = "";
                    string hardgoodNonSleeves = "";
                    if (drComposition["HardgoodsSleeves"] != System.DBNull.Value)
                    {
                        hardgoodSleeves = drComposition["HardgoodsSleeves"].ToString().Trim();
                    }
                    if (drComposition["HardgoodsNonSleeves"] != System.DBNull.Value)
                    {
                        // DataRow column lookup falls back to a case-insensitive match, so
                        // "hardgoodsNonSleeves" reads the same column tested as
                        // "HardgoodsNonSleeves".
                        hardgoodNonSleeves = drComposition["hardgoodsNonSleeves"].ToString().Trim();
                    }
                    // Normalizes each list before splitting. A list with commas loses its trailing
                    // commas, and a list without one gains one. Examples: "A,B," becomes "A,B" and
                    // splits to ["A","B"]; "A" becomes "A," and splits to ["A",""]; "" becomes ","
                    // and splits to ["",""]. The helpers apply the same rule to the order line's
                    // list, so one-code lists still compare at equal length.
                    if (hardgoodSleeves.Contains(","))
                    {
                        hardgoodSleeves = hardgoodSleeves.TrimEnd(',');

                    }
                    else
                    {
                        hardgoodSleeves = hardgoodSleeves + ",";
                    }

                    if (hardgoodNonSleeves.Contains(","))
                    {
                        hardgoodNonSleeves = hardgoodNonSleeves.TrimEnd(',');

                    }
                    else
                    {
                        hardgoodNonSleeves = hardgoodNonSleeves + ",";

                    }

                    string[] arrayHardgoodSleeves = hardgoodSleeves.Split(',');

                    string[] arrayHardgoodNonSleeves = hardgoodNonSleeves.Split(',');



                    foreach (DataRow drComposition1 in allDataTable.Rows)
                    {
                        foundHardgoodSleeves = false;
                        foundHardgoodNonSleeves = false;


                        // An order line's own sleeves and non-sleeves are checked independently,
                        // and a row is kept only if both checks pass.
                        string strSleeves = drComposition1["sleeves"].ToString().Trim();
                        if (strSleeves != "")
                        {
                            foundHardgoodSleeves = hardgoodSleevesHaveEqualComposition(strSleeves, arrayHardgoodSleeves);
                        }
                        else {
                            foundHardgoodSleeves = true; //Orders without sleeves are accepted
                        }
                                                                                
                        string strNonSleeves = drComposition1["NonSleeves"].ToString().Trim();
                        if (strNonSleeves != "")
                        {
                            foundHardgoodNonSleeves = hardgoodNonSleevesHaveEqualComposition(strNonSleeves, arrayHardgoodNonSleeves);
                        }
                        else 
                        {
                            foundHardgoodNonSleeves = true;
                        }

                        
                        if (foundHardgoodSleeves && foundHardgoodNonSleeves)
                        {
                           // ImportRow copies the row into resultDataTable, since a row can belong
                           // to only one table. AcceptChanges marks the copies unchanged.
                           resultDataTable.ImportRow(drComposition1);
                           resultDataTable.AcceptChanges();
                        }
                    }
                }
                else
                {
                    // Copy duplicates schema and rows, so the caller gets a table detached from
                    // allDataTable.
                    resultDataTable = allDataTable.Copy();
                }
            }
            else
            {
                //it means the Work Group is primary
                if ((flowerColorIdFind != null) && (flowerColorIdFind != -1))
                {

                    // A primary work group with a color pins grade, color, variety and stems per
                    // bunch exactly, with no variety-level lookup.
                    gradeFind = Convert.ToInt32(drComposition["FlowerGradeId"]);
                    varietyFind = Convert.ToInt32(drComposition["FlowerVarietyId"]);

                    strQuery = " SELECT * FROM qryProductionPlanningOrderLineProductsPrimaryFlowers WHERE DatePlanned >= '" + ManufactureDate + " 00:00' AND ";
                    strQuery = strQuery + " DatePlanned <= '" + ManufactureDate + " 23:59' AND PrimaryFlowerTypeId = " + flowerTypeIdFind.ToString() + " AND FlowerGradeId = " + gradeFind.ToString() + " AND PrimaryFlowerColorId =" + flowerColorIdFind.ToString();
                    strQuery = strQuery + " AND FlowerVarietyId = " + varietyFind.ToString() + " AND StemsPerBunch = " + stemsPerBunch.ToString() + " AND QuantityPlannedToProduce > 0";
                }
                else
                {                   
                    strQuery = " SELECT * FROM qryProductionPlanningOrderLineProductsPrimaryFlowers WHERE DatePlanned >= '" + ManufactureDate + " 00:00' AND ";
                    strQuery = strQuery + " DatePlanned <= '" + ManufactureDate + " 23:59' AND PrimaryFlowerTypeId = " + flowerTypeIdFind.ToString();
                    strQuery = strQuery + " AND (PrimaryFlowerColorId IS NULL OR PrimaryFlowerColorId = -1) AND StemsPerBunch = " + stemsPerBunch.ToString() + " AND QuantityPlannedToProduce > 0 ";
                }
                allDataTable = GetDataTable(strQuery);
                resultDataTable = allDataTable.Clone();
                // Composition is a colon-separated list of secondary flower entries. Trailing
                // colons are trimmed before splitting, so "R:G:" gives ["R","G"].
                string strComposition = drComposition["Composition"].ToString().Trim();
                strComposition = strComposition.TrimEnd(':');
                string[] arrayComposition;
                bool foundSameComposition = false;
                arrayComposition = strComposition.Split(':');

                


                foreach (DataRow drComposition1 in allDataTable.Rows)
                {
                    // Each order line's SecondaryFlowers is split the same way, so it can be
                    // compared entry by entry with the work group's composition.
                    string strSecondaryComposition = drComposition1["SecondaryFlowers"].ToString().Trim();
                    strSecondaryComposition = strSecondaryComposition.TrimEnd(':');
                    foundSameComposition = false;

                    string[] arraySecondaryFlowerTypes = strSecondaryComposition.Split(':');

                    
                    // Lists of different length never match. For equal lengths, the occurrences in
                    // the row of each work-group entry are summed, and the row matches when the
                    // sum equals the length. Example: group ["R","G"] and row ["G","R"] give 1 + 1
                    // = 2, so the row matches.
                    if ((arraySecondaryFlowerTypes.Length == arrayComposition.Length))
                    {                                               
                        int lengthComposition = arrayComposition.Length;
                        int length = 0;
                        int count = 0;
                        for (length = 0; length < lengthComposition; length++)
                        {
                            string strFlowerType = arrayComposition[length];
                            count = count + findElementInArray(strFlowerType, arraySecondaryFlowerTypes);                            
                        }

                        if (count == lengthComposition)
                        {
                            foundSameComposition = true;
                        }
                    }

                    // Rows whose secondary flowers match then face the same hardgood check as the
                    // non-primary branch. The work group's lists are rebuilt on each row.
                    if (foundSameComposition)
                    {
                        if ((drComposition["HardgoodsSleeves"] != System.DBNull.Value) || (drComposition["HardgoodsNonSleeves"] != System.DBNull.Value))
                        {
                            string hardgoodSleeves = "";
                            string hardgoodNonSleeves = "";
                            if (drComposition["HardgoodsSleeves"] != System.DBNull.Value)
                            {
                                hardgoodSleeves = drComposition["HardgoodsSleeves"].ToString().Trim();
                            }
                            if (drComposition["HardgoodsNonSleeves"] != System.DBNull.Value)
                            {
                                hardgoodNonSleeves = drComposition["hardgoodsNonSleeves"].ToString().Trim();
                            }

                            if (hardgoodSleeves.Contains(","))
                            {
                                hardgoodSleeves = hardgoodSleeves.TrimEnd(',');

                            }
                            else
                            {
                                hardgoodSleeves = hardgoodSleeves + ",";
                            }

                            if (hardgoodNonSleeves.Contains(","))
                            {
                                hardgoodNonSleeves = hardgoodNonSleeves.TrimEnd(',');

                            }
                            else 
                            {
                               hardgoodNonSleeves = hardgoodNonSleeves + ",";
                            
                            }

                            string[] arrayHardgoodSleeves = hardgoodSleeves.Split(',');

                            string[] arrayHardgoodNonSleeves = hardgoodNonSleeves.Split(',');



                            foundHardgoodSleeves = false;
                            foundHardgoodNonSleeves = false;


                            string strSleeves = drComposition1["sleeves"].ToString().Trim();
                            if (strSleeves != "")
                            {
                                foundHardgoodSleeves = hardgoodSleevesHaveEqualComposition(strSleeves, arrayHardgoodSleeves);
                            }
                            else
                            {
                                foundHardgoodSleeves = true;
                            }

                            string strNonSleeves = drComposition1["NonSleeves"].ToString().Trim();
                            if (strNonSleeves != "")
                            {
                                foundHardgoodNonSleeves = hardgoodNonSleevesHaveEqualComposition(strNonSleeves, arrayHardgoodNonSleeves);
                            }
                            else
                            {
                                foundHardgoodNonSleeves = true;
                            }

                            if (foundHardgoodSleeves && foundHardgoodNonSleeves)
                            {
                                resultDataTable.ImportRow(drComposition1);
                                resultDataTable.AcceptChanges();
                            }
                        }
                        else
                        {
                            // A work group without hardgood lists accepts every row whose
                            // composition matched.
                            resultDataTable.ImportRow(drComposition1);
                            resultDataTable.AcceptChanges();
                        }
                    }
                }
            }
          
            return resultDataTable;
        }


        /// <summary>
        /// Checks whether an order line's comma-separated sleeves list holds the same codes as the
        /// work group's prepared array, in any order. The row's list is normalized with the same
        /// trailing-comma rule the caller used. Lists of different length return false without
        /// comparing entries. Example: group "A,B," gives ["A","B"] and row "B,A" gives ["B","A"];
        /// each code occurs once in both, so the result is true.
        /// </summary>
        public bool hardgoodSleevesHaveEqualComposition(string sleeves, string[] hardgoodSleevesArray)
        {
        	bool foundEqualComposition = false;
            if (sleeves.Contains(","))
            {
                sleeves = sleeves.TrimEnd(',');

            }
            else
            {
                sleeves = sleeves + ",";
            }

            string[] arraySleeves = sleeves.Split(',');
            if ((arraySleeves.Length == hardgoodSleevesArray.Length))
            {                
                int lengthArray = hardgoodSleevesArray.Length;
                int length = 0;
                int count = 0;

                for (length = 0; length < lengthArray; length++)
                {
                    string strFlowerType = hardgoodSleevesArray[length].Trim();
                    // findElementInArray returns a count of occurrences, not a yes or no. A code
                    // counts only when it occurs as often in arraySleeves as in the work group's
                    // list, so repeated or empty entries cannot make up for an absent code.
                    if (findElementInArray(strFlowerType, arraySleeves) == findElementInArray(strFlowerType, hardgoodSleevesArray))
                    {
                        count = count + 1;
                    }
                }

                // Every entry of the work group's array must pass the count check for the lists to
                // count as equal.
                if (count == lengthArray)
                {
                    foundEqualComposition = true;
                }
                else 
                {
                    foundEqualComposition = false;
                }
            }
        	return foundEqualComposition;
        }
        
        /// <summary>
        /// Mirrors hardgoodSleevesHaveEqualComposition for the non-sleeve hardgood list: same
        /// normalization, same length check and same per-code occurrence comparison.
        /// </summary>
        public bool hardgoodNonSleevesHaveEqualComposition(string nonSleeves, string[] hardgoodNonSleevesArray)
        {
        	bool foundEqualComposition = false;
            if (nonSleeves.Contains(","))
            {
                nonSleeves = nonSleeves.TrimEnd(',');

            }
            else
            {
                nonSleeves = nonSleeves + ",";
            }

            string[] arrayNonSleeves = nonSleeves.Split(',');
            if ((arrayNonSleeves.Length == hardgoodNonSleevesArray.Length))
            {                
                int lengthArray = hardgoodNonSleevesArray.Length;
                int length = 0;
                int count = 0;

                for (length = 0; length < lengthArray; length++)
                {
                    string strFlowerType = hardgoodNonSleevesArray[length].Trim();
                    // Each code must occur as often in the order line's list as in the work
                    // group's list, so a repeated code on one side only fails the match.
                    if (findElementInArray(strFlowerType, arrayNonSleeves) == findElementInArray(strFlowerType, hardgoodNonSleevesArray))
                    {
                        count = count + 1;
                    }
                }

                if (count == lengthArray)
                {
                    foundEqualComposition = true;
                }
                else 
                {
                    foundEqualComposition = false;
                }
            }
        	return foundEqualComposition;
        }
        

    
        /// <summary>
        /// Counts the entries of Array that equal element after trimming each entry. The comparison
        /// is the ordinal, case-sensitive string ==. The element itself is not trimmed, so callers
        /// pass trimmed values. An empty Array returns 0.
        /// </summary>
        public int findElementInArray(string element, string[] Array)
        {
            int found = 0;
            int length = 0;
            int lengthArray = Array.Length;
            string itemArray = "";
            for (length = 0; length < lengthArray; length++)
            {
                itemArray = Array[length].Trim();
                if (itemArray == element)
                {
                    found = found + 1;
                }
            }
            return found;
        }


        /// <summary>
        /// Doubles every single quote so the value can sit inside a '...' SQL literal without
        /// ending it early. A null value is returned as null.
        /// </summary>
        private static string EscapeSqlLiteral(string value)
        {
            return value == null ? null : value.Replace("'", "''");
        }

    }
}
