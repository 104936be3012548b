/*
 * Reads flower catalogue reference data through the second connection string and packs it into one
 * named DataSet for synchronisation. Most query methods build a SQL string, run it through
 * DBManagerCommon.GetDataTable and return the result. Company-scoped queries match
 * BusinessCore.BusinessUnits.Code against the company code after its single quotes are doubled.
 * GetDataSourceSyncFlowers is the entry point: it resolves the business unit id first, fetches
 * each table in turn and derives type and colour codes for every flower code row. It then passes
 * the codes, flowers and type-grade pairs to GetJalreRiaFlowersDictionary, which filters the codes
 * down to those the company uses.
 */
namespace JalriNo.Integration.CylaFen
{
    using System;
    using System.Linq;

    using System.Data;
    using System.Data.SqlClient;
    using GalviNor.Core;

    using JalriNo.Common.BusinessEntities;
    using JalriNo.Common.DataAccess;

    using JalriNo.Flowers.BusinessEntities;
    using JalriNo.Flowers.DataAccess;

    using JalriNo.Hardgoods.BusinessEntities;
    using JalriNo.Hardgoods.DataAccess;

    using JalriNo.Products.BusinessEntities;
    using JalriNo.Products.DataAccess;

    /// <summary>
    /// Holds only the two connection strings. Each method creates its own DBManagerCommon or
    /// SqlConnection per call, so an instance carries no query state from one call to the next.
    /// </summary>
    public class TVFlowersController
    {

        protected string jalriNoConnectionString;

        /// <summary>
        /// Every query in this class, including the parameterised lookup in GetBusinessUnitId, runs
        /// against this connection string.
        /// </summary>
        protected string tvConnectionString;

        /// <summary>
        /// Stores both connection strings as given, without checking them.
        /// </summary>
        public TVFlowersController(string JalriNoConnectionString, string TVConnectionString)
        {
            this.jalriNoConnectionString = JalriNoConnectionString;
            this.tvConnectionString = TVConnectionString;
 
        }

        /// <summary>
        /// Doubles each single quote so the value can sit inside a single-quoted T-SQL literal:
        /// O'Neil becomes O''Neil. Callers trim or ToString the value first, so a null company code
        /// throws NullReferenceException before it reaches this method.
        /// </summary>
        private static string EscapeSqlLiteral(string value)
        {
            return value.Replace("'", "''");
        }

        /// <summary>
        /// Returns every flower family's Code and Name with no company filter. The empty table
        /// created first is replaced by the query result.
        /// </summary>
        public DataTable GetFlowerFamiliesDataTable()
        {

            DataTable dataTable = new DataTable();
            DBManagerCommon dbManagerCommon = new DBManagerCommon(this.tvConnectionString);

            string sql = "SELECT  [Code],[Name] FROM Products.FlowerFamilies";

            dataTable = dbManagerCommon.GetDataTable(sql);

            return dataTable;
        } 
 

        public DataTable GetFlowerColorCategoriesDataTable()
        {

            DataTable dataTable = new DataTable();
            DBManagerCommon dbManagerCommon = new DBManagerCommon(this.tvConnectionString);

            // The missing space before FROM is accepted by SQL Server because the closing bracket
            // already ends the identifier.
            string sql = "SELECT [Code],[Name]FROM Products.FlowerColorCategories";

            dataTable = dbManagerCommon.GetDataTable(sql);

            return dataTable;
        } 

        public DataTable GetFlowerGradeCategoriesDataTable()
        {

            DataTable dataTable = new DataTable();
            DBManagerCommon dbManagerCommon = new DBManagerCommon(this.tvConnectionString);

            string sql = "SELECT [Code],[Name]FROM Products.FlowerGradeCategories";

            dataTable = dbManagerCommon.GetDataTable(sql);

            return dataTable;
        } 

        public DataTable GetStandardsDataTable()
        {

            DataTable dataTable = new DataTable();
            DBManagerCommon dbManagerCommon = new DBManagerCommon(this.tvConnectionString);

            // Lists every business standard with no company filter.
            string sql = "SELECT [Code],[Name]FROM BusinessCore.BusinessStandards";

            dataTable = dbManagerCommon.GetDataTable(sql);

            return dataTable;
        }


        /// <summary>
        /// Returns one row per standard code type, paired with its parent standard's code as
        /// StandardCode. The inner join leaves out code types whose BusinessStandardId matches no
        /// standard.
        /// </summary>
        public DataTable GetStandardCodeTypesDataTable()
        {
            DataTable dataTable = new DataTable();
            DBManagerCommon dbManagerCommon = new DBManagerCommon(this.tvConnectionString);
            string sql = " SELECT BusinessCore.BusinessStandards.Code AS StandardCode, BusinessCore.StandardCodeTypes.Code, BusinessCore.StandardCodeTypes.Name ";
            sql += " FROM BusinessCore.BusinessStandards INNER JOIN ";
            sql += " BusinessCore.StandardCodeTypes ON BusinessCore.BusinessStandards.BusinessStandardId = BusinessCore.StandardCodeTypes.BusinessStandardId";
            dataTable = dbManagerCommon.GetDataTable(sql);  
            return dataTable; 
        }

        /// <summary>
        /// The CTE T collects the distinct FlowerTypeIds linked to the company's business unit.
        /// Joining it to FlowerTypes returns each of the company's types once. The left outer join
        /// keeps types that have no family and returns their FlowerFamilyCode as NULL.
        /// </summary>
        public DataTable GetFlowerTypesDataTable(string companyCode)
        {
            DataTable dataTable = new DataTable();
            DBManagerCommon dbManagerCommon = new DBManagerCommon(this.tvConnectionString);
            string sql = " WITH T AS( ";
            sql += " SELECT DISTINCT(Products.FlowersBusinessUnits.FlowerTypeId) ";
            sql += " FROM   Products.FlowersBusinessUnits INNER JOIN ";
            sql += " BusinessCore.BusinessUnits ON Products.FlowersBusinessUnits.BusinessUnitId = BusinessCore.BusinessUnits.BusinessUnitId"; 
            // The company code is trimmed and its quotes are doubled before it is embedded. A code
            // with no matching business unit yields an empty CTE, so the method returns an empty
            // table.
            sql += " WHERE BusinessCore.BusinessUnits.Code = '"+ EscapeSqlLiteral(companyCode.Trim())+"')";        
            sql += " SELECT Products.FlowerTypes.FlowerTypeId, Products.FlowerTypes.Code, Products.FlowerTypes.Name, Products.FlowerTypes.IsSpecific, ";
            sql += " Products.FlowerFamilies.Code AS FlowerFamilyCode, Products.FlowerTypes.HarvestEstimateLevel,FlowerTypes.IsAssorted,FlowerTypes.PlantLyfeCicleDuration  ";
            sql += " FROM T INNER JOIN ";
            sql += " Products.FlowerTypes ON T.FlowerTypeId = Products.FlowerTypes.FlowerTypeId LEFT OUTER JOIN ";
            sql += " Products.FlowerFamilies ON Products.FlowerTypes.FlowerFamilyId = Products.FlowerFamilies.FlowerFamilyId"; 
            dataTable = dbManagerCommon.GetDataTable(sql);
            return dataTable;
        }




        /// <summary>
        /// Uses the same CTE pattern as GetFlowerTypesDataTable, but for colours: only colours that
        /// appear in the company's FlowersBusinessUnits rows are returned, each once, with their
        /// category code or NULL.
        /// </summary>
        public DataTable GetFlowerColorsDataTable(string companyCode)
        {
 
            DataTable dtFlowers = new DataTable();
            DataTable dtFlowerColors = new DataTable();


            DBManagerCommon dbManagerCommon  = new DBManagerCommon (this.tvConnectionString);

            string sql = "WITH T AS(  SELECT DISTINCT(Products.FlowersBusinessUnits.FlowerColorId)  FROM   Products.FlowersBusinessUnits ";
            sql += "INNER JOIN  BusinessCore.BusinessUnits ON Products.FlowersBusinessUnits.BusinessUnitId = BusinessCore.BusinessUnits.BusinessUnitId WHERE BusinessCore.BusinessUnits.Code = '" + EscapeSqlLiteral(companyCode.Trim()) + "') ";

            sql += "SELECT  Products.FlowerColors.FlowerColorId, Products.FlowerColors.Code, Products.FlowerColors.Name,  Products.FlowerColors.IsSpecific, Products.FlowerColorCategories.Code AS FlowerColorCategoryCode, Products.FlowerColors.IsAssorted ";
            sql += "FROM Products.FlowerColors  INNER JOIN T ON Products.FlowerColors.FlowerColorId = T.FlowerColorId ";
            // Both category ids are passed through RTRIM before they are compared, so ids that
            // differ only by trailing blanks still join.
            sql += "LEFT OUTER JOIN Products.FlowerColorCategories ON  RTRIM(Products.FlowerColors.FlowerColorCategoryId) = RTRIM(Products.FlowerColorCategories.FlowerColorCategoryId) ";  
            dtFlowerColors = dbManagerCommon.GetDataTable(sql);

            return dtFlowerColors;
        }

        /// <summary>
        /// A grade belongs to the company when some FlowerTypesGrades row for it is linked to the
        /// company's business unit through FlowerTypeGradesBusinessUnits. The CTE reduces these
        /// links to distinct grade ids.
        /// </summary>
        public DataTable GetFlowerGradesDataTable(string companyCode)
        {

            DataTable dtFlowerGrades = new DataTable();


            DBManagerCommon dbManagerCommon  = new DBManagerCommon (this.tvConnectionString);

            string sql = "WITH T AS(  SELECT DISTINCT(Products.FlowerGrades.FlowerGradeId)  FROM   Products.FlowerGrades ";
            sql += "INNER JOIN Products.FlowerTypesGrades ON Products.FlowerGrades.FlowerGradeId = Products.FlowerTypesGrades.FlowerGradeId ";
            sql += "INNER JOIN Products.FlowerTypeGradesBusinessUnits ON Products.FlowerTypesGrades.FlowerTypeGradeId = Products.FlowerTypeGradesBusinessUnits.FlowerTypeGradeId ";
            sql += "INNER JOIN  BusinessCore.BusinessUnits ON Products.FlowerTypeGradesBusinessUnits.BusinessUnitId = BusinessCore.BusinessUnits.BusinessUnitId WHERE BusinessCore.BusinessUnits.Code = '" + EscapeSqlLiteral(companyCode.Trim()) + "') ";

            // The category code is aliased FloweGradeCategoryCode, and consumers of this table
            // must read the column under that exact name.
            sql += "SELECT Products.FlowerGrades.FlowerGradeId, Products.FlowerGrades.Code, Products.FlowerGrades.Name, Products.FlowerGrades.FlowerGradeCategoryId,  Products.FlowerGradeCategories.Code AS FloweGradeCategoryCode ";
            sql += "FROM Products.FlowerGrades INNER JOIN T ON Products.FlowerGrades.FlowerGradeId = T.FlowerGradeId ";
            sql += "LEFT OUTER JOIN Products.FlowerGradeCategories ON RTRIM(Products.FlowerGrades.FlowerGradeCategoryId) = RTRIM(Products.FlowerGradeCategories.FlowerGradeCategoryId)"; 

            dtFlowerGrades = dbManagerCommon.GetDataTable(sql);
            return dtFlowerGrades;
        }

        /// <summary>
        /// Returns the distinct (FlowerTypeId, FlowerGradeId) pairs enabled for the company, as
        /// strings. GetJalreRiaFlowersDictionary later uses them as the final filter on codes. The
        /// inner join to FlowerGradeCategories drops grades that have no category, unlike the left
        /// join in GetFlowerGradesDataTable.
        /// </summary>
        public DataTable GetFlowerTypesAndGradesDataTable(string companyCode)
        {

            DataTable dataTable = new DataTable();
            DBManagerCommon dbManagerCommon = new DBManagerCommon(this.tvConnectionString);
            DataTable dtFlowerTypesAndGrades = new DataTable();

            string sql = " SELECT  Products.FlowerTypesGrades.FlowerTypeId, Products.FlowerTypesGrades.FlowerGradeId ";
            sql += " FROM Products.FlowerTypeGradesBusinessUnits INNER JOIN ";
            sql += " Products.FlowerTypesGrades ON Products.FlowerTypeGradesBusinessUnits.FlowerTypeGradeId = Products.FlowerTypesGrades.FlowerTypeGradeId INNER JOIN ";
            sql += " Products.FlowerGrades ON Products.FlowerTypesGrades.FlowerGradeId = Products.FlowerGrades.FlowerGradeId INNER JOIN ";
            sql += "  BusinessCore.BusinessUnits ON Products.FlowerTypeGradesBusinessUnits.BusinessUnitId = BusinessCore.BusinessUnits.BusinessUnitId INNER JOIN ";
            sql += "  Products.FlowerGradeCategories ON Products.FlowerGrades.FlowerGradeCategoryId = Products.FlowerGradeCategories.FlowerGradeCategoryId AND ";
            sql += "  Products.FlowerGrades.FlowerGradeCategoryId = Products.FlowerGradeCategories.FlowerGradeCategoryId ";
            // This method applies ToString rather than Trim, so a company code with surrounding
            // spaces will not match here, although it would match in the other company queries.
            sql += " WHERE  BusinessCore.BusinessUnits.Code = '" + EscapeSqlLiteral(companyCode.ToString()) + "'";
 


            dataTable = dbManagerCommon.GetDataTable(sql);
            // The two-column string structure collects the pairs; the query result itself is only
            // read.
            dtFlowerTypesAndGrades = this.GetFlowerTypesAndGradesStructure();

            string condition;
            DataRow[] dr;

            foreach (DataRow row in dataTable.Rows)
            {
                condition = "";

                // Builds a DataTable.Select filter that looks for a pair already copied into the
                // structure table.
                condition = " FlowerTypeId = '" + row["FlowerTypeId"].ToString() + "' AND FlowerGradeId = '" + row["FlowerGradeId"].ToString() + "'";

                dr = dtFlowerTypesAndGrades.Select(condition);

                // The pair is added only when no matching row exists yet. If the query returns
                // (T1, G1) twice, the second occurrence finds the first and is skipped. Each row
                // scans the whole output table, so the cost grows with the square of the row
                // count.
                if (dr.Length == 0)
                {
                    DataRow newRow = dtFlowerTypesAndGrades.NewRow();
                  
                    newRow["FlowerTypeId"] = row["FlowerTypeId"].ToString().Trim();
                    newRow["FlowerGradeId"] = row["FlowerGradeId"].ToString().Trim();
                    dtFlowerTypesAndGrades.Rows.Add(newRow);
                }
            }

            return dtFlowerTypesAndGrades;
        } 



        /// <summary>
        /// Returns one row per FlowersBusinessUnits link for the company, with the variety's ids.
        /// There is no DISTINCT, so a variety linked more than once appears more than once.
        /// GetJalreRiaFlowersDictionary reads FlowerTypeId, FlowerColorId and FlowerVarietyId from
        /// these rows.
        /// </summary>
        public DataTable GetFlowersDataTable(string companyCode)
        {

            DataTable dataTable = new DataTable();
            DBManagerCommon dbManagerCommon = new DBManagerCommon(this.tvConnectionString);
            string sql = " SELECT Products.FlowerVarieties.FlowerVarietyId, Products.FlowerVarieties.Code, Products.FlowerVarieties.Name, Products.FlowerVarieties.FlowerTypeId,";
            sql += " Products.FlowerVarieties.FlowerColorId,  Products.FlowerVarieties.SeedVarietyId";
            sql += " FROM Products.FlowersBusinessUnits INNER JOIN";
            sql += " Products.FlowerVarieties ON Products.FlowersBusinessUnits.FlowerVarietyId = Products.FlowerVarieties.FlowerVarietyId INNER JOIN ";
            sql += " BusinessCore.BusinessUnits ON Products.FlowersBusinessUnits.BusinessUnitId = BusinessCore.BusinessUnits.BusinessUnitId ";
            sql += " WHERE  BusinessCore.BusinessUnits.Code = '" + EscapeSqlLiteral(companyCode.Trim()) + "'";


             dataTable = dbManagerCommon.GetDataTable(sql);
            return dataTable;
        }

        /// <summary>
        /// Returns every flower code across all companies. Company filtering happens later in
        /// GetJalreRiaFlowersDictionary. StandardCode here is the code type's Code from
        /// StandardCodeTypes, not the business standard's code. The inner join drops codes whose
        /// StandardCodeTypeId matches no code type.
        /// </summary>
        public DataTable GetFlowerCodesDataTable()
        {
            DataTable dataTable = new DataTable();
            DBManagerCommon dbManagerCommon = new DBManagerCommon(this.tvConnectionString);
            string sql = " SELECT Products.FlowerCodes.FlowerCodeId, Products.FlowerCodes.StandardCodeTypeId, Products.FlowerCodes.Code, Products.FlowerCodes.FlowerGradeId, ";
            sql += " Products.FlowerCodes.FlowerColorId, Products.FlowerCodes.FlowerVarietyId, BusinessCore.StandardCodeTypes.Code AS StandardCode,  Products.FlowerCodes.FlowerTypeId ";
            sql += " FROM Products.FlowerCodes INNER JOIN ";
            sql += " BusinessCore.StandardCodeTypes ON Products.FlowerCodes.StandardCodeTypeId = BusinessCore.StandardCodeTypes.StandardCodeTypeId";


            dataTable = dbManagerCommon.GetDataTable(sql);
            return dataTable;
        }



        /// <summary>
        /// Reduces the company's FlowersBusinessUnits rows to distinct (FlowerTypeId,
        /// FlowerColorId) string pairs, using the same Select-then-add loop as
        /// GetFlowerTypesAndGradesDataTable.
        /// </summary>
        public DataTable GetFlowerTypesAndColorsDataTable(string companyCode)
        {

            DataTable dataTable = new DataTable();
            DataTable dtFlowerTypesAndColors = new DataTable();

            DBManagerCommon dbManagerCommon  =  new DBManagerCommon(this.tvConnectionString);

            dtFlowerTypesAndColors = GetFlowerTypesAndColorsStructure();
            // SELECT * brings every FlowersBusinessUnits column, but the loop below reads only
            // FlowerTypeId and FlowerColorId.
            string sql = " SELECT  Products.FlowersBusinessUnits.*, BusinessCore.BusinessUnits.Code, BusinessCore.BusinessUnits.Name ";
            sql += " FROM BusinessCore.BusinessUnits INNER JOIN ";
            sql += " Products.FlowersBusinessUnits ON BusinessCore.BusinessUnits.BusinessUnitId = Products.FlowersBusinessUnits.BusinessUnitId";
            sql += " WHERE CODE = '" + EscapeSqlLiteral(companyCode.Trim()) + "'";

            dataTable = dbManagerCommon.GetDataTable(sql);
            string condition;
            DataRow[] dr;

            foreach (DataRow row in dataTable.Rows)
            {
                  condition = "";

                condition = " FlowerTypeId = '" + row["FlowerTypeId"].ToString() + "' AND FlowerColorId = '" + row["FlowerColorId"].ToString() + "'";

                dr = dtFlowerTypesAndColors.Select(condition);

                if (dr.Length == 0)
                {
                    DataRow newRow = dtFlowerTypesAndColors.NewRow();

                    newRow["FlowerTypeId"] = row["FlowerTypeId"].ToString().Trim();
                    newRow["FlowerColorId"] = row["FlowerColorId"].ToString().Trim();
                    dtFlowerTypesAndColors.Rows.Add(newRow);
                }
            }

            return dtFlowerTypesAndColors;
        }



        /// <summary>
        /// Returns entity codes attached to the FlowerVarieties table. Each row carries the code
        /// type's code as CodeType and the business standard's code as StandardCode, which differs
        /// from what StandardCode means in GetFlowerCodesDataTable.
        /// </summary>
        public DataTable GetEntityCodes()
        {
            DataTable dataTable = new DataTable();
            DBManagerCommon dbManagerCommon = new DBManagerCommon(this.tvConnectionString);
            string sql = "SELECT  Products._EntityCodes._EntityCodeId, ";
            sql += " Products._EntityCodes.Id, Products._EntityCodes.StandardCodeTypeId, Products._EntityCodes.Code, BusinessCore.StandardCodeTypes.Code AS CodeType, ";
            sql += " BusinessCore.BusinessStandards.Code AS StandardCode ";
            sql += " FROM  Products._EntityCodes ";
            sql += " INNER JOIN BusinessCore.StandardCodeTypes ON Products._EntityCodes.StandardCodeTypeId = BusinessCore.StandardCodeTypes.StandardCodeTypeId INNER JOIN ";
            sql += " BusinessCore.BusinessStandards ON BusinessCore.StandardCodeTypes.BusinessStandardId = BusinessCore.BusinessStandards.BusinessStandardId ";
            sql += " WHERE Products._EntityCodes.[table] = 'FlowerVarieties'";

            dataTable = dbManagerCommon.GetDataTable(sql);
            return dataTable;
        }

        /// <summary>
        /// Builds an empty table with two string columns. GetFlowerTypesAndColorsDataTable fills it
        /// with distinct pairs.
        /// </summary>
        public DataTable GetFlowerTypesAndColorsStructure()
        {
            DataTable dataTable = new DataTable()
            {
                Columns = 
                { 
                    { "FlowerTypeId", System.Type.GetType("System.String") },
                    { "FlowerColorId", System.Type.GetType("System.String") } 

                }
            };

            return dataTable;
        }

        /// <summary>
        /// Builds an empty table with two string columns. GetFlowerTypesAndGradesDataTable fills it
        /// with distinct pairs.
        /// </summary>
        public DataTable GetFlowerTypesAndGradesStructure()
        {
            DataTable dataTable = new DataTable()
            {
                Columns = 
                { 
                    { "FlowerTypeId", System.Type.GetType("System.String") },
                    { "FlowerGradeId", System.Type.GetType("System.String") } 

                }
            };

            return dataTable;
        }


        /// <summary>
        /// Builds exactly the same two columns, FlowerTypeId and FlowerGradeId, as
        /// GetFlowerTypesAndGradesStructure.
        /// </summary>
        public DataTable GetFlowerColorsStructure()
        {
            DataTable dataTable = new DataTable()
            {
                Columns = 
                { 
                    { "FlowerTypeId", System.Type.GetType("System.String") },
                    { "FlowerGradeId", System.Type.GetType("System.String") } 

                }
            };

            return dataTable; 

        }


        /// <summary>
        /// Filters flower codes in three stages. First it keeps codes that match a company flower's
        /// type and colour, where the code has the same variety or no variety. Next it adds every
        /// code that has no variety. Finally it keeps only the codes whose (type, grade) pair is
        /// enabled for the company. Each stage drops a row whose Code and StandardCode already
        /// appear in its target, so the first row seen wins. dtFlowerCodes must already carry
        /// FlowerTypeCode and ColorCode.
        /// </summary>
        public DataTable GetJalreRiaFlowersDictionary(DataTable dtFlowerCodes, DataTable dtFlowers, DataTable dtFlowerTypesAndGrades)
        {
            DataTable dt = new DataTable();
            DataTable dtPreviousStep = new DataTable();
      
            // Both the intermediate table and the result use the shared ten-column layout, so the
            // three copy blocks below can move the same columns.
            dtPreviousStep = GetJalreRiaDataTableStructure();
            dt = GetJalreRiaDataTableStructure();

            // Stage one runs once per company flower. Example: the flower has T1/C1/V1 and the
            // codes are X (T1,C1,V1), Y (T1,C1,no variety) and Z (T1,C1,V2). The filter picks X
            // and Y and leaves Z out.
            foreach (DataRow row in dtFlowers.Rows)
            {

                string condition;
                condition = "";
                // The IS NULL branch makes a code without a variety apply to every variety of that
                // type and colour.
                condition = " FlowerTypeId = '" + row["FlowerTypeId"].ToString() + "' AND FlowerColorId = '" + row["FlowerColorId"].ToString() + "' AND (FlowerVarietyId = '" + row["FlowerVarietyId"].ToString() + "' OR FlowerVarietyId IS NULL)";

                DataRow[] drFoundRows;
                drFoundRows = dtFlowerCodes.Select(condition);

                foreach (DataRow rw in drFoundRows)
                {
                    DataRow newRow = dtPreviousStep.NewRow();
                    newRow["FlowerCodeId"] = rw["FlowerCodeId"].ToString().Trim();
                    newRow["StandardCodeTypeId"] = rw["StandardCodeTypeId"].ToString().Trim();
                    newRow["Code"] = rw["Code"].ToString().Trim();
                    newRow["FlowerGradeId"] = rw["FlowerGradeId"].ToString().Trim();
                    newRow["FlowerColorId"] = rw["FlowerColorId"].ToString().Trim();

                    // A null variety is left unset, so the new row keeps NULL instead of an empty
                    // string. The IS NULL filters and later copies depend on that.
                    if (rw["FlowerVarietyId"] != (System.DBNull.Value))
                    {
                        newRow["FlowerVarietyId"] = rw["FlowerVarietyId"].ToString().Trim();
                    }

                    newRow["StandardCode"] = rw["StandardCode"].ToString().Trim();
                    newRow["FlowerTypeId"] = rw["FlowerTypeId"].ToString().Trim();
                    newRow["FlowerTypeCode"] = rw["FlowerTypeCode"].ToString().Trim();
                    newRow["ColorCode"] = rw["ColorCode"].ToString().Trim();

                    int valueIndex = -1;
                    // Both values are trimmed here, and the stored values were trimmed when their
                    // rows were inserted, so the duplicate check compares trimmed text.
                    valueIndex = findColumnValueInDataTable(dtPreviousStep, rw["Code"].ToString().Trim(), rw["StandardCode"].ToString().Trim());

                    if (valueIndex == -1)
                    {
                        dtPreviousStep.Rows.Add(newRow);
                    }

                }
            }

            {

                DataRow[] drFoundRows;
                string condition = "";
                // Stage two takes every variety-less code regardless of company flowers. Codes
                // already added in stage one, like Y in the example, are skipped by the duplicate
                // check.
                condition = "  FlowerVarietyId IS NULL ";
                drFoundRows = dtFlowerCodes.Select(condition);

                foreach (DataRow rw in drFoundRows)
                {
                    DataRow newRow = dtPreviousStep.NewRow();
                    newRow["FlowerCodeId"] = rw["FlowerCodeId"].ToString().Trim();
                    newRow["StandardCodeTypeId"] = rw["StandardCodeTypeId"].ToString().Trim();
                    newRow["Code"] = rw["Code"].ToString().Trim();
                    newRow["FlowerGradeId"] = rw["FlowerGradeId"].ToString().Trim();
                    newRow["FlowerColorId"] = rw["FlowerColorId"].ToString().Trim();

                    if (rw["FlowerVarietyId"] != (System.DBNull.Value))
                    {
                        newRow["FlowerVarietyId"] = rw["FlowerVarietyId"].ToString().Trim();
                    }

                    newRow["StandardCode"] = rw["StandardCode"].ToString().Trim();
                    newRow["FlowerTypeId"] = rw["FlowerTypeId"].ToString().Trim();
                    newRow["FlowerTypeCode"] = rw["FlowerTypeCode"].ToString().Trim();
                    newRow["ColorCode"] = rw["ColorCode"].ToString().Trim();


                    int valueIndex = -1;
                    valueIndex = findColumnValueInDataTable(dtPreviousStep, rw["Code"].ToString().Trim(), rw["StandardCode"].ToString().Trim());

                     if (valueIndex == -1)
                     {
                        dtPreviousStep.Rows.Add(newRow);
                     }
                }


                string condition2;
                condition2 = "";

                // Stage three runs once per enabled type-grade pair. It copies the matching rows
                // from the intermediate table, so a code survives only if the company has its type
                // with its grade. In the example, X and Y remain only if (T1, their grade) is in
                // dtFlowerTypesAndGrades.
                foreach (DataRow row3 in dtFlowerTypesAndGrades.Rows)
                {
                    condition2 = " FlowerTypeId = '" + row3["FlowerTypeId"].ToString() + "' AND FlowerGradeId = '" + row3["FlowerGradeId"].ToString() + "'";
                    DataRow[] drFoundRows2;
                    drFoundRows2 = dtPreviousStep.Select(condition2);

                    foreach (DataRow rw2 in drFoundRows2)
                    {
                        DataRow newRow = dt.NewRow();
                        newRow["FlowerCodeId"] = rw2["FlowerCodeId"].ToString().Trim();
                        newRow["StandardCodeTypeId"] = rw2["StandardCodeTypeId"].ToString().Trim();
                        newRow["Code"] = rw2["Code"].ToString().Trim();
                        newRow["FlowerGradeId"] = rw2["FlowerGradeId"].ToString().Trim();
                        newRow["FlowerColorId"] = rw2["FlowerColorId"].ToString().Trim();

                        if (rw2["FlowerVarietyId"] != (System.DBNull.Value))
                        {
                            newRow["FlowerVarietyId"] = rw2["FlowerVarietyId"].ToString().Trim();
                        }

                        newRow["StandardCode"] = rw2["StandardCode"].ToString().Trim();
                        newRow["FlowerTypeId"] = rw2["FlowerTypeId"].ToString().Trim();
                        newRow["FlowerTypeCode"] = rw2["FlowerTypeCode"].ToString().Trim();
                        newRow["ColorCode"] = rw2["ColorCode"].ToString().Trim();
                        int valueIndex = -1;
                        valueIndex = findColumnValueInDataTable(dt, rw2["Code"].ToString().Trim(), rw2["StandardCode"].ToString().Trim());

                         if (valueIndex == -1) 
                         {
                            dt.Rows.Add(newRow);
                        }
                    }
                }

                // Returns only the stage-three table; the intermediate table is not returned.
                return dt;

            }

        }

        /// <summary>
        /// Scans every row and returns 1 as soon as Code and StandardCode both match, otherwise -1.
        /// The value is a found flag rather than a row index, and callers only test it for -1. The
        /// loop does not stop at the first match, so each call costs a full pass over the table.
        /// </summary>
        public int findColumnValueInDataTable(DataTable dtJalreRiaFlowersDictionary, string code, string standardCode)
        {
            int res = -1;
            foreach (DataRow row in dtJalreRiaFlowersDictionary.Rows)
            {
                // The comparison is ordinal and case-sensitive, so "ab" and "AB" count as
                // different codes.
                if (row["Code"].ToString() == code && row["StandardCode"].ToString() == standardCode)
                { 
                    res = 1;
                }
            }

            return res;
        }

        /// <summary>
        /// Defines the ten columns shared by both stages and the result of
        /// GetJalreRiaFlowersDictionary. The id columns are typed Guid and the codes are strings. A
        /// new column must be added here and in all three copy blocks, or it will stay empty.
        /// </summary>
        public DataTable GetJalreRiaDataTableStructure()
        {
            DataTable dataTable = new DataTable()
            {
                Columns = 
                { 
                    { "FlowerCodeId", System.Type.GetType("System.Guid") },
                    { "StandardCodeTypeId", System.Type.GetType("System.Guid") },
                    { "Code", System.Type.GetType("System.String") },
                    { "FlowerGradeId", System.Type.GetType("System.Guid") },
                    { "FlowerColorId", System.Type.GetType("System.Guid") },
                    { "FlowerVarietyId", System.Type.GetType("System.Guid") },
                    { "StandardCode", System.Type.GetType("System.String") },
                    { "FlowerTypeId", System.Type.GetType("System.Guid") },
                    { "FlowerTypeCode", System.Type.GetType("System.String") },
                    { "ColorCode", System.Type.GetType("System.String") }


                }
            };

            return dataTable;
        }


        /// <summary>
        /// When companyCode is exactly "GR" (ordinal and case-sensitive, not trimmed), no WHERE
        /// clause is added and the links of every business unit are returned. In that case
        /// businessUnitId is never read, so it may be null. For any other code, businessUnitId is
        /// trimmed, which throws if it is null.
        /// </summary>
        public DataTable GetFlowersBusinessUnits(string companyCode, string businessUnitId) 
        {

            DataTable dataTable = new DataTable();
            DBManagerCommon dbManagerCommon = new DBManagerCommon(this.tvConnectionString);
            string sql = "SELECT FlowerTypeId, FlowerColorId, FlowerVarietyId, BusinessUnitId FROM Products.FlowersBusinessUnits ";
            if (companyCode != "GR")
            {
                sql += " WHERE BusinessUnitId = '" + EscapeSqlLiteral(businessUnitId.Trim()) + "'"; 
            }
            
            dataTable = dbManagerCommon.GetDataTable(sql);
            return dataTable; 

        }



        /// <summary>
        /// Returns type-grade-to-business-unit links, filtered the same way as
        /// GetFlowersBusinessUnits: all units for "GR", otherwise only the given businessUnitId.
        /// </summary>
        public DataTable GetFlowerTypeGradesBusinessUnits(string companyCode, string businessUnitId)
        {
            DataTable dataTable = new DataTable();
            DBManagerCommon dbManagerCommon = new DBManagerCommon(this.tvConnectionString);
            string sql = " SELECT Products.FlowerTypesGrades.FlowerTypeId, Products.FlowerTypesGrades.FlowerGradeId, Products.FlowerTypeGradesBusinessUnits.BusinessUnitId ";
            sql += " FROM  Products.FlowerTypeGradesBusinessUnits INNER JOIN ";
            sql += "  Products.FlowerTypesGrades ON Products.FlowerTypeGradesBusinessUnits.FlowerTypeGradeId = Products.FlowerTypesGrades.FlowerTypeGradeId"; 

            if (companyCode != "GR")
            {
                sql += " WHERE BusinessUnitId = '" + EscapeSqlLiteral(businessUnitId.Trim()) + "'";
            }

            dataTable = dbManagerCommon.GetDataTable(sql);
            return dataTable; 


        }


        public DataTable GetProcessStages()
        {
            DataTable dataTable = new DataTable();
             
            DBManagerCommon dbManagerCommon = new DBManagerCommon(this.tvConnectionString);
            // Returns every column of ProcessStages with no filter.
            string sql = " SELECT * FROM Production.ProcessStages"; 
            dataTable = dbManagerCommon.GetDataTable(sql);
            dataTable = dbManagerCommon.GetDataTable(sql);

            return dataTable;

        }



        /// <summary>
        /// Looks up the business unit's id by its exact Code through a parameterised query, so the
        /// company code is not escaped here. The result is returned as a string.
        /// </summary>
        public string GetBusinessUnitId(string companyCode)
        {

            string businessUnitId = "";
             
            string updateSql;
            SqlConnection conn = new SqlConnection(this.tvConnectionString);                
            SqlCommand cmd = new SqlCommand ();
            // The connection is opened before the try block, so a failure to connect propagates to
            // the caller instead of returning an empty string.
            conn.Open();
            cmd.Connection = conn;

            

            try
            {
                updateSql = " SELECT BusinessUnitId FROM BusinessCore.BusinessUnits WHERE Code = @Code";
                cmd.CommandText = updateSql ;
                cmd.Parameters.AddWithValue("@Code", companyCode.ToString());
                // ExecuteScalar reads the first column of the first row, so if several units share
                // the code the first row returned wins. When no row matches, it returns null and
                // ToString throws. The catch turns that into an empty string.
                businessUnitId = cmd.ExecuteScalar().ToString(); 
            }
            catch (Exception)
            {
                // Any failure inside the try block, including a null companyCode, yields an empty
                // id rather than an exception.
                businessUnitId = "";
            }
            finally
            {
                // Closes the connection only if it is still open, and disposes the command only in
                // that branch.
                if (conn.State != System.Data.ConnectionState.Closed)
                {
                    conn.Close();
                    cmd.Dispose();
                }
            }

            return businessUnitId;
        }


        /// <summary>
        /// Builds the DataSet dsDataSourceSyncFlowers. Consumers look its tables up by the
        /// TableName values set below, so renaming one changes what they find.
        /// </summary>
        public DataSet GetDataSourceSyncFlowers(string companyCode)
        {

            DataSet dsDataSourceSyncFlowers = new DataSet("dsDataSourceSyncFlowers");

           // The id is resolved first because GetFlowersBusinessUnits and
           // GetFlowerTypeGradesBusinessUnits filter on it. An empty id from a failed lookup is
           // passed on as is.
           string businessUnitId = this.GetBusinessUnitId(companyCode);


            DataTable dt = new DataTable();
            dt = GetFlowerFamiliesDataTable().Copy();
            dt.TableName = "dtFlowerFamilies";
            dsDataSourceSyncFlowers.Tables.Add(dt);
            // Each local is disposed right after it is added; the DataSet keeps its reference to
            // the same table object.
            dt.Dispose();

            DataTable dt1 = new DataTable();
            dt1 = GetFlowerColorCategoriesDataTable().Copy();
            dt1.TableName = "dtFlowerColorCategories";
            dsDataSourceSyncFlowers.Tables.Add(dt1);
            dt1.Dispose();



            DataTable dt2 = new DataTable();
            dt2 = GetFlowerGradeCategoriesDataTable().Copy();
            dt2.TableName = "dtFlowerGradeCategories";
            dsDataSourceSyncFlowers.Tables.Add(dt2);
            dt2.Dispose();


            DataTable dt3 = new DataTable();
            dt3 = GetStandardsDataTable().Copy();
            dt3.TableName = "dtStandards";
            dsDataSourceSyncFlowers.Tables.Add(dt3);
            dt3.Dispose();


            DataTable dt4 = new DataTable();
            dt4 = GetStandardCodeTypesDataTable().Copy();
            dt4.TableName = "dtStandardCodeTypes";
            dsDataSourceSyncFlowers.Tables.Add(dt4);
            dt4.Dispose();

            DataTable dt5 = new DataTable();
            dt5 = GetFlowerTypesDataTable(companyCode).Copy();
            dt5.TableName = "dtFlowerTypes";
            dsDataSourceSyncFlowers.Tables.Add(dt5);
            dt5.Dispose();

            DataTable dt6 = new DataTable();
            dt6 = GetFlowerColorsDataTable(companyCode).Copy();
            dt6.TableName = "dtFlowerColors";
            dsDataSourceSyncFlowers.Tables.Add(dt6);
            dt6.Dispose();


            DataTable dt7 = new DataTable();
            dt7 = GetFlowerGradesDataTable(companyCode).Copy();
            dt7.TableName = "dtFlowerGrades";
            dsDataSourceSyncFlowers.Tables.Add(dt7);
            dt7.Dispose();


            DataTable dt14 = new DataTable();
            // dt14 holds the company's type-grade pairs and is passed again as the final filter to
            // GetJalreRiaFlowersDictionary below.
            dt14 = GetFlowerTypesAndGradesDataTable(companyCode).Copy();
            dt14.TableName = "dtFlowerTypesAndGrades";
            dsDataSourceSyncFlowers.Tables.Add(dt14);
            dt14.Dispose();


            DataTable dt8 = new DataTable();
            // dt8 holds the company's flowers and is passed again as the stage-one input to
            // GetJalreRiaFlowersDictionary below.
            dt8 = GetFlowersDataTable(companyCode).Copy();
            dt8.TableName = "dtFlowers";
            dsDataSourceSyncFlowers.Tables.Add(dt8);
            dt8.Dispose();

            DataTable dt15 = new DataTable();
            dt15 = GetFlowerTypesAndColorsDataTable(companyCode).Copy();
            dt15.TableName = "dtFlowerTypesAndColors";
            dsDataSourceSyncFlowers.Tables.Add(dt15);
            dt15.Dispose();




            DataTable dt10 = new DataTable();
            dt10 = GetEntityCodes().Copy();
            dt10.TableName = "dtEntityCodes";
            dsDataSourceSyncFlowers.Tables.Add(dt10);
            dt10.Dispose();



            DataTable dt11 = new DataTable();
            dt11 = GetFlowersBusinessUnits(companyCode, businessUnitId).Copy();
            dt11.TableName = "dtFlowersBusinessUnits";
            dsDataSourceSyncFlowers.Tables.Add(dt11);
            dt11.Dispose();


            DataTable dt12 = new DataTable();
            dt12 = GetFlowerTypeGradesBusinessUnits(companyCode, businessUnitId).Copy();
            dt12.TableName = "dtFlowerTypeGradesBusinessUnits";
            dsDataSourceSyncFlowers.Tables.Add(dt12);
            dt12.Dispose();


            
            DataTable dt13 = new DataTable();
            dt13 = GetFlowerCodesDataTable().Copy();
            // This table keeps every code row with its derived type and colour codes. The filtered
            // dictionary below is added twice, under "dtJalreRiaFlowersDictionary" and again under
            // "dtFlowerCodes".
            dt13.TableName = "dtFlowerCodes2";
            // These two columns do not come from the query; they are filled by the loop below and
            // must exist before GetJalreRiaFlowersDictionary runs, because that method reads
            // FlowerTypeCode and ColorCode from every matched code row.
            dt13.Columns.Add(new DataColumn("FlowerTypeCode", System.Type.GetType("System.String")));
            dt13.Columns.Add(new DataColumn("ColorCode", System.Type.GetType("System.String")));

            string code;
            string typeCode;
            string colorCode;
            // DBNull.ToString returns an empty string, so a row with no Code gets an empty type
            // and an empty colour.
            foreach(DataRow rw in dt13.Rows)
            {
                code = null;
                typeCode = "";
                colorCode = "";
                code = rw["Code"].ToString().Trim();
                // Codes are split into a two-character type prefix and the remainder as colour. A
                // four-character code such as "ABCD" gives type "AB" and colour "CD". A
                // six-character code "ABCDEF" gives type "AB" and colour "CDEF". A code of two
                // characters or fewer yields an empty colour.
                if (code.Length == 4)
                { 
                    typeCode = code.Substring(0, 2);
                    colorCode = code.Substring(2,2);
                }
                else
                { 
                    // Math.Min keeps Substring in range for short codes: "A" gives type "A", and
                    // "" gives type "".
                    typeCode = code.Substring(0, Math.Min(2, code.Length));
                    colorCode = code.Length > 2 ? code.Substring(2) : "";
                
                }

                


                rw["FlowerTypeCode"] = typeCode;
                rw["ColorCode"] = colorCode;
                   
            }
            
            // dt13 is added to the set before the dictionary is built, so the stored table and the
            // input passed below are the same object and include the derived columns.
            dsDataSourceSyncFlowers.Tables.Add(dt13);





            {


                DataTable dt16 = new DataTable();
                // The arguments are the derived codes, the company's flowers and the company's
                // type-grade pairs, in the order GetJalreRiaFlowersDictionary expects.
                dt16 = GetJalreRiaFlowersDictionary(dt13, dt8, dt14).Copy();
                dt16.TableName = "dtJalreRiaFlowersDictionary";
                dsDataSourceSyncFlowers.Tables.Add(dt16);
                dt13.Dispose();


                
                DataTable dt20 = new DataTable();
                // A separate Copy is needed because a DataTable can belong to only one DataSet's
                // Tables collection; adding dt16 a second time would throw an ArgumentException.
                dt20 = dt16.Copy();
                dt20.TableName = "dtFlowerCodes";
                dsDataSourceSyncFlowers.Tables.Add(dt20);
                dt20.Dispose();


                 

                dt16.Dispose();
 
                return dsDataSourceSyncFlowers;
            }
        }



       /// <summary>
       /// Returns every column of SI_GS_PRODUCTOS_USDA with no filter. GetDataSourceSyncFlowers
       /// does not call this method.
       /// </summary>
       public DataTable GetProductsUSDA()
        {
            DataTable dataTable = new DataTable();
            DBManagerCommon dbManagerCommon = new DBManagerCommon(this.tvConnectionString);
            String sql = "SELECT * FROM SI_GS_PRODUCTOS_USDA";

            dataTable = dbManagerCommon.GetDataTable(sql);

            return dataTable;
        }


    }
}
