/*
 * Reads weekly and daily vendor flower farm estimates from one database and writes them to another
 * through a stored procedure; it also returns produced-unit counts for manufacturing order lines.
 * GetData picks a calendar week, builds a two-statement SQL batch for it, and GetDataSet runs that
 * batch and names the two result tables. SaveData expects those same table names, adds a
 * ProcessStageId column when one is missing, and passes both tables to the procedure. Both
 * directions raise start, error and finish events through OnProcessStateChanged, and errors from
 * the query or procedure are swallowed after being reported.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using JalriNo.Integration.BusinessEntities;
using JalriNo.DataAccess;
using JalriNo.Common.DataAccess;
using JalriNo.General.DataAccess;
using JalriNo.General.BusinessEntities;
using System.Data;
using JalriNo.DataSync.Configuration;
using System.Data.SqlClient;
using JalriNo.Common.BusinessEntities;
namespace JalriNo.Integration
{
    public class JalriNoProductionIntegrator: JalriNoBaseIntegrator, IDataSource, IDataDestination
    {
        /// <summary>
        /// Both managers are built from the same connection string, which the constructor also
        /// keeps in connstring for the direct ADO.NET calls.
        /// </summary>
        DBManagerProduction dbManagerProduction;
        DBManagerGeneral dbManagerGeneral;
        private string connstring;
        Response response;
        private int fatalErrorsCount;        

        #region //************ Constructor *************
            
            public JalriNoProductionIntegrator(string dbConnectionString)
            {
                this.dbManagerProduction = new DBManagerProduction(dbConnectionString);
                this.dbManagerGeneral = new DBManagerGeneral(dbConnectionString);
                this.connstring = dbConnectionString;
            }

        #endregion //-----------------------------------

        #region IDataSource Members
        /// <summary>
        /// Raised only through ProcessStateChanged; with no subscribers, every progress and error
        /// message is dropped.
        /// </summary>
        public event EventHandler<DataSyncEventArgs> OnProcessStateChanged;
          
           
        /// <summary>
        /// Returns the produced-unit count for one order line id as a nullable int, exactly as the
        /// production manager supplies it.
        /// </summary>
        public int? GetManufacturedUnits(int ManufacturingId)
        {
            return this.dbManagerProduction.GetProductionPlannningOrderLineProducedUnits(ManufacturingId);
        }
             
             

        #endregion //Interface Implementation

        #region //********** Functions *********
        
        /// <summary>
        /// Turns each row of the date query into a ManufacturedUnit, so an empty result gives an
        /// empty list.
        /// </summary>
        public List<ManufacturedUnit> GetManufacturedUnits(DateTime ManufacturingDate)
        {
            List<ManufacturedUnit> Inventory = new List<ManufacturedUnit>();
            ManufacturedUnit inventoryManufacturedData;
            
            DataTable dtmanufacturedunit = this.dbManagerProduction.GetProductionPlannningOrderLineProducedUnitsDataTable(ManufacturingDate);
            foreach (DataRow dr in dtmanufacturedunit.Rows)
            {
                inventoryManufacturedData = new ManufacturedUnit();
                inventoryManufacturedData.ManufacturingId = (int)DBManagerCommon.Cast(dr["ReferenceLineId"], TypeCode.Int32, false);
                // Units is cast to a nullable int, so Quantity can be null, whereas
                // ReferenceLineId is unboxed to a plain int.
                inventoryManufacturedData.Quantity = (Nullable<int>)DBManagerCommon.Cast(dr["Units"], TypeCode.Int32, true);
                Inventory.Add(inventoryManufacturedData);
            }
            return Inventory;
        }

        /// <summary>
        /// With exactly one parameter it runs in default mode. Otherwise parameters[1] holds a
        /// comma-separated farm list, [2] a week id and [3] a type code.
        /// </summary>
        public DataSet GetData(string[] parameters)
        {
            CalendarWeek calendarWeek = new CalendarWeek();
            int intWeekId;
            if (parameters.Length == 1)
            {
                // Default mode uses the calendar week that contains the date eight days before
                // now.
                calendarWeek = dbManagerGeneral.GetCalendarWeekByDate(DateTime.Now.AddDays(-8));
            }
            else
            {
                // int.Parse is outside any try block, so a non-numeric week id throws to the
                // caller before the start event is raised.
                intWeekId = int.Parse(parameters[2].ToString());
                calendarWeek = dbManagerGeneral.GetCalendarWeek(intWeekId);
            }

            DBManagerCommon dbManagerCommon = new DBManagerCommon(connstring);
            DataSet data = new DataSet();  
            String strWeekStartDate = calendarWeek.StartDate.ToString("MM/dd/yyyy");
            DataSyncEventArgs eStart = new DataSyncEventArgs
             {
                 eventLog = 
                 {
                     Source = "Estimates Transfer",
                     EventLogRecipient = new EventLogRecipient
                     {
                         Name = "EstimatesTransfer"
                     },
                     Message = "Starting Obtaining Estimates",
                     LogDateTime = DateTime.Now,
                     EventType = EventLogType.Success,
                     User="Sync"
                 }
             };
            ProcessStateChanged(eStart);

            string strQuery = "";
            if (parameters.Length == 1)
            {
                // Default mode uses >=, so it pulls every estimation week from the chosen week
                // onward. The other branches use = and pull only that week.
                strQuery = " SELECT WeekId, EstimationWeekId, FlowerTypeId, FlowerColorId,  FlowerGradeId, " +
                    " FlowerVarietyId, EstimatedStems, VendorCode, ProcessStageId FROM qryReleasedVendorFlowerFarmEstimates " +
                    " WHERE EstimationWeekId >= " + calendarWeek.Week.ToString()+ "; ";
                strQuery = strQuery + " SELECT WeekId, EstimatedDate, EstimationWeekId, FlowerTypeId, FlowerColorId, FlowerGradeId, " +
                 " FlowerVarietyId, EstimatedStems, VendorCode, ProcessStageId FROM qryReleasedVendorFlowerFarmDailyEstimates " +
                 " WHERE EstimationWeekId >= " + calendarWeek.Week.ToString() +";";
            }
            else
            {
                string farms = parameters[1].ToString().Trim();
                string type = parameters[3].ToString().Trim();
                // Only type "GR" restricts the queries to the listed vendor codes; any other type
                // returns estimates for all vendors in the week.
                if (type == "GR")
                {
                    //Construyendo la cedena para filtro de Sql sobre farms
                    string[] fs = farms.Split(new char[]{','});
                    farms = "";
                    for(int z =0; z < fs.Length; z++ )
                    {
                       // Each code is wrapped in quotes, with embedded quotes doubled. For
                       // example, "A1,B'2" becomes 'A1','B''2', after the trailing comma is
                       // trimmed on the next line.
                       farms = farms +"'"+ fs[z].ToString().Replace("'", "''") + "',";
                    }
                    farms = farms.TrimEnd(',');
                    
                    //FIN - Construyendo la cedena para filtro de Sql sobre farms

                    strQuery = " SELECT WeekId, EstimationWeekId, FlowerTypeId, FlowerColorId,  FlowerGradeId, " +
                        " FlowerVarietyId, EstimatedStems, VendorCode, ProcessStageId FROM qryReleasedVendorFlowerFarmEstimates " +
                        " WHERE EstimationWeekId = " + calendarWeek.Week.ToString()
                        + " AND VendorCode IN("+farms+"); ";
                    strQuery = strQuery + " SELECT WeekId, EstimatedDate, EstimationWeekId, FlowerTypeId, FlowerColorId, FlowerGradeId, " +
                     " FlowerVarietyId, EstimatedStems, VendorCode, ProcessStageId FROM qryReleasedVendorFlowerFarmDailyEstimates " +
                     " WHERE EstimationWeekId = " + calendarWeek.Week.ToString() + " AND VendorCode IN(" + farms + ");";        
                }
                else
                {
                    strQuery = " SELECT WeekId, EstimationWeekId, FlowerTypeId, FlowerColorId,  FlowerGradeId, " +
                    " FlowerVarietyId, EstimatedStems, VendorCode, ProcessStageId FROM qryReleasedVendorFlowerFarmEstimates " +
                    " WHERE EstimationWeekId = " + calendarWeek.Week.ToString() + "; ";
                    strQuery = strQuery + " SELECT WeekId, EstimatedDate, EstimationWeekId, FlowerTypeId, FlowerColorId, FlowerGradeId, " +
                     " FlowerVarietyId, EstimatedStems, VendorCode, ProcessStageId FROM qryReleasedVendorFlowerFarmDailyEstimates " +
                     " WHERE EstimationWeekId = " + calendarWeek.Week.ToString() + ";"; 
                }
                 
            }
            try
            {
                 // If the query fails, data stays the empty DataSet created above, so callers get
                 // no named tables, and the finish event is still raised.
                 data = GetDataSet(strQuery); 
            }
            catch (Exception ex)
            {
                DataSyncEventArgs eError = new DataSyncEventArgs
                {
                    eventLog =
                    {
                        Source = "EstimatesTransfer",
                        EventLogRecipient = new EventLogRecipient
                        {
                            
                        },
                        Message = "Error Obtaining Estimates "+ex.Message.Replace("'",""),
                        LogDateTime = DateTime.Now,
                        EventType = EventLogType.Error,
                        User = "Sync"
                    }
                };
                ProcessStateChanged(eError);
            }

            DataSyncEventArgs eFinish = new DataSyncEventArgs
             {
                 eventLog = 
                 {
                     Source = "EstimatesTransfer",
                     EventLogRecipient = new EventLogRecipient
                     {
                         
                     },
                     Message = "Obtaining Estimates Finished",
                     EventType = EventLogType.Success,
                     LogDateTime = DateTime.Now,
                     User = "Sync"
                 }
             };
             ProcessStateChanged(eFinish);
             return data;
        }

        public DataSet GetDataSet(string sqlString)
        {
            SqlDataAdapter da = new SqlDataAdapter(sqlString, this.connstring);
            DataSet ds = new DataSet();
            da.Fill(ds);
            // The batch must return at least two result sets; these names are the ones SaveData
            // looks up.
            ds.Tables[0].TableName = "VendorFlowerFarmEstimates";
            ds.Tables[1].TableName = "VendorFlowerFarmDailyEstimates";
            return ds;
        }     

        public void SaveData(DataSet ds, string[] parameters=null)
        {
            DataTable VendorFlowerFarmEstimates = new DataTable("VendorFlowerFarmEstimates");
            DataTable VendorFlowerFarmDailyEstimates = new DataTable("VendorFlowerFarmDailyEstimates");
            SqlConnection conn = new SqlConnection(connstring);
            SqlCommand cmd = new SqlCommand();
            // The tables created just above are replaced by the DataSet's own tables, so later
            // changes apply to the caller's DataSet.
            VendorFlowerFarmEstimates = ds.Tables["VendorFlowerFarmEstimates"];
            VendorFlowerFarmDailyEstimates = ds.Tables["VendorFlowerFarmDailyEstimates"];
            // parameters must hold at least two entries: [0] is the company code and [1] is the
            // process stage used to fill a missing column.
            String CompanyCode = parameters[0];
            String ProcessStageId = parameters[1];


            // A table read by GetData already has a ProcessStageId column, so the column is added
            // only to tables without it. The
            // default fills the stage in for every existing row.
            DataColumn dataColumn = new DataColumn();
            dataColumn.ColumnName = "ProcessStageId";
            dataColumn.DataType = System.Type.GetType("System.String");
            dataColumn.AllowDBNull = true;
            dataColumn.DefaultValue = ProcessStageId;
            if (!VendorFlowerFarmEstimates.Columns.Contains("ProcessStageId"))
                VendorFlowerFarmEstimates.Columns.Add(dataColumn);

            // A separate DataColumn instance is needed because ADO.NET lets a column belong to
            // only one table at a time.
            DataColumn dataColumnD = new DataColumn();
            dataColumnD.ColumnName = "ProcessStageId";
            dataColumnD.DataType = System.Type.GetType("System.String");
            dataColumnD.AllowDBNull = true;
            dataColumnD.DefaultValue = ProcessStageId;
            if (!VendorFlowerFarmDailyEstimates.Columns.Contains("ProcessStageId"))
                VendorFlowerFarmDailyEstimates.Columns.Add(dataColumnD);

            // The connection is opened outside the try block, so a connection failure throws to
            // the caller without an error event.
            conn.Open();
            cmd.Connection = conn;
            try
            {
                DataSyncEventArgs eTransfer = new DataSyncEventArgs
                {
                    eventLog =
                    {
                        Source = "Estimates Transfer",
                        EventLogRecipient = new EventLogRecipient
                        {
                            
                        },
                        Message = "Starting Saving Estimates",
                        EventType = EventLogType.Success,
                        LogDateTime = DateTime.Now,
                        User = "Sync"
                    }
                };
                ProcessStateChanged(eTransfer);
                cmd.CommandType = CommandType.StoredProcedure;
                // 3600 seconds gives the procedure up to an hour, instead of the 30-second ADO.NET
                // default.
                cmd.CommandTimeout = 3600;
                
                // The process stage is not a separate procedure argument; it reaches the database
                // only through the ProcessStageId column in each table.
                cmd.CommandText = "[dbo].[SyncFlowersDailyAndWeeklyEstimatedProductionFromTVToWF]";               
                cmd.Parameters.AddWithValue("@VendorFlowerFarmEstimates", VendorFlowerFarmEstimates);
                cmd.Parameters.AddWithValue("@VendorFlowerFarmDailyEstimates", VendorFlowerFarmDailyEstimates);
                cmd.Parameters.AddWithValue("@CompanyCode", CompanyCode);
                cmd.ExecuteNonQuery();
            }
            catch (Exception ex)
            {
                DataSyncEventArgs eError = new DataSyncEventArgs
                {
                    eventLog =
                    {
                        Source = "Estimates Transfer",
                        EventLogRecipient = new EventLogRecipient
                        {
                            
                        },
                        Message = "Error Saving Estimates "+ex.Message.Replace("'",""),
                        EventType = EventLogType.Error,
                        LogDateTime = DateTime.Now,
                        User = "Sync"
                    }
                };
                // Errors are reported as events, then execution continues to the finish event
                // instead of rethrowing.
                ProcessStateChanged(eError);
            }
            finally
            {
                conn.Close();
                cmd.Dispose();
            }

            // Raised with type Success even when the save failed, so listeners must check for a
            // preceding error event.
            DataSyncEventArgs eFinish = new DataSyncEventArgs
            {
                eventLog =
                {
                    Source = "Estimates Transfer",
                    EventLogRecipient = new EventLogRecipient
                    {
                        
                    },
                    Message = "Saving Estimates Finished ",
                    EventType = EventLogType.Success,
                    LogDateTime = DateTime.Now,
                    User = "Sync"
                }
            };
            ProcessStateChanged(eFinish);
        }

        /// <summary>
        /// Checks for subscribers before raising the event, so a class with no listeners does
        /// nothing.
        /// </summary>
        protected void ProcessStateChanged(DataSyncEventArgs dataSyncEventArgs)
        {
            if (OnProcessStateChanged != null)
            {
                OnProcessStateChanged(this, dataSyncEventArgs);                
            }
        }
        #endregion
    }
}
