/*
 * Collects the inputs for a planting-plan optimization, loads them into a Planning object and a
 * DataSet, then runs the planning and the save on a background thread. ProcessPlantingPlan builds
 * code-to-id lookups and a weekly calendar, reads the latest planned sowing package, and loads
 * planting and inventory balances from the external integration source only when they arrive null.
 * It then fetches projected orders through a stored procedure and starts AsincProcessPlantingPlan.
 * That method reloads the generation and variety lookups, calls PlanningGeneration, saves through
 * SavePlantingPlan and reports the end state through PlantingPlanFinish. Both methods read the
 * first row of the "Options" table in Dts, which must therefore exist.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Linq;
using System.Threading;
using JalriNo.Common.DataAccess;
using JalriNo.DataAccess.Datasets;

namespace JalriNo.PostHarvest.DataAccess
{
    public partial class DBManagerPostHarvest : DBManagerCommon
    {
        /// <summary>
        /// Returns true as soon as the background thread starts, so true does not mean the plan
        /// succeeded. ExternalConnectionString needs "CentralConnectionString" for error reporting,
        /// and "IntegrationTR" whenever either balance on PlantingPlan is null.
        /// </summary>
        public bool ProcessPlantingPlan(JalriNo.Farming.OptimizationModel.Planning PlantingPlan, DataSet Dts, Dictionary<string, string> ExternalConnectionString)
        {
            // Used only to read variety codes through the same ConnString.
            JalriNo.DataAccess.Datasets.DataManagerSales MngSales = new JalriNo.DataAccess.Datasets.DataManagerSales(ConnString);

            // This connection serves only the stored procedure below; the other queries go through
            // GetDataTable, and the background thread does not use it.
            SqlConnection conn = new SqlConnection(ConnString);

            conn.Open();

            bool result = false;

            // Any failure inside, including a duplicate key in a ToDictionary call or a missing
            // lookup key, ends in the catch, which reports the error and returns false.
            try
            {
                //Consultar las facilities
                Dictionary<string, int> facilities = GetFacilitiesFarm().AsEnumerable().ToDictionary(x => x.Field<string>("Code"), x => x.Field<int>("FacilityId"));

                //Consultar las Generaciones
                Dictionary<string, int> generations = GetGenerations().AsEnumerable().GroupBy(x => x.Field<int>("Sequence")).ToDictionary(x => ("G" + x.Key), x => x.First().Field<int>("GenerationId"));

                //Consultar las Variedades
                Dictionary<string, Tuple<int, int, int>> varietyCode = MngSales.GetVarietyCodes("all-ids","").AsEnumerable().ToDictionary(x => x.Field<string>("Code"), x => new Tuple<int, int, int>(x.Field<int>("TypeId"), x.Field<int>("PrimaryColorId"), x.Field<int>("FlowerId")));

                // Each row maps an inclusive DateFrom..DateTo range to a WeekId; the balance
                // mappings below use it to turn a date into a week.
                DataTable weeksGs = GetDataTable("SELECT WeekId,DateFrom,DateTo FROM tblWeeklyCalendar");

                //Consultar el ultimo plan de siembra
                string Query = "SELECT FlowerItemTransactionPackageId,FlowerItemTransactionPackageId,FacilityId,FlowerVarietyId," +
                                "GenerationId,Quantity,TransactionDate,TransactionWeek,tblTransactionStages.TransactionStageId," +
                                "tblTransactionTypes.TransactionTypeId,Age,CustomerId,LandAreaId,Cycle FROM tblFlowerItemTransactions " +
                                "INNER JOIN tblTransactionStages ON tblFlowerItemTransactions.TransactionStageId=tblTransactionStages.TransactionStageId " +
                                "INNER JOIN tblTransactionTypes ON tblFlowerItemTransactions.TransactionTypeId=tblTransactionTypes.TransactionTypeId " +
                                "WHERE tblTransactionStages.Name='Siembra' AND tblTransactionTypes.Name='Planeacion' " +
                                "AND FlowerItemTransactionPackageId=(SELECT MAX(FlowerItemTransactionPackageId) FROM TBLFlowerItemTransactionPackages)";
                // Keeps only rows of the highest FlowerItemTransactionPackageId with stage
                // 'Siembra' and type 'Planeacion'; if the package table is empty, MAX is null and
                // no rows come back.
                DataTable dt = GetDataTable(Query);

                // The table is added to Dts under this name near the end of the try.
                dt.TableName = "LastPlantingPlan";

                // Quantity is read as decimal and converted to double by formatting and reparsing
                // it; CustomerId is stored as a short column and widened the same way.
                List<JalriNo.Farming.OptimizationModel.FlowerItemTransactionExplicit> lstLastPlan = dt.AsEnumerable().Select(x => new JalriNo.Farming.OptimizationModel.FlowerItemTransactionExplicit()
                {
                    FacilityId = x.Field<int>("FacilityId"),
                    FlowerVarietyId = x.Field<int>("FlowerVarietyId"),
                    GenerationId = x.Field<int>("GenerationId"),
                    Quantity = double.Parse(x.Field<decimal>("Quantity").ToString()),
                    TransactionWeek = x.Field<int>("TransactionWeek"),
                    TransactionDate = x.Field<DateTime>("TransactionDate"),
                    Age = x.Field<int>("Age"),
                    CustomerId = int.Parse(x.Field<short>("CustomerId").ToString()),
                    Cycle = x.Field<int>("Cycle"),
                    LandAreaId = x.Field<int>("LandAreaId")
                }).ToList();

                //Si llega null el balance de siembra es necesario traerlo
                if (PlantingPlan.PlantingBalance == null)
                {
                    //Consultar la siembra actual
                    DataTable dtPlantingTR = new DataTable();

                    // Runs only when the caller did not supply a planting balance; a missing
                    // "IntegrationTR" key throws KeyNotFoundException into the catch.
                    dtPlantingTR = GetPlantingTR(ExternalConnectionString["IntegrationTR"]);
                    dtPlantingTR.TableName = "Planting";

                    // DataTableCollection.Add throws if Dts already holds a table named
                    // "Planting".
                    Dts.Tables.Add(dtPlantingTR);

                    // Only business units TR and JS are kept. Every dictionary indexer throws on
                    // an unknown key, so one unmatched facility, variety or generation aborts the
                    // whole run. Example: Generation 2 looks up key "G2"; a variety code maps to
                    // Item3 (FlowerId); ExecutionDate picks the first week whose range contains
                    // it, and First throws if none does.
                    var lstInvTR = dtPlantingTR.AsEnumerable().Where(x => x.Field<string>("BusinessUnitCode").Trim() == "TR" || x.Field<string>("BusinessUnitCode").Trim() == "JS").Select(x => new JalriNo.Farming.OptimizationModel.FlowerItemTransactionExplicit()
                    {
                        FacilityId = facilities[x.Field<string>("BusinessUnitCode").Trim()],
                        FlowerVarietyId = varietyCode[x.Field<string>("FlowerVarietyCode").Trim()].Item3,
                        GenerationId = generations["G" + x.Field<int>("Generation").ToString()],
                        Quantity = x.Field<int>("Units"),
                        TransactionWeek = weeksGs.AsEnumerable().Where(y => x.Field<DateTime>("ExecutionDate") >= y.Field<DateTime>("DateFrom") & x.Field<DateTime>("ExecutionDate") <= y.Field<DateTime>("DateTo")).Select(z => z.Field<int>("WeekId")).First(),
                        TransactionDate = x.Field<DateTime>("ExecutionDate"),
                        Age = x.Field<int>("Age"),
                        CustomerId = 0,
                        Cycle = 0,
                        LandAreaId = 0
                    }).ToList();

                    // Stored on the plan so the background thread can read it later.
                    PlantingPlan.PlantingBalance = lstInvTR;
                }

                //Si llega null el inventario es necesario traerlo
                if (PlantingPlan.InventoryBalance == null)
                {
                    //Consultar el inventario actual
                    DataTable dtInventoryTR = new DataTable();

                    // Same conditions as the planting balance: fetched only when null, and needs
                    // the "IntegrationTR" key.
                    dtInventoryTR = GetInventoryTR(ExternalConnectionString["IntegrationTR"]);
                    dtInventoryTR.TableName = "Inventory";

                    Dts.Tables.Add(dtInventoryTR);

                    // Mapped the same way as the planting rows, except that the week and date come
                    // from TransactionDate instead of ExecutionDate.
                    var lstInvTR = dtInventoryTR.AsEnumerable().Where(x => x.Field<string>("BusinessUnitCode").Trim() == "TR" || x.Field<string>("BusinessUnitCode").Trim() == "JS").Select(x => new JalriNo.Farming.OptimizationModel.FlowerItemTransactionExplicit()
                    {
                        FacilityId = facilities[x.Field<string>("BusinessUnitCode").Trim()],
                        FlowerVarietyId = varietyCode[x.Field<string>("FlowerVarietyCode").Trim()].Item3,
                        GenerationId = generations["G" + x.Field<int>("Generation").ToString()],
                        Quantity = x.Field<int>("Units"),
                        TransactionWeek = weeksGs.AsEnumerable().Where(y => x.Field<DateTime>("TransactionDate") >= y.Field<DateTime>("DateFrom") & x.Field<DateTime>("TransactionDate") <= y.Field<DateTime>("DateTo")).Select(z => z.Field<int>("WeekId")).First(),
                        TransactionDate = x.Field<DateTime>("TransactionDate"),
                        Age = x.Field<int>("Age"),
                        CustomerId = 0,
                        Cycle = 0,
                        LandAreaId = 0
                    }).ToList();

                    PlantingPlan.InventoryBalance = lstInvTR;
                }

                //Consultar la demanda proyectada                                 
                DataTable orders = new DataTable();

                // Runs on the connection opened at the top, with a 360-second timeout.
                SqlCommand ObjCmPx = new SqlCommand();
                ObjCmPx.Connection = conn;
                ObjCmPx.CommandText = "GetOrdersForPlantingPlan";
                ObjCmPx.CommandTimeout = 360;
                ObjCmPx.CommandType = CommandType.StoredProcedure;
                // Pending and Approved from the first Options row are passed as strings without
                // conversion.
                ObjCmPx.Parameters.AddWithValue("@IncludePending", Dts.Tables["Options"].Rows[0].Field<string>("Pending"));
                ObjCmPx.Parameters.AddWithValue("@IncludeApproved", Dts.Tables["Options"].Rows[0].Field<string>("Approved"));

                SqlDataAdapter da = new SqlDataAdapter(ObjCmPx);
                // The connection is already open, so Fill leaves it open for the finally block to
                // close.
                da.Fill(orders);

                //Pasar la demanda al modelo
                List<JalriNo.Farming.OptimizationModel.FlowerItemTransactionExplicit> lstOrders = orders.AsEnumerable().Select(x => new JalriNo.Farming.OptimizationModel.FlowerItemTransactionExplicit()
                {
                    FacilityId = 0,
                    FlowerVarietyId = x.Field<int>("FlowerId"),
                    GenerationId = 0,
                    Quantity = double.Parse(x.Field<decimal>("Quantity").ToString()),
                    TransactionWeek = x.Field<int>("TransactionWeek"),
                    TransactionDate = x.Field<DateTime>("TransactionDate"),
                    Age = 0,
                    CustomerId = x.Field<int>("CustomerId"),
                    Cycle = 0,
                    LandAreaId = 0
                }).ToList();

                //Consultar las Generaciones
                Dictionary<int, int> generationsDic = GetGenerations().AsEnumerable().GroupBy(x => x.Field<int>("Sequence")).ToDictionary(x => x.First().Field<int>("GenerationId"), x => x.Key);

                PlantingPlan.FacilitiesDic = facilities;
                PlantingPlan.LastPlantingPlan = lstLastPlan;
                PlantingPlan.Orders = lstOrders;
                // The reverse of generations, GenerationId to Sequence, keeping the first
                // GenerationId per Sequence; AsincProcessPlantingPlan later replaces it with a map
                // built from every tblGenerations row.
                PlantingPlan.GenerationsDic = generationsDic; 

                // Same calendar as weeksGs, passed to the model as WeeklyCalendar objects.
                List<JalriNo.Farming.OptimizationModel.WeeklyCalendar> lstDic = weeksGs.AsEnumerable().Select(x => new JalriNo.Farming.OptimizationModel.WeeklyCalendar()
                {
                    Week = x.Field<int>("WeekId"),
                    InitialDate = x.Field<DateTime>("DateFrom"),
                    FinalDate = x.Field<DateTime>("Dateto")
                }).ToList();

                PlantingPlan.Calendar = lstDic;

                //Agregar la ultima informacion al dataset
                Dts.Tables.Add(dt);

                // The lambda captures Dts, PlantingPlan and the connection strings, so the thread
                // works on the same objects this method just filled.
                Thread objth = new Thread(() => AsincProcessPlantingPlan(Dts, PlantingPlan, ExternalConnectionString));
                // A background thread does not keep the process alive; if the process exits, the
                // planning stops without a closing message.
                objth.IsBackground = true;
                objth.Priority = ThreadPriority.Normal;
                objth.Start();

                // Reached once the thread has started; its outcome is reported separately by
                // PlantingPlanFinish.
                result = true;

            }
            catch (Exception e)
            {
                //No funciono el plan toca finalizarlo e informar que no funciono

                Dictionary<string, string> ClosureFinish = new Dictionary<string, string>();

                ClosureFinish.Add("RecipientName", "Plan de Siembra");
                // Unlike the thread's handler, this catch has no inner try, so a missing Options
                // row or key here escapes ProcessPlantingPlan after the finally block runs.
                ClosureFinish.Add("UserName", Dts.Tables["Options"].Rows[0].Field<string>("UserName"));
                ClosureFinish.Add("Category", "Plan de Siembra");
                ClosureFinish.Add("Source", "Manual Generation");
                ClosureFinish.Add("MessageSystem", "Error en ProcessPlantingPlan DataAccess, descripcion: " + e.Message);
                ClosureFinish.Add("PlantingPlanProcessId", Dts.Tables["Options"].Rows[0].Field<string>("PlantingPlanProcessId"));
                ClosureFinish.Add("Subject", "Plan de siembra finalizado con error");
                ClosureFinish.Add("Name", "Sistema");
                ClosureFinish.Add("MessageClient", "Error procesando la informacion. \nMensaje del sistema: " + e.Message);
                ClosureFinish.Add("CentralConnectionString", ExternalConnectionString["CentralConnectionString"]);

                // Reports the failure using the process id from Options and the central connection
                // string.
                PlantingPlanFinish(ClosureFinish);

                result = false;

            }
            finally
            {
                // Runs on success and failure alike; the thread does not need this connection.
                conn.Close();
                conn.Dispose();
            }

            return result;
        }

        /// <summary>
        /// Runs on the thread started by ProcessPlantingPlan and returns nothing, so its only
        /// result is the PlantingPlanFinish call on success or on error.
        /// </summary>
        public void AsincProcessPlantingPlan(DataSet Dts, JalriNo.Farming.OptimizationModel.Planning PlantingPlan, Dictionary<string, string> ExternalConnectionString)
        {
            try
            {
                // These locals hold the list references as they are before PlanningGeneration
                // runs, and SavePlantingPlan receives them alongside the plan.
                List<JalriNo.Farming.OptimizationModel.FlowerItemTransactionExplicit> lstInvTR = PlantingPlan.InventoryBalance;
                List<JalriNo.Farming.OptimizationModel.FlowerItemTransactionExplicit> lstPlantingTR = PlantingPlan.PlantingBalance;

                //Consultar las Generaciones
                PlantingPlan.GenerationsDic = GetDataTable("SELECT GenerationId,Sequence,GenerationTypeId FROM tblGenerations")
                                             .AsEnumerable().ToDictionary(x => x.Field<int>("GenerationId"), x => x.Field<int>("Sequence"));

                // Maps FlowerVarietyId to FlowerVariety for code type 20; a repeated
                // FlowerVarietyId makes ToDictionary throw.
                PlantingPlan.VarietiesTranslation = GetDataTable("select FlowerVarietyId, FlowerVariety from [dbo].[qryFlowerVarietyCodes] where CodeTypeId=20").AsEnumerable().ToDictionary(x => x.Field<int>("FlowerVarietyId"), x => x.Field<string>("FlowerVariety"));

                // Runs the optimization on the plan, which ProcessPlantingPlan filled and this
                // method updated.
                PlantingPlan.PlanningGeneration();

                // A completion message is sent only when the save returns true; a false result
                // ends the thread without any report.
                if (SavePlantingPlan(Dts, PlantingPlan, lstInvTR, lstPlantingTR, ExternalConnectionString))
                {
                    Dictionary<string, string> ClosureFinish = new Dictionary<string, string>();

                    // The success payload carries fewer keys than the error payload: no
                    // RecipientName, UserName, Category, Source or MessageSystem.
                    ClosureFinish.Add("PlantingPlanProcessId", Dts.Tables["Options"].Rows[0].Field<string>("PlantingPlanProcessId"));
                    ClosureFinish.Add("Subject", "Plan de siembra finalizado");
                    ClosureFinish.Add("Name", "Sistema");
                    ClosureFinish.Add("MessageClient", "La planificacion del plan de siembra finalizo correctamente.");
                    ClosureFinish.Add("CentralConnectionString", ExternalConnectionString["CentralConnectionString"]);

                    PlantingPlanFinish(ClosureFinish);
                }
            }
            catch (Exception e)
            {
                //No funciono el plan toca finalizarlo e informar que no funciono
                try
                {
                // Builds the same error payload as ProcessPlantingPlan, with the message naming
                // this method.
                Dictionary<string, string> ClosureFinish = new Dictionary<string, string>();

                ClosureFinish.Add("RecipientName", "Plan de Siembra");
                // Reading Options inside the catch can itself throw. Such an exception is
                // caught below so that it does not leave this thread.
                ClosureFinish.Add("UserName", Dts.Tables["Options"].Rows[0].Field<string>("UserName"));
                ClosureFinish.Add("Category", "Plan de Siembra");
                ClosureFinish.Add("Source", "Manual Generation");
                ClosureFinish.Add("MessageSystem", "Error en AsincProcessPlantingPlan, descripcion: " + e.Message);
                ClosureFinish.Add("PlantingPlanProcessId", Dts.Tables["Options"].Rows[0].Field<string>("PlantingPlanProcessId"));
                ClosureFinish.Add("Subject", "Plan de siembra finalizado con error");
                ClosureFinish.Add("Name", "Sistema");
                ClosureFinish.Add("MessageClient", "Error en la ejecucion del Plan de Siembra. \nMensaje del sistema: " + e.Message);
                ClosureFinish.Add("CentralConnectionString", ExternalConnectionString["CentralConnectionString"]);

                // If this call throws, the empty catch below swallows it and the process gets no
                // report.
                PlantingPlanFinish(ClosureFinish);
                }
                catch (Exception)
                {
                    // Nothing else can be reported from this thread.
                }
            }
        }
    }
}
