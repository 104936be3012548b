/*
 * Moves estimated flower production between a SQL Server database and a sync pipeline: weekly and
 * daily estimates are read into a two-table DataSet, and such a DataSet is written back through
 * staging tables and a stored procedure. GetData first resolves a standard code id and the current
 * calendar week id with scalar lookups. It then runs one two-statement batch, and GetDataSet names
 * the two result sets VendorFlowerFarmEstimates and VendorFlowerFarmDailyEstimates. SaveData finds
 * its tables by those same names, tags the rows with a per-call session GUID, bulk copies them and
 * then calls the procedure with that GUID. Progress and failures are reported through
 * OnProcessStateChanged; GetData and SaveData report failures in their main query or save step
 * without rethrowing them.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Data.Common;
using System.Globalization;
using JalriNo.DataSync.Configuration;
using JalriNo.Common.BusinessEntities;


namespace JalriNo.Integration.CylaFen.DataAccess
{
    /// <summary>
    /// Acts as both the reading and the writing end of the estimates sync. Each querying method
    /// opens a connection of its own from tvConnectionString, except BulkCopyTableTemporal, which
    /// uses the connection of the command it is given.
    /// </summary>
    public class ProductionDataAccess : IDataSource, IDataDestination
    {
        /// <summary>
        /// Set once by the constructor and read by every method that builds a connection or data
        /// adapter.
        /// </summary>
        protected string tvConnectionString;
        /// <summary>
        /// GetData and SaveData catch failures in their query or save step, so handlers of this
        /// event are the only way a caller learns that those steps failed.
        /// </summary>
        public event EventHandler<DataSyncEventArgs> OnProcessStateChanged;

        public ProductionDataAccess(string TvConnectionString)
        {
            tvConnectionString = TvConnectionString;
        }

        /// <summary>
        /// The returned DataSet holds two tables on success: weekly rows first and daily rows
        /// second. It is empty, with no tables, when the batch fails.
        /// </summary>
        public DataSet GetData(string[] parameters)
        {
            DataSet dsEstimates = new DataSet();
            // Parameters must hold at least two entries; a shorter array throws here, before any
            // event is raised. An empty or all-blank business unit code, after Trim, selects every
            // business unit.
            string paramBusinessUnitCode = parameters[0].ToString().Trim();
            string pStandardCodeType = parameters[1].ToString().Trim();
            string paramQuery = "";

            // The date is sent as an invariant yyyyMMdd string. Both the calendar-week lookup and
            // the daily filter compare it in SQL, and the server reads this form the same way
            // under any date format setting.
            string paramCurrentDate = DateTime.Now.ToString("yyyyMMdd", CultureInfo.InvariantCulture);
            string paramCurrentCalendarId = "";
            string paramStandarCodeId = "";

            // Both lookups run before the start event. A query failure inside them yields "" and
            // that value is passed on as a SQL parameter. A failure to open their connection is
            // not caught there or here, so it leaves GetData as an exception.
            paramStandarCodeId = this.GetStandardCodeId(pStandardCodeType);
            paramCurrentCalendarId = this.GetCurrentCalendarWeekId(paramCurrentDate);

            DataSyncEventArgs processStateChanged = new DataSyncEventArgs();
            EventLogRecipient recipient = new EventLogRecipient();
            processStateChanged.eventLog.Source = "EstimatesTransfer";
            processStateChanged.eventLog.LogDateTime = System.DateTime.Now;
            processStateChanged.eventLog.EventLogRecipient = recipient;
            processStateChanged.eventLog.Message = "Starting Obtaining Estimates";
            processStateChanged.eventLog.EventType = EventLogType.Information;
            processStateChanged.eventLog.User = "Sync";
            ProcessStateChanged(processStateChanged);

            // The two branches differ only in the BusinessUnitsCode filter and in the ORDER BY.
            // Rows from all units come sorted by unit code; rows for a single unit come in
            // whatever order the server returns.
            if (paramBusinessUnitCode == "")
            {
                paramQuery = " SELECT BusinessUnitsCode, WeekId, EstimationWeekId, FlowerTypeId, FlowerGradeId, FlowerColorId, FlowerVarietyId, Stems, FlowerTypeCode, FlowerColorCode,";
                paramQuery = paramQuery + " [dbo].[GetFlowerCode](@StandardCodeId, FlowerTypeId, FlowerGradeId, FlowerColorId, FlowerVarietyId) AS ColorCode1,";
                paramQuery = paramQuery + " NULL AS VendorId";
                paramQuery = paramQuery + " FROM [Products].[vwFlowersWeeklyEstimatedProduction] WHERE WeekId >= @CurrentCalendarWeekId";
                paramQuery = paramQuery + " ORDER BY BusinessUnitsCode ASC";
                // Selecting NULL AS WeekId gives the daily result set a WeekId column as well,
                // alongside its EstimatedDateId.
                paramQuery = paramQuery + "; SELECT BusinessUnitsCode, NULL AS WeekId, EstimationWeekId, EstimatedDateId,  FlowerTypeId, FlowerGradeId, FlowerColorId,";
                paramQuery = paramQuery + " FlowerVarietyId, Stems, FlowerTypeCode, FlowerColorCode,";
                paramQuery = paramQuery + " [dbo].[GetFlowerCode](@StandardCodeId, FlowerTypeId, FlowerGradeId, FlowerColorId, FlowerVarietyId) AS ColorCode1,";
                paramQuery = paramQuery + " NULL AS VendorId ";
                paramQuery = paramQuery + " FROM  [Products].[vwFlowersDailyEstimatedProduction]";
                paramQuery = paramQuery + " WHERE EstimatedDateId >= @CurrentDate";
                paramQuery = paramQuery + " ORDER BY BusinessUnitsCode ASC";
            }
            else
            {
                paramQuery = " SELECT BusinessUnitsCode, WeekId, EstimationWeekId, FlowerTypeId, FlowerGradeId, FlowerColorId, FlowerVarietyId, Stems, FlowerTypeCode, FlowerColorCode,";
                paramQuery = paramQuery + " [dbo].[GetFlowerCode](@StandardCodeId, FlowerTypeId, FlowerGradeId, FlowerColorId, FlowerVarietyId) AS ColorCode1,";
                paramQuery = paramQuery + " NULL AS VendorId";
                paramQuery = paramQuery + " FROM [Products].[vwFlowersWeeklyEstimatedProduction] ";
                paramQuery = paramQuery + " WHERE BusinessUnitsCode = @BusinessUnitCode AND WeekId >= @CurrentCalendarWeekId";
                paramQuery = paramQuery + "; SELECT BusinessUnitsCode, NULL AS WeekId, EstimationWeekId, EstimatedDateId, FlowerTypeId, FlowerGradeId, FlowerColorId, FlowerVarietyId,";
                paramQuery = paramQuery + " Stems, FlowerTypeCode,  FlowerColorCode,  ";
                paramQuery = paramQuery + " [dbo].[GetFlowerCode](@StandardCodeId, FlowerTypeId, FlowerGradeId, FlowerColorId, FlowerVarietyId) AS ColorCode1,";
                paramQuery = paramQuery + " NULL AS VendorId ";
                paramQuery = paramQuery + " FROM [Products].[vwFlowersDailyEstimatedProduction] ";
                // Weekly rows are kept from the current calendar week onward and daily rows from
                // today onward, both compared as parameters against the view columns.
                paramQuery = paramQuery + " WHERE BusinessUnitsCode = @BusinessUnitCode AND EstimatedDateId >= @CurrentDate";
            }

            // All four parameters are added in both branches. In the all-units branch the batch
            // does not reference @BusinessUnitCode.
            SqlParameter[] queryParameters = new SqlParameter[]
            {
                new SqlParameter("@StandardCodeId", paramStandarCodeId),
                new SqlParameter("@CurrentCalendarWeekId", paramCurrentCalendarId.ToString()),
                new SqlParameter("@CurrentDate", paramCurrentDate.ToString()),
                new SqlParameter("@BusinessUnitCode", paramBusinessUnitCode.ToString())
            };

            try
            {
                // Both SELECT statements go in one batch, so the adapter fills two tables in
                // statement order, and GetDataSet relies on that order to name them.
                dsEstimates = this.GetDataSet(paramQuery, queryParameters);
            }
            catch (Exception ex)
            {
                // On failure dsEstimates is still the empty DataSet created at the start, so the
                // caller gets a DataSet with no tables rather than an exception.
                DataSyncEventArgs errorEventArgs = new DataSyncEventArgs();
                EventLogRecipient errorLogRecipient = new EventLogRecipient();
                errorEventArgs.eventLog.Source = "EstimatesTransfer";
                errorEventArgs.eventLog.LogDateTime = System.DateTime.Now;
                errorEventArgs.eventLog.EventLogRecipient = errorLogRecipient;
                string strMessageError = "";
                string p = "'";
                string q = "";
                // Single quotes are removed from the exception message before it is put into the
                // log message.
                strMessageError = ex.Message.Replace(p, q);
                errorEventArgs.eventLog.Message = "Error Obtaining Estimates " + strMessageError;
                errorEventArgs.eventLog.EventType = EventLogType.Error;
                errorEventArgs.eventLog.User = "Sync";
                ProcessStateChanged(errorEventArgs);
            }
            // This finished event is raised after both success and failure, so a failure shows up
            // as an Error event between the start and finished events.
            processStateChanged = new DataSyncEventArgs();
            recipient = new EventLogRecipient();
            processStateChanged.eventLog.Source = "EstimatesTransfer";
            processStateChanged.eventLog.EventLogRecipient = recipient;
            processStateChanged.eventLog.LogDateTime = System.DateTime.Now;
            processStateChanged.eventLog.Message = "Obtaining Estimates Finished";
            processStateChanged.eventLog.EventType = EventLogType.Information;
            processStateChanged.eventLog.User = "Sync";
            ProcessStateChanged(processStateChanged);

            return dsEstimates;
        }

        /// <summary>
        /// Runs sqlString without parameters. The batch must return at least two result sets, or
        /// naming Tables[1] throws IndexOutOfRangeException. Because the adapter is built from a
        /// connection string, it opens and closes its own connection around Fill.
        /// </summary>
        public DataSet GetDataSet(string sqlString)
        {
            SqlDataAdapter da = new SqlDataAdapter(sqlString, tvConnectionString);
            DataSet ds = new DataSet();
            // The timeout is 180 seconds, counted per command execution.
            da.SelectCommand.CommandTimeout = 180;
            da.Fill(ds);
            ds.Tables[0].TableName = "VendorFlowerFarmEstimates";
            ds.Tables[1].TableName = "VendorFlowerFarmDailyEstimates";
            return ds;
        }

        /// <summary>
        /// Used by GetData. It works like the public overload but attaches the parameter array
        /// first, so the same SqlParameter objects must not already belong to another command's
        /// collection.
        /// </summary>
        private DataSet GetDataSet(string sqlString, SqlParameter[] sqlParameters)
        {
            SqlDataAdapter da = new SqlDataAdapter(sqlString, tvConnectionString);
            DataSet ds = new DataSet();
            da.SelectCommand.CommandTimeout = 180;
            da.SelectCommand.Parameters.AddRange(sqlParameters);
            da.Fill(ds);
            ds.Tables[0].TableName = "VendorFlowerFarmEstimates";
            ds.Tables[1].TableName = "VendorFlowerFarmDailyEstimates";
            return ds;
        }

        /// <summary>
        /// Returns the calendar week id, as text, of the row in the calendar with Code 'COMM' whose
        /// DateFrom..DateTo range contains currentDate. It returns "" when no row matches or the
        /// query fails.
        /// </summary>
        public string GetCurrentCalendarWeekId(string currentDate)
        {
            SqlConnection sqlConnection1 = new SqlConnection(tvConnectionString);
            SqlCommand cmd = new SqlCommand();
            string weekId = "";
            string query = "";
            sqlConnection1.Open();

            cmd.Connection = sqlConnection1;

            // The week number is left-padded to two digits and appended to the year. For Year Y
            // and Week 7, REPLICATE gives one '0', producing Y followed by "07"; Week 12 gives Y
            // followed by "12".
            query = " SELECT (CAST(BusinessCore.CalendarWeeks.Year AS Varchar) + '' + REPLICATE('0', 2 - LEN(BusinessCore.CalendarWeeks.Week)) + CAST(BusinessCore.CalendarWeeks.Week AS varchar)) FROM BusinessCore.Calendars INNER JOIN ";
            query = query + " BusinessCore.CalendarWeeks ON BusinessCore.Calendars.CalendarId = BusinessCore.CalendarWeeks.CalendarId ";
            query = query + " WHERE Code = 'COMM' AND DateFrom <= @CurrentDate AND DateTo >= @CurrentDate";

            try
            {
                cmd.CommandText = query;
                cmd.Parameters.AddWithValue("@CurrentDate", currentDate.ToString());
                // With no matching row ExecuteScalar returns null, ToString throws, and the catch
                // turns that into "". If several rows match, only the first row's value is taken.
                weekId = cmd.ExecuteScalar().ToString();
            }
            catch
            {
                weekId = "";
            }
            finally
            {
                // The connection is opened before the try, so a failure to open it is not caught
                // and propagates to the caller.
                sqlConnection1.Close();
                cmd.Dispose();
            }

            return weekId;
        }

        /// <summary>
        /// Returns the StandardCodeTypeId for the given code as text, or "" when no row matches or
        /// the query fails. GetData passes this value to GetFlowerCode in both SELECT statements.
        /// </summary>
        public string GetStandardCodeId(string standardCodeType)
        {
            SqlConnection sqlConnection1 = new SqlConnection(tvConnectionString);
            SqlCommand cmd = new SqlCommand();
            string standardCodeId = "";
            string query = "";
            sqlConnection1.Open();

            cmd.Connection = sqlConnection1;

            query = "  SELECT StandardCodeTypeId FROM BusinessCore.StandardCodeTypes WHERE Code = @Code";

            try
            {
                cmd.CommandText = query;
                cmd.Parameters.AddWithValue("@Code", standardCodeType.ToString());
                // A missing row makes ExecuteScalar return null, and the resulting exception from
                // ToString is caught below and returns "".
                standardCodeId = cmd.ExecuteScalar().ToString();
            }
            catch
            {
                standardCodeId = "";
            }
            finally
            {
                sqlConnection1.Close();
                cmd.Dispose();
            }

            return standardCodeId;
        }
        //Save Function
        public void SaveData(DataSet ds, string[] parameters = null)
        {
            // SaveData expects a DataSet shaped like GetData's output: tables named
            // VendorFlowerFarmEstimates and VendorFlowerFarmDailyEstimates, each with VendorCode
            // and ProcessStageId columns. It adds SessionId, CompanyCode and ProcessStageName
            // columns to the caller's tables, so the DataSet passed in is changed.
            DataTable dtVendorFlowerFarmEstimates = new DataTable("VendorFlowerFarmEstimates");
            DataTable dtVendorFlowerFarmDailyEstimates = new DataTable("VendorFlowerFarmDailyEstimates");
            SqlConnection sqlConnection1 = new SqlConnection(tvConnectionString);
            SqlCommand cmd = new SqlCommand();
            Guid sessionGuid;
            sessionGuid = new Guid();

            // The tables are looked up by the names GetDataSet gives them, replacing the new
            // tables created just above.
            dtVendorFlowerFarmEstimates = ds.Tables["VendorFlowerFarmEstimates"];
            dtVendorFlowerFarmDailyEstimates = ds.Tables["VendorFlowerFarmDailyEstimates"];
            // parameters[0] is the company code; an empty string makes each row take its
            // CompanyCode from its own VendorCode.
            string Company_Code = parameters[0];
            // One GUID per call is shared by both tables and is later passed to the stored
            // procedure, which ties this call's staging rows to that procedure run.
            sessionGuid = Guid.NewGuid();

            // When a column with a DefaultValue is added to a DataTable, rows already in the table
            // take that default. So every row gets this call's session GUID, the company code and
            // an empty stage name without a loop.
            DataColumn dcSessionId = new DataColumn();
            dcSessionId.ColumnName = "SessionId";
            dcSessionId.DataType = System.Type.GetType("System.Guid");
            dcSessionId.AllowDBNull = true;
            dcSessionId.DefaultValue = sessionGuid;
            dtVendorFlowerFarmEstimates.Columns.Add(dcSessionId);

            DataColumn dcCompanyyCode = new DataColumn();
            dcCompanyyCode.ColumnName = "CompanyCode";
            dcCompanyyCode.DataType = System.Type.GetType("System.String");
            dcCompanyyCode.AllowDBNull = true;
            dcCompanyyCode.DefaultValue = Company_Code;
            dtVendorFlowerFarmEstimates.Columns.Add(dcCompanyyCode);

            DataColumn dcProcessStageName = new DataColumn();
            dcProcessStageName.ColumnName = "ProcessStageName";
            dcProcessStageName.DataType = System.Type.GetType("System.String");
            dcProcessStageName.AllowDBNull = true;
            dcProcessStageName.DefaultValue = "";
            dtVendorFlowerFarmEstimates.Columns.Add(dcProcessStageName);

            DataColumn dcSessionIdDaily = new DataColumn();
            dcSessionIdDaily.ColumnName = "SessionId";
            dcSessionIdDaily.DataType = System.Type.GetType("System.Guid");
            dcSessionIdDaily.AllowDBNull = true;
            dcSessionIdDaily.DefaultValue = sessionGuid;
            dtVendorFlowerFarmDailyEstimates.Columns.Add(dcSessionIdDaily);

            DataColumn dcCompanyyCodeDaily = new DataColumn();
            dcCompanyyCodeDaily.ColumnName = "CompanyCode";
            dcCompanyyCodeDaily.DataType = System.Type.GetType("System.String");
            dcCompanyyCodeDaily.AllowDBNull = true;
            dcCompanyyCodeDaily.DefaultValue = Company_Code;
            dtVendorFlowerFarmDailyEstimates.Columns.Add(dcCompanyyCodeDaily);

            DataColumn dcProcessStageNameDaily = new DataColumn();
            dcProcessStageNameDaily.ColumnName = "ProcessStageName";
            dcProcessStageNameDaily.DataType = System.Type.GetType("System.String");
            dcProcessStageNameDaily.AllowDBNull = true;
            dcProcessStageNameDaily.DefaultValue = "";
            dtVendorFlowerFarmDailyEstimates.Columns.Add(dcProcessStageNameDaily);

            // The two branches apply the same stage-name mapping and differ only in whether
            // CompanyCode is overwritten from VendorCode.
            if (Company_Code == "")
            {
                foreach (DataRow dr in dtVendorFlowerFarmEstimates.Rows)
                {
                    dr["CompanyCode"] = dr["VendorCode"];
                    // ProcessStageId 0 maps to "Corte" and 1 to "Despacho". Any other value,
                    // including DBNull, leaves ProcessStageName as the empty default.
                    if (dr["ProcessStageId"].ToString() == "0")
                    {
                        dr["ProcessStageName"] = "Corte";
                    }
                    else if (dr["ProcessStageId"].ToString() == "1")
                    {
                        dr["ProcessStageName"] = "Despacho";
                    }
                }

                foreach (DataRow dr in dtVendorFlowerFarmDailyEstimates.Rows)
                {
                    dr["CompanyCode"] = dr["VendorCode"];
                    if (dr["ProcessStageId"].ToString() == "0")
                    {
                        dr["ProcessStageName"] = "Corte";
                    }
                    else if (dr["ProcessStageId"].ToString() == "1")
                    {
                        dr["ProcessStageName"] = "Despacho";
                    }
                }
            }
            else
            {
                foreach (DataRow dr in dtVendorFlowerFarmEstimates.Rows)
                {
                    if (dr["ProcessStageId"].ToString() == "0")
                    {
                        dr["ProcessStageName"] = "Corte";
                    }
                    else if (dr["ProcessStageId"].ToString() == "1")
                    {
                        dr["ProcessStageName"] = "Despacho";
                    }
                }

                foreach (DataRow dr in dtVendorFlowerFarmDailyEstimates.Rows)
                {
                    if (dr["ProcessStageId"].ToString() == "0")
                    {
                        dr["ProcessStageName"] = "Corte";
                    }
                    else if (dr["ProcessStageId"].ToString() == "1")
                    {
                        dr["ProcessStageName"] = "Despacho";
                    }
                }
            }

            // The connection is opened outside the try, so a failure to open it leaves SaveData as
            // an exception, and neither the error event nor the finished event is raised.
            sqlConnection1.Open();
            cmd.Connection = sqlConnection1;
            DataSyncEventArgs rowCountEventArgs = new DataSyncEventArgs();
            EventLogRecipient transferLogRecipient = new EventLogRecipient();
            rowCountEventArgs.eventLog.Source = "Copy Estimates Transfer";
            rowCountEventArgs.eventLog.EventLogRecipient = transferLogRecipient;
            rowCountEventArgs.eventLog.LogDateTime = System.DateTime.Now;
            // Reports only the weekly table's row count, and it is raised with EventLogType.Error.
            rowCountEventArgs.eventLog.Message = "123 - " + dtVendorFlowerFarmEstimates.Rows.Count.ToString();
            rowCountEventArgs.eventLog.EventType = EventLogType.Error;
            rowCountEventArgs.eventLog.User = "Sync";
            ProcessStateChanged(rowCountEventArgs);

            // The bulk copy raises an Error event and rethrows on failure, so a failed copy
            // skips the call to the stored procedure below.
            try
            {
                // SaveData starts no transaction, so the bulk copies run without one. If the daily
                // copy fails, the weekly rows already written stay in staging.
                BulkCopyTableTemporal(dtVendorFlowerFarmEstimates, dtVendorFlowerFarmDailyEstimates, cmd);
                DataSyncEventArgs startEventArgs = new DataSyncEventArgs();
                EventLogRecipient startLogRecipient = new EventLogRecipient();
                startEventArgs.eventLog.Source = "Estimates Transfer";
                startEventArgs.eventLog.EventLogRecipient = startLogRecipient;
                startEventArgs.eventLog.Message = "Starting Saving Estimates";
                startEventArgs.eventLog.EventType = EventLogType.Information;
                startEventArgs.eventLog.LogDateTime = System.DateTime.Now;
                startEventArgs.eventLog.User = "Sync";
                ProcessStateChanged(startEventArgs);

                // The rows now live in the staging tables. Clearing them and dropping SessionId
                // leaves the two DataTables with just their columns when they are sent as
                // table-valued parameters below.
                dtVendorFlowerFarmEstimates.Rows.Clear();
                dtVendorFlowerFarmDailyEstimates.Rows.Clear();
                dtVendorFlowerFarmEstimates.Columns.Remove("SessionId");
                dtVendorFlowerFarmDailyEstimates.Columns.Remove("SessionId");

                // The same command and open connection are reused for the procedure call. Its
                // timeout is 3600 seconds, well above the 120 seconds allowed for each bulk copy.
                cmd.CommandType = CommandType.StoredProcedure;
                cmd.CommandTimeout = 3600;
                cmd.CommandText = "[Products].[SyncFlowersDailyAndWeeklyEstimatedProductionFromWFToTV]";
                // @SessionId carries the GUID stamped on the staged rows, so the procedure
                // receives it separately from the two tables.
                cmd.Parameters.AddWithValue("@SessionId", sessionGuid);
                cmd.Parameters.AddWithValue("@VendorFlowerFarmEstimates", dtVendorFlowerFarmEstimates);
                cmd.Parameters.AddWithValue("@VendorFlowerFarmDailyEstimates", dtVendorFlowerFarmDailyEstimates);
                cmd.ExecuteNonQuery();
            }
            catch (Exception ex)
            {
                // The error is reported and not rethrown; the caller returns normally after the
                // finished event.
                DataSyncEventArgs errorEventArgs = new DataSyncEventArgs();
                errorEventArgs.eventLog.Source = "Estimates Transfer";
                errorEventArgs.eventLog.EventLogRecipient = transferLogRecipient;
                errorEventArgs.eventLog.LogDateTime = System.DateTime.Now;
                string strMessageError = "";
                string p = "'";
                string q = "";
                strMessageError = ex.Message.Replace(p, q);
                errorEventArgs.eventLog.Message = "Error Saving Estimates " + strMessageError;
                errorEventArgs.eventLog.EventType = EventLogType.Error;
                errorEventArgs.eventLog.User = "Sync";
                ProcessStateChanged(errorEventArgs);
            }
            finally
            {
                sqlConnection1.Close();
                cmd.Dispose();
            }

            // The finished event is raised after both success and failure of the save.
            DataSyncEventArgs finishedEventArgs = new DataSyncEventArgs();
            EventLogRecipient finishedLogRecipient = new EventLogRecipient();
            finishedEventArgs.eventLog.Source = "Estimates Transfer";
            finishedEventArgs.eventLog.EventLogRecipient = finishedLogRecipient;
            finishedEventArgs.eventLog.LogDateTime = System.DateTime.Now;
            finishedEventArgs.eventLog.Message = "Saving Estimates Finished ";
            finishedEventArgs.eventLog.EventType = EventLogType.Information;
            finishedEventArgs.eventLog.User = "Sync";
            ProcessStateChanged(finishedEventArgs);
        }

        //Data Table Temporal
        
        public void BulkCopyTableTemporal(DataTable dtVendorFlowerFarmEstimates, DataTable dtVendorFlowerFarmDailyEstimates, DbCommand contextCommand)
        {

            // Copies the weekly table into FlowersWeeklyEstimatesStaging and then the daily table
            // into FlowersDailyEstimatedProductionStaging. contextCommand.Connection must be an
            // open SqlConnection, and its Transaction must be a SqlTransaction or null, because
            // both are cast.
            int estimatesInserted = 0;
            try
            {
                // SqlBulkCopyOptions.Default is used, and SaveData passes no transaction. In that
                // case each batch of up to 10000 rows is committed as it is written.
                using (SqlBulkCopy bulkCopy = new SqlBulkCopy(
               (SqlConnection)contextCommand.Connection,
               SqlBulkCopyOptions.Default,
               (SqlTransaction)contextCommand.Transaction)
               )
                {
                    // Set the destination table name.
                    bulkCopy.DestinationTableName = "FlowersWeeklyEstimatesStaging";
                    // Empty the mapping list.
                    bulkCopy.ColumnMappings.Clear();
                    // The bulk copy timeout is 120 seconds, and rows are sent in batches of 10000.
                    // A table of 25000 rows goes in three batches of 10000, 10000 and 5000.
                    bulkCopy.BulkCopyTimeout = 120;
                    bulkCopy.BatchSize = 10000;
                    // This total is counted from the DataTables before writing, not read back from
                    // the server.
                    estimatesInserted = dtVendorFlowerFarmEstimates.Rows.Count;

                    // Map each column of the source table to the column of the same name in the target table.
                    foreach (DataColumn col in dtVendorFlowerFarmEstimates.Columns)
                    {
                        // Mapping is by column name, so every source column, including the
                        // SessionId, CompanyCode and ProcessStageName columns added by SaveData,
                        // must exist under the same name in the staging table, or WriteToServer
                        // throws.
                        bulkCopy.ColumnMappings.Add(new SqlBulkCopyColumnMapping(col.ColumnName, col.ColumnName));
                    }

                    bulkCopy.WriteToServer(dtVendorFlowerFarmEstimates);
                }

                using (SqlBulkCopy bulkCopy = new SqlBulkCopy(
               (SqlConnection)contextCommand.Connection,
               SqlBulkCopyOptions.Default,
               (SqlTransaction)contextCommand.Transaction)
               )
                {
                    // Set the destination table name.
                    bulkCopy.DestinationTableName = "FlowersDailyEstimatedProductionStaging";
                    // Empty the mapping list.
                    bulkCopy.ColumnMappings.Clear();
                    bulkCopy.BulkCopyTimeout = 120;
                    bulkCopy.BatchSize = 10000;
                    // estimatesInserted adds the daily row count to the weekly one. For 300 weekly
                    // and 2100 daily rows it reports 2400.
                    estimatesInserted += dtVendorFlowerFarmDailyEstimates.Rows.Count;

                    // Map each column of the source table to the column of the same name in the target table.
                    foreach (DataColumn col in dtVendorFlowerFarmDailyEstimates.Columns)
                    {
                        bulkCopy.ColumnMappings.Add(new SqlBulkCopyColumnMapping(col.ColumnName, col.ColumnName));
                    }

                    bulkCopy.WriteToServer(dtVendorFlowerFarmDailyEstimates);
                }

                // The total is raised with EventLogType.Error, the same type as the weekly
                // row-count event in SaveData.
                EventLogRecipient objEventLogRecipient = new EventLogRecipient();
                DataSyncEventArgs dataSyncEventArgs = new DataSyncEventArgs();
                dataSyncEventArgs.eventLog.Source = "Copy Estimates Transfer";
                dataSyncEventArgs.eventLog.EventLogRecipient = objEventLogRecipient;
                dataSyncEventArgs.eventLog.LogDateTime = System.DateTime.Now;
                dataSyncEventArgs.eventLog.Message = "Total insert temp table Estimates " + estimatesInserted.ToString();
                dataSyncEventArgs.eventLog.EventType = EventLogType.Error;
                dataSyncEventArgs.eventLog.User = "Sync";
                ProcessStateChanged(dataSyncEventArgs);
                
            }
            catch (Exception ex)
            {
                // The error event is raised here and the exception is then rethrown, so SaveData
                // also raises its own "Error Saving Estimates" event for the same failure.
                DataSyncEventArgs errorEventArgs = new DataSyncEventArgs();
                EventLogRecipient errorLogRecipient = new EventLogRecipient();
                errorEventArgs.eventLog.Source = "Estimates Transfer";
                errorEventArgs.eventLog.EventLogRecipient = errorLogRecipient;
                errorEventArgs.eventLog.LogDateTime = System.DateTime.Now;
                string strMessageError = "";
                string p = "'";
                string q = "";
                strMessageError = ex.Message.Replace(p, q);
                errorEventArgs.eventLog.Message = "Error Saving Estimates temp table " + strMessageError;
                errorEventArgs.eventLog.EventType = EventLogType.Error;
                errorEventArgs.eventLog.User = "Sync";
                ProcessStateChanged(errorEventArgs);
                // A bare throw keeps the original stack trace, and it makes SaveData skip the
                // stored procedure call.
                throw;
            }
        }

        /// <summary>
        /// The event is raised only when at least one handler is attached; with none attached, the
        /// log entries are dropped.
        /// </summary>
        protected void ProcessStateChanged(DataSyncEventArgs dataSyncEventArgs)
        {
            if (OnProcessStateChanged != null)
            { OnProcessStateChanged(this, dataSyncEventArgs); }
        }

        /// <summary>
        /// Inserts one EstimatesSyncProcesses row per entry of processStages inside a single
        /// transaction, so the rows are committed together or rolled back together.
        /// </summary>
        public void RegisterEstimatesSyncProcesses(string sessionId, string businessUnitCode, List<int> processStages, List<int> periods, string EstimationWeekId)
        {
            SqlCommand cmd = new SqlCommand();
            cmd.Connection = new SqlConnection(this.tvConnectionString);
            cmd.Connection.Open();
            // The transaction is attached to the command, and every insert in the loop reuses that
            // command.
            cmd.Transaction = cmd.Connection.BeginTransaction();

            try
            {
                // processStages and periods are paired by index, and the loop length comes from
                // processStages. periods must therefore have at least as many entries, or indexing
                // it throws and everything is rolled back. An empty processStages commits an empty
                // transaction.
                for (int i = 0; i < processStages.Count; i++)
                {
                    int processStage = processStages[i];
                    int period = periods[i];

                    // StartDate comes from the server clock through GETDATE(), not from the
                    // client.
                    cmd.CommandText = " INSERT INTO [Production].[EstimatesSyncProcesses] (SessionId,BusinessUnitCode,ProcessStageId,Period,StartDate,EstimatesWeekId)";
                    cmd.CommandText += " VALUES(@SessionId,";
                    cmd.CommandText += "@BusinessUnitCode,";
                    cmd.CommandText += "@ProcessStageId,@Period, GETDATE(),@EstimatesWeekId)";
                    // The parameters are cleared on every pass because the same command is reused;
                    // adding them again without clearing would throw for duplicate names.
                    cmd.Parameters.Clear();
                    // A null sessionId or EstimationWeekId is stored as an empty string. A null
                    // businessUnitCode makes ToString throw inside the try, which rolls back the
                    // transaction.
                    cmd.Parameters.AddWithValue("@SessionId", sessionId ?? "");
                    cmd.Parameters.AddWithValue("@BusinessUnitCode", businessUnitCode.ToString());
                    cmd.Parameters.AddWithValue("@ProcessStageId", processStage);
                    cmd.Parameters.AddWithValue("@Period", period);
                    cmd.Parameters.AddWithValue("@EstimatesWeekId", EstimationWeekId ?? "");
                    cmd.ExecuteNonQuery();
                }

                cmd.Transaction.Commit();
            }
            catch (Exception ex)
            {
                // Any failure, including a bad index or a SQL error on one row, rolls back all
                // rows inserted so far before the exception is passed to the caller.
                cmd.Transaction.Rollback();
                throw ex;
            }
            finally
            {
                // The connection and command are disposed in finally, so both are released after a
                // commit and after a rollback.
                cmd.Connection.Close();
                cmd.Connection.Dispose();
                cmd.Dispose();
            }
        }


        /// <summary>
        /// Calls the GetProductionOrders stored procedure with dtProductionOrdersInfo as a
        /// table-valued parameter and returns its first result set as a DataTable. Errors reach the
        /// caller after the connection is closed.
        /// </summary>
        public DataTable GetProductionOrders(DataTable dtProductionOrdersInfo)
        {
            DataTable dtProductionOrders = new DataTable();
            SqlCommand ObjSqlCommand = new SqlCommand();
            SqlConnection ObjSqlConnection = new SqlConnection(this.tvConnectionString);
            SqlDataAdapter sda = new SqlDataAdapter();

            // The connection is opened before the try, so a failure to open it is thrown directly,
            // and the finally block does not run for it.
            ObjSqlConnection.Open();
            ObjSqlCommand.Connection = ObjSqlConnection;

            ObjSqlCommand.CommandTimeout = 600;
            ObjSqlCommand.CommandType = CommandType.StoredProcedure;
            ObjSqlCommand.CommandText = "GetProductionOrders";
            ObjSqlCommand.Parameters.Clear();

            // AddWithValue with a DataTable produces a structured, table-valued parameter. Its
            // columns must match the table type the procedure declares.
            ObjSqlCommand.Parameters.AddWithValue("@ProductionOrderInfo", dtProductionOrdersInfo);

            try
            {
                sda.SelectCommand = ObjSqlCommand;
                // The adapter is given an already-open connection, so it leaves the connection
                // open after Fill, and the finally block closes it.
                sda.Fill(dtProductionOrders);
            }
            catch (Exception ex)
            {
                throw ex;
            }
            finally
            {
                ObjSqlCommand.Connection.Close();
                ObjSqlCommand.Connection.Dispose();
                ObjSqlCommand.Dispose();
            }

            return dtProductionOrders;
        }

        /// <summary>
        /// Works like GetProductionOrders, with the same table-valued parameter, the same
        /// 600-second timeout and the same error handling. It calls
        /// GetProductionOrdersExtendedProperties instead and returns that procedure's first result
        /// set.
        /// </summary>
        public DataTable GetProductionOrderExtendendProperties(DataTable dtProductionOrdersInfo)
        {
            DataTable dtProductionOrders = new DataTable();
            SqlCommand ObjSqlCommand = new SqlCommand();
            SqlConnection ObjSqlConnection = new SqlConnection(this.tvConnectionString);
            SqlDataAdapter sda = new SqlDataAdapter();

            ObjSqlConnection.Open();
            ObjSqlCommand.Connection = ObjSqlConnection;

            ObjSqlCommand.CommandTimeout = 600;
            ObjSqlCommand.CommandType = CommandType.StoredProcedure;
            ObjSqlCommand.CommandText = "GetProductionOrdersExtendedProperties";
            ObjSqlCommand.Parameters.Clear();

            ObjSqlCommand.Parameters.AddWithValue("@ProductionOrderInfo", dtProductionOrdersInfo);

            try
            {
                sda.SelectCommand = ObjSqlCommand;
                sda.Fill(dtProductionOrders);
            }
            catch (Exception ex)
            {
                throw ex;
            }
            finally
            {
                ObjSqlCommand.Connection.Close();
                ObjSqlCommand.Connection.Dispose();
                ObjSqlCommand.Dispose();
            }

            return dtProductionOrders;
        }
    }

}
