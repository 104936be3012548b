/*
 * Sends a JalriNo order shipment's lines to a TV shipment group, cancels that group's orders,
 * copies TV serial data back into JalriNo, and reads related data such as USDA labels and stored
 * group ids. Upload and cancel follow the same path. They load the shipment lines and customer
 * from JalriNo, then resolve the TV user and shipment group on one TV transaction. They stop if
 * the home AWB is serialized, then run the TV procedures and write JalriNo bookkeeping on separate
 * connections. Line data travels as XML strings built with DataTable.WriteXml. The public entry
 * points set the userId, shipmentDate and shipmentName fields, and the protected helpers read
 * them, so those helpers only work after an entry point has set them.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Data;
using System.Data.Common;
using System.Data.SqlClient;

using JalriNo.Integration.CylaFen.DataAccess;
using GalviNor.Core.Data;
using System.IO;
using System.Xml.Schema;
using System.ComponentModel;
using JalriNo.Flowers.DataAccess;
using JalriNo.Flowers.BusinessEntities;
using JalriNo.Common.BusinessEntities;

using JalriNo.DataAccess;
using JalriNo.BusinessEntities;

namespace JalriNo.Integration.CylaFen
{
    /// <summary>
    /// Moves shipment orders between the JalriNo database (jalriNoConnectionString) and the TV
    /// database (tvConnectionString). Each instance stores userId, shipmentDate and shipmentName as
    /// fields during a call, so one instance must not serve overlapping calls.
    /// </summary>
    public class ShippingController
    {

        /// <summary>
        /// Used for every JalriNo read and write: the shipment reads through DBManagerShipping, the
        /// history and serial tables, and the serial save in DownloadSerials.
        /// </summary>
        protected string jalriNoConnectionString;
        /// <summary>
        /// Used for every TV call; upload, cancel, download and label reads each open one
        /// connection from it and pass that command on to the helpers.
        /// </summary>
        protected string tvConnectionString;
        /// <summary>
        /// Written as ConfirmedBy on new confirmation history rows and as the user name when an
        /// existing history row is refreshed.
        /// </summary>
        protected string userFullName;

        protected string userId = "";
        protected string companyCode;
        /// <summary>
        /// Raw ShipmentDate text from the first shipment line; each user parses it with
        /// DateTime.Parse under the current culture and sends it formatted as yyyy-MM-dd.
        /// </summary>
        protected string shipmentDate = "";
        protected string shipmentName = "";

        /// <summary>
        /// Only stores the four values; no connection opens here, so a bad connection string or
        /// company code shows up on the first method call.
        /// </summary>
        public ShippingController(string JalriNoConnectionString,
                                string TVConnectionString,
                                string UserFullName,
                                string CompanyCode)
        {
            this.jalriNoConnectionString = JalriNoConnectionString;
            this.tvConnectionString = TVConnectionString;
            this.userFullName = UserFullName;
            this.companyCode = CompanyCode;
        }

        public void SendOrderShipmentToTV(int orderShipmentId)
        {
            // The JalriNo reads happen before the TV connection opens, so they sit outside the TV
            // transaction and a failure here leaves nothing to roll back.
            DBManagerShipping dbManagerShipping = new DBManagerShipping(jalriNoConnectionString);
            
            DataTable dtOrderShipment = dbManagerShipping.GetOrderShipmentLinesDataTable(orderShipmentId, null);
            DataTable dtOrderShipmentCustomer = dbManagerShipping.GetOrderShipmentOrdersCustomers(orderShipmentId);

            SqlCommand command = new SqlCommand();
            SqlConnection cnn = new SqlConnection(tvConnectionString);
            SqlDataAdapter adapter = new SqlDataAdapter();
            SqlTransaction transaction;
            
            string shipmentCustomer = "";

            cnn.Open();

            command.Connection = cnn;

            // This ten-minute timeout applies to every statement run through this command,
            // including the upload procedures.
            command.CommandTimeout = 600;

            // One transaction covers all TV changes below; the helpers receive this command, so
            // their statements join it.
            transaction = cnn.BeginTransaction();

            command.Transaction = transaction;

            try
            {
                // Must run first. GetUserTV, GetShipmentGroupId and IsHomeAWBSerialized set a
                // SELECT as CommandText without setting CommandType, so they need the default Text
                // type. Once a procedure helper runs, the command stays StoredProcedure.
                userId = this.GetUserTV(companyCode, command);

                // These fields are read later by SendOMOrderShipmentToTV and
                // ConfirmJalriNoOrders, so they must be set before those calls.
                shipmentDate = dtOrderShipment.Rows[0]["ShipmentDate"].ToString();
                shipmentName = dtOrderShipment.Rows[0]["ShipmentName"].ToString();

                // Two or more customers fail here, and zero customer rows fail on the Rows[0] read
                // below; either way the catch rolls back, and no TV change has been made yet.
                if (dtOrderShipmentCustomer.Rows.Count > 1)
                {
                    throw new Exception("Error: The shipment " + shipmentName + " contains orders for more than (1) customer and cannot be uploaded.");
                }
                
                shipmentCustomer = dtOrderShipmentCustomer.Rows[0]["AccountNumber"].ToString().Trim();

                // Looks up the existing TV group by user, flight date, shipment name and customer
                // account; without one there is no group to upload into.
                int? shipmentGroupId = this.GetShipmentGroupId(userId, shipmentName, shipmentDate, shipmentCustomer, command);

                if (!shipmentGroupId.HasValue)
                {
                    throw new Exception("Could not find a valid shipment group.");
                }

                // A serialized home AWB stops the upload while only reads have run, so the
                // rollback has nothing to undo.
                bool isHomeAWBSerialized = this.IsHomeAWBSerialized(userId, shipmentGroupId.Value, command);

                if (isHomeAWBSerialized)
                {
                    throw new Exception("Home AWB is already serialized.");
                }

                // Runs inside the same TV transaction as the uploads below, so any later failure
                // also restores what this step removed.
                this.RemoveOrdersFromShipmentGroup(userId, shipmentGroupId.Value, command);

                // Open market lines and program/standing lines go to different stored procedures.
                // Both result tables supply the Ids that ConfirmJalriNoOrders sends back.
                DataTable dtResultOMShipmentOrders = this.SendOMOrderShipmentToTV(dtOrderShipment, command);
                DataTable dtResultPSShipmentOrders = this.ProposeJalriNoOrders(userId, shipmentDate, dtOrderShipment, command);

                // Must come after both uploads, because it reads their result tables; the group id
                // goes to TV as @IdOrdenDespacho.
                this.ConfirmJalriNoOrders(userId, shipmentGroupId.Value, dtResultOMShipmentOrders, dtResultPSShipmentOrders, command);

                // Runs on its own JalriNo connection and commits at once, before the TV commit
                // below. If that TV commit then fails, the history row and TvShipmentGroupId stay
                // in place while the TV work is rolled back.
                this.SaveOrderShipmentConfirmationHistory(orderShipmentId, shipmentName, DateTime.Parse(shipmentDate), shipmentGroupId.Value);

                // Reached only after every TV step and the JalriNo history save succeeded; any
                // exception before this point discards all TV work.
                command.Transaction.Commit();
            }
            catch (Exception ex)
            {
                // The exception is rethrown after the rollback, and the finally block closes and
                // disposes the TV connection in every case.
                command.Transaction.Rollback();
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
        /// Reads TV serial data for a flight date on one connection, then saves it to JalriNo in a
        /// separate transaction. The read is not part of that transaction, so a failed save keeps
        /// nothing and can simply be retried. Returns the first table of the save's result, or an
        /// empty table.
        /// </summary>
        public DataTable DownloadSerials(string date)
        {
            // Holds the TV read result across both connections; it is the input to the JalriNo
            // save below.
            DataSet dsShipmentOrdersFromTV = new DataSet();
            SqlCommand command = new SqlCommand();
            SqlConnection cnn = new SqlConnection(tvConnectionString);
            DataSet ds = new DataSet();

            cnn.Open();

            command.Connection = cnn;

            command.CommandTimeout = 600;

            try
            {
                // No transaction is started on the TV connection. GetUserTV runs while CommandType
                // is still Text, before the download sets StoredProcedure.
                userId = this.GetUserTV(companyCode, command);
                dsShipmentOrdersFromTV = this.GetOrderShipmentsFromTV(userId, companyCode, date, command);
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
            
            
            // The first connection was closed in its finally block, so a new connection and
            // command are created for the JalriNo side.
            cnn = new SqlConnection(jalriNoConnectionString);
            
            command = new SqlCommand();

            command.CommandTimeout = 600;

            command.Connection = cnn;

            cnn.Open();
            // The serial save and the home AWB refresh share this transaction, so both commit
            // together or neither does.
            SqlTransaction transaction = cnn.BeginTransaction();
            command.Transaction = transaction;

            try
            {
                ds = this.SaveRealShipmentOrdersFromTV(dsShipmentOrdersFromTV, command);

                // Uses the table named HomeAWBs in GetOrderShipmentsFromTV;
                // SaveRealShipmentOrdersFromTV sends only the first three tables.
                if (dsShipmentOrdersFromTV != null && dsShipmentOrdersFromTV.Tables.Count > 0)
                {
                    this.RefreshHomeAWBSerials(dsShipmentOrdersFromTV.Tables["HomeAWBs"], command);
                }

                transaction.Commit();
            }
            catch (Exception ex)
            {
                transaction.Rollback();
                throw ex;
            }
            finally
            {
                cnn.Close();
                command.Dispose();
            }
            
            // Callers get an empty table when the save procedure selected no result set.
            if (ds.Tables.Count > 0)
            {
                return ds.Tables[0];
            }
            return new DataTable();
        }

        /// <summary>
        /// Runs GetOrdersShipmentFromTV for one flight date and names its result sets so later code
        /// can address them by name; the procedure must return at least four result sets in this
        /// order, or the renaming throws.
        /// </summary>
        protected DataSet GetOrderShipmentsFromTV(string userId, string companyCode, string date, SqlCommand command)
        {
            DataSet ds = new DataSet();
            SqlDataAdapter adpSelect = new SqlDataAdapter();
            
            command.CommandType = CommandType.StoredProcedure;
            command.CommandText = "GetOrdersShipmentFromTV";
            command.Parameters.Clear();

            command.Parameters.Add(new SqlParameter("@UserId", userId));
            // The farm code is upper-cased here, as in most TV procedure calls.
            command.Parameters.Add(new SqlParameter("@Farm", companyCode.ToUpper()));
            command.Parameters.Add(new SqlParameter("@FlightDate", date));

            adpSelect.SelectCommand = command;
            // Fill adds one table per result set in the order they arrive, and the renaming below
            // depends on that order.
            adpSelect.Fill(ds);

            ds.Tables[0].TableName = "ShipmentOrdersDataset";
            ds.Tables[1].TableName = "ShipmentOrdersLinesDataset";
            ds.Tables[2].TableName = "ShipmentOrdersLinesSerialsDataset";
            ds.Tables[3].TableName = "HomeAWBs";

            return ds;
        }

        #region Serials

        /// <summary>
        /// Serializes the first three downloaded tables to XML and passes them to
        /// SaveWFSerialNumberLinesFromTV on the caller's command and transaction, returning
        /// whatever result sets the procedure selects. The tables are the caller's own objects, so
        /// their new names and column mappings remain after the call.
        /// </summary>
        public DataSet SaveRealShipmentOrdersFromTV(DataSet dtsShipmentOrdersFromTV, SqlCommand command)
        {
            DataTable dtShipmentOrders = new DataTable();
            DataTable dtShipmentOrdersLines = new DataTable();
            DataTable dtShipmentOrdersLinesSerials = new DataTable();

            SqlDataAdapter adpSelect = new SqlDataAdapter();
            DataSet ds = new DataSet();

            dtShipmentOrders = dtsShipmentOrdersFromTV.Tables[0];
            dtShipmentOrders.TableName = "ShipmentOrdersDataset";
            
            dtShipmentOrdersLines = dtsShipmentOrdersFromTV.Tables[1];
            dtShipmentOrdersLines.TableName = "ShipmentOrdersLinesDataset";
            
            dtShipmentOrdersLinesSerials = dtsShipmentOrdersFromTV.Tables[2];
            dtShipmentOrdersLinesSerials.TableName = "ShipmentOrdersLinesSerialsDataset";

            // Attribute mapping makes WriteXml write each row as one element named after its
            // table, with the column values as attributes of that element.
            foreach (DataColumn column in dtShipmentOrders.Columns)
            {
                column.ColumnMapping = MappingType.Attribute;
            }
            foreach (DataColumn column in dtShipmentOrdersLines.Columns)
            {
                column.ColumnMapping = MappingType.Attribute;
            }
            foreach (DataColumn column in dtShipmentOrdersLinesSerials.Columns)
            {
                column.ColumnMapping = MappingType.Attribute;
            }

            command.Parameters.Clear();

            command.CommandType = CommandType.StoredProcedure;
            command.CommandText = "SaveWFSerialNumberLinesFromTV";

            StringBuilder sbXmlDtsShipmentOrders = new StringBuilder("");
            StringWriter swXmlDtsShipmentOrders = new StringWriter(sbXmlDtsShipmentOrders);
            // These tables still belong to the downloaded DataSet, so WriteXml uses that set's
            // name, NewDataSet by default, as the root; the Replace calls below rename it
            // RealShipmentSerialsFromTV.
            dtShipmentOrders.WriteXml(swXmlDtsShipmentOrders);

            DbParameter dtsShipmentOrdersParam = command.CreateParameter();
            dtsShipmentOrdersParam.ParameterName = "@ShipmentOrdersDataset";
            // The XML goes as a plain string parameter for the procedure to parse.
            dtsShipmentOrdersParam.DbType = DbType.String;
            dtsShipmentOrdersParam.Value = sbXmlDtsShipmentOrders.ToString().Replace("<NewDataSet>", "<RealShipmentSerialsFromTV>").Replace("</NewDataSet>", "</RealShipmentSerialsFromTV>");
            command.Parameters.Add(dtsShipmentOrdersParam);
            
            StringBuilder sbXmlDtsShipmentOrdersLines = new StringBuilder("");
            StringWriter swXmlDtsShipmentOrdersLines = new StringWriter(sbXmlDtsShipmentOrdersLines);
            dtShipmentOrdersLines.WriteXml(swXmlDtsShipmentOrdersLines);

            DbParameter dtsShipmentOrdersParam2 = command.CreateParameter();
            dtsShipmentOrdersParam2.ParameterName = "@ShipmentOrdersLinesDataset";
            dtsShipmentOrdersParam2.DbType = DbType.String;
            dtsShipmentOrdersParam2.Value = sbXmlDtsShipmentOrdersLines.ToString().Replace("<NewDataSet>", "<RealShipmentSerialsFromTV>").Replace("</NewDataSet>", "</RealShipmentSerialsFromTV>");
            command.Parameters.Add(dtsShipmentOrdersParam2);
            
            StringBuilder sbXmlDtsShipmentOrdersLinesSerials = new StringBuilder("");
            StringWriter swXmlDtsShipmentOrdersLinesSerials = new StringWriter(sbXmlDtsShipmentOrdersLinesSerials);
            dtShipmentOrdersLinesSerials.WriteXml(swXmlDtsShipmentOrdersLinesSerials);

            DbParameter dtsShipmentOrdersParam3 = command.CreateParameter();
            dtsShipmentOrdersParam3.ParameterName = "@ShipmentOrdersLinesSerialsDataset";
            dtsShipmentOrdersParam3.DbType = DbType.String;
            dtsShipmentOrdersParam3.Value = sbXmlDtsShipmentOrdersLinesSerials.ToString().Replace("<NewDataSet>", "<RealShipmentSerialsFromTV>").Replace("</NewDataSet>", "</RealShipmentSerialsFromTV>");
            command.Parameters.Add(dtsShipmentOrdersParam3);


            // Fill rather than ExecuteNonQuery, so the procedure's result sets come back to
            // DownloadSerials.
            adpSelect.SelectCommand = command;
            adpSelect.Fill(ds);
            
            return ds;
        }

        #endregion

        /// <summary>
        /// Runs RemoveOrdersFromShipmentGroup for the group on the caller's command, so its effect
        /// commits or rolls back with the caller's transaction.
        /// </summary>
        protected void RemoveOrdersFromShipmentGroup(string userId, int shipmentGroupId, SqlCommand command)
        {
            command.CommandType = CommandType.StoredProcedure;
            command.CommandText = "RemoveOrdersFromShipmentGroup";
            command.Parameters.Clear();

            command.Parameters.Add(new SqlParameter("@UserId", userId));
            command.Parameters.Add(new SqlParameter("@ShipmentGroupId", shipmentGroupId));
            command.Parameters.Add(new SqlParameter("@Farm", companyCode.ToUpper()));

            command.ExecuteNonQuery();
        }

        /// <summary>
        /// Takes the same parameters as RemoveOrdersFromShipmentGroup but runs
        /// CancelOrdersFromShipmentGroup; CancelOrderShipmentInTV calls it inside its TV
        /// transaction.
        /// </summary>
        protected void CancelOrdersFromShipmentGroup(string userId, int shipmentGroupId, SqlCommand command)
        {
            command.CommandType = CommandType.StoredProcedure;
            command.CommandText = "CancelOrdersFromShipmentGroup";
            command.Parameters.Clear();

            command.Parameters.Add(new SqlParameter("@UserId", userId));
            command.Parameters.Add(new SqlParameter("@ShipmentGroupId", shipmentGroupId));
            command.Parameters.Add(new SqlParameter("@Farm", companyCode.ToUpper()));

            command.ExecuteNonQuery();
        }

        /// <summary>
        /// Sends lines with SalesProgram 2 and at least one box as open market lines. If there are
        /// none, the procedure is not called and an empty clone is returned, and
        /// ConfirmJalriNoOrders then adds no rows from it.
        /// </summary>
        protected DataTable SendOMOrderShipmentToTV(DataTable dtOrderShipmentLines, SqlCommand command)
        {
            // Lines with zero boxes are dropped; a SalesProgram 2 line with Boxes 0 is not sent.
            DataRow[] dataRows = dtOrderShipmentLines.Select("SalesProgram = 2 AND Boxes > 0");

            // Clone copies only the schema, so each ItemArray fits as is and the source table
            // stays unchanged.
            DataTable dtOrderShipmentLinesOM = dtOrderShipmentLines.Clone();

            foreach (DataRow row in dataRows)
            {
                dtOrderShipmentLinesOM.Rows.Add(row.ItemArray);
            }

            if (dtOrderShipmentLinesOM.Rows.Count == 0)
            {
                return dtOrderShipmentLinesOM;
            }

            // Parsed only after the empty check, so an unparseable shipmentDate fails only when
            // there are lines to send.
            DateTime date = DateTime.Parse(shipmentDate);

            // StructureDt maps the lines into the TV open market layout and returns a new table
            // that belongs to no DataSet.
            DataTable dtOrderShipmentLinesOMTrans = this.StructureDt(dtOrderShipmentLinesOM);

            foreach (DataColumn column in dtOrderShipmentLinesOMTrans.Columns)
            {
                column.ColumnMapping = MappingType.Attribute;
            }

            dtOrderShipmentLinesOMTrans.TableName = "OpenMarketLines";

            StringBuilder sbXmlDtsOM = new StringBuilder("");
            StringWriter swXmlDtsOM = new StringWriter(sbXmlDtsOM);

            // A table outside any DataSet is written with DocumentElement as its root; the Replace
            // below acts only on a NewDataSet root.
            dtOrderShipmentLinesOMTrans.WriteXml(swXmlDtsOM);

            SqlDataAdapter adapter = new SqlDataAdapter();

            DataTable dtResultTV = new DataTable();

            command.CommandType = CommandType.StoredProcedure;
            command.CommandText = "SaveJalriNoOpenMarketLines";
            command.Parameters.Clear();

            command.Parameters.Add(new SqlParameter("@UserId", userId));
            // @Customer is sent empty; each line carries its own Customer attribute taken from
            // Importer.
            command.Parameters.Add(new SqlParameter("@Customer", ""));
            command.Parameters.Add(new SqlParameter("@Farm", companyCode.ToUpper()));
            command.Parameters.Add(new SqlParameter("@FlightDate", date.ToString("yyyy-MM-dd")));
            // The shipment name goes upper-cased as the flight for every open market line.
            command.Parameters.Add(new SqlParameter("@Flight", shipmentName.ToUpper()));
            command.Parameters.Add(new SqlParameter("@dataset", sbXmlDtsOM.ToString().Replace("<NewDataSet>", "<DocumentElement>").Replace("</NewDataSet>", "</DocumentElement>")));

            adapter.SelectCommand = command;
            // Fill collects the procedure's result rows; ConfirmJalriNoOrders reads their Id
            // column.
            adapter.Fill(dtResultTV);

            return dtResultTV;
        }

        /// <summary>
        /// Maps program (0 becomes "P") and standing (1 becomes "S") lines with boxes into the TV
        /// order layout and proposes them. The returned rows must hold Id and IdPedido, which
        /// ConfirmJalriNoOrders reads.
        /// </summary>
        protected DataTable ProposeJalriNoOrders(string UserId, string shipmentDate, DataTable dtOrderShipmentLines, SqlCommand command)
        {
            DataTable dtResult = new DataTable();

            dtResult.Columns.Add("Customer");
            dtResult.Columns.Add("SalesProgram");
            dtResult.Columns.Add("OrderNumber");
            dtResult.Columns.Add("Item");
            dtResult.Columns.Add("DueUP");
            dtResult.Columns.Add("Boxes");

            DataRow[] dataRows = dtOrderShipmentLines.Select("(SalesProgram = 0 OR SalesProgram = 1) AND Boxes > 0");

            foreach (DataRow row in dataRows)
            {
                DataRow rowTrans = dtResult.NewRow();

                rowTrans["Customer"] = row["Importer"].ToString().Trim();
                // Only SalesProgram 0 and 1 pass the filter, so the else branch stands for 1.
                rowTrans["SalesProgram"] = row["SalesProgram"].ToString() == "0" ? "P" : "S";
                rowTrans["OrderNumber"] = row["PONumber"].ToString().Trim();
                // ExternalSequenceNumber is left-padded with zeros to three characters: 7 becomes
                // 007, 42 becomes 042, and 1234 stays 1234.
                rowTrans["Item"] = row["ExternalSequenceNumber"].ToString().PadLeft(3, '0');
                // DueDate is turned into text, parsed again under the current culture and sent as
                // yyyy-MM-dd.
                rowTrans["DueUP"] =  DateTime.Parse(row["DueDate"].ToString()).ToString("yyyy-MM-dd");
                rowTrans["Boxes"] = row["Boxes"].ToString().Trim();

                dtResult.Rows.Add(rowTrans);
            }

            // With no program or standing lines there is no call; the empty table has no Id or
            // IdPedido columns, which ConfirmJalriNoOrders accepts because it only loops over
            // rows.
            if (dtResult.Rows.Count == 0)
            {
                return dtResult;
            }

            dtResult.TableName = "JalriNoOrders";

            foreach (DataColumn column in dtResult.Columns)
            {
                column.ColumnMapping = MappingType.Attribute;
            }

            // The shipmentDate parameter hides the field here; SendOrderShipmentToTV passes the
            // field, so both hold the same value.
            DateTime date = DateTime.Parse(shipmentDate);

            StringBuilder sbXmlddt = new StringBuilder("");
            StringWriter swXmlddt = new StringWriter(sbXmlddt);

            dtResult.WriteXml(swXmlddt);

            SqlDataAdapter adapter = new SqlDataAdapter();

            DataTable dtResultTV = new DataTable();

            command.CommandType = CommandType.StoredProcedure;
            command.CommandText = "ProposeJalriNoOrders";
            command.Parameters.Clear();

            command.Parameters.Add(new SqlParameter("@UserId", userId));
            command.Parameters.Add(new SqlParameter("@Farm", companyCode.ToUpper()));
            command.Parameters.Add(new SqlParameter("@FlightDate", date.ToString("yyyy-MM-dd")));
            command.Parameters.Add(new SqlParameter("@dataset", sbXmlddt.ToString().Replace("<NewDataSet>", "<DocumentElement>").Replace("</NewDataSet>", "</DocumentElement>")));

            adapter.SelectCommand = command;
            adapter.Fill(dtResultTV);

            return dtResultTV;
        }

        /// <summary>
        /// Builds one XML list of Id pairs from both uploads and runs ConfirmJalriNoOrders with
        /// ExecuteNonQuery. Example: open market results with Ids 10 and 11 plus a proposed result
        /// with Id 12 and IdPedido 5 give three rows: (10, empty), (11, empty) and (12, 5).
        /// </summary>
        protected void ConfirmJalriNoOrders(string userId, int shipmentGroupId, DataTable dtResultOMShipmentOrders, DataTable dtResultPSShipmentOrders, SqlCommand command)
        {
            DataTable dtResult = new DataTable();

            //Load Ids
            dtResult.Columns.Add("Id");
            dtResult.Columns.Add("Id_Pedido");

            foreach (DataRow row in dtResultOMShipmentOrders.Rows)
            {
                DataRow newRow = dtResult.NewRow();

                newRow["Id"] = row["Id"];
                newRow["Id_Pedido"] = "";

                dtResult.Rows.Add(newRow);
            }
            
            foreach (DataRow row in dtResultPSShipmentOrders.Rows)
            {
                DataRow newRow = dtResult.NewRow();

                newRow["Id"] = row["Id"];
                newRow["Id_Pedido"] = row["IdPedido"];

                dtResult.Rows.Add(newRow);
            }

            // Reads the shipmentDate field, not a parameter, so it depends on the entry point
            // having set it.
            DateTime date = DateTime.Parse(shipmentDate);

            // The procedure is called even when both inputs are empty, and then receives a
            // document with no rows.
            dtResult.TableName = "ProposedJalriNoOrders";

            foreach (DataColumn column in dtResult.Columns)
            {
                column.ColumnMapping = MappingType.Attribute;
            }

            StringBuilder sbXmlddt = new StringBuilder("");
            StringWriter swXmlddt = new StringWriter(sbXmlddt);

            dtResult.WriteXml(swXmlddt);
            command.CommandType = CommandType.StoredProcedure;
            command.CommandText = "ConfirmJalriNoOrders";
            command.Parameters.Clear();

            command.Parameters.Add(new SqlParameter("@UserId", userId));
            command.Parameters.Add(new SqlParameter("@FlightDate", date.ToString("yyyy-MM-dd")));
            command.Parameters.Add(new SqlParameter("@IdOrdenDespacho", shipmentGroupId));
            command.Parameters.Add(new SqlParameter("@dataset", sbXmlddt.ToString().Replace("<NewDataSet>", "<DocumentElement>").Replace("</NewDataSet>", "</DocumentElement>")));

            command.ExecuteNonQuery();
        }
        /// <summary>
        /// Returns the TV UserId whose UserName equals the trimmed company code. With a command it
        /// uses the caller's connection and transaction and leaves them open; without one it opens
        /// and closes its own TV connection. It does not set CommandType, so a command passed in
        /// must still be Text.
        /// </summary>
        public string GetUserTV(string companyCode, SqlCommand command = null)
        {
            SqlConnection oCnn = null;
            bool connectionWasProvided = true;
            string userId = string.Empty;

            if (command == null)
            {
                connectionWasProvided = false;
                oCnn = new SqlConnection(tvConnectionString);
                command = new SqlCommand();
                command.Connection = oCnn;
                oCnn.Open();
            }
            try
            {
                string spName = "SELECT UserId FROM System.Users where UserName = @UserName";
                command.CommandText = spName;
                command.Parameters.Clear();
                command.Parameters.Add(new SqlParameter("@UserName", companyCode.Trim()));
                // ExecuteScalar gives null when no user matches, which raises the not-registered
                // exception; a matching row whose UserId is NULL yields an empty string.
                if (command.ExecuteScalar() != null)
                {
                    userId = command.ExecuteScalar().ToString();
                }
                else
                {
                    throw new Exception("El Usuario " +companyCode.Trim()+ " no esta registrado.");
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
            finally
            {
                // Only a connection opened here is closed, so a caller's connection stays open for
                // its next statements.
                if (!connectionWasProvided)
                {
                    oCnn.Close();
                    command.Dispose();
                }
            }
            return userId;
        }
        /// <summary>
        /// Calls the scalar function dbo.GetShipmentGroupId with the flight date reformatted as
        /// yyyy-MM-dd and returns the result as int?; callers treat no value as no group.
        /// Connection handling matches GetUserTV.
        /// </summary>
        public int? GetShipmentGroupId(string userId, string shipmentGroup, string shipmentDate, string customer, SqlCommand command = null)
        {
            SqlConnection oCnn = null;
            bool connectionWasProvided = true;

            if (command == null)
            {
                connectionWasProvided = false;
                oCnn = new SqlConnection(tvConnectionString);
                command = new SqlCommand();
                command.Connection = oCnn;
                oCnn.Open();
            }

            int? result;
            // Plain SELECT text, so a command passed in must still have CommandType Text.
            string spName = "SELECT dbo.GetShipmentGroupId(@UserId,@FlightDate,@Reference,@Customer)";
            try
            {
                command.Parameters.Clear();
                command.Parameters.Add("@UserId", SqlDbType.VarChar).Value = userId;
                // The date string is parsed under the current culture first; text that will not
                // parse throws FormatException inside the caller's try.
                command.Parameters.Add("@FlightDate", SqlDbType.VarChar).Value = DateTime.Parse(shipmentDate).ToString("yyyy-MM-dd");
                command.Parameters.Add("@Reference", SqlDbType.VarChar).Value = shipmentGroup;
                command.Parameters.Add("@Customer", SqlDbType.VarChar).Value = customer;
                command.CommandText = spName;

                result = (int?)JalriNo.Common.DataAccess.DBManagerCommon.Cast(command.ExecuteScalar(), TypeCode.Int32, true);
            }
            catch (Exception ex)
            {
                throw ex;
            }
            finally
            {
                if (!connectionWasProvided)
                {
                    oCnn.Close();
                    command.Dispose();
                }
            }
            return result;
        }
        /// <summary>
        /// Calls dbo.IsHomeAWBSerialized for the group and converts the scalar to bool through
        /// DBManagerCommon.Cast; upload and cancel both stop when it returns true.
        /// </summary>
        public bool IsHomeAWBSerialized(string userId, int shipmentGroupId, SqlCommand command = null)
        {
            SqlConnection oCnn = null;
            bool connectionWasProvided = true;

            if (command == null)
            {
                connectionWasProvided = false;
                oCnn = new SqlConnection(tvConnectionString);
                command = new SqlCommand();
                command.Connection = oCnn;
                oCnn.Open();
            }

            bool result;
            string spName = "SELECT dbo.IsHomeAWBSerialized(@UserId,@ShipmentGroupId,@Farm)";
            try
            {
                command.Parameters.Clear();
                command.Parameters.Add("@UserId", SqlDbType.VarChar).Value = userId;
                // The group id is declared VarChar, so it is sent as its decimal text.
                command.Parameters.Add("@ShipmentGroupId", SqlDbType.VarChar).Value = shipmentGroupId;
                // Unlike most TV calls, the farm code is not upper-cased here.
                command.Parameters.Add("@Farm", SqlDbType.VarChar).Value = this.companyCode;
                command.CommandText = spName;

                result = (bool)JalriNo.Common.DataAccess.DBManagerCommon.Cast(command.ExecuteScalar(), TypeCode.Boolean, false);
            }
            catch (Exception ex)
            {
                throw ex;
            }
            finally
            {
                if (!connectionWasProvided)
                {
                    oCnn.Close();
                    command.Dispose();
                }
            }
            return result;
        }

        /// <summary>
        /// Maps open market shipment lines into the fifteen-column TV layout, one output row per
        /// input row, in the same order. Columns added without a type are strings, so every value
        /// is stored as text, including IsDeleted 0.
        /// </summary>
        public DataTable StructureDt(DataTable dtOrderShipmentLinesOM)
        {
            DataTable dtResult = new DataTable();

            dtResult.Columns.Add("Id");
            dtResult.Columns.Add("FlowerCode");
            dtResult.Columns.Add("BoxCode");
            dtResult.Columns.Add("UnitsPerBox");
            dtResult.Columns.Add("Boxes");
            dtResult.Columns.Add("Farm");
            dtResult.Columns.Add("Customer");
            dtResult.Columns.Add("Name");
            dtResult.Columns.Add("Description");
            dtResult.Columns.Add("Flight");
            dtResult.Columns.Add("FlightDate", System.Type.GetType("System.String"));
            dtResult.Columns.Add("Item");
            dtResult.Columns.Add("OrderNumber");
            dtResult.Columns.Add("FinalCustomer");
            dtResult.Columns.Add("IsDeleted");

            foreach (DataRow row in dtOrderShipmentLinesOM.Rows)
            {
                DataRow rowTrans = dtResult.NewRow();

                rowTrans["FlowerCode"] = row["VendorCode"].ToString().Trim();
                rowTrans["BoxCode"] = row["BoxSizeCode"].ToString().Trim();
                rowTrans["UnitsPerBox"] = row["Pack"].ToString().Trim();
                rowTrans["Boxes"] = row["Boxes"].ToString().Trim();
                rowTrans["Farm"] = this.companyCode;
                rowTrans["Customer"] = row["Importer"].ToString().Trim();
                // Product names are trimmed and cut to their first 20 characters; a 25-character
                // name keeps only its first 20.
                rowTrans["Name"] = row["ProductName"].ToString().Trim().Length > 20 ? row["ProductName"].ToString().Trim().Substring(0, 20) : row["ProductName"].ToString().Trim();
                // Line comments are trimmed and cut to 36 characters in the same way.
                rowTrans["Description"] = row["LineComents"].ToString().Trim().Length > 36 ? row["LineComents"].ToString().Trim().Substring(0, 36) : row["LineComents"].ToString().Trim();
                // Flight and OrderNumber stay empty on each line; the flight is sent once as
                // @Flight.
                rowTrans["Flight"] = "";
                // Each line's own ShipmentDate is used here, not the shipmentDate field.
                rowTrans["FlightDate"] =DateTime.Parse(row["ShipmentDate"].ToString()).ToString("yyyy-MM-dd");
                rowTrans["Item"] = row["ExternalSequenceNumber"].ToString().PadLeft(3, '0');
                rowTrans["OrderNumber"] = "";
                // Removes every occurrence of the importer code from the final customer code:
                // importer AB with final customer AB-77 gives -77. An empty importer code makes
                // String.Replace throw ArgumentException.
                rowTrans["FinalCustomer"] = row["FinalCustomerCode"].ToString().Replace(row["Importer"].ToString(), "");
                rowTrans["IsDeleted"] = 0;

                dtResult.Rows.Add(rowTrans);
            }

            return dtResult;
        }

        /// <summary>
        /// Returns OrderShipmentId, Name and ShipmentDate for a comma-separated list of ids, each
        /// id bound as its own parameter.
        /// </summary>
        public DataTable getBasicInformationForOrderShipments(string orderShipmentsIds)
        {
            DataTable dt = new DataTable();

            SqlDataAdapter adapter = new SqlDataAdapter();

            SqlCommand command = new SqlCommand();

            SqlConnection cnn = new SqlConnection(jalriNoConnectionString);

            SqlDataAdapter dataAdapter = new SqlDataAdapter();

            cnn.Open();

            command.Connection = cnn;

            // Example: the text 5, 9,,12 splits into 5, 9 and 12 after trimming, which gives IN
            // (@OrderShipmentId0, @OrderShipmentId1, @OrderShipmentId2). A null or empty list
            // gives IN (NULL), which matches no rows.
            string[] ids = (orderShipmentsIds ?? string.Empty).Split(new char[] { ',' }, StringSplitOptions.RemoveEmptyEntries);
            List<string> parameterNames = new List<string>();

            for (int i = 0; i < ids.Length; i++)
            {
                string parameterName = "@OrderShipmentId" + i;
                parameterNames.Add(parameterName);
                // Each id is bound as its trimmed string.
                command.Parameters.Add(new SqlParameter(parameterName, ids[i].Trim()));
            }

            command.CommandText = "SELECT OrderShipmentId, Name, ShipmentDate FROM tblOrderShipments WHERE OrderShipmentId IN (" + (parameterNames.Count > 0 ? string.Join(", ", parameterNames) : "NULL") + ")";

            dataAdapter.SelectCommand = command;

            try
            {
                dataAdapter.Fill(dt);
            }
            finally
            {
                cnn.Close();
                cnn.Dispose();
                command.Dispose();
            }

            return dt;
        }

        /// <summary>
        /// Resolves the TV shipment group the same way the upload does, then fills a table from the
        /// GetUSDALabels procedure; no transaction is used. It also overwrites the userId,
        /// shipmentDate and shipmentName fields.
        /// </summary>
        public DataTable GetUSDALabels(int orderShipmentId)
        {
            DBManagerShipping dbManagerShipping = new DBManagerShipping(jalriNoConnectionString);

            DataTable ds = new DataTable();

            SqlCommand command = new SqlCommand();

            SqlConnection cnn = new SqlConnection(tvConnectionString);

            SqlDataAdapter adapter = new SqlDataAdapter();

            DataTable dtOrderShipment = dbManagerShipping.GetOrderShipmentLinesDataTable(orderShipmentId, null);
            DataTable dtOrderShipmentCustomer = dbManagerShipping.GetOrderShipmentOrdersCustomers(orderShipmentId);

            // Read before the TV connection opens; a shipment with no customer rows throws here.
            string shipmentCustomer = dtOrderShipmentCustomer.Rows[0]["AccountNumber"].ToString().Trim();

            cnn.Open();
            command.Connection = cnn;

            // GetUserTV and GetShipmentGroupId run while CommandType is still Text; the stored
            // procedure type is set only after them.
            userId = this.GetUserTV(companyCode, command);

            shipmentDate = dtOrderShipment.Rows[0]["ShipmentDate"].ToString();
            shipmentName = dtOrderShipment.Rows[0]["ShipmentName"].ToString();

            int? shipmentGroupId = this.GetShipmentGroupId(userId, shipmentName, shipmentDate, shipmentCustomer, command);

            if (!shipmentGroupId.HasValue)
            {
                throw new Exception("Could not find a valid shipment group.");
            }

            command.CommandTimeout = 600;
            command.CommandType = CommandType.StoredProcedure;

            command.CommandText = "GetUSDALabels";

            command.Parameters.Clear();
            // The user id is upper-cased for this procedure.
            command.Parameters.AddWithValue("@UserId", userId.ToUpper());
            command.Parameters.AddWithValue("@IdOrdenDespacho", shipmentGroupId);
            command.Parameters.AddWithValue("@Farm", this.companyCode);

            // The second assignment takes effect, so the label query runs with a 120-second
            // timeout.
            command.CommandTimeout = 120;
            
            try
            {
                adapter.SelectCommand = command;
                adapter.Fill(ds);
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
            
            return ds;
        }

        /// <summary>
        /// Creates or refreshes the confirmation history row for this shipment and TV group, then
        /// stamps the group id on the shipment. Both steps are in one JalriNo transaction.
        /// </summary>
        protected void SaveOrderShipmentConfirmationHistory(int orderShipmentId, string shipmentReference, DateTime shipmentDate, int TvShipmentGroupId)
        {
            SqlConnection cnn = new SqlConnection(jalriNoConnectionString);

            SqlCommand command = new SqlCommand();

            cnn.Open();

            SqlTransaction transaction = cnn.BeginTransaction();

            command.Connection = cnn;
            command.Transaction = transaction;

            try
            {
                command.CommandType = CommandType.Text;
                command.Parameters.Clear();

                command.CommandText = @"SELECT OrderShipmentConfirmationHistoryId 
                                                FROM tblOrderShipmentsConfirmationHistory WHERE OrderShipmentId = @OrderShipmentId AND TvShipmentGroupId = @TvShipmentGroupId";

                command.Parameters.Add(new SqlParameter("@OrderShipmentId", orderShipmentId));
                command.Parameters.Add(new SqlParameter("@TvShipmentGroupId", TvShipmentGroupId));

                // ExecuteScalar gives null when no history row exists for this shipment and group
                // pair, which leads to the insert; uploading again to the same group refreshes
                // that row instead of adding another.
                object result = command.ExecuteScalar();

                if (result != null)
                {
                    //update history

                    command.Parameters.Clear();

                    command.CommandText = @"UPDATE tblOrderShipmentsConfirmationHistory SET ConfirmationDate = GETDATE(), ConfirmedBy = @UserName WHERE OrderShipmentConfirmationHistoryId = @OrderShipmentConfirmationHistoryId";

                    command.Parameters.Add(new SqlParameter("@UserName", this.userFullName));
                    // The history id is bound in its string form.
                    command.Parameters.Add(new SqlParameter("@OrderShipmentConfirmationHistoryId", result.ToString()));

                    command.ExecuteNonQuery();
                }
                else
                {
                    //insert history

                    command.Parameters.Clear();

                    command.CommandText = @"INSERT INTO tblOrderShipmentsConfirmationHistory(OrderShipmentId, TvShipmentGroupId, OrderShipmentReference, ShipmentDate, ConfirmationDate, ConfirmedBy) VALUES(@OrderShipmentId, @TvShipmentGroupId, @OrderShipmentReference, @ShipmentDate, GETDATE(), @ConfirmedBy)";

                    command.Parameters.Add(new SqlParameter("@OrderShipmentId", orderShipmentId));
                    command.Parameters.Add(new SqlParameter("@TvShipmentGroupId", TvShipmentGroupId));
                    command.Parameters.Add(new SqlParameter("@OrderShipmentReference", shipmentReference));
                    command.Parameters.Add(new SqlParameter("@ShipmentDate", shipmentDate));
                    command.Parameters.Add(new SqlParameter("@ConfirmedBy", this.userFullName));

                    command.ExecuteNonQuery();
                }

                //Set the TvShipmentGroupId to the Order Shipment

                command.Parameters.Clear();

                command.CommandText = @"UPDATE tblOrderShipments SET TvShipmentGroupId = @TvShipmentGroupId WHERE OrderShipmentId = @OrderShipmentId";

                command.Parameters.Add(new SqlParameter("@OrderShipmentId", orderShipmentId));
                command.Parameters.Add(new SqlParameter("@TvShipmentGroupId", TvShipmentGroupId));

                // Runs after either branch, so the shipment row takes this group id and any
                // earlier one is replaced.
                command.ExecuteNonQuery();

                transaction.Commit();
            }
            catch (Exception ex)
            {
                // The rollback undoes the history change and the group id update together.
                transaction.Rollback();
                throw ex;
            }
            finally
            {
                cnn.Close();
                command.Dispose();
            }
        }

        /// <summary>
        /// Sends the HomeAWBs table as XML to RefreshHomeAWBSerials on the caller's JalriNo
        /// command, so it commits together with the serial save in DownloadSerials.
        /// </summary>
        protected void RefreshHomeAWBSerials(DataTable dtHomeAWBs, SqlCommand command)
        {
            command.Parameters.Clear();

            command.CommandType = CommandType.StoredProcedure;

            command.CommandText = "RefreshHomeAWBSerials";

            foreach (DataColumn column in dtHomeAWBs.Columns)
            {
                column.ColumnMapping = MappingType.Attribute;
            }

            StringBuilder sbXmlddt = new StringBuilder("");
            
            StringWriter swXmlddt = new StringWriter(sbXmlddt);

            // The table belongs to the downloaded DataSet, so the root is written as NewDataSet
            // and renamed HomeAWBs below; each row element is also named HomeAWBs, after
            // TableName.
            dtHomeAWBs.WriteXml(swXmlddt);

            DbParameter dsParam = command.CreateParameter();

            dsParam.ParameterName = "@dataset";
            
            dsParam.DbType = DbType.String;
            
            dsParam.Value = sbXmlddt.ToString().Replace("<NewDataSet>", "<HomeAWBs>").Replace("</NewDataSet>", "</HomeAWBs>");

            command.Parameters.Add(dsParam);

            command.ExecuteNonQuery();
        }

        /// <summary>
        /// Reads the group id stored by SaveOrderShipmentConfirmationHistory and converts the
        /// scalar to int? through DBManagerCommon.Cast.
        /// </summary>
        public int? GetOrderShipmentTVShipmentGroupId(int orderShipmentId)
        {
            SqlConnection cnn = new SqlConnection(jalriNoConnectionString);

            SqlCommand command = new SqlCommand();

            int? result = null;

            cnn.Open();

            command.Connection = cnn;

            
            try
            {
                command.CommandType = CommandType.Text;
                command.Parameters.Clear();

                command.CommandText = @"SELECT TvShipmentGroupId FROM tblOrderShipments WHERE OrderShipmentId = @OrderShipmentId";

                command.Parameters.Add(new SqlParameter("@OrderShipmentId", orderShipmentId));

                object tempResult = command.ExecuteScalar();
                result = (int?)JalriNo.Common.DataAccess.DBManagerCommon.Cast(tempResult, TypeCode.Int32, true);
            }
            catch (Exception ex)
            {
                throw ex;
            }
            finally
            {
                cnn.Close();
                command.Dispose();
            }

            return result;
        }

        /// <summary>
        /// Clears the stored group id without a transaction, so the change commits at once;
        /// CancelOrderShipmentInTV calls it after the TV cancel step.
        /// </summary>
        public void CleanOrderShipmentTVShipmentGroupId(int orderShipmentId)
        {
            SqlConnection cnn = new SqlConnection(jalriNoConnectionString);

            SqlCommand command = new SqlCommand();

            cnn.Open();

            command.Connection = cnn;

            try
            {
                command.CommandType = CommandType.Text;
                command.Parameters.Clear();

                command.CommandText = @"UPDATE tblOrderShipments SET TvShipmentGroupId = NULL WHERE OrderShipmentId = @OrderShipmentId";

                command.Parameters.Add(new SqlParameter("@OrderShipmentId", orderShipmentId));

                command.ExecuteNonQuery();
            }
            catch (Exception ex)
            {
                throw ex;
            }
            finally
            {
                cnn.Close();
                command.Dispose();
            }
        }

        /// <summary>
        /// Repeats the upload's lookup and home AWB check, then runs CancelOrdersFromShipmentGroup
        /// instead of removing and resending lines. Unlike the upload, it does not count the
        /// shipment's customers; it takes the first customer row.
        /// </summary>
        public void CancelOrderShipmentInTV(int orderShipmentId)
        {
            DBManagerShipping dbManagerShipping = new DBManagerShipping(jalriNoConnectionString);

            DataTable dtOrderShipment = dbManagerShipping.GetOrderShipmentLinesDataTable(orderShipmentId, null);
            DataTable dtOrderShipmentCustomer = dbManagerShipping.GetOrderShipmentOrdersCustomers(orderShipmentId);

            SqlCommand command = new SqlCommand();
            SqlConnection cnn = new SqlConnection(tvConnectionString);
            SqlDataAdapter adapter = new SqlDataAdapter();
            SqlTransaction transaction;

            string shipmentCustomer = "";

            cnn.Open();

            command.Connection = cnn;

            command.CommandTimeout = 600;

            transaction = cnn.BeginTransaction();

            command.Transaction = transaction;

            try
            {
                // Read first inside the try, so a shipment with no customer rows rolls back before
                // any TV statement runs.
                shipmentCustomer = dtOrderShipmentCustomer.Rows[0]["AccountNumber"].ToString().Trim();

                userId = this.GetUserTV(companyCode, command);

                shipmentDate = dtOrderShipment.Rows[0]["ShipmentDate"].ToString();
                shipmentName = dtOrderShipment.Rows[0]["ShipmentName"].ToString();

                int? shipmentGroupId = this.GetShipmentGroupId(userId, shipmentName, shipmentDate, shipmentCustomer, command);

                if (!shipmentGroupId.HasValue)
                {
                    throw new Exception("Could not find a valid shipment group.");
                }

                bool isHomeAWBSerialized = this.IsHomeAWBSerialized(userId, shipmentGroupId.Value, command);

                if (isHomeAWBSerialized)
                {
                    throw new Exception("Home AWB is already serialized.");
                }

                // The cancel runs inside the TV transaction and is kept only if the two JalriNo
                // steps below also succeed.
                this.CancelOrdersFromShipmentGroup(userId, shipmentGroupId.Value, command);

                // These two JalriNo calls open their own connections and commit at once. If the
                // TV commit then fails, the local serials and group id are already gone while TV
                // keeps the orders.
                this.DeleteHomeAWBSerials(orderShipmentId);

                this.CleanOrderShipmentTVShipmentGroupId(orderShipmentId);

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
        }

        /// <summary>
        /// Deletes every serial number row whose shipment line belongs to this shipment, matched
        /// through OrderShipmentLineId. It runs on its own connection without a transaction, and
        /// zero matching rows is not an error.
        /// </summary>
        public void DeleteHomeAWBSerials(int orderShipmentId)
        {
            SqlCommand command = new SqlCommand();
            SqlConnection cnn = new SqlConnection(jalriNoConnectionString);

            command.CommandType = CommandType.Text;

            cnn.Open();

            command.Connection = cnn;

            try
            {
                command.CommandText = @"DELETE tblOrderShipmentLinesSerialNumbers 
                                        FROM tblOrderShipmentLinesSerialNumbers INNER JOIN tblOrderShipmentLines ON
                                        tblOrderShipmentLinesSerialNumbers.OrderShipmentLineId = tblOrderShipmentLines.OrderShipmentLineId
                                        WHERE tblOrderShipmentLines.OrderShipmentId = @OrderShipmentId";

                command.Parameters.Add(new SqlParameter("@OrderShipmentId", orderShipmentId));

                command.ExecuteNonQuery();
            }
            catch (Exception ex)
            {
                throw ex;
            }
            finally
            {
                cnn.Close();
                cnn.Dispose();
                command.Dispose();
            }
        }
    }
}
