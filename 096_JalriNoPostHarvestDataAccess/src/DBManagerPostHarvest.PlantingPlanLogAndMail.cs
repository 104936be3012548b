/*
 * Turns planting and prediction results into a typed DataTable, records the start and end of a
 * planting plan process, writes event log entries and sends notification email. ListToDataTable
 * looks up the stage and transaction type ids by their Spanish names and stamps the same pair,
 * plus the package id, on every row. SaveOrUpdateEventLogPlantingPlanProcess is called in two
 * steps: first with an empty process id to insert a row and get its identity, then with that id to
 * close the row. SendNotificationEmail builds the message with CreateMessage and reads the SMTP
 * account from a central database. It and SubscribedUsersList report their own failures through
 * SaveEventLogItem, while GetPlantingTR and GetInventoryTR read balance views over a
 * caller-supplied connection and return an empty table when anything fails.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Data.SqlClient;
using JalriNo.Common.DataAccess;
using JalriNo.Farming.OptimizationModel;
using JalriNo.Enums;
using JalriNo.Common.BusinessEntities;
using System.Linq;
using System.Net.Mail;
using System.Net.Configuration;
using JalriNo.Integration.CylaFen;
using JalriNo.Tools;
using System.Net;

namespace JalriNo.PostHarvest.DataAccess
{
    public partial class DBManagerPostHarvest : DBManagerCommon
    {
        /// <summary>
        /// Builds a 13-column table from the list, giving every row the same PackageId and the
        /// stage and type ids chosen by StageName. For example, "InventoryPrediction" picks the
        /// stage row named "Inventario" and the type row named "Proyeccion". A StageName that
        /// matches no branch leaves both ids at 0 but still copies every item. Any exception inside
        /// the try returns whatever has been built so far.
        /// </summary>
        public DataTable ListToDataTable(String StageName, Int32 PackageId, List<FlowerItemTransactionExplicit> list)
        {
            DataTable dtRetorno = new DataTable();
            int pTransactionStageId = 0;
            int pTransactionTypeId = 0;
            string SqlCommandText = "";

            SqlCommandText = "SELECT TransactionStageId,Name FROM tblTransactionStages";
            DataTable dtTransactionStages = new DataTable();
            dtTransactionStages = GetDataTable(SqlCommandText);

            SqlCommandText = "SELECT TransactionTypeId,Name FROM tblTransactionTypes";

            try
            {
                dtRetorno.Columns.Add("FlowerItemTransactionPackageId", System.Type.GetType("System.Int32"));
                dtRetorno.Columns.Add("FacilityId", System.Type.GetType("System.Int32"));
                dtRetorno.Columns.Add("FlowerVarietyId", System.Type.GetType("System.Int32"));
                dtRetorno.Columns.Add("GenerationId", System.Type.GetType("System.Int32"));
                dtRetorno.Columns.Add("Quantity", System.Type.GetType("System.Int32"));
                dtRetorno.Columns.Add("TransactionDate", System.Type.GetType("System.DateTime"));
                dtRetorno.Columns.Add("TransactionWeek", System.Type.GetType("System.Int32"));
                dtRetorno.Columns.Add("TransactionStageId", System.Type.GetType("System.Int32"));
                dtRetorno.Columns.Add("TransactionTypeId", System.Type.GetType("System.Int32"));

                // The branches are separate ifs rather than else-ifs, but each compares against a
                // different literal with case-sensitive equality, so at most one of them runs.
                if (StageName == "PlantingPlan")
                {
                    pTransactionStageId = (from x in dtTransactionStages.AsEnumerable()
                                           where x.Field<string>("Name") == "Siembra"
                                           select x.Field<int>("TransactionStageId")).First();

                    // First() throws when no row has that exact Name. The catch below then returns
                    // the table with only its first nine columns and no rows.
                    pTransactionTypeId = (from x in GetDataTable(SqlCommandText).AsEnumerable()
                                          where x.Field<string>("Name") == "Planeacion"
                                          select x.Field<int>("TransactionTypeId")).First();

                }

                if (StageName == "InventoryPrediction")
                {
                    pTransactionStageId = (from x in dtTransactionStages.AsEnumerable()
                                           where x.Field<string>("Name") == "Inventario"
                                           select x.Field<int>("TransactionStageId")).First();

                    pTransactionTypeId = (from x in GetDataTable(SqlCommandText).AsEnumerable()
                                          where x.Field<string>("Name") == "Proyeccion"
                                          select x.Field<int>("TransactionTypeId")).First();
                }

                if (StageName == "AbsoluteDeliveryPrediction")
                {
                    pTransactionStageId = (from x in dtTransactionStages.AsEnumerable()
                                           where x.Field<string>("Name") == "Despacho"
                                           select x.Field<int>("TransactionStageId")).First();

                    pTransactionTypeId = (from x in GetDataTable(SqlCommandText).AsEnumerable()
                                          where x.Field<string>("Name") == "Proyeccion"
                                          select x.Field<int>("TransactionTypeId")).First();
                }

                if (StageName == "AbsoluteMissingPrediction")
                {
                    pTransactionStageId = (from x in dtTransactionStages.AsEnumerable()
                                           where x.Field<string>("Name") == "Faltante Absoluto"
                                           select x.Field<int>("TransactionStageId")).First();

                    pTransactionTypeId = (from x in GetDataTable(SqlCommandText).AsEnumerable()
                                          where x.Field<string>("Name") == "Proyeccion"
                                          select x.Field<int>("TransactionTypeId")).First();
                }

                if (StageName == "AbsoluteWastePrediction")
                {
                    pTransactionStageId = (from x in dtTransactionStages.AsEnumerable()
                                           where x.Field<string>("Name") == "Desperdicio"
                                           select x.Field<int>("TransactionStageId")).First();

                    pTransactionTypeId = (from x in GetDataTable(SqlCommandText).AsEnumerable()
                                          where x.Field<string>("Name") == "Proyeccion"
                                          select x.Field<int>("TransactionTypeId")).First();
                }

                if (StageName == "RelativeMissingPrediction")
                {
                    pTransactionStageId = (from x in dtTransactionStages.AsEnumerable()
                                           where x.Field<string>("Name") == "Faltante Relativo"
                                           select x.Field<int>("TransactionStageId")).First();

                    pTransactionTypeId = (from x in GetDataTable(SqlCommandText).AsEnumerable()
                                          where x.Field<string>("Name") == "Proyeccion"
                                          select x.Field<int>("TransactionTypeId")).First();

                }
                if (StageName == "RestorePlan")
                {
                    pTransactionStageId = (from x in dtTransactionStages.AsEnumerable()
                                           where x.Field<string>("Name") == "Arranque"
                                           select x.Field<int>("TransactionStageId")).First();

                    pTransactionTypeId = (from x in GetDataTable(SqlCommandText).AsEnumerable()
                                          where x.Field<string>("Name") == "Planeacion"
                                          select x.Field<int>("TransactionTypeId")).First();
                }
                if (StageName == "OccupationPrediction")
                {
                    pTransactionStageId = (from x in dtTransactionStages.AsEnumerable()
                                           where x.Field<string>("Name") == "Ocupacion"
                                           select x.Field<int>("TransactionStageId")).First();

                    pTransactionTypeId = (from x in GetDataTable(SqlCommandText).AsEnumerable()
                                          where x.Field<string>("Name") == "Proyeccion"
                                          select x.Field<int>("TransactionTypeId")).First();
                }
                if (StageName == "AbsoluteDeliveryForPlantingPrediction")
                {
                    pTransactionStageId = (from x in dtTransactionStages.AsEnumerable()
                                           where x.Field<string>("Name") == "Despacho Siembra"
                                           select x.Field<int>("TransactionStageId")).First();

                    pTransactionTypeId = (from x in GetDataTable(SqlCommandText).AsEnumerable()
                                          where x.Field<string>("Name") == "Proyeccion"
                                          select x.Field<int>("TransactionTypeId")).First();

                }
                if (StageName == "PotentialWastePrediction")
                {
                    pTransactionStageId = (from x in dtTransactionStages.AsEnumerable()
                                           where x.Field<string>("Name") == "Desperdicio Potencial"
                                           select x.Field<int>("TransactionStageId")).First();

                    pTransactionTypeId = (from x in GetDataTable(SqlCommandText).AsEnumerable()
                                          where x.Field<string>("Name") == "Proyeccion"
                                          select x.Field<int>("TransactionTypeId")).First();

                }
                if (StageName == "OrdersPlusMissingPrediction")
                {
                    pTransactionStageId = (from x in dtTransactionStages.AsEnumerable()
                                           where x.Field<string>("Name") == "Pedidos mas Faltantes"
                                           select x.Field<int>("TransactionStageId")).First();

                    pTransactionTypeId = (from x in GetDataTable(SqlCommandText).AsEnumerable()
                                          where x.Field<string>("Name") == "Proyeccion"
                                          select x.Field<int>("TransactionTypeId")).First();

                }

                // These four columns come after the lookups, so a failed lookup yields a
                // nine-column table. The position of each value in the Rows.Add array must match
                // the order in which the columns were added.
                dtRetorno.Columns.Add("Age", System.Type.GetType("System.Int32"));
                dtRetorno.Columns.Add("CustomerId", System.Type.GetType("System.Int32"));
                dtRetorno.Columns.Add("LandAreaId", System.Type.GetType("System.Int32"));
                dtRetorno.Columns.Add("Cycle", System.Type.GetType("System.Int32"));
                foreach (FlowerItemTransactionExplicit PlantingBalanceItem in list)
                {
                    dtRetorno.Rows.Add(new Object[]{
						PackageId,
						PlantingBalanceItem.FacilityId,
						PlantingBalanceItem.FlowerVarietyId,
						PlantingBalanceItem.GenerationId,
						PlantingBalanceItem.Quantity,
						PlantingBalanceItem.TransactionDate,
						PlantingBalanceItem.TransactionWeek,
						pTransactionStageId,
						pTransactionTypeId,
                        PlantingBalanceItem.Age,
                        PlantingBalanceItem.CustomerId,
						PlantingBalanceItem.LandAreaId,
                        PlantingBalanceItem.Cycle
					});

                }

                return dtRetorno;

            }
            catch (Exception Ex)
            {
                // The exception is discarded, so a caller cannot tell a failed lookup from a
                // successful build except by the column and row counts.
                return dtRetorno;
            }
        }

        /// <summary>
        /// Needs the keys Category, UserName, RecipientName, MessageSystem and Source; the
        /// dictionary indexer throws KeyNotFoundException if any is absent. UserName fills both
        /// CreatedBy and User. Both timestamps take the local DateTime.Now. The recipient is
        /// resolved by name, and the item is saved through a separate DBManagerCommon on the same
        /// connection string.
        /// </summary>
        public void SaveEventLogItem(EventLogType EventType, Dictionary<string, string> EventLogArgs)
        {
            DBManagerCommon DbManagerCommon = new DBManagerCommon(this.ConnString);

            EventLogItem EventLogObj = new EventLogItem();
            EventLogObj.Category = EventLogArgs["Category"];
            EventLogObj.CreatedBy = EventLogArgs["UserName"];
            EventLogObj.CreationDate = DateTime.Now;
            EventLogObj.LogDateTime = DateTime.Now;
            EventLogObj.EventLogRecipient = DbManagerCommon.GetEventLogRecipientByName(EventLogArgs["RecipientName"]);
            EventLogObj.EventType = EventType;
            EventLogObj.Message = EventLogArgs["MessageSystem"];
            EventLogObj.Source = EventLogArgs["Source"];
            EventLogObj.User = EventLogArgs["UserName"];
            DbManagerCommon.SaveEventLogItem(EventLogObj);
        }

        /// <summary>
        /// Works in two modes chosen by the PlantingPlanProcessId value, which must be present as a
        /// key. An empty string inserts an open row with Status 1 and returns its new identity. Any
        /// other value closes that row with Status 0 and returns -1.
        /// </summary>
        public Int32 SaveOrUpdateEventLogPlantingPlanProcess(Dictionary<String, String> ProcessArgs)
        {
            SqlConnection ConnGlobo = new SqlConnection(this.ConnString);
            SqlCommand Cmd = new SqlCommand();
            Int32 LastPlantingPlanProcessId = -1;
            // The connection is opened before the try, so an open failure propagates without
            // reaching the rollback or the finally block.
            ConnGlobo.Open();
            try
            {
                Cmd.Connection = ConnGlobo;
                Cmd.Transaction = ConnGlobo.BeginTransaction();
                if ((ProcessArgs["PlantingPlanProcessId"]) == "")
                {
                    Cmd.CommandType = CommandType.Text;
                    Cmd.CommandText = "INSERT INTO tblPlantingPlanProcess (UserId,UserName,CompanyCode,StartDateTime,EndDateTime,ElapseTime,Status) VALUES(@UserId,@UserName,@CompanyCode,[dbo].[GetDateApplyingOffsetTimeZone](GETDATE()),NULL,NULL,1)";
                    // A null dictionary value becomes DBNull, so the column is stored as SQL NULL
                    // instead of causing a parameter error.
                    Cmd.Parameters.AddWithValue("@UserId", (object)ProcessArgs["UserId"] ?? DBNull.Value);
                    Cmd.Parameters.AddWithValue("@UserName", (object)ProcessArgs["UserName"] ?? DBNull.Value);
                    Cmd.Parameters.AddWithValue("@CompanyCode", (object)ProcessArgs["CompanyCode"] ?? DBNull.Value);
                    Cmd.ExecuteNonQuery();
                    // The identity query runs on the same command, connection and transaction as
                    // the insert, so it sees the row just inserted. The parameters left over from
                    // the insert do no harm.
                    Cmd.CommandText = "SELECT @@IDENTITY";
                    Object LastId = Cmd.ExecuteScalar();
                    // If no identity comes back, the method returns the initial -1.
                    if (LastId != null && LastId != DBNull.Value)
                    {
                        LastPlantingPlanProcessId = Convert.ToInt32(LastId);
                    }
                }
                else
                {
                    Cmd.CommandType = CommandType.Text;
                    // The elapsed time is DATEDIFF in minutes, which counts minute boundaries
                    // crossed. For example, a start at 10:59:50 and an end at 11:00:10 store 1.
                    // Both timestamps come from the same database time-zone function as the
                    // insert.
                    Cmd.CommandText = "UPDATE tblPlantingPlanProcess SET EndDateTime=[dbo].[GetDateApplyingOffsetTimeZone](GETDATE()),ElapseTime=DATEDIFF(MINUTE,StartDateTime,[dbo].[GetDateApplyingOffsetTimeZone](GETDATE())),Status=0  WHERE PlantingPlanProcessId=@PlantingPlanProcessId";
                    Cmd.Parameters.AddWithValue("@PlantingPlanProcessId", (object)ProcessArgs["PlantingPlanProcessId"] ?? DBNull.Value);
                    Cmd.ExecuteNonQuery();
                }
                Cmd.Transaction.Commit();
            }
            catch (System.Exception Ex)
            {
                // Undoes the insert or update, then rethrows the original exception; the finally
                // block still closes the connection.
                Cmd.Transaction.Rollback();
                throw;
            }
            finally
            {
                ConnGlobo.Close();
                ConnGlobo.Dispose();
            }
            return LastPlantingPlanProcessId;
        }

        //METHODS EMAIL

        public String SendNotificationEmail(Dictionary<String, String> MessageArgs)
        {
            // Returns "ok" when the message is sent and an error text when it is not. It returns
            // an empty string if the account table is null or has no rows, since then nothing is
            // attempted. MessageArgs needs CentralConnectionString plus the keys that
            // CreateMessage reads.
            String Result = "";
            try
            {
                MailMessage MailObject = this.CreateMessage(MessageArgs);
                SystemController SysController = new SystemController(MessageArgs["CentralConnectionString"]);
                DBManagerCommon DbManagerCommon = new DBManagerCommon(this.ConnString);
                DataTable SubimitInfo = SysController.GetEmailAccountsByAccountType("Smtp");
                if (SubimitInfo != null)
                {
                    if (SubimitInfo.Rows.Count > 0)
                    {
                        // Only the first SMTP account row is used, even if the query returns
                        // several.
                        DataRow rowIndex = SubimitInfo.Rows[0];
                        string Smtp = rowIndex["SmtpServer"].ToString();
                        int Port = Convert.ToInt32(rowIndex["SmtpPort"]);
                        string Mail = rowIndex["UserName"].ToString();
                        // The stored password is passed to DecryptPassword together with the
                        // literal "Security" before the credential is built.
                        string Pass = DbManagerCommon.DecryptPassword(rowIndex["PassWord"].ToString(), "Security");
                        SmtpClient Client = EmailManager.CreateSMTPClient(new NetworkCredential(Mail, Pass), Smtp, Port, true);
                        try
                        {
                            // The sender is set here rather than in CreateMessage. It is the SMTP
                            // account's user name with a fixed display name.
                            MailObject.From = new MailAddress(Mail, "GalviNor");
                            Client.Send(MailObject);
                            Result = "ok";
                        }
                        catch (Exception Ex)
                        {
                            // A failure in Send is only turned into the returned text. Unlike the
                            // outer catch, it is not written to the event log.
                            Result = "Error sending notification Email: " + Ex.Message;
                        }
                    }
                }
                
            }
            catch (Exception Ex)
            {
                // Catches failures in building the message, looking up the account or decrypting
                // the password. The result text carries the message after a line break.
                Result = "Error Sending Notification Email:\n" + Ex.Message;
                Dictionary<String, String> EventLogArgs = new Dictionary<String, String>();
                EventLogArgs.Add("RecipientName", "Plan de Siembra");
                EventLogArgs.Add("UserName", "Sistema");
                EventLogArgs.Add("Category", "Plan de siembra");
                EventLogArgs.Add("Source", "Notificacion por correo");
                // Keeps at most the first 1000 characters of the exception message. For example, a
                // 1500-character message is cut to 1000 and a 40-character one is kept whole. If
                // SaveEventLogItem itself throws here, that exception leaves the method.
                EventLogArgs.Add("MessageSystem", "Error enviando correo, descripcion: " + Ex.Message.Substring(0, Math.Min(1000, Ex.Message.Length)));
                this.SaveEventLogItem(EventLogType.Error, EventLogArgs);
            }
            return Result;
        }

        /// <summary>
        /// Reads the Mail, Name, Subject and MessageClient keys. The single recipient goes into CC,
        /// so the message has no To address. The plain-text UTF-8 body is Name, a blank line,
        /// MessageClient, a blank line, then the closing word.
        /// </summary>
        public MailMessage CreateMessage(Dictionary<String, String> MessageArgs)
        {
            MailMessage Message = new MailMessage();
            // MailAddress throws on an empty or malformed address. When called from
            // SendNotificationEmail, that lands in its outer, logging catch.
            Message.CC.Add(new MailAddress(MessageArgs["Mail"], MessageArgs["Name"]));
            Message.IsBodyHtml = false;
            Message.Subject = MessageArgs["Subject"];
            Message.BodyEncoding = System.Text.Encoding.UTF8;
            Message.Body = MessageArgs["Name"];
            Message.Body += Environment.NewLine;
            Message.Body += Environment.NewLine;
            Message.Body += MessageArgs["MessageClient"];
            Message.Body += Environment.NewLine;
            Message.Body += Environment.NewLine;
            Message.Body += "Saludos.";
            return Message;
        }

        /// <summary>
        /// Returns the email addresses of users subscribed to the Information event type for the
        /// recipient named 'Plan de Siembra'. It returns an empty list when no one matches or when
        /// the query fails, and a failure is also written to the event log.
        /// </summary>
        public List<String> SubscribedUsersList()
        {
            SqlConnection ConnGlobo = new SqlConnection(this.ConnString);
            SqlDataAdapter Adapter = new SqlDataAdapter();
            SqlCommand Cmd = new SqlCommand();
            DataTable UserList = new DataTable();
            List<String> RecipientList = new List<String>();
            ConnGlobo.Open();
            try
            {
                Cmd.Connection = ConnGlobo;
                Cmd.CommandType = CommandType.Text;
                // Each subquery is compared with =, so if a name matches more than one row SQL
                // Server raises an error. That error is logged below, and the empty list is
                // returned.
                Cmd.CommandText = "SELECT tblUsers.Name, tblUsers.Email FROM tblEventLogUsers INNER JOIN tblUsers ON tblEventLogUsers.UserId=tblUsers.UserId WHERE EventTypeId=(SELECT EventTypeId FROM tbleventtypes WHERE Name = 'Information') AND EventLogRecipientId = (select EventLogRecipientId from tblEventLogRecipients WHERE Name = 'Plan de Siembra')";
                Adapter.SelectCommand = Cmd;
                Adapter.Fill(UserList);
                if (UserList.Rows.Count > 0)
                {
                    // Only the Email column is used although Name is also selected. A NULL email
                    // comes through as a null entry in the list.
                    RecipientList = UserList.AsEnumerable().Select(x => x.Field<String>("Email")).ToList();
                }
            }
            catch (Exception Ex)
            {
                Dictionary<String, String> EventLogArgs = new Dictionary<String, String>();
                EventLogArgs.Add("RecipientName", "Plan de Siembra");
                EventLogArgs.Add("UserName", "Sistema");
                EventLogArgs.Add("Category", "Plan de siembra");
                EventLogArgs.Add("Source", "Notificacion por correo");
                // Uses the same 1000-character cut as SendNotificationEmail and the same
                // recipient, category and source values.
                EventLogArgs.Add("MessageSystem", "Error consultando lista de usuario subscritos, descripcion: " + Ex.Message.Substring(0, Math.Min(1000, Ex.Message.Length)));
                this.SaveEventLogItem(EventLogType.Error, EventLogArgs);
            }
            finally
            {
                ConnGlobo.Close();
                ConnGlobo.Dispose();
            }
            return RecipientList;
        }
        /// <summary>
        /// Reads every row of qryPlantingBalance over the given external connection string. The
        /// adapter opens and closes the connection itself. Any failure returns a new table with no
        /// columns and no rows.
        /// </summary>
        public DataTable GetPlantingTR(String ExternalConnectionString)
        {
            DataTable table = new DataTable(); 
            try
            {
                String Sql = "select * from qryPlantingBalance";
                SqlDataAdapter Adapter = new SqlDataAdapter(Sql, ExternalConnectionString);
                Adapter.Fill(table);
                return table;
            }
            catch (Exception )
            {
                return new DataTable();
            }
            
        }

        /// <summary>
        /// Same pattern as GetPlantingTR, applied to qryInventoryBalance. A failure gives callers a
        /// column-less empty table rather than an exception.
        /// </summary>
        public DataTable GetInventoryTR(String ExternalConnectionString)
        {
            DataTable table = new DataTable();
            try
            {
                String Sql = "select * from qryInventoryBalance";
                SqlDataAdapter Adapter = new SqlDataAdapter(Sql, ExternalConnectionString);
                Adapter.Fill(table);
                return table;
            }
            catch (Exception )
            {
                return new DataTable();
            }
        }
    }
}
