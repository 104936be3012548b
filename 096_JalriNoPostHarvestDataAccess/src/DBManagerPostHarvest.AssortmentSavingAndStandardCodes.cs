/*
 * Stores flower assortment definitions and their item lines, filters output orders, looks up
 * standard codes through database scalar functions, upserts farm harvest estimates, works out
 * downgrade inventory stem counts, and deletes or deactivates farm harvest zones. Both public save
 * methods open one connection and transaction on a SqlCommand. They pass that same command down
 * through the definition insert or update, then the item-line sync, then each item insert or
 * update, so every statement of one save runs in the same transaction. An Id of -1 marks an object
 * not yet stored. An insert replaces it with the new identity value, and a failed insert sets it
 * back to -1. The downgrade inventory methods first classify a type and color through
 * qryFlowerTypesAndColors, then choose either the rose query or the non-rose query.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.Configuration;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;

using JalriNo.General.BusinessEntities;
using JalriNo.Common.BusinessEntities;
using JalriNo.Common.DataAccess;
using JalriNo.PostHarvest.BusinessEntities;
using JalriNo.Hardgoods.BusinessEntities;
using JalriNo.Products.BusinessEntities;

using JalriNo.DataAccess.Datasets;

using IxbeRa.JalreRia.Flowers.BusinessEntities;
using IxbeRa.JalreRia.Flowers.DataAccess;

namespace JalriNo.PostHarvest.DataAccess
{
    public partial class DBManagerPostHarvest : DBManagerCommon
    {
        /// <summary>
        /// Saves every definition in one transaction and returns each definition read back by Id
        /// after the commit. If any step fails, everything is rolled back and the objects that came
        /// in with Id -1 get -1 again. Example: definition A has Id -1 and B has Id 12. A is
        /// inserted and gets Id 40, then B's update throws. A.Id and its new item Ids return to -1,
        /// so a retry inserts them again instead of updating rows that no longer exist.
        /// </summary>
        public List<FlowerAssortmentsDefinition> SaveFlowerAssortmentsDefinitions(List<FlowerAssortmentsDefinition> flowerAssortmentsDefinitions)
        {
            FlowerAssortmentsDefinition flowerAssortmentsDefinitionTemp = new FlowerAssortmentsDefinition();
            List<FlowerAssortmentsDefinition> flowerAssortmentsDefinitionList = new List<FlowerAssortmentsDefinition>();
            List<FlowerAssortmentsDefinition> insertedDefinitions = new List<FlowerAssortmentsDefinition>();
            List<FlowerAssortmentsDefinitionItems> insertedItems = new List<FlowerAssortmentsDefinitionItems>();
            SqlCommand command = new SqlCommand();
            command.Connection = new SqlConnection(ConnString);
            command.Connection.Open();
            command.Transaction = command.Connection.BeginTransaction();

            try
            {
                foreach (FlowerAssortmentsDefinition flowerAssortmentsDefinition in flowerAssortmentsDefinitions)
                {
                    // The object is recorded before the insert, because the insert overwrites its
                    // Id with the identity value.
                    if (flowerAssortmentsDefinition.Id == -1) insertedDefinitions.Add(flowerAssortmentsDefinition);
                    foreach (FlowerAssortmentsDefinitionItems item in flowerAssortmentsDefinition.FlowerAssortmentsDefinitionItemLines)
                        if (item.Id == -1) insertedItems.Add(item);
                    // Both branches also sync the definition's item lines through the same command
                    // and transaction.
                    if (flowerAssortmentsDefinition.Id == -1) flowerAssortmentsDefinitionTemp = InsertFlowerAssortmentsDefinition(flowerAssortmentsDefinition, command);
                    else flowerAssortmentsDefinitionTemp = UpdateFlowerAssortmentsDefinition(flowerAssortmentsDefinition, command);
                }

                // The tracking lists are cleared right after the commit. A failure while reading
                // the definitions back then no longer resets Ids of rows that are already
                // committed.
                command.Transaction.Commit();
                insertedDefinitions.Clear();
                insertedItems.Clear();
                // Reads one definition per input, in the same order as the input list.
                foreach (FlowerAssortmentsDefinition flowerAssortmentsDefinition in flowerAssortmentsDefinitions)
                    flowerAssortmentsDefinitionList.Add(GetFlowerAssortmentsDefinitionById(flowerAssortmentsDefinition.Id));
            }
            catch (Exception ex)
            {
                // The rollback below removes inserted rows, so the in-memory Ids that point at
                // them are cleared as well.
                foreach (FlowerAssortmentsDefinition definition in insertedDefinitions)
                    definition.Id = -1;
                foreach (FlowerAssortmentsDefinitionItems item in insertedItems)
                    item.Id = -1;
                // Undoes every insert, update and item delete made by this call.
                command.Transaction.Rollback();
                throw ex;
            }
            finally
            {
                // Runs on success and on failure, so the connection is closed whichever way the
                // method exits.
                command.Connection.Close();
                command.Connection.Dispose();
                command.Dispose();
            }

            return flowerAssortmentsDefinitionList;
        }


        /// <summary>
        /// Single-definition version of the save. It reads the definition back by Id before the
        /// commit, not after it. On failure only the insert path resets the definition's own Id;
        /// item objects keep any Ids assigned before the failure.
        /// </summary>
        public FlowerAssortmentsDefinition SaveFlowerAssortmentsDefinition(FlowerAssortmentsDefinition flowerAssortmentsDefinition)
        {
            FlowerAssortmentsDefinition flowerAssortmentsDefinitionTemp = new FlowerAssortmentsDefinition();
            SqlCommand command = new SqlCommand();
            command.Connection = new SqlConnection(ConnString);
            command.Connection.Open();
            command.Transaction = command.Connection.BeginTransaction();

            try
            {
                if (flowerAssortmentsDefinition.Id == -1) InsertFlowerAssortmentsDefinition(flowerAssortmentsDefinition, command);
                else UpdateFlowerAssortmentsDefinition(flowerAssortmentsDefinition, command);

                flowerAssortmentsDefinitionTemp = GetFlowerAssortmentsDefinitionById(flowerAssortmentsDefinition.Id);

                command.Transaction.Commit();
            }
            catch (Exception ex)
            {
                command.Transaction.Rollback();
                throw ex;
            }
            finally
            {
                command.Connection.Close();
                command.Connection.Dispose();
                command.Dispose();
            }

            return flowerAssortmentsDefinitionTemp;
        }


        /// <summary>
        /// Inserts the header row, then reads its identity value on the same connection and
        /// transaction. Only after that does it sync the item lines. The order matters because each
        /// item line takes this new Id as its FlowerAssortmentDefinitionId.
        /// </summary>
        private FlowerAssortmentsDefinition InsertFlowerAssortmentsDefinition(FlowerAssortmentsDefinition flowerAssortmentsDefinition, SqlCommand command)
        {
            try
            {
                string sqlStr = "INSERT INTO [dbo].[tblFlowerAssortmentsDefinition]" +
                                 "([FlowerTypeId]" +
                                 ",[FlowerGradeId],[FlowerColorId],[BoxSizeCode])" +
                                 " VALUES(" +
                                 FormatSQLString(flowerAssortmentsDefinition.FlowerTypeId) + "," +
                                 FormatSQLString(flowerAssortmentsDefinition.FlowerGradeId) + "," +
                                 FormatSQLString(flowerAssortmentsDefinition.FlowerColorId) + "," +
                                 FormatSQLString(flowerAssortmentsDefinition.BoxSizeCode) + ")";
                command.CommandText = sqlStr;
                command.ExecuteNonQuery();
                // @@IDENTITY returns the last identity value created on this connection, which
                // here is the row just inserted.
                command.CommandText = "SELECT @@IDENTITY";
                object obj = command.ExecuteScalar();
                // If no identity value comes back, Id keeps the value it had before the insert.
                if (obj != null && obj != DBNull.Value)
                    flowerAssortmentsDefinition.Id = Convert.ToInt32(obj);

                SaveFlowerAssortmentsDefinitionItems(flowerAssortmentsDefinition, command);

            }
            catch (Exception ex)
            {
                // Marks the object as unsaved again, so a later save tries the insert once more.
                flowerAssortmentsDefinition.Id = -1;
                throw ex;
            }

            return flowerAssortmentsDefinition;
        }

        /// <summary>
        /// Overwrites the type, grade, color and box size of the row matched by Id, then syncs its
        /// item lines the same way an insert does.
        /// </summary>
        private FlowerAssortmentsDefinition UpdateFlowerAssortmentsDefinition(FlowerAssortmentsDefinition flowerAssortmentsDefinition, SqlCommand command)
        {
            try
            {
                string sqlStr = "UPDATE [dbo].[tblFlowerAssortmentsDefinition]" +
                                " SET [FlowerTypeId] = " + FormatSQLString(flowerAssortmentsDefinition.FlowerTypeId) +
                                ",[FlowerGradeId] = " + FormatSQLString(flowerAssortmentsDefinition.FlowerGradeId) +
                                ",[FlowerColorId] = " + FormatSQLString(flowerAssortmentsDefinition.FlowerColorId) +
                                ",[BoxSizeCode] = " + FormatSQLString(flowerAssortmentsDefinition.BoxSizeCode)+
                                " WHERE FlowerAssortmentDefinitionId = " + flowerAssortmentsDefinition.Id.ToString();

                command.CommandText = sqlStr;
                command.ExecuteNonQuery();
                flowerAssortmentsDefinition.Id = flowerAssortmentsDefinition.Id;

                SaveFlowerAssortmentsDefinitionItems(flowerAssortmentsDefinition, command);

            }
            catch (Exception ex)
            {
                // An update failure keeps the Id, so a retry of this object updates the same row.
                throw ex;
            }

            return flowerAssortmentsDefinition;
        }

        /// <summary>
        /// Makes the stored item lines of a definition match the in-memory list. A first pass
        /// collects the Ids of lines already stored and stamps the parent Id on every line. Then
        /// lines missing from the list are deleted, and then each line is inserted or updated.
        /// </summary>
        private FlowerAssortmentsDefinition SaveFlowerAssortmentsDefinitionItems(FlowerAssortmentsDefinition flowerAssortmentsDefinition, SqlCommand command)
        {
            string sqlStr;
            string idIn = "";
            FlowerAssortmentsDefinitionItems flowerAssortmentsDefinitionTemp;
            try
            {
                foreach (FlowerAssortmentsDefinitionItems flowerAssortmentsDefinitionItem in flowerAssortmentsDefinition.FlowerAssortmentsDefinitionItemLines)
                {
                    if (!(flowerAssortmentsDefinitionItem.Id == -1))
                        idIn = idIn + flowerAssortmentsDefinitionItem.Id.ToString() + ",";

                    // A newly inserted definition only now has its real Id, so every line, new or
                    // old, gets the parent key here before any line is written.
                    flowerAssortmentsDefinitionItem.FlowerAssortmentDefinitionId = flowerAssortmentsDefinition.Id;
                }

                // Stale lines are removed here. If every line is new, or the list is empty, all
                // existing lines of this definition are deleted. Example: ids
                // 4, -1, 7 build "4,7," here, which is trimmed to "4,7", so every other line of
                // this definition is deleted.
                sqlStr = "DELETE tblFlowerAssortmentsDefinitionItems WHERE FlowerAssortmentDefinitionId  = " + flowerAssortmentsDefinition.Id.ToString();
                if (idIn != "")
                {
                    idIn = idIn.Substring(0, idIn.Length - 1);
                    sqlStr = sqlStr + " AND FlowerAssortmentDefinitionItemId NOT IN (" + idIn + ")";
                }
                command.CommandText = sqlStr;
                command.ExecuteNonQuery();

                // This runs after the delete. New lines are not yet in the NOT IN list, so
                // inserting them earlier would have deleted them straight away.
                foreach (FlowerAssortmentsDefinitionItems flowerAssortmentsDefinitionItem in flowerAssortmentsDefinition.FlowerAssortmentsDefinitionItemLines)
                {
                    flowerAssortmentsDefinitionTemp = new FlowerAssortmentsDefinitionItems();

                    if (flowerAssortmentsDefinitionItem.Id == -1) flowerAssortmentsDefinitionTemp = InsertFlowerAssortmentsDefinitionItems(flowerAssortmentsDefinitionItem, command);
                    else flowerAssortmentsDefinitionTemp = UpdateFlowerAssortmentsDefinitionItems(flowerAssortmentsDefinitionItem, command);

                    // For an insert this is the new identity value. For an update the same object
                    // comes back, so the Id does not change.
                    flowerAssortmentsDefinitionItem.Id = flowerAssortmentsDefinitionTemp.Id;
                }


            }
            catch (Exception ex)
            {
                throw ex;
            }

            return flowerAssortmentsDefinition;
        }

        /// <summary>
        /// Inserts one item line under the parent Id stamped on it earlier. It reads back the
        /// identity value the same way the definition insert does and sets the Id back to -1 if
        /// anything fails.
        /// </summary>
        private FlowerAssortmentsDefinitionItems InsertFlowerAssortmentsDefinitionItems(FlowerAssortmentsDefinitionItems flowerAssortmentsDefinitionItem, SqlCommand command)
        {
            try
            {

                string sqlStr = " INSERT INTO [dbo].[tblFlowerAssortmentsDefinitionItems]" +
                                " ( [FlowerAssortmentDefinitionId]" +
                                ",[FlowerTypeId],[FlowerGradeId],[FlowerColorId],[FlowerVarietyId],[Contribution],[DateFrom],[DateTo])" +
                                "VALUES" +
                                " (" +
                                FormatSQLString(flowerAssortmentsDefinitionItem.FlowerAssortmentDefinitionId) + "," +
                                FormatSQLString(flowerAssortmentsDefinitionItem.FlowerTypeId) + "," +
                                FormatSQLString(flowerAssortmentsDefinitionItem.FlowerGradeId) + "," +
                                FormatSQLString(flowerAssortmentsDefinitionItem.FlowerColorId) + "," +
                                FormatSQLString(flowerAssortmentsDefinitionItem.FlowerVarietyId) + "," +
                                FormatSQLString(flowerAssortmentsDefinitionItem.Contribution) + "," +
                                FormatSQLString(flowerAssortmentsDefinitionItem.DateFrom) + "," +
                                FormatSQLString(flowerAssortmentsDefinitionItem.DateTo) + ")";
                command.CommandText = sqlStr;
                command.ExecuteNonQuery();
                command.CommandText = "SELECT @@IDENTITY";
                object obj = command.ExecuteScalar();
                if (obj != null && obj != DBNull.Value)
                    flowerAssortmentsDefinitionItem.Id = Convert.ToInt32(obj);
            }
            catch (Exception ex)
            {
                flowerAssortmentsDefinitionItem.Id = -1;
                throw ex;
            }

            return flowerAssortmentsDefinitionItem;
        }

        /// <summary>
        /// Matches the row by item Id and rewrites its flower fields, contribution and date range.
        /// FlowerAssortmentDefinitionId is not in the SET list, so an existing line never moves to
        /// another definition.
        /// </summary>
        private FlowerAssortmentsDefinitionItems UpdateFlowerAssortmentsDefinitionItems(FlowerAssortmentsDefinitionItems flowerAssortmentsDefinitionItem, SqlCommand command)
        {
            try
            {
                string sqlStr = " UPDATE [dbo].[tblFlowerAssortmentsDefinitionItems] SET" +
                                " [FlowerTypeId] = " + FormatSQLString(flowerAssortmentsDefinitionItem.FlowerTypeId) +
                                ",[FlowerGradeId] = " + FormatSQLString(flowerAssortmentsDefinitionItem.FlowerGradeId) +
                                ",[FlowerColorId] = " + FormatSQLString(flowerAssortmentsDefinitionItem.FlowerColorId) +
                                ",[FlowerVarietyId] = " + FormatSQLString(flowerAssortmentsDefinitionItem.FlowerVarietyId) +
                                ",[Contribution] = " + FormatSQLString(flowerAssortmentsDefinitionItem.Contribution) +
                                ",[DateFrom] = " + FormatSQLString(flowerAssortmentsDefinitionItem.DateFrom) +
                                ",[DateTo] = " + FormatSQLString(flowerAssortmentsDefinitionItem.DateTo) +
                                " WHERE FlowerAssortmentDefinitionItemId = " + flowerAssortmentsDefinitionItem.Id.ToString();
                command.CommandText = sqlStr;
                command.ExecuteNonQuery();
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return flowerAssortmentsDefinitionItem;
        }

        /// <summary>
        /// Builds the qryOutputOrders query. dateFrom is always used as the lower bound from 00:00,
        /// and the other filters are added only when present. Single quotes in the text values are
        /// doubled before they are placed in the SQL. A null dateFrom or sortMode throws
        /// NullReferenceException.
        /// </summary>
        public DataTable GetOutputOrders(string searchText, string typeId, string dateFrom, string dateTo, string sortBy, string sortMode)
        {
            string sqlStr = "SELECT * FROM qryOutputOrders " +
                            "WHERE  OutputDate >= '" + dateFrom.Replace("'", "''") + " 00:00' ";

            // An empty dateTo leaves the range open at the top. When given, it reaches 23:59 of
            // that day, so the whole end day is included.
            if (dateTo.ToString() != "") sqlStr = sqlStr + " AND OutputDate <= '" + dateTo.Replace("'", "''") + " 23:59'";

            // An empty typeId means all order types. A non-numeric value throws FormatException. A
            // null typeId passes this check, and Convert.ToInt32 turns it into 0, so the filter
            // becomes OutputOrderTypeId = 0.
            if (typeId != "") sqlStr = sqlStr + " AND OutputOrderTypeId = " + Convert.ToInt32(typeId).ToString();

            // The check runs before Trim. A value of only spaces becomes an empty search, and each
            // LIKE '%%' then matches any non-null value.
            if (searchText != null && searchText != "")
            {
                string search = searchText.Trim().Replace("'", "''");
                sqlStr = sqlStr + " AND (OutputOrderId LIKE '%" + search + "%'";
                sqlStr = sqlStr + " OR CustomerName LIKE '%" + search + "%'";
                sqlStr = sqlStr + " OR Reference LIKE '%" + search + "%'";
                sqlStr = sqlStr + " OR EmployeeName LIKE '%" + search + "%')";
            }

            //Sort
            string sortColumns = BuildOrderByColumns(sortBy.ToString());
            // Any value other than DESC, ignoring case and surrounding spaces, gives ASC. For
            // example, "desc " gives DESC and "down" gives ASC.
            string sortDirection = sortMode.Trim().ToUpper() == "DESC" ? "DESC" : "ASC";
            sqlStr = sqlStr + " ORDER BY " + sortColumns + " " + sortDirection;

            return GetDataTable(sqlStr);
        }

        /// <summary>
        /// Checks a comma-separated sort list term by term and joins the terms back with ", ". Each
        /// term must be a plain name or a name in square brackets, optionally dotted and optionally
        /// followed by ASC or DESC. Example: " OutputDate , [Customer Name] desc, " gives
        /// "OutputDate, [Customer Name] desc". The trailing blank term is skipped, while a term
        /// such as "Name()" throws ArgumentException.
        /// </summary>
        private static string BuildOrderByColumns(string sortBy)
        {
            const string identifier = @"(\[[A-Za-z0-9_ ]+\]|[A-Za-z_][A-Za-z0-9_]*)";
            // The ^ and $ anchors make the whole trimmed term match, not just part of it.
            // Bracketed names may contain letters, digits, underscores and spaces only.
            Regex termPattern = new Regex("^" + identifier + @"(\." + identifier + @")*(\s+(ASC|DESC))?$", RegexOptions.IgnoreCase);
            List<string> columns = new List<string>();

            foreach (string term in sortBy.Split(','))
            {
                string column = term.Trim();
                if (column == "") continue;
                if (!termPattern.IsMatch(column))
                    throw new ArgumentException("Invalid sort column: " + column, "sortBy");
                columns.Add(column);
            }

            return string.Join(", ", columns.ToArray());
        }
        
        /// <summary>
        /// Returns full OutputOrder objects, one GetOutputOrder call per id, in the order of the
        /// input. A non-numeric id throws FormatException before any later id is read.
        /// </summary>
        public List<OutputOrder> GetOutputOrdersDataTable(List<string> OutputOrderIds)
        {
            List<OutputOrder> OutputOrderList = new List<OutputOrder>();
            OutputOrder OutputOrder = new OutputOrder();

            foreach (string OutputOrderId in OutputOrderIds)
            {
                OutputOrder = GetOutputOrder(Convert.ToInt32(OutputOrderId));
                OutputOrderList.Add(OutputOrder);
            }

            return OutputOrderList;
        }

        /// <summary>
        /// Calls the dbo.GetFlowerGradeStandardCode scalar function on its own connection. It
        /// returns null when the result is missing or DBNull, and also when any exception occurs,
        /// connection failures included. The grade id is placed inside quotes, while the color and
        /// type lookups pass a bare number.
        /// </summary>
        public string GetFlowerGradeStandardCode(int? GradeId)
        {
            string sqlStr = "";
            SqlCommand command = new SqlCommand();
          
            try
            {
                command.Connection = new SqlConnection(ConnString);
                command.Connection.Open();
                sqlStr = "SELECT dbo.GetFlowerGradeStandardCode('GR','UK','" + GradeId + "')";
                command.CommandText = sqlStr;
                object obj = command.ExecuteScalar();
                if (obj != null && obj != DBNull.Value)
                    return Convert.ToString(obj);

                return null;

            }
            catch
            {
                return null;
            }
            finally
            {
                // Runs after either return statement, so the connection is released on every path.
                command.Connection.Close();
                command.Connection.Dispose();
                command.Dispose();
            }
        }

        /// <summary>
        /// Same pattern as the grade lookup, calling dbo.GetFlowerVarietyStandardCode with the
        /// variety id as a bare number. Any failure gives null.
        /// </summary>
        public string GetFlowerVarietyStandardCode(int? VarietyId)
        {
            string sqlStr = "";
            SqlCommand command = new SqlCommand();

            if (VarietyId.ToString() != null)
            {
                try
                {
                    command.Connection = new SqlConnection(ConnString);
                    command.Connection.Open();
                    sqlStr = "SELECT dbo.GetFlowerVarietyStandardCode('GR','UK'," + VarietyId.ToString() + ")";
                    command.CommandText = sqlStr;
                    object obj = command.ExecuteScalar();
                    if (obj != null && obj != DBNull.Value)
                        return Convert.ToString(obj);

                    return null;

                }
                catch
                {
                    return null;
                }
                finally
                {
                    command.Connection.Close();
                    command.Connection.Dispose();
                    command.Dispose();
                }
            }
            else
                return null;
        }

        /// <summary>
        /// Color lookup through dbo.GetFlowerColorStandardCode. Because ColorId is a non-nullable
        /// int, the statement always gets a number. No result, DBNull or any exception gives null.
        /// </summary>
        public string GetFlowerColorStandardCode(int ColorId)
        {
            string sqlStr = "";
            SqlCommand command = new SqlCommand();

            try
            {
                command.Connection = new SqlConnection(ConnString);
                command.Connection.Open();
                sqlStr = "SELECT dbo.GetFlowerColorStandardCode('GR','UK'," + ColorId.ToString() + ")";
                command.CommandText = sqlStr;
                object obj = command.ExecuteScalar();
                if (obj != null && obj != DBNull.Value)
                    return Convert.ToString(obj);

                return null;

            }
            catch
            {
                return null;
            }
            finally
            {
                command.Connection.Close();
                command.Connection.Dispose();
                command.Dispose();
            }
        }

        /// <summary>
        /// Type lookup through dbo.GetFlowerTypeStandardCode, using the same connection handling
        /// and null-on-failure rule as the color lookup.
        /// </summary>
        public string GetFlowerTypeStandardCode(int TypeId)
        {
            string sqlStr = "";
            SqlCommand command = new SqlCommand();

            try
            {
                command.Connection = new SqlConnection(ConnString);
                command.Connection.Open();
                sqlStr = "SELECT dbo.GetFlowerTypeStandardCode('GR','UK'," + TypeId.ToString() + ")";
                command.CommandText = sqlStr;
                object obj = command.ExecuteScalar();
                if (obj != null && obj != DBNull.Value)
                    return Convert.ToString(obj);

                return null;
            }
            catch
            {
                return null;
            }
            finally
            {
                command.Connection.Close();
                command.Connection.Dispose();
                command.Dispose();
            }
        }

        /// <summary>
        /// Returns an empty string when no JalreRia code is found or no specification matches that
        /// code, never null.
        /// </summary>
        public string GetFlowerComercialSpecificationsByComercialCodes(int flowerId, int gradeId, int varietyId, int colorId)
        {
            string sqlStr = "";
            string fileName = "";

            //JalreRia Name
            FlowerSpecification flowerSpecification = new FlowerSpecification();

            // Resolves the commercial code through DataManagerJalreRia, then looks up its
            // specification through FlowersDataAccess.
            DataManagerJalreRia dataManagerJalreRia = new DataManagerJalreRia(connectionString);

            //Jalreria flowers
            fileName = System.Configuration.ConfigurationSettings.AppSettings["connStringJalreRia"];
            // FlowersDataAccess is built with schema "dbo" and the app setting stored under
            // connStringJalreRia.
            FlowersDataAccess fc = new FlowersDataAccess("dbo", fileName);

            // The argument order here is flower, grade, color, variety, which differs from this
            // method's own parameter order. Keep the order when editing. A null code skips the
            // specification lookup.
            sqlStr = dataManagerJalreRia.GetJalreRiaFlowersCode(flowerId, gradeId, colorId, varietyId);
            if (sqlStr != null)
            {
                // The returned specification code has surrounding whitespace trimmed before it is
                // handed back.
                flowerSpecification = fc.GetFlowerComercialSpecificationByComercialCode(sqlStr);
                if (flowerSpecification!=null)
                    return flowerSpecification.Code.Trim();
                else
                    return "";
            }
            else
            {
                return "";
            }
        }

        /// <summary>
        /// Upserts each estimate with its own statements and no shared transaction. A failure
        /// partway through keeps the estimates already written. Rows are matched on estimated date,
        /// estimation week, customer, type, grade, color and variety. When none match, a full row
        /// is inserted. Otherwise only Stems is overwritten, so an existing row keeps its
        /// EstimatedWeekId and DateCreated.
        /// </summary>
        public void SaveFarmHarvestFlowerEstimates(List<FarmHarvestEstimate> farmHaversEstimates)
        {
            string sqlStr = "";

            foreach (FarmHarvestEstimate farmHavestEstimate in farmHaversEstimates)
            {
                sqlStr = " SELECT Count(0) FROM tblFarmHarvestFlowerEstimates " +
                         " WHERE  EstimatedDate = " + FormatSQLString(farmHavestEstimate.EstimatedDate) +
                         " AND EstimationWeekId= " + FormatSQLString(farmHavestEstimate.EstimationWeekId) +
                         " AND CustomerId=" + FormatSQLString(farmHavestEstimate.CustomerId) +
                         " AND FlowerTypeId=" + FormatSQLString(farmHavestEstimate.FlowerTypeId) +
                         " AND FlowerGradeId=" + FormatSQLString(farmHavestEstimate.FlowerGradeId) +
                         " AND FlowerColorId=" + FormatSQLString(farmHavestEstimate.FlowerColorId) +
                         " AND FlowerVarietyId=" + FormatSQLString(farmHavestEstimate.FlowerVarietyId);

                // COUNT always returns one row, so this decides between insert and update for
                // every estimate.
                int? count = (int?)GetScalar(sqlStr);
                if (count == 0)
                {
                    sqlStr = " INSERT INTO tblFarmHarvestFlowerEstimates(EstimatedWeekId,EstimatedDate,EstimationWeekId,CustomerId,FlowerTypeId,FlowerGradeId," +
                    "FlowerColorId,FlowerVarietyId,Stems,DateCreated) VALUES  (  " + FormatSQLString(farmHavestEstimate.EstimateWeekId) + "," +
                    FormatSQLString(farmHavestEstimate.EstimatedDate) + "," +
                    FormatSQLString(farmHavestEstimate.EstimationWeekId) + "," +
                    FormatSQLString(farmHavestEstimate.CustomerId) + "," +
                    FormatSQLString(farmHavestEstimate.FlowerTypeId) + "," +
                    FormatSQLString(farmHavestEstimate.FlowerGradeId) + "," +
                    FormatSQLString(farmHavestEstimate.FlowerColorId) + "," +
                    FormatSQLString(farmHavestEstimate.FlowerVarietyId) + "," +
                    FormatSQLString(farmHavestEstimate.Stems) + "," +
                    FormatSQLString(farmHavestEstimate.DateCreated) + ")";

                    ExecuteNonQuery(sqlStr);
                }
                else
                {
                    // The update has the same WHERE clause as the count, so if several rows match
                    // they all receive the same Stems value.
                    sqlStr = " UPDATE tblFarmHarvestFlowerEstimates SET  Stems = " + FormatSQLString(farmHavestEstimate.Stems) +
                    " WHERE  EstimatedDate = " + FormatSQLString(farmHavestEstimate.EstimatedDate) +
                    " AND EstimationWeekId= " + FormatSQLString(farmHavestEstimate.EstimationWeekId) +
                    " AND CustomerId=" + FormatSQLString(farmHavestEstimate.CustomerId) +
                    " AND FlowerTypeId=" + FormatSQLString(farmHavestEstimate.FlowerTypeId) +
                    " AND FlowerGradeId=" + FormatSQLString(farmHavestEstimate.FlowerGradeId) +
                    " AND FlowerColorId=" + FormatSQLString(farmHavestEstimate.FlowerColorId) +
                    " AND FlowerVarietyId=" + FormatSQLString(farmHavestEstimate.FlowerVarietyId);

                    ExecuteNonQuery(sqlStr);
                }
            } 
        }

        /// <summary>
        /// Downgrade stems of one rose type, minus stems already taken by output order lines that
        /// have no variety and no grade. Downgrade rows reach type and color through tblFlowers,
        /// joined on the variety id. ISNULL turns an empty sum into 0, so the result can be
        /// negative. Example: 120 downgraded minus 45 ordered gives 75, and 0 minus 30 gives -30.
        /// </summary>
        public int GetInventoryFlowersDowngradeRose(int TypeId, int ColorId, bool isRoseRed)
        {
            int stems = 0;

            string sqlStr = "SELECT  ISNULL((SELECT SUM(tblPostHarvestFlowersDowngrade.Stems) AS Inventory FROM tblPostHarvestFlowersDowngrade " +
                             "INNER JOIN   tblFlowers ON tblPostHarvestFlowersDowngrade.FlowerVarietyId = tblFlowers.FlowerId WHERE 1=1";

            // With true, only the given color is counted. With false, every other color of the
            // type is counted. The callers pass the type's red color id in the false case, so this
            // counts all non-red roses.
            if (isRoseRed)
            {
                sqlStr=sqlStr+ " AND tblFlowers.PrimaryColorId = '" + ColorId.ToString() + "' AND tblFlowers.TypeId = '" + TypeId.ToString() + "'),0)" +
                " -  ISNULL((SELECT SUM(tblOutputOrderLines.TotaStems) FROM tblOutputOrderLines WHERE FlowerVarietyId IS NULL AND FlowerGradeId IS NULL " +
                " AND FlowerColorId= '" + ColorId.ToString() + "' AND  FlowerTypeId = '" + TypeId.ToString() + "'),0) AS Inventory";
            }
            else
            {
                sqlStr = sqlStr + " AND tblFlowers.PrimaryColorId <> '" + ColorId.ToString() + "' AND tblFlowers.TypeId = '" + TypeId.ToString() + "'),0)" +
                " -  ISNULL((SELECT SUM(tblOutputOrderLines.TotaStems) FROM tblOutputOrderLines WHERE FlowerVarietyId IS NULL AND FlowerGradeId IS NULL " +
                " AND FlowerColorId <> '" + ColorId.ToString() + "' AND  FlowerTypeId = '" + TypeId.ToString() + "'),0) AS Inventory";
            }

            stems = (int)GetScalar(sqlStr);

            return stems;
        }

        /// <summary>
        /// Same subtraction as the rose query, but filtered by type only, so all colors of the type
        /// are counted together.
        /// </summary>
        public int GetInventoryFlowersDowngradeNotRose(int TypeId)
        {
            int stems = 0;

            string sqlStr = "SELECT  ISNULL((SELECT SUM(tblPostHarvestFlowersDowngrade.Stems) AS Inventory FROM tblPostHarvestFlowersDowngrade " +
                            "INNER JOIN   tblFlowers ON tblPostHarvestFlowersDowngrade.FlowerVarietyId = tblFlowers.FlowerId WHERE tblFlowers.TypeId = '" + TypeId.ToString() + "'),0)" +
                            " -  ISNULL((SELECT SUM(tblOutputOrderLines.TotaStems) FROM tblOutputOrderLines WHERE FlowerVarietyId IS NULL AND FlowerGradeId IS NULL " +
                             " AND FlowerTypeId = '" + TypeId.ToString() + "'),0) AS Inventory";


            stems = (int)GetScalar(sqlStr);

            return stems;
        }

        /// <summary>
        /// Treats TypeIds and ColorIds as parallel lists matched by index, so ColorIds needs at
        /// least as many entries as TypeIds. A pair with no row in qryFlowerTypesAndColors adds
        /// nothing to the result. The output can then be shorter than the input and lose index
        /// alignment with it. Example: type 3 with color 5 ("Red") counts color 5 only. Type 3 with
        /// color 8 looks up the Red color id 5 and counts every color except 5.
        /// </summary>
        public List<string> GetInventorysFlowersDowngrade(List<string> TypeIds, List<string> ColorIds)
        {
            int typeId;
            int colorId;
            bool _isRoseRed = true;
            string sqlStr = "";
            DataTable dt;

            List<string> flowersStems = new List<string>();

            for (int i = 0; i <= TypeIds.Count - 1; i++)
            {
                typeId = Convert.ToInt32(TypeIds[i]);
                colorId = Convert.ToInt32(ColorIds[i].ToString());

                sqlStr = "SELECT * FROM qryFlowerTypesAndColors WHERE TypeId= " + typeId.ToString() + " AND ColorId = " + colorId.ToString();
                dt = GetDataTable(sqlStr);

                if (dt.Rows.Count > 0)
                {
                    // The classification depends on the exact trimmed text "Rosa" for the type and
                    // "Red" for the color in the view.
                    if (dt.Rows[0]["Type"].ToString().Trim()=="Rosa")
                    {
                        if (dt.Rows[0]["Color"].ToString().Trim() == "Red")
                        {
                            _isRoseRed = true;
                        }
                        else
                        {
                            _isRoseRed = false;

                            // Swaps colorId for the type's Red color id, so the rose query's <>
                            // filter excludes red rather than the requested color.
                            sqlStr = "SELECT * FROM qryFlowerTypesAndColors WHERE TypeId= " + typeId.ToString() + " AND Color = 'Red'";
                            dt = GetDataTable(sqlStr);

                            // If the type has no Red row, colorId stays the requested color, and
                            // the count then excludes that color instead.
                            if (dt.Rows.Count > 0)
                                colorId = Convert.ToInt32(dt.Rows[0]["ColorId"].ToString().Trim());
                        }

                        flowersStems.Add(GetInventoryFlowersDowngradeRose(typeId, colorId, _isRoseRed).ToString());
                    }
                    else
                    {
                        flowersStems.Add(GetInventoryFlowersDowngradeNotRose(typeId).ToString());
                    }
                }
            }

            return flowersStems;
        }

        /// <summary>
        /// Single-pair version of the list method above, using the same Rosa and Red rules. It
        /// returns 0 when the type and color pair is not found in the view.
        /// </summary>
        public int GetInventoryFlowersDowngrade(int TypeIds, int ColorIds)
        {
            int typeId;
            int colorId;
            bool _isRoseRed = true;
            string sqlStr = "";
            DataTable dt;
            int flowersStems = 0;

            typeId = TypeIds;
            colorId = ColorIds;

            sqlStr = "SELECT * FROM qryFlowerTypesAndColors WHERE TypeId= " + typeId.ToString() + " AND ColorId = " + colorId.ToString();
            dt = GetDataTable(sqlStr);

            if (dt.Rows.Count > 0)
            {
                if (dt.Rows[0]["Type"].ToString().Trim() == "Rosa")
                {
                    if (dt.Rows[0]["Color"].ToString().Trim() == "Red")
                    {
                        _isRoseRed = true;
                    }
                    else
                    {
                        _isRoseRed = false;
                          _isRoseRed = false;
                        sqlStr = "SELECT * FROM qryFlowerTypesAndColors WHERE TypeId= " + typeId.ToString() + " AND Color = 'Red'";
                        dt = GetDataTable(sqlStr);

                        if (dt.Rows.Count > 0)
                            colorId = Convert.ToInt32(dt.Rows[0]["ColorId"].ToString().Trim());
                    }

                    flowersStems=  GetInventoryFlowersDowngradeRose(typeId, colorId, _isRoseRed);
                }
                else
                {
                    flowersStems=  GetInventoryFlowersDowngradeNotRose(typeId);
                }
            }

            return flowersStems;
        }



        /// <summary>
        /// Keeps only digits, commas and spaces from the id list. Example: "12, 15;x" becomes "12,
        /// 15". The method then deletes the zones' inventory items before the zones themselves. The
        /// two deletes are not in one transaction, so if the second one fails the items stay
        /// deleted.
        /// </summary>
        public void DeleteFarmHarvestZones(string farmHarvestZonesIds)
        {
            SqlConnection sqlConnection = new SqlConnection(connectionString);
            SqlCommand command = new SqlCommand();
            command.Connection = sqlConnection;
            string zoneIds = new string((farmHarvestZonesIds ?? "").Where(c => char.IsDigit(c) || c == ',' || c == ' ').ToArray());

            try
            {
                command.Connection.Open();
                // A CommandTimeout of 0 lets both deletes run with no time limit.
                command.CommandTimeout = 0;

                // Inventory items go first so that no item row is left pointing at a zone that has
                // been removed.
                command.CommandText = " DELETE  FROM tblFarmHarvestInventoryItems WHERE FarmHarvestZoneId  IN (" + zoneIds + ")";
                command.ExecuteNonQuery();

                command.CommandText = " DELETE  FROM tblFarmHarvestZones WHERE FarmHarvestZoneId IN (  " + zoneIds + ")";
                command.ExecuteNonQuery();
            }
            catch (Exception ex)
            {
                throw ex;
            }
            finally
            {
                command.Connection.Close();
                command.Connection.Dispose();
                command.Dispose();
            }
        }

        /// <summary>
        /// Uses the same character filter as the delete. It sets Active to 0 on the listed zones
        /// and keeps the zones and their inventory items.
        /// </summary>
        public void InactiveFarmHarvestZones(string farmHarvestZonesIds)
        {
            SqlConnection sqlConnection = new SqlConnection(connectionString);
            SqlCommand command = new SqlCommand();
            command.Connection = sqlConnection;
            string zoneIds = new string((farmHarvestZonesIds ?? "").Where(c => char.IsDigit(c) || c == ',' || c == ' ').ToArray());

            try
            {
                command.Connection.Open();

                command.CommandText = " UPDATE tblFarmHarvestZones SET Active = 0  WHERE FarmHarvestZoneId IN (  " + zoneIds + ")";
                command.ExecuteNonQuery();
            }
            catch (Exception ex)
            {
                throw ex;
            }
            finally
            {
                command.Connection.Close();
                command.Connection.Dispose();
                command.Dispose();
            }
        }

        /// <summary>
        /// Returns every zone with its variety and block ids, with no filter and no ordering.
        /// </summary>
        public DataTable GetBlockIdsAndVarietyIds()
        {
            string sqlQuery = "SELECT FarmHarvestZoneId, FlowerVarietyId, FarmHarvestBlockId FROM tblFarmHarvestZones";
 

            return base.GetDataTable(sqlQuery);
        }
    }
}
