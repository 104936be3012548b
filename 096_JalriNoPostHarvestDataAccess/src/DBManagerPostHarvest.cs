using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using JalriNo.Common.DataAccess;
using System.Data;
using JalriNo.BusinessEntities;
using JalriNo.Localization;
using JalriNo.Common.BusinessEntities;
using JalriNo.PostHarvest.BusinessEntities;
using JalriNo.Enums;
using JalriNo.Flowers.BusinessEntities;
using JalriNo.Flowers.DataAccess;
using System.Linq;
using System.Text.RegularExpressions;

namespace JalriNo.PostHarvest.DataAccess
{
    public partial class DBManagerPostHarvest : DBManagerCommon
    {
        #region constructors
        /// <summary>
        /// DBManagerPostHarvest constructor
        /// </summary>
        public DBManagerPostHarvest(string connectionString) : base(connectionString) { }
        #endregion

        /// <summary>
        /// Doubles the single quotes of a value that is written inside a SQL string literal.
        /// </summary>
        private static string EscapeQuotes(string value)
        {
            return value == null ? null : value.Replace("'", "''");
        }

        /// <summary>
        /// Returns a comma list unchanged when each item is, for columns, a plain, dotted or bracketed
        /// column name or SUM, COUNT, MIN, MAX or AVG of one (or of *), with an optional AS alias, and
        /// otherwise a whole number or a quoted code such as 'QB'. Any other item throws ArgumentException.
        /// </summary>
        private static string CheckSqlList(string list, bool columns, string paramName)
        {
            const string name = @"(\[[A-Za-z0-9_ ]+\]|[A-Za-z_][A-Za-z0-9_]*)";
            const string column = name + @"(\." + name + @")*";
            string itemPattern = columns
                ? "^(" + column + @"|(SUM|COUNT|MIN|MAX|AVG)\s*\(\s*(" + column + @"|\*)\s*\))(\s+AS\s+" + name + ")?$"
                : @"^(-?\d+|'([^']|'')*')$";

            foreach (string item in list.Split(','))
            {
                if (!Regex.IsMatch(item.Trim(), itemPattern, RegexOptions.IgnoreCase))
                    throw new ArgumentException("Invalid list item: " + item.Trim(), paramName);
            }
            return list;
        }

        /// <summary>
        /// Loads a harvest reception for PostHarvest purposes, that is, some columns returned by the query were removed from this data load.
        /// Those columns are typically load when not entering into the procces of a Post-Harvest operation.
        /// </summary>
        /// <param name="reader">The SqlDataReader with the data to load the reception from </param>
        /// <returns>A ThinHarvestReceptions object with the loaded data</returns>
        public ThinHarvestReceptions LoadHarvestReceptions(SqlDataReader reader)
        {
            ThinHarvestReceptions thinHarvestReceptions = new ThinHarvestReceptions();

            thinHarvestReceptions.Id = (int)reader["FarmHarvestReceptionId"];
            thinHarvestReceptions.FlowerVarietyId = (int)reader["FlowerVarietyId"];

            if (reader["FarmHarvestZoneId"] != DBNull.Value)
                thinHarvestReceptions.FarmHarvestZoneId = (int)reader["FarmHarvestZoneId"];

            thinHarvestReceptions.EmployeeRoleId = (int)(short)reader["EmployeeId"];
            thinHarvestReceptions.ReceptionDate = (DateTime)reader["ReceptionDate"];
            thinHarvestReceptions.DateCreated = (DateTime)reader["DateCreated"];
            thinHarvestReceptions.StemsPerBunch = (int)reader["StemsPerBunch"];
            thinHarvestReceptions.BunchesPerBox = (int)reader["BunchesPerBox"];
            thinHarvestReceptions.StemsPerBox = (int)reader["StemsPerBox"];
            thinHarvestReceptions.Boxes = (int)reader["Boxes"];
            thinHarvestReceptions.BoxSizeCode = ((string)reader["FarmHarvestReceptionPackCode"]).Trim();
            thinHarvestReceptions.TotalStems = (int)reader["TotalStems"];

            if (reader["UserId"] != DBNull.Value)
                thinHarvestReceptions.UserId = (int)reader["UserId"];

            if (reader["GramsPerBox"] != DBNull.Value)
                thinHarvestReceptions.GramsPerBox = (decimal)reader["GramsPerBox"];

            return thinHarvestReceptions;
        }

        public ThinHarvestReceptions GetThinHarvestReceptions(int farmHarvestReceptionId)
        {
            SqlCommand command = new SqlCommand();
            SqlDataReader reader = null;
            ThinHarvestReceptions thinHarvestReceptions = new ThinHarvestReceptions();

            command.Connection = new SqlConnection(ConnString);
            command.Connection.Open();

            try
            {
                command.CommandText = " SELECT * FROM dbo.tblFarmHarvestReceptions " +
                " WHERE FarmHarvestReceptionId = " + farmHarvestReceptionId.ToString();

                reader = command.ExecuteReader();

                while (reader.Read())
                {
                    thinHarvestReceptions = LoadHarvestReceptions(reader);                    
                }
            }
            catch (Exception ex)
            {                
                throw ex;
            }
            finally
            {
                if (reader != null)
                    if (!reader.IsClosed)
                        reader.Close();

                command.Connection.Close();
                command.Connection.Dispose();
                command.Dispose();
            }

            return thinHarvestReceptions;
        }

        public ThinHarvestReceptions GetThinHarvestReceptionsByTypeFlowers(string boxSizeCode, int flowerTypeId, int flowerVarietyId)
        {
            SqlCommand command = new SqlCommand();
            SqlDataReader reader = null;
            ThinHarvestReceptions thinHarvestReceptions = new ThinHarvestReceptions();

            command.Connection = new SqlConnection(ConnString);
            command.Connection.Open();

            try
            {
                command.CommandText = " SELECT  TOP (1) * FROM dbo.tblFarmHarvestReceptionProductPacking ";
                command.CommandText += " WHERE FarmHarvestReceptionPackCode = @BoxSizeCode";
                command.Parameters.AddWithValue("@BoxSizeCode", boxSizeCode.ToString());
                command.CommandText += " AND FlowerVarietyId = " + flowerVarietyId.ToString();
                
                reader = command.ExecuteReader();

                while (reader.Read())
                {
                    thinHarvestReceptions = LoadHarvestReceptions(reader);
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
            finally
            {
                if (reader != null)
                    if (!reader.IsClosed)
                        reader.Close();

                command.Connection.Close();
                command.Connection.Dispose();
                command.Dispose();
            }

            return thinHarvestReceptions;
        }

        /// <summary>
        ///     This function is used to get a blocckcode from a flower reception 
        /// </summary>
        /// <param name="ReceptionDate">
        ///     This datetime is used to select the receptions from a given date
        /// </param>
        /// <param name="FlowerVarietyId">
        ///     This id is used to get the blockcode by the flower that was received
        /// </param>
        /// <param name="BlockCode">
        ///     This id is the same as  FarmHarvestBlockId, and is used to get the blockcode from this flower reception.
        /// </param>
        /// <returns>
        ///     Returns a ThinHarvestReceptions with the information from the flower reception
        /// </returns>
        public ThinHarvestReceptions GetThinHarvestReceptions(DateTime ReceptionDate, int FlowerVarietyId, string BlockCode)
        {
            SqlCommand command = new SqlCommand();
            SqlDataReader reader = null;
            ThinHarvestReceptions thinHarvestReceptions = new ThinHarvestReceptions();

            command.Connection = new SqlConnection(ConnString);
            command.Connection.Open();
            try
            {
                command.CommandText = " SELECT TOP 1 * FROM dbo.tblFarmHarvestReceptions " +
                " WHERE ReceptionDate = " + FormatSQLString(ReceptionDate) + " AND " +
                " FlowerVarietyId = " + FlowerVarietyId.ToString() + "AND " +
                " FarmHarvestBlockId = " + FormatSQLString(BlockCode);
                
                reader = command.ExecuteReader();

                while (reader.Read())
                {
                    thinHarvestReceptions = LoadHarvestReceptions(reader);
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
            finally
            {
                if (reader != null)
                    if (!reader.IsClosed)
                        reader.Close();

                command.Connection.Close();
                command.Connection.Dispose();
                command.Dispose();
            }

            return thinHarvestReceptions;
        }

        public List<ThinHarvestReceptions> GetThinHarvestReceptionsByBlocksId(string BlockCodeIds)
        {
            SqlCommand command = new SqlCommand();
            SqlDataReader reader = null;
            List<ThinHarvestReceptions> thinHarvestReceptions = new List<ThinHarvestReceptions>();

            command.Connection = new SqlConnection(ConnString);
            command.Connection.Open();
            try
            {
                command.CommandText = " SELECT * FROM dbo.tblFarmHarvestReceptions " +
                " WHERE FarmHarvestBlockId IN(" + FormatSQLString(BlockCodeIds) + ")";

                reader = command.ExecuteReader();

                while (reader.Read())
                {
                    thinHarvestReceptions.Add(LoadHarvestReceptions(reader));
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
            finally
            {
                if (reader != null)
                    if (!reader.IsClosed)
                        reader.Close();

                command.Connection.Close();
                command.Connection.Dispose();
                command.Dispose();
            }

            return thinHarvestReceptions;
        }

        /// <summary>
        ///     This function is used to get the information from the SQL view qryFarmHarvestZone as a DataTable
        /// </summary>
        /// <returns>
        ///     returns a datatable from the SQL view qryFarmHarvestZone 
        /// </returns>
        public DataTable GetFarmHarvestZonesDataTable()
        {
            string SQLString = "SELECT * FROM qryFarmHarvestZone";

            return base.GetDataTable(SQLString);
        }

        /// <summary>
        ///     This function is used to get a list of FarmHarvestZone by the parameter blockId
        /// </summary>
        /// <param name="BlockId">
        ///   This id is the same as FarmHarvestBlockId
        /// </param>
        /// <returns>
        ///     returns a list of FarmHarvestZone with the same blockId
        /// </returns>
        public List<FarmHarvestZone> GetFarmHarvestZonesByBlockId(string BlockId)
        {
            return GetFarmHarvestZonesByFarmHarvestBlockId(BlockId);
        }

        /// <summary>
        ///     This function is used to get a list of FarmHarvestZone by the block code, with the active flower varities
        /// </summary>
        /// <param name="BlockId">
        ///   This id is the same as FarmHarvestBlockId
        /// </param>
        /// <returns>
        ///     returns a list of FarmHarvestZone with the same blockCode
        /// </returns>
        public List<FarmHarvestZone> GetFarmHarvestZonesByBlockIdAndActiveVarieties(string BlockId)
        {
            return GetFarmHarvestZonesByFarmHarvestBlockIdAndActiveVarieties(BlockId);
        }

        /// <summary>
        ///     Gets the active varieties from an id of farm harvest block.
        /// </summary>
        /// <param name="blockId">
        ///     Is the same as FarmHarvestBlockId and is the parameter to get the list of FlowerVariety 
        /// </param>
        /// <returns>
        ///      returns a list of FlowerVariety with the same farmHarvesBlockId
        /// </returns>
        public List<FlowerVariety> GetActiveVarietiesByFarmHarvestZonesBlockId(string blockId)
        {
            DBManagerFlowers dbManagerFlowers = new DBManagerFlowers(connectionString);
            List<FlowerVariety> flowerVarietyList = new List<FlowerVariety>();
            List<FarmHarvestZone> farmHarvesZoneList = new List<FarmHarvestZone>();
            string flowerVarietyTypeIds = "";

            farmHarvesZoneList = GetFarmHarvestZonesByFarmHarvestBlockIdAndActiveVarieties(blockId);

            var farmHarvesZoneFlowerVarietiesList = farmHarvesZoneList.Select(farmHarvesZone => farmHarvesZone.FlowerVarietyId).Distinct().ToList();

            foreach (int intFlowerTypeId in farmHarvesZoneFlowerVarietiesList)
            {
                flowerVarietyTypeIds += intFlowerTypeId + ",";
            }
            if (flowerVarietyTypeIds.Trim() != "")
            {
                flowerVarietyTypeIds = flowerVarietyTypeIds.Substring(0, flowerVarietyTypeIds.Length - 1);
                flowerVarietyList = dbManagerFlowers.GetFlowerVarietiesByTypeIds(flowerVarietyTypeIds);
            }

            return flowerVarietyList;
        }

        /// <summary>
        ///     Gets the active varieties from an id of farm harvest block. Same to method above, but the data will be taken as a 
        /// pos representation
        /// </summary>
        /// <param name="blockId">Is the same as FarmHarvestBlockId and is the parameter to get the list of FlowerVariety </param>
        /// <returns>returns a list of FlowerVariety with the same farmHarvesBlockId</returns>
        public List<FlowerVariety> GetActiveVarietiesByFarmHarvestZonesBlockIdPos(string blockId)
        {
            DBManagerFlowers dbManagerFlowers = new DBManagerFlowers(connectionString);
            List<FlowerVariety> flowerVarietyList = new List<FlowerVariety>();
            DataTable dtFarmHarvesZoneList = GetFarmHarvestZonesByFarmHarvestBlockIdAndActiveVarietiesPos(blockId);

            for (int i = 0; i < dtFarmHarvesZoneList.Rows.Count; i++)
            {
                flowerVarietyList.Add(dbManagerFlowers.LoadFlowerVarietyPos(dtFarmHarvesZoneList.Rows[i]));
            }

            return flowerVarietyList;
        }

        /// <summary>
        ///     This method is used for integration purposes.
        /// </summary>
        /// <param name="IntegrationCode">
        ///     The code that will be used to get the zones from integration purposes
        /// </param>
        /// <returns>
        ///     returns a DataTable with all the zones from the selected integrationCode
        /// </returns>
        public DataTable GetFarmHarvestZonesDataTableByIntegrationCode(string IntegrationCode)
        {
            string SQLString = "SELECT * FROM tblFarmHarvestZones WHERE IntegrationCode=" +
                FormatSQLString(IntegrationCode);

            return base.GetDataTable(SQLString);
        }

        /// <summary>
        ///     This method is used to get the receptions from a given date
        /// </summary>
        /// <param name="receptionDate">
        ///     Gets the receptions from a given date
        /// </param>
        /// <param name="sortBy">
        ///     The column used to sort the receptions
        /// </param>
        /// <param name="sortMode">
        ///     The way that the sort has to be made, ASC or DESC
        /// </param>
        /// <returns>
        ///     Returns a datatable with the receptions from the given date
        /// </returns>
        public DataTable GetFarmHarvestReceptionsDataTable(string receptionDate, string sortBy, string sortMode)
        {
            string SQLString = " SELECT tblFarmHarvestReceptions2.*, qryFlowers.FlowerType,qryFlowers.TypeId, qryFlowers.PrimaryColor, qryFlowers.Variety," +
                "tblFarmHarvestBlocks.Code AS BlockCode,   " +
                "tblEmployees.FullName, tblFarmHarvestReceptionPacks.Name AS BoxName, tblFarmHarvestReceptionPacks.FarmHarvestReceptionPackCode AS BoxSizeCode, " +
                " CASE UserId " +
                " WHEN 0 " +
                " THEN 'Producción' " +
                " WHEN 1 THEN 'Nacional' WHEN 2 THEN 'Dumps' " +
                " WHEN 3 THEN 'Yemas' END " +
                " AS [Use], " +
                " tblFarmHarvestReceptionPacks.Name as BoxName, " +
                // This query gets the storage zone from the lot that is being displayed (POLineId is the key to find the lot)
                "(SELECT top 1 " +
                // We select the name of the zone
                " tblFlowerStorageZones.Name " +
                " FROM  tblFarmHarvestReceptions INNER JOIN " +
                " tblFlowersInventory ON tblFarmHarvestReceptions.FarmHarvestReceptionId = tblFlowersInventory.POLineId " +
                // Which are joined by the ZoneId from the table tblFlowersInventory and tblFlowerStorageZones
                "LEFT JOIN  tblFlowerStorageZones ON  tblFlowersInventory.ZoneId = tblFlowerStorageZones.ZoneId " +
                // And finall filtered by the POLineId (still working with the lot)
                "WHERE tblFlowersInventory.POLineId=tblFarmHarvestReceptions2.FarmHarvestReceptionId) StorageZone, " +
                "   (SELECT top 1 " +
                // Same as the previous query but selecting the ZoneId
                "   tblFlowerStorageZones.ZoneId FROM  tblFarmHarvestReceptions INNER JOIN " +
                "  tblFlowersInventory ON tblFarmHarvestReceptions.FarmHarvestReceptionId = tblFlowersInventory.POLineId " +
                " LEFT JOIN  tblFlowerStorageZones ON  tblFlowersInventory.ZoneId = tblFlowerStorageZones.ZoneId " +
                "WHERE tblFlowersInventory.POLineId=tblFarmHarvestReceptions2.FarmHarvestReceptionId) " +
                " ZoneId " +
                " FROM tblFarmHarvestReceptions as tblFarmHarvestReceptions2 " +
                " INNER JOIN  tblEmployees ON tblFarmHarvestReceptions2.EmployeeId = tblEmployees.EmployeeId" +
                " INNER JOIN  tblFarmHarvestReceptionPacks ON tblFarmHarvestReceptions2.FarmHarvestReceptionPackCode = tblFarmHarvestReceptionPacks.FarmHarvestReceptionPackCode" +
                " INNER JOIN  qryFlowers ON tblFarmHarvestReceptions2.FlowerVarietyId = qryFlowers.FlowerId" +
                " INNER JOIN  tblFarmHarvestBlocks ON tblFarmHarvestReceptions2.FarmHarvestBlockId = tblFarmHarvestBlocks.FarmHarvestBlockId " +
                " WHERE ReceptionDate = '" + EscapeQuotes(receptionDate.ToString()) + " 00:00:00'" +
                " ORDER BY " + BuildOrderByColumns(sortBy + " " + sortMode); 
            return base.GetDataTable(SQLString); 
        }

        /// <summary>
        ///     This method is used to get the id from the default bunch status from the SQL view "Settings.Inventory"
        /// </summary>
        /// <returns>returns the Id of the bunch default status</returns>
        public int GetInventorySettings()
        {
            string SQLString = "SELECT * FROM [Settings.Inventory] WHERE Id = 0";
            DataTable dtInventory = new DataTable();
            DataRow drInventory;

            dtInventory = base.GetDataTable(SQLString);

            if (dtInventory.Rows.Count > 0)
                drInventory = dtInventory.Rows[0];
            else
                drInventory = null;

            return (int)drInventory["DefaultStatusId"];
        }

        /// <summary>
        ///     This method is used to get a DataTable with the inventory information from the post harvest. New parameters are added as new filters
        /// choosed by the user, inventoryZone,DateFrom,DateTo,flowerTypes,flowers,colors,boxType
        /// </summary>
        /// <param name="inventoryZone">
        ///     inventoryZone is the id of an area of the greenhouse
        /// </param>
        /// <param name="DateFrom">
        ///     DateFrom is the date from the beginning
        /// </param>
        /// <param name="DateTo">
        ///     DateTo is the date of the end of the search range
        /// </param>
        /// <param name="flowerTypes">
        ///     flowerType is the type of flower for the filter
        /// </param>
        /// <param name="flowers">
        ///     flowers is the name(variety) that the user wants to get from the inventory
        /// </param>
        /// <param name="colors">
        ///     colors is the color of the flower that the user needs from the inventory
        /// </param>
        /// <param name="boxType">
        ///     boxType is the type of the box that the user wants to get from the inventory
        /// </param>
        /// <param name="farmZones">
        ///     farmZones is the zone of the field that the user choose
        /// </param>
        /// <param name="groupByColumns">
        ///     groupByColumns is the list of columns that the user choose to group the inventory by
        /// </param>
        /// <param name="columns">
        ///     columns are the columns of the data table that the user wants to get from the inventory
        /// </param>
        /// <param name="sortBy">
        ///     sortBy is the column that will be used to sort the inventory
        /// </param>
        /// <param name="sortMode">
        ///     sortMode is the way that the table will be sorted, could be ASC or DESC.
        /// </param>
        /// <returns>
        ///     returns the inventory filtered and ordered by the parameters
        /// </returns>
        public DataTable GetPostHarvestInventoryDataTable(string inventoryZone, string DateFrom, string DateTo, string flowerTypes, string flowers
             , string colors, string boxType, string farmZones, string groupByColumns, string columns, string sortBy, string sortMode)
         {
	        groupByColumns = CheckSqlList(groupByColumns, true, "groupByColumns").Replace("Age", "DATEDIFF(day, DateCreated, ISNULL(DateOut,getDate()))");
            columns = CheckSqlList(columns, true, "columns").Replace("Age", "DATEDIFF(day, DateCreated, ISNULL(DateOut,getDate())) AS Age");

	         string SQLString = " SELECT "+ columns + " FROM qryPostHarvestInventory WHERE BoxType = 2 AND TypesActive=1 "; 
	         if (inventoryZone != "-1")
	         {
		         SQLString = SQLString + " AND InventoryZone IN ("+ CheckSqlList(inventoryZone, false, "inventoryZone") +")";
	         }
	         if (flowers != "-1")
	         {
		         SQLString = SQLString + " AND FlowerId IN ("+ CheckSqlList(flowers, false, "flowers") +")";
	         }
	         if (flowerTypes != "-1")
	         {
		         SQLString = SQLString + " AND TypeId IN ("+ CheckSqlList(flowerTypes, false, "flowerTypes") +")";
	         }
	         if (colors != "-1")
	         {
		         SQLString = SQLString + " AND PrimaryColorId IN ("+ CheckSqlList(colors, false, "colors") +")";
	         }
	         if (boxType != "-1")
	         {
		         SQLString = SQLString + " AND FarmHarvestReceptionPackCode IN ("+ CheckSqlList(boxType, false, "boxType") +")";
	         }
	         if (farmZones != "-1")
	         {
		        SQLString = SQLString + " AND FarmHarvestZoneId IN ("+ CheckSqlList(farmZones, false, "farmZones") +")";
	         }
             if (DateFrom != "")
             {
                SQLString = SQLString + " AND DateCreated >= '" + EscapeQuotes(DateFrom) + " 12:00 AM'";
             }
             if (DateTo != "")
             {
                 SQLString = SQLString + " AND DateCreated <= '" + EscapeQuotes(DateTo) + " 11:59 PM'";
             }
            
             SQLString = SQLString + " GROUP BY "+ groupByColumns + " ORDER BY " + BuildOrderByColumns(sortBy + " " + sortMode);

	        return  base.GetDataTable(SQLString);
        }

        /// <summary>
        ///     This is an ancient method that was used to get the boxes that are still in flowerInventory, most of them are not
        /// being used at this moment
        /// </summary>
        /// <param name="BoxTypeId">
        ///     Gets the boxes with a given BoxTypeId
        /// </param>
        /// <param name="BoxSizeId">
        ///     Gets the boxes with a given BoxSizeId
        /// </param>
        /// <param name="ProductId">
        ///     Gets the boxes with a given ProductId
        /// </param>
        /// <param name="ProductTypeId">
        ///     Gets the boxes with a given ProductTypeId
        /// </param>
        /// <param name="BlockCodeId">
        ///     Gets the boxes with a given BlockCodeId
        /// </param>
        /// <returns>
        ///     returns a DataTable with the boxes that are stored in flowerInventory
        /// </returns>
        public DataTable GetBoxInFlowersInventory(string BoxTypeId, string BoxSizeId, string ProductId, string ProductTypeId, string BlockCodeId)
        {
            string SQLString = "";
            bool addAnd = false;
            BoxTypeId = CheckSqlList(BoxTypeId, false, "BoxTypeId");
            BoxSizeId = CheckSqlList(BoxSizeId, false, "BoxSizeId");
            ProductId = CheckSqlList(ProductId, false, "ProductId");
            ProductTypeId = CheckSqlList(ProductTypeId, false, "ProductTypeId");
            BlockCodeId = CheckSqlList(BlockCodeId, false, "BlockCodeId");

            SQLString = " SELECT Flower,BoxType, VarietyId, qryFlowersInventory.Name AS Variety, Color, ColorId, ";
            SQLString += " Sum(Stems) as TotalStems, Stems, COUNT(*) AS TotalBoxes, tblBoxSizes.BoxSizeCode, tblBoxSizes.Name AS BoxSizeName, Zone AS InventoryZone  ";
            SQLString += " FROM qryFlowersInventory INNER JOIN tblBoxSizes ON qryFlowersInventory.BoxCode = tblBoxSizes.BoxSizeCode ";
            if (BoxTypeId != "-1" || BoxSizeId != "-1" || ProductId != "-1" || ProductTypeId != "-1")
            {
                SQLString += " WHERE ";
            }
            if (BoxTypeId != "-1")
            {
                SQLString = SQLString + " BoxType IN (" + BoxTypeId.ToString() + ")";
                addAnd = true;
            }
            if (BoxSizeId != "-1")
            {
                if (addAnd)
                    SQLString += " AND ";
                SQLString = SQLString + " tblBoxSizes.BoxSizeCode IN (" + BoxSizeId.ToString() + ")";
                addAnd = true;
            }
            if (ProductId != "-1")
            {
                if (addAnd)
                    SQLString += " AND ";
                SQLString = SQLString + " VarietyId IN (" + ProductId.ToString() + ")";
                addAnd = true;
            }
            if (ProductTypeId != "-1")
            {
                if (addAnd)
                    SQLString += " AND ";
                SQLString = SQLString + " TypeId IN (" + ProductTypeId.ToString() + ")";
            }
            
            addAnd = false;

            SQLString += " GROUP BY  BoxType, tblBoxSizes.BoxSizeCode, VarietyId, qryFlowersInventory.Name, Color, BoxCode, ColorId, Flower,tblBoxSizes.Name,Zone,Stems";
            SQLString += " UNION ALL ";
            SQLString += " SELECT  '-' FLower,BoxType, NULL AS VarietyId, NULL AS Variety,  NULL AS Color, NULL AS ColorId, ";
            SQLString += " SUM(StemsPerBunch) AS TotalStems, StemsPerBunch as Stems, COUNT(*) AS TotalBoxes, tblBoxSizes.BoxSizeCode, tblBoxSizes.Name AS BoxSizeName, Zone AS InventoryZone ";
            SQLString += " FROM qryProductsInventory INNER JOIN tblBoxSizes ON qryProductsInventory.BoxCode = tblBoxSizes.BoxSizeCode ";
            if (BoxTypeId != "-1" || BoxSizeId != "-1")
            {
                SQLString += " WHERE ";
            }
            if (BoxTypeId != "-1")
            {
                SQLString = SQLString + " BoxType IN (" + BoxTypeId.ToString() + ")";
                addAnd = true;
            }
            if (BoxSizeId != "-1")
            {
                if (addAnd)
                    SQLString += " AND ";

                SQLString = SQLString + " tblBoxSizes.BoxSizeCode IN (" + BoxSizeId.ToString() + ")";
            }
            SQLString += " GROUP BY  BoxType, tblBoxSizes.BoxSizeCode,  tblBoxSizes.Name, Zone,StemsPerBunch";
            SQLString += " UNION ALL ";
            SQLString += " SELECT  FlowerType as Flower,BoxType,  FlowerVarietyId AS VarietyId, FlowerVariety AS Variety, FlowerColor AS Color, PrimaryColorId AS ColorId, ";
            SQLString += " SUM(TotalStems) AS TotalStems, StemsPerBox as Stems, COUNT(*) AS TotalBoxes , tblFarmHarvestReceptionPacks.FarmHarvestReceptionPackCode AS BoxSizeCode, tblFarmHarvestReceptionPacks.Name AS BoxSizeName, InventoryZone ";
            SQLString += " FROM qryPostHarvestInventory INNER JOIN tblFarmHarvestReceptionPacks ON qryPostHarvestInventory.FarmHarvestReceptionPackCode = tblFarmHarvestReceptionPacks.FarmHarvestReceptionPackCode ";

            if (BoxTypeId != "-1" || BoxSizeId != "-1" || ProductId != "-1" || ProductTypeId != "-1" || BlockCodeId != "-1")
            {
                SQLString += " WHERE ";
            }
            if (BoxTypeId != "-1")
            {
                SQLString = SQLString + " BoxType IN (" + BoxTypeId.ToString() + ")";
                addAnd = true;
            }
            if (BoxSizeId != "-1")
            {
                if (addAnd)
                    SQLString += " AND ";

                SQLString = SQLString + " tblFarmHarvestReceptionPacks.FarmHarvestReceptionPackCode IN (" + BoxSizeId.ToString() + ")";
                addAnd = true;
            }
            if (ProductId != "-1")
            {
                if (addAnd)
                    SQLString += " AND ";

                SQLString = SQLString + " FlowerVarietyId IN (" + ProductId.ToString() + ")";
                addAnd = true;
            }
            if (ProductTypeId != "-1")
            {
                if (addAnd)
                    SQLString += " AND ";

                SQLString = SQLString + " TypeId IN (" + ProductTypeId.ToString() + ")";
                addAnd = true;
            }
            if (BlockCodeId != "-1")
            {
                if (addAnd)
                    SQLString += " AND ";

                SQLString = SQLString + " FarmHarvestBlockId IN (" + BlockCodeId.ToString() + ")";
            }

            SQLString += " GROUP BY  BoxType, tblFarmHarvestReceptionPacks.FarmHarvestReceptionPackCode, FlowerVarietyId, FlowerVariety, FlowerColor, PrimaryColorId,  FlowerType, tblFarmHarvestReceptionPacks.Name, InventoryZone, StemsPerBox";
            SQLString += " ORDER BY TotalBoxes ASC";

            return base.GetDataTable(SQLString);
        }

        /// <summary>
        ///     This method is used to get the rols code that will be used in a post harvest process, with the roles
        /// that have employees.
        /// </summary>
        /// <returns>
        ///     returns a datatable with the codes of the employees roles that have employees
        /// </returns>
        public DataTable GetEmployeeRolesCode()
        {
            string SQLString = "SELECT Code ";
            SQLString += "FROM tblEmployeesRoles ";
            SQLString += "GROUP BY Code ";
            SQLString += "HAVING COUNT(EmployeeId) > 0";

            return base.GetDataTable(SQLString);
        }

        /// <summary>
        ///     This method is used to get the rols code that will be used in a post harvest process,
        /// they will be these roles with a given type and active
        /// </summary>
        /// <param name="EmployeeRoleTypeId">
        ///     This is the parameter used to get only the roles with the given type 
        /// </param>
        /// <returns>
        ///     Returns a datatable with the rols code got by the filters: given type and active roles
        /// </returns>
        public DataTable GetEmployeeRolesCode(string EmployeeRoleTypeId)
        {
            string SQLString = " SELECT Code ";
            SQLString += "FROM tblEmployeesRoles ";
            SQLString += "WHERE EmployeeRoleTypeId = " + CheckSqlList(EmployeeRoleTypeId, false, "EmployeeRoleTypeId") + " AND IsActive = 1";
            SQLString += "GROUP BY Code ";
            SQLString += "HAVING COUNT(EmployeeId) > 0";

            return base.GetDataTable(SQLString);
        }

        /// <summary>
        ///     This is an ancient method that was used to get the tables
        /// </summary>
        /// <returns>
        ///     returns a datatable with the active tables codes
        /// </returns>
        public DataTable GetActiveTables()
        {
            string SQLString = "SELECT Code FROM tblEmployeesRoles WHERE ";
            SQLString += "EmployeeRoleTypeId = 3 AND IsActive = 1 GROUP BY Code ";

            return base.GetDataTable(SQLString);
        }
        /// <summary>
        ///     This is an ancient method that was used to get the boxes that were out
        /// </summary>
        /// <param name="BoxTypeId">
        ///     This is the parameter used to get the boxes with the given BoxTypeId
        /// </param>
        /// <param name="BoxSizeId">
        ///      This is the parameter used to get the boxes with the given BoxSizeId
        /// </param>
        /// <param name="ProductId">
        ///      This is the parameter used to get the boxes with the given ProductId
        /// </param>
        /// <param name="ProductTypeId">
        ///       This is the parameter used to get the boxes with the given ProductTypeId
        /// </param>
        /// <param name="BlockCodeId">
        ///       This is the parameter used to get the boxes with the given BlockCodeId
        /// </param>
        /// <returns>
        ///      returns a datatable with the boxes that are out
        /// </returns>
        public DataTable GetBoxOutFlowersInventory(string BoxTypeId, string BoxSizeId, string ProductId, string ProductTypeId, string BlockCodeId)
        {
            string SQLString = "";
            bool addAnd = false;
            BoxTypeId = CheckSqlList(BoxTypeId, false, "BoxTypeId");
            BoxSizeId = CheckSqlList(BoxSizeId, false, "BoxSizeId");
            ProductId = CheckSqlList(ProductId, false, "ProductId");
            ProductTypeId = CheckSqlList(ProductTypeId, false, "ProductTypeId");
            BlockCodeId = CheckSqlList(BlockCodeId, false, "BlockCodeId");

            SQLString = " SELECT  FlowerType as FLower, BoxType, VarietyId, qryFlowersDumped.[Name] as Variety, Color, ColorId, ";
            SQLString += " SUM(Stems) AS TotalStems, Stems, COUNT(*) AS TotalBoxes, tblBoxSizes.BoxSizeCode, tblBoxSizes.Name AS BoxSizeName , Zone as InventoryZone ";
            SQLString += " FROM qryFlowersDumped INNER JOIN tblBoxSizes ON qryFlowersDumped.BoxCode = tblBoxSizes.BoxSizeCode ";

            if (BoxTypeId != "-1" || BoxSizeId != "-1" || ProductId != "-1" || ProductTypeId != "-1")
            {
                SQLString += " WHERE ";
            }
            if (BoxTypeId != "-1")
            {
                SQLString = SQLString + " BoxType IN (" + BoxTypeId.ToString() + ")";
                addAnd = true;
            }
            if (BoxSizeId != "-1")
            {
                if (addAnd)
                {
                    SQLString += " AND ";
                }
                SQLString = SQLString + " tblBoxSizes.BoxSizeCode IN (" + BoxSizeId.ToString() + ")";
                addAnd = true;
            }
            if (ProductId != "-1")
            {
                if (addAnd)
                    SQLString += " AND ";

                SQLString = SQLString + " VarietyId IN (" + ProductId.ToString() + ")";
                addAnd = true;
            }
            if (ProductTypeId != "-1")
            {
                if (addAnd)
                    SQLString += " AND ";

                SQLString = SQLString + " TypeId IN (" + ProductTypeId.ToString() + ")";
            }
            SQLString += " GROUP BY BoxType, tblBoxSizes.BoxSizeCode, VarietyId, qryFlowersDumped.[Name], Color, BoxCode, ColorId, FlowerType,tblBoxSizes.Name, Zone, Stems";
            SQLString += " UNION ALL ";
            SQLString += " SELECT '-' as Flower,BoxType, NULL AS VarietyId, NULL AS Variety,  NULL AS Color, NULL AS ColorId, ";
            SQLString += " SUM(StemsPerBunch) AS TotalStems, StemsPerBunch as Stems, COUNT(*) AS TotalBoxes, tblBoxSizes.BoxSizeCode, tblBoxSizes.Name AS BoxSizeName , Zone ";
            SQLString += " FROM qryProductsDumped INNER JOIN tblBoxSizes ON qryProductsDumped.BoxCode = tblBoxSizes.BoxSizeCode ";
            addAnd = false;
            if (BoxTypeId != "-1" || BoxSizeId != "-1")
            {
                SQLString += " WHERE ";
            }
            if (BoxTypeId != "-1")
            {
                SQLString = SQLString + " BoxType IN (" + BoxTypeId.ToString() + ")";
                addAnd = true;
            }
            if (BoxSizeId != "-1")
            {
                if (addAnd)
                    SQLString += " AND ";

                SQLString = SQLString + " tblBoxSizes.BoxSizeCode IN (" + BoxSizeId.ToString() + ")";
            }
            SQLString += " GROUP BY BoxType, tblBoxSizes.BoxSizeCode,  tblBoxSizes.Name, Zone,StemsPerBunch";
            SQLString += " UNION ALL ";
            SQLString += " SELECT FlowerType as Flower, BoxType,  FlowerVarietyId AS VarietyId, FlowerVariety AS Variety, FlowerColor AS Color, PrimaryColorId AS ColorId, ";
            SQLString += " StemsPerBox * Count(*) AS TotalStems, StemsPerBox as Stems, COUNT(*) AS TotalBoxes , tblFarmHarvestReceptionPacks.FarmHarvestReceptionPackCode AS BoxSizeCode, tblFarmHarvestReceptionPacks.Name AS BoxSizeName, InventoryZone ";
            SQLString += " FROM qryPostHarvestDumped INNER JOIN tblFarmHarvestReceptionPacks ON qryPostHarvestDumped.BoxSizeCode = tblFarmHarvestReceptionPacks.FarmHarvestReceptionPackCode ";
            
            addAnd = false;
            if (BoxTypeId != "-1" || BoxSizeId != "-1" || ProductId != "-1" || ProductTypeId != "-1" || BlockCodeId != "-1")
            {
                SQLString += " WHERE ";
            }
            if (BoxTypeId != "-1")
            {
                SQLString = SQLString + " BoxType IN (" + BoxTypeId.ToString() + ")";
                addAnd = true;
            }
            if (BoxSizeId != "-1")
            {
                if (addAnd)
                    SQLString += " AND ";

                SQLString = SQLString + " tblFarmHarvestReceptionPacks.FarmHarvestReceptionPackCode IN (" + BoxSizeId.ToString() + ")";
                addAnd = true;
            }
            if (ProductId != "-1")
            {
                if (addAnd)
                    SQLString += " AND ";

                SQLString = SQLString + " FlowerVarietyId IN (" + ProductId.ToString() + ")";
                addAnd = true;
            }
            if (ProductTypeId != "-1")
            {
                if (addAnd)
                    SQLString += " AND ";

                SQLString = SQLString + " TypeId IN (" + ProductTypeId.ToString() + ")";
                addAnd = true;
            }
            if (BlockCodeId != "-1")
            {
                if (addAnd)
                    SQLString += " AND ";

                SQLString = SQLString + " FarmHarvestBlockId IN (" + BlockCodeId.ToString() + ")";
            }
            SQLString += " GROUP BY BoxType, tblFarmHarvestReceptionPacks.FarmHarvestReceptionPackCode, FlowerVarietyId, FlowerVariety, FlowerColor, PrimaryColorId,  FlowerType, tblFarmHarvestReceptionPacks.Name,InventoryZone, TotalStems,StemsPerBox";
            SQLString += " ORDER BY TotalBoxes ASC";

            return base.GetDataTable(SQLString);
        }

        /// <summary>
        ///     This method is used to get a DataTable with the blocks. Farm harvest blocks are the different blocks of the field/greenhouses.
        /// </summary>
        /// <returns>
        ///     The datatable with the harvest blocks
        /// </returns>
        public DataTable GetFarmHarvestBlocksDataTable()
        {
            string SQLString = "SELECT * FROM tblFarmHarvestBlocks ORDER BY Code ASC";

            return base.GetDataTable(SQLString);
        }

        /// <summary>
        ///     This method is used to get a datatable with the blocks which the variety is activated.
        /// </summary>
        /// <returns>
        ///     returns a datatable with all the blocks those are activates
        /// </returns>
        public DataTable GetFarmHarvestBlocksWithActiveVarietiesDataTable()
        {
            string SQLString = "";

            SQLString = "SELECT * FROM tblFarmHarvestBlocks AS tblFarmHarvestBlocksA";
            SQLString += " WHERE  (tblFarmHarvestBlocksA.Active IS  NULL OR tblFarmHarvestBlocksA.Active=1)  AND FarmHarvestBlockId  IN ";
            SQLString += " (SELECT FarmHarvestBlockId FROM tblFarmHarvestZones ";
            SQLString += " INNER JOIN tblFLowers ON  tblFarmHarvestZones.flowerVarietyId = tblFLowers.FlowerId WHERE tblFLowers.ACTIVE = 1 AND tblFarmHarvestZones.FarmHarvestBlockId = tblFarmHarvestBlocksA.FarmHarvestBlockId) ORDER BY Code ASC";

            return base.GetDataTable(SQLString);
        }

        public DataTable GetFarmHarvestBlocksAndVarietiesWithActiveVarietiesDataTable()
        {
            string SQLString = "";

            SQLString = "select tblFarmHarvestBlocks.FarmHarvestBlockId, tblFarmHarvestBlocks.Code, tblFarmHarvestZones.FlowerVarietyId from tblFarmHarvestZones ";
            SQLString += " INNER JOIN tblFarmHarvestBlocks ON tblFarmHarvestBlocks.FarmHarvestBlockId = tblFarmHarvestZones.FarmHarvestBlockId ";
            SQLString += " INNER JOIN tblFLowers ON  tblFarmHarvestZones.flowerVarietyId = tblFLowers.FlowerId ";
            SQLString += " WHERE tblFLowers.ACTIVE = 1 AND tblFarmHarvestBlocks.Active = 1 ";
            SQLString += " GROUP BY tblFarmHarvestBlocks.FarmHarvestBlockId, tblFarmHarvestBlocks.Code, tblFarmHarvestZones.FlowerVarietyId ";
            SQLString += " ORDER BY tblFarmHarvestBlocks.Code";

            return base.GetDataTable(SQLString);
        }
    }
}
