/*
 * Reads lookup data from a SQL Server database, turns business codes, calendar weeks and flower
 * codes into their database ids, and saves weekly estimated production through a stored procedure.
 * Every query method calls openConnectionDB to put a fresh connection into the shared Cnx field,
 * runs one command, and closes that connection in its finally block, so calls must not overlap on
 * one instance. Query failures are caught and discarded, so callers see an empty table, an empty
 * string or unfilled array slots instead of an exception. Only the save method reports its
 * failure, writing it through SaveEventLogItem on a separate connection.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using JalriNo.Common.BusinessEntities;
using JalriNo.Common.DataAccess;

namespace JalriNo.Integration.CylaFen
{
    public class TVProjectionsController
    {
        /// <summary>
        /// Connection string for every connection this class opens; the parameterless constructor
        /// leaves it unset, so any query then fails when it opens the connection and returns its
        /// empty default.
        /// </summary>
        protected string connectionString;
        protected string standarCodeType;
        /// <summary>
        /// Holds whichever connection openConnectionDB opened last; each method replaces it rather
        /// than reusing it.
        /// </summary>
        protected SqlConnection Cnx;

        public TVProjectionsController()
        { }
        public TVProjectionsController(string ConnectionString, string StandarCodeType)
        {
            this.connectionString = ConnectionString;
            this.standarCodeType = StandarCodeType;
        }

        /// <summary>
        /// Returns every business standard id with its code; if opening or reading fails, the table
        /// comes back empty with no columns.
        /// </summary>
        public DataTable LoadBusinessStandar()
        {
            DataTable objDataTable = new DataTable();
            string sqlTable = "SELECT BusinessStandardId,Code FROM BusinessCore.BusinessStandards";
            try
            {
                openConnectionDB();
                SqlCommand cmd = new SqlCommand(sqlTable, this.Cnx);
                SqlDataAdapter objSqlDataAdapter = new SqlDataAdapter(cmd);
                objSqlDataAdapter.Fill(objDataTable);
            }
            catch (Exception)
            {
            }
            finally
            {
                closeConnectionDB();
            }
            return objDataTable;
        }

        public DataTable LoadBusinessStandarCodeType()
        {
            DataTable objDataTable = new DataTable();
            // Each code type row carries the id of the standard it belongs to, which lets a caller
            // match it to rows from LoadBusinessStandar.
            string sqlTable = "SELECT StandardCodeTypeId, Code, BusinessStandardId FROM BusinessCore.StandardCodeTypes";
            try
            {
                openConnectionDB();
                SqlCommand cmd = new SqlCommand(sqlTable, this.Cnx);
                SqlDataAdapter objSqlDataAdapter = new SqlDataAdapter(cmd);
                objSqlDataAdapter.Fill(objDataTable);
            }
            catch (Exception)
            {
            }
            finally
            {
                closeConnectionDB();
            }
            return objDataTable;
        }

        public DataTable LoadBusinessEntity()
        {
            DataTable objDataTable = new DataTable();
            string sqlTable = "SELECT BusinessUnitId, Code FROM BusinessCore.BusinessUnits";
            try
            {
                openConnectionDB();
                SqlCommand cmd = new SqlCommand(sqlTable, this.Cnx);
                SqlDataAdapter objSqlDataAdapter = new SqlDataAdapter(cmd);
                objSqlDataAdapter.Fill(objDataTable);
            }
            catch (Exception)
            {
            }
            finally
            {
                closeConnectionDB();
            }
            return objDataTable;
        }

        public DataTable LoadEstimationCalendarWeek()
        {
            DataTable objDataTable = new DataTable();
            // Reads the same table as LoadRangeEstimatedDate, but without the DateFrom and DateTo
            // columns.
            string sqlTable = "SELECT CalendarWeekId, CalendarId, Year, Week FROM BusinessCore.CalendarWeeks";
            try
            {
                openConnectionDB();
                SqlCommand cmd = new SqlCommand(sqlTable, this.Cnx);
                SqlDataAdapter objSqlDataAdapter = new SqlDataAdapter(cmd);
                objSqlDataAdapter.Fill(objDataTable);
            }
            catch (Exception)
            {
            }
            finally
            {
                closeConnectionDB();
            }
            return objDataTable;
        }

        public DataTable LoadRangeEstimatedDate()
        {
            DataTable objDataTable = new DataTable();
            string sqlTable = "SELECT CalendarWeekId, CalendarId, DateFrom, DateTo, Year, Week FROM BusinessCore.CalendarWeeks";
            try
            {
                openConnectionDB();
                SqlCommand cmd = new SqlCommand(sqlTable, this.Cnx);
                SqlDataAdapter objSqlDataAdapter = new SqlDataAdapter(cmd);
                objSqlDataAdapter.Fill(objDataTable);
            }
            catch (Exception)
            {
            }
            finally
            {
                closeConnectionDB();
            }
            return objDataTable;
        }


        public DataTable LoadFlowerFeatures()
        {
            DataTable objDataTable = new DataTable();
            // Loads every flower code under all code types, while SearchFlowerFeatures fetches the
            // row for a single code type and code.
            string sqlTable = "SELECT FlowerCodeId, FlowerGradeId, FlowerColorId, FlowerVarietyId, StandardCodeTypeId, Code FROM Flowers.FlowerCodes";
            try
            {
                openConnectionDB();
                SqlCommand cmd = new SqlCommand(sqlTable, this.Cnx);
                SqlDataAdapter objSqlDataAdapter = new SqlDataAdapter(cmd);
                objSqlDataAdapter.Fill(objDataTable);
            }
            catch (Exception)
            {
            }
            finally
            {
                closeConnectionDB();
            }
            return objDataTable;
        }

        /// <summary>
        /// Returns the production id for the pair of weeks as text, or an empty string when no row
        /// matches or the query fails.
        /// </summary>
        public string SearchFlowersWeeklyEstimatedProduction(string strEstimationCalendarWeekId, string strEstimatedCalendarWeekId)
        {
            String sqlQuery = "SELECT FlowerWeeklyEstimatedProductionId " +
                              "FROM Flowers.FlowersWeeklyEstimatedProduction " +
                              "WHERE EstimationCalendarWeekId=@strEstimationCalendarWeekId AND EstimatedCalendarWeekId=@strEstimatedCalendarWeekId";
            string strFlowersWeeklyEstimatedProductionId = string.Empty;
            try
            {
                openConnectionDB();
                SqlCommand cmd = new SqlCommand(sqlQuery, Cnx);
                cmd.Parameters.AddWithValue("@strEstimationCalendarWeekId", strEstimationCalendarWeekId);
                cmd.Parameters.AddWithValue("@strEstimatedCalendarWeekId", strEstimatedCalendarWeekId);
                SqlDataReader sdr = cmd.ExecuteReader();

                // When several rows match, each one overwrites the last, so the id from the final
                // row read is returned.
                while (sdr.Read())
                {
                    // Formatting through String.Format turns a DBNull id into an empty string
                    // instead of throwing.
                    strFlowersWeeklyEstimatedProductionId = String.Format("{0}", sdr[0]);
                }
                sdr.Close();
            }
            catch (Exception)
            {
            }
            finally
            {
                closeConnectionDB();
            }
            return strFlowersWeeklyEstimatedProductionId;
        }

        /// <summary>
        /// Turns a standard code into its id, which SearchBusinessStandarCodeType then takes as
        /// strStandarId.
        /// </summary>
        public string SearchBusinessStandar(string strStandarName)
        {
            String sqlQuery = "SELECT BusinessStandardId FROM BusinessCore.BusinessStandards WHERE Code=@strCode";
            string strBusinessStandardId = string.Empty;
            try
            {
                openConnectionDB();
                SqlCommand cmd = new SqlCommand(sqlQuery, Cnx);
                cmd.Parameters.AddWithValue("@strCode", strStandarName);
                SqlDataReader sdr = cmd.ExecuteReader();

                while (sdr.Read())
                {
                    strBusinessStandardId = String.Format("{0}", sdr[0]);
                }
                sdr.Close();
            }
            catch (Exception)
            {
            }
            finally
            {
                closeConnectionDB();
            }
            return strBusinessStandardId;
        }

        /// <summary>
        /// The code name alone does not pick the row; it is looked up inside the given standard, so
        /// the same code under two standards gives two different ids.
        /// </summary>
        public string SearchBusinessStandarCodeType(string strStandarId, string strStandarCodeTypeName)
        {
            String sqlQuery = "SELECT StandardCodeTypeId FROM BusinessCore.StandardCodeTypes WHERE BusinessStandardId=@strStandarId AND Code=@strCode";
            string strStandarCodeTypeId = string.Empty;
            try
            {
                openConnectionDB();
                SqlCommand cmd = new SqlCommand(sqlQuery, Cnx);
                // Parameters are bound by name, so adding them in a different order from the SQL
                // text has no effect.
                cmd.Parameters.AddWithValue("@strCode", strStandarCodeTypeName);
                cmd.Parameters.AddWithValue("@strStandarId", strStandarId);
                SqlDataReader sdr = cmd.ExecuteReader();

                while (sdr.Read())
                {
                    strStandarCodeTypeId = String.Format("{0}", sdr[0]);
                }
                
                sdr.Close();
            }
            catch (Exception)
            {
            }
            finally
            {
                closeConnectionDB();
            }
            return strStandarCodeTypeId;
        }

        /// <summary>
        /// Returns the business unit id for a code as text, or an empty string when the code is
        /// unknown or the query fails.
        /// </summary>
        public string SearchBusinessEntity(string strEntityName)
        {
            String sqlQuery = "SELECT BusinessUnitId FROM BusinessCore.BusinessUnits WHERE Code=@strCode";
            string strBusinessUnitId = string.Empty;
            try
            {
                openConnectionDB();
                SqlCommand cmd = new SqlCommand(sqlQuery, Cnx);
                cmd.Parameters.AddWithValue("@strCode", strEntityName);
                SqlDataReader sdr = cmd.ExecuteReader();

                while (sdr.Read())
                {
                    strBusinessUnitId = String.Format("{0}", sdr[0]);
                }
                sdr.Close();
            }
            catch (Exception)
            {
            }
            finally
            {
                closeConnectionDB();
            }
            return strBusinessUnitId;
        }

        /// <summary>
        /// Returns a two-slot array with [0] the calendar week id and [1] the calendar id; both
        /// slots stay null when no row exists for that year and week.
        /// </summary>
        public string[] SearchEstimationCalendarWeek(int intYear, int intWeek)
        {
            String sqlQuery = "SELECT CalendarWeekId, CalendarId FROM BusinessCore.CalendarWeeks WHERE Year=@intYear AND Week=@intWeek";
            string[] arrEstimationCalendarWeek = new string[2];
            try
            {
                openConnectionDB();
                SqlCommand cmd = new SqlCommand(sqlQuery, Cnx);
                cmd.Parameters.AddWithValue("@intYear", intYear);
                cmd.Parameters.AddWithValue("@intWeek", intWeek);
                SqlDataReader sdr = cmd.ExecuteReader();

                // If several calendars have the same year and week, the row read last fills both
                // slots.
                while (sdr.Read())
                {
                    arrEstimationCalendarWeek[0] = sdr[0].ToString();
                    arrEstimationCalendarWeek[1] = sdr[1].ToString();
                }
                sdr.Close();
            }
            catch (Exception)
            {
            }
            finally
            {
                closeConnectionDB();
            }
            return arrEstimationCalendarWeek;
        }

        /// <summary>
        /// Runs the same query as SearchEstimationCalendarWeek but returns only the week id, which
        /// is null, not an empty string, when nothing matches.
        /// </summary>
        public string SearchEstimatedCalendarWeek(int intYear, int intWeek)
        {
            String sqlQuery = "SELECT CalendarWeekId, CalendarId FROM BusinessCore.CalendarWeeks WHERE Year=@intYear AND Week=@intWeek";
            string[] arrEstimatedCalendarWeek = new string[2];
            try
            {
                openConnectionDB();
                SqlCommand cmd = new SqlCommand(sqlQuery, Cnx);
                cmd.Parameters.AddWithValue("@intYear", intYear);
                cmd.Parameters.AddWithValue("@intWeek", intWeek);
                SqlDataReader sdr = cmd.ExecuteReader();

                while (sdr.Read())
                {
                    arrEstimatedCalendarWeek[0] = sdr[0].ToString();
                    arrEstimatedCalendarWeek[1] = sdr[1].ToString();
                }
                sdr.Close();
            }
            catch (Exception)
            {
            }
            finally
            {
                closeConnectionDB();
            }
            return arrEstimatedCalendarWeek[0];
        }

        /// <summary>
        /// Returns four ids in query order, FlowerCodeId, FlowerGradeId, FlowerColorId and
        /// FlowerVarietyId; every slot stays null when the code is not defined for that code type.
        /// </summary>
        public string[] SearchFlowerFeatures(string strBusinessStandarCodeTypeId, string strFlowerCode)
        {
            String sqlQuery = "SELECT FlowerCodeId, FlowerGradeId, FlowerColorId, FlowerVarietyId FROM Flowers.FlowerCodes WHERE StandardCodeTypeId=@strBusinessStandarCodeTypeId AND Code=@strFlowerCode";
            string[] arrFlowerFeatures = new string[4];
            try
            {
                openConnectionDB();
                SqlCommand cmd = new SqlCommand(sqlQuery, Cnx);
                cmd.Parameters.AddWithValue("@strFlowerCode", strFlowerCode);
                cmd.Parameters.AddWithValue("@strBusinessStandarCodeTypeId", strBusinessStandarCodeTypeId);
                SqlDataReader sdr = cmd.ExecuteReader();

                while (sdr.Read())
                {
                    arrFlowerFeatures[0] = sdr[0].ToString();
                    arrFlowerFeatures[1] = sdr[1].ToString();
                    arrFlowerFeatures[2] = sdr[2].ToString();
                    arrFlowerFeatures[3] = sdr[3].ToString();
                }
                sdr.Close();
            }
            catch (Exception)
            {
            }
            finally
            {
                closeConnectionDB();
            }
            return arrFlowerFeatures;
        }

        /// <summary>
        /// Passes the whole XML document, the option and the file name to the stored procedure and
        /// returns its ExecuteNonQuery count, which is 0 when the call failed.
        /// </summary>
        public int SaveFlowersWeeklyDailyEstimatedProduction(string strXML, int intOption, string strFileName)
        {
            int numberRowsAffected = 0;
            // Used only to label the error log entry: option 1 gives "Pron Desp", and any other
            // value, such as 2 or 0, gives "Porcentaje Sem".
            string strProcessType = ((intOption.Equals(1)) ? "Pron Desp" : "Porcentaje Sem");

            try
            {
                openConnectionDB();
                SqlCommand cmd = new SqlCommand("SaveFlowersWeeklyEstimatedProduction", Cnx);
                cmd.CommandType = CommandType.StoredProcedure;
                cmd.Parameters.AddWithValue("@xmlDocument", strXML);
                cmd.Parameters.AddWithValue("@option", intOption);
                cmd.Parameters.AddWithValue("@filename", strFileName);
                numberRowsAffected = cmd.ExecuteNonQuery();   
            }
            catch (Exception ex)
            {
                // The failure is logged with the file name as the value; if writing the log itself
                // throws, that exception leaves this method after Cnx is closed in finally.
                SaveEventLogItem(EventLogType.Error, "Projections Reader", ex.Message + ": " + strProcessType, string.Empty, strFileName);
            }
            finally
            {
                closeConnectionDB();
            }
            return numberRowsAffected;
        }

        /// <summary>
        /// Like SearchEstimationCalendarWeek, but slots [2] and [3] also hold DateFrom and DateTo
        /// as text formatted by the current culture.
        /// </summary>
        public string[] SearchRangeEstimatedDate(int intYear, int intWeek)
        {
            String sqlQuery = "SELECT CalendarWeekId, CalendarId, DateFrom, DateTo FROM BusinessCore.CalendarWeeks WHERE Year=@intYear AND Week=@intWeek";
            string[] arrRangeDate = new string[4];
            try
            {
                openConnectionDB();
                SqlCommand cmd = new SqlCommand(sqlQuery, Cnx);
                cmd.Parameters.AddWithValue("@intYear", intYear);
                cmd.Parameters.AddWithValue("@intWeek", intWeek);
                SqlDataReader sdr = cmd.ExecuteReader();
                while (sdr.Read())
                {
                    // A DBNull column converts to an empty string, so the slot holds string.Empty;
                    // a slot is null only when no row was read.
                    arrRangeDate[0] = string.IsNullOrEmpty(sdr[0].ToString()) ? string.Empty : sdr[0].ToString();;
                    arrRangeDate[1] = string.IsNullOrEmpty(sdr[1].ToString()) ? string.Empty : sdr[1].ToString(); ;
                    arrRangeDate[2] = string.IsNullOrEmpty(sdr[2].ToString()) ? string.Empty : sdr[2].ToString(); ;
                    arrRangeDate[3] = string.IsNullOrEmpty(sdr[3].ToString()) ? string.Empty : sdr[3].ToString(); ;
                }
                sdr.Close();
            }
            catch (Exception)
            {
            }
            finally
            {
                closeConnectionDB();
            }
            return arrRangeDate;
        }

        /// <summary>
        /// Inserts one row into EventLogItems on its own connection, leaving the shared Cnx field
        /// untouched, so it can be called from inside another method's catch block while Cnx is
        /// open.
        /// </summary>
        public void SaveEventLogItem(EventLogType eventType, string source, string message, string entity, string value)
        {
            SqlConnection sqlConnection = new SqlConnection(this.connectionString);
            SqlCommand cmd = new SqlCommand();
            // The connection is opened before the try block, so a failure to open propagates
            // straight to the caller and the finally block never runs.
            sqlConnection.Open();
            cmd.Connection = sqlConnection;

            try
            {
                String q = "INSERT INTO EventLogItems (EventType, Source, Message, Entity, Value) VALUES (@eventType, @source, @message, @entity, @value)";
                cmd.CommandText = q;
                // The enum is stored as its integer value.
                cmd.Parameters.AddWithValue("@eventType", Convert.ToInt32(eventType));
                // Apostrophes become backticks, for example "can't parse" is stored as "can`t
                // parse"; a null argument makes Replace throw, and the catch below rethrows it.
                cmd.Parameters.AddWithValue("@source", source.Replace("'", "`"));
                cmd.Parameters.AddWithValue("@message", message.Replace("'", "`"));
                cmd.Parameters.AddWithValue("@entity", entity.Replace("'", "`"));
                cmd.Parameters.AddWithValue("@value", value.Replace("'", "`"));
                cmd.ExecuteNonQuery();
            }
            catch (Exception ex)
            {
                throw ex;
            }
            finally
            {
                // Closes the connection whether the insert succeeded or threw.
                if (sqlConnection.State != ConnectionState.Closed)
                {
                    sqlConnection.Close();
                }
            }
        }

        /// <summary>
        /// Always builds a new connection, so each query runs on a connection opened just for it.
        /// </summary>
        protected void openConnectionDB()
        {
            this.Cnx = new SqlConnection(this.connectionString);
            this.Cnx.Open();
        }
        protected void closeConnectionDB()
        {
            // Closes only the connection held in Cnx, which is the one the latest openConnectionDB
            // call opened.
            this.Cnx.Close();
        }
    }
}
