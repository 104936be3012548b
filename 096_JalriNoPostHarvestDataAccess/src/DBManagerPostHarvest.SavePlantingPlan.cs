/*
 * Persists a generated planting plan in one SQL transaction and reports the outcome through the
 * event log and email notifications. SavePlantingPlan first sends the input tables as XML to a
 * stored procedure that returns a package id. It stamps each prediction list of the plan with that
 * id, bulk-copies them into the transactions table, then runs a consolidation procedure keyed by
 * the previous plan's package id. If that sequence fails, it rolls back and hands a shared message
 * dictionary to PlantingPlanFinish, which emails subscribed users and updates the process record;
 * a final notification event is logged afterwards either way.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Linq.Expressions;
using System.Collections;
using System.Net.Mail;
using System.Data.SqlClient;
using System.Data;


using JalriNo.Common.BusinessEntities;
using JalriNo.Common.DataAccess;
using JalriNo.Products.BusinessEntities;
using JalriNo.PostHarvest.BusinessEntities;
using JalriNo.General.BusinessEntities;
using JalriNo.DataAccess.Datasets;
using JalriNo.Flowers.DataAccess;
using JalriNo.Flowers.BusinessEntities;
using JalriNo.Farming.OptimizationModel;
using JalriNo.Tools;

namespace JalriNo.PostHarvest.DataAccess
{
    public partial class DBManagerPostHarvest : DBManagerCommon
    {
        /// <summary>
        /// Equality comparer for DataRows that treats two rows as equal when one named column holds
        /// the same text, so it can be passed to LINQ set operations such as Distinct.
        /// </summary>
        private class DataRowListComparer : IEqualityComparer<DataRow>
        {
            /// <summary>
            /// Column name read from both rows; it must exist in each row's table or the indexer
            /// throws.
            /// </summary>
            private string _field;
            public DataRowListComparer(string field)
            {
                _field = field;
            }

            #region IEqualityComparer members

            public bool Equals(DataRow x, DataRow y)
            {
                if (ReferenceEquals(x, y)) return true;

                if (x == null || y == null) return false;

                // Compares via ToString, so DBNull reads as an empty string and values of
                // different types with the same text, such as 5 and "5", count as equal.
                return x[_field].ToString() == y[_field].ToString();
            }

            public int GetHashCode(DataRow obj)
            {
                return obj[_field].GetHashCode();
            }

            #endregion
        }
        #region SavePlantingPlan

        /// <summary>
        /// Returns true only when both procedures and the bulk copy commit; on a failure inside the
        /// try it rolls back, notifies and returns false instead of throwing.
        /// </summary>
        public bool SavePlantingPlan(DataSet Dts, Planning Plan, List<FlowerItemTransactionExplicit> InventoryBalance, List<FlowerItemTransactionExplicit> PlantingBalance,
                                     Dictionary<string, string> ExternalConnectionString)
        {
            DataManagerSales Manager = new DataManagerSales(ConnString);
            DataTable PackageId = new DataTable("PackageId");

            // The connection and transaction open before the try, so a failure here or while
            // reading the Options row below reaches the caller without rollback or notification.
            SqlConnection todo = new SqlConnection(ConnString);
            todo.Open();
            SqlTransaction t = todo.BeginTransaction();
            bool result = false;
            // MessageArgs is shared with PlantingPlanFinish and the final log call; the error path
            // adds MessageSystem and MessageClient to it.
            Dictionary<string, string> MessageArgs = new Dictionary<string, string>();
            MessageArgs.Add("RecipientName", "Plan de Siembra");
            // Options must have a row 0, and Field<string> needs these columns to hold strings.
            MessageArgs.Add("UserName", Dts.Tables["Options"].Rows[0].Field<string>("UserName"));
            MessageArgs.Add("Category", "Plan de Siembra");
            MessageArgs.Add("Source", "Manual Generation");
            MessageArgs.Add("PlantingPlanProcessId", Dts.Tables["Options"].Rows[0].Field<string>("PlantingPlanProcessId"));
            MessageArgs.Add("Subject", "Plan de siembra finalizado con error");
            MessageArgs.Add("Name", "Sistema");
            MessageArgs.Add("CentralConnectionString", ExternalConnectionString["CentralConnectionString"]);

            try
            {

                SqlCommand comando = new SqlCommand();
                comando.Connection = todo;
                // 600 seconds for the input procedure.
                comando.CommandTimeout = 600;
                comando.CommandText = "SavePlantingPlanInputs";
                comando.Transaction = t;
                comando.CommandType = CommandType.StoredProcedure;
                // Each input table is serialized to XML text, so the procedure receives a whole
                // table as one parameter.
                comando.Parameters.AddWithValue("@DtVarietiesConfigurationTR", ChangeDataTableToXml(Dts.Tables["ConfigurationTR"]).ToString());
                comando.Parameters.AddWithValue("@DtProductivityVarietiesTR", ChangeDataTableToXml(Dts.Tables["ProductivityTR"]).ToString());
                comando.Parameters.AddWithValue("@DtVarietiesConfigurationJS", ChangeDataTableToXml(Dts.Tables["ConfigurationJS"]).ToString());
                comando.Parameters.AddWithValue("@DtProductivityVarietiesJS", ChangeDataTableToXml(Dts.Tables["ProductivityJS"]).ToString());
                comando.Parameters.AddWithValue("@DtPlantings", ChangeDataTableToXml(Dts.Tables["Planting"]).ToString());
                comando.Parameters.AddWithValue("@DtInventory", ChangeDataTableToXml(Dts.Tables["Inventory"]).ToString());
                comando.Parameters.AddWithValue("@DtMissing", ChangeDataTableToXml(Dts.Tables["Missing"]).ToString());
                comando.Parameters.AddWithValue("@DtLaboratory", ChangeDataTableToXml(Dts.Tables["Laboratory"]).ToString());
                comando.Parameters.AddWithValue("@IncludePending", Dts.Tables["Options"].Rows[0].Field<string>("Pending"));
                comando.Parameters.AddWithValue("@IncludeApproved", Dts.Tables["Options"].Rows[0].Field<string>("Approved"));
                comando.Parameters.AddWithValue("@PlantingPlanName", Dts.Tables["Options"].Rows[0].Field<string>("PlantingPlanName"));
                comando.Parameters.AddWithValue("@UserId", Dts.Tables["Options"].Rows[0].Field<string>("UserId"));
                // The procedure's result set lands in PackageId; column 1 of its first row is
                // parsed as the new package id below.
                SqlDataAdapter adapter = new SqlDataAdapter(comando);
                adapter.Fill(PackageId);

                DataTable global = new DataTable();

                // Each plan list is converted with the same package id; Merge adds any columns
                // global lacks, so the result holds the union of all list columns, with nulls
                // where a list has no value.
                global.Merge(ListToDataTable("PlantingPlan", Int32.Parse(PackageId.Rows[0][1].ToString()), Plan.PlantingPlan));
                global.Merge(ListToDataTable("InventoryPrediction", Int32.Parse(PackageId.Rows[0][1].ToString()), Plan.InventoryPrediction));
                global.Merge(ListToDataTable("AbsoluteDeliveryPrediction", Int32.Parse(PackageId.Rows[0][1].ToString()), Plan.AbsoluteDeliveryPrediction));
                global.Merge(ListToDataTable("AbsoluteMissingPrediction", Int32.Parse(PackageId.Rows[0][1].ToString()), Plan.AbsoluteMissingPrediction));
                global.Merge(ListToDataTable("AbsoluteWastePrediction", Int32.Parse(PackageId.Rows[0][1].ToString()), Plan.AbsoluteWastePrediction));
                global.Merge(ListToDataTable("RelativeMissingPrediction", Int32.Parse(PackageId.Rows[0][1].ToString()), Plan.RelativeMissingPrediction));
                global.Merge(ListToDataTable("RestorePlan", Int32.Parse(PackageId.Rows[0][1].ToString()), Plan.RestorePlan));
                global.Merge(ListToDataTable("OccupationPrediction", Int32.Parse(PackageId.Rows[0][1].ToString()), Plan.OccupationPrediction));
                global.Merge(ListToDataTable("AbsoluteDeliveryForPlantingPrediction", Int32.Parse(PackageId.Rows[0][1].ToString()), Plan.AbsoluteDeliveryForPlantingPrediction));
                global.Merge(ListToDataTable("PotentialWastePrediction", Int32.Parse(PackageId.Rows[0][1].ToString()), Plan.PotentialWastePrediction));
                global.Merge(ListToDataTable("OrdersPlusMissingPrediction", Int32.Parse(PackageId.Rows[0][1].ToString()), Plan.OrdersPlusMissingPrediction));

                // Marks the merged rows Unchanged before they are copied.
                global.AcceptChanges();

                using (var bulkCopy = new SqlBulkCopy(todo, SqlBulkCopyOptions.Default, t))
                {
                    // Maps each column to a destination column of the same name, so every column
                    // ListToDataTable produces must exist in tblFlowerItemTransactions.
                    foreach (var col in global.Columns)
                    {
                        bulkCopy.ColumnMappings.Add(new SqlBulkCopyColumnMapping(((DataColumn)col).ColumnName, ((DataColumn)col).ColumnName));
                    }

                    bulkCopy.DestinationTableName = "tblFlowerItemTransactions";
                    // Zero means the bulk copy has no time limit.
                    bulkCopy.BulkCopyTimeout = 0;
                    bulkCopy.WriteToServer(global);
                }

                // Takes FlowerItemTransactionPackageId from the first LastPlantingPlan row, or 0
                // when that table is empty; rows holding 812 and 790 yield 812.
                int LastPlantingPlan = (Dts.Tables["LastPlantingPlan"].AsEnumerable().Select(x => x.Field<int>("FlowerItemTransactionPackageId")).ToList().Count() != 0 ? Dts.Tables["LastPlantingPlan"].AsEnumerable().Select(x => x.Field<int>("FlowerItemTransactionPackageId")).First() : 0);

                SqlCommand comando2 = new SqlCommand();
                comando2.Connection = todo;
                comando2.CommandTimeout = 300;
                comando2.CommandText = "SaveConsolidatedPlantingPlan";
                comando2.Transaction = t;
                comando2.CommandType = CommandType.StoredProcedure;
                comando2.Parameters.AddWithValue("@LastFlowerItemTransactionPackageId", LastPlantingPlan);
                SqlDataAdapter adapter2 = new SqlDataAdapter(comando2);
                // These result rows are appended to PackageId after the ones read above and are
                // not read again.
                adapter2.Fill(PackageId);

                // Committing only after consolidation succeeds means inputs, predictions and
                // consolidation are saved together or not at all.
                t.Commit();
                result = true;
            }
            catch (Exception ex)
            {
                t.Rollback();
                MessageArgs.Add("MessageSystem", "Error en SavePlantingPlan DataAcess, descripcion: " + ex.Message);
                MessageArgs.Add("MessageClient", "Error mientras hacia el guardado. \nMensaje del sistema: " + ex.Message);
                // PlantingPlanFinish adds a Mail key to MessageArgs, which is still present for
                // the log call in finally.
                this.PlantingPlanFinish(MessageArgs);
            }
            finally
            {
                todo.Close();
                todo.Dispose();
                t.Dispose();
                // The indexer adds MessageSystem after a success and replaces the error text after
                // a failure, so the final notification carries this message.
                MessageArgs["MessageSystem"] = "Plan de siembra finalizado";
                SaveEventLogItem(EventLogType.CreateNotificacionEmail, MessageArgs);

            }
            return result;
        }

        /// <summary>
        /// Emails the message in MessageArgs to subscribed users and updates the planting plan
        /// process record; PlantingPlanProcessId must be present, and a Mail key already there
        /// makes the Add below throw, which the catch turns into an error log entry.
        /// </summary>
        public void PlantingPlanFinish(Dictionary<string, string> MessageArgs)
        {
            // Only the process id is filled; user and company fields go out empty.
            Dictionary<string, string> PlantingPlanProcessIdEventLogInformation = new Dictionary<string, string>();
            PlantingPlanProcessIdEventLogInformation.Add("PlantingPlanProcessId", MessageArgs["PlantingPlanProcessId"]);
            PlantingPlanProcessIdEventLogInformation.Add("UserId", "");
            PlantingPlanProcessIdEventLogInformation.Add("UserName", "");
            PlantingPlanProcessIdEventLogInformation.Add("CompanyCode", "");
            try
            {
                List<string> SubscribedUsers = SubscribedUsersList();
                MessageArgs.Add("Mail", "");
                if (SubscribedUsers.Count > 0)
                {
                    // Runs i from 0 to Count-1, overwriting Mail each pass so one email is sent
                    // per subscriber.
                    for (int i = 0; (i
                                <= (SubscribedUsers.Count - 1)); i++)
                    {
                        MessageArgs["Mail"] = SubscribedUsers[i];
                        SendNotificationEmail(MessageArgs);
                    }
                }

                // SavePlantingPlan sets RecipientName, so calls from it log this entry.
                if (MessageArgs.ContainsKey("RecipientName"))
                {
                    SaveEventLogItem(EventLogType.EmailNotification, MessageArgs);
                }

                SaveOrUpdateEventLogPlantingPlanProcess(PlantingPlanProcessIdEventLogInformation);
            }
            catch (Exception ex)
            {
                // On failure the entry is attributed to "System" and MessageSystem carries this
                // method's exception, replacing any text the caller set.
                MessageArgs["UserName"] = "System";
                if (!MessageArgs.ContainsKey("MessageSystem"))
                    MessageArgs.Add("MessageSystem", "Error en PlantingPlanFinish, descripcion: " + ex.Message);
                else
                {
                    MessageArgs["MessageSystem"] = "Error en PlantingPlanFinish, descripcion: " + ex.Message;
                }

                SaveEventLogItem(EventLogType.EmailNotification, MessageArgs);

                // The process record is updated in the error path as well.
                SaveOrUpdateEventLogPlantingPlanProcess(PlantingPlanProcessIdEventLogInformation);
            }

        }

        #endregion

        #region auxiliar structures

        /// <summary>
        /// Search parameters for production unit tracking; the nullable ids can be left null.
        /// </summary>
        public class SearchProductionUnitTracking : SearchParam
        {
            public string SearchText;
            public int? ProductionUnitTrackingId;
            public string DateCreate;
            public int? WhereFromProductionUnittrackingId;
            public string SerialNumber;
        }

        #endregion
    }
}
