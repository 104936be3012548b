/*
 * Sends a farm's shipment order lines to a second SQL Server database, reached through the
 * TVConnectionString argument, by serialising DataTables to XML strings and passing them to stored
 * procedures. SaveWFShipmentOrders_ splits its input with CreateSaveDtTV into program lines and
 * open-market lines. It saves the program lines through SaveJalriNoShipmentOrders, checks the
 * result with ValidateCylaFenShipmentOrders, then saves it through SaveFarmShipmentOrders, and
 * finally posts open-market lines once per customer. SaveWFShipmentOrders and
 * DeleteWFShipmentOrders first pass their tables through GetIdPedidoFromTV and work on the three
 * result tables it returns. GetUserTV supplies the user id sent with the writes, and each save or
 * delete method reuses one SqlCommand on one connection, clearing parameters between calls.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Data.SqlClient;
using System.Transactions;
using JalriNo.Common.DataAccess;
using JalriNo.DataAccess;
using System.IO;
using System.Linq;
using JalriNo.Common.BusinessEntities;
using GalviNor.Core.Text;
using System.Text;
using System.ComponentModel;
using JalriNo.BusinessEntities;

namespace JalriNo.Shipping.Controller
{
    public partial class ShippingController : DBManagerCommon
    {

        /// <summary>
        /// Uses the shipment's Name as the flight and its ShipmentDate as the flight date for every
        /// call. It returns true on any path that does not throw, including when steps were
        /// skipped. OverwriteQuantities reaches only SaveFarmShipmentOrders.
        /// </summary>
        public Boolean SaveWFShipmentOrders_(String CompanyCode, ThinOrderShipment orderShipment,
            int OverwriteQuantities, String TVConnectionString, DataTable dtShipmentOrders)
        {
            // Stays empty until it is filled from the first SaveJalriNoShipmentOrders result row
            // or by GetUserTV further down.
            String UserTV = "";
            String Flight = orderShipment.Name;
            DateTime FlightDate = orderShipment.ShipmentDate;  
            DataTable dt2 = new DataTable();
            DataTable dtOrdersOM = new DataTable();
            SqlCommand cmd = new SqlCommand();
            SqlConnection conn = new SqlConnection(TVConnectionString);
            DBManagerShipping DBManagerShipmentOrders = new DBManagerShipping(ConnectionString);
            SqlDataAdapter adpt = new SqlDataAdapter();

            // The connection is opened before the try block, so a failure to connect leaves with
            // its original exception type rather than the rewrapped one.
            conn.Open();
            cmd.Connection = conn;
            // The 600-second timeout holds for every stored procedure run through this shared
            // command.
            cmd.CommandTimeout = 600;

            // Attribute mapping makes WriteXml write each column as an attribute of the row
            // element instead of as a child element.
            foreach (DataColumn column in dtShipmentOrders.Columns)
                column.ColumnMapping = MappingType.Attribute;
            
            try
            {
                #region Create dtTV
                // CreateSaveDtTV swaps dtShipmentOrders for a new table holding only the
                // non-open-market rows and fills dtOrdersOM with the open-market rows. If it
                // returns false, the SaveJalriNoShipmentOrders and SaveFarmShipmentOrders calls
                // are skipped, but the open-market step below still runs on whatever dtOrdersOM
                // holds.
                if (CreateSaveDtTV(ref dtOrdersOM, ref dtShipmentOrders, orderShipment, CompanyCode))
                {
                    // With no program rows left after the split, both procedures are skipped, and
                    // UserTV is then looked up through GetUserTV below.
                    if (dtShipmentOrders.Rows.Count > 0)
                    {
                        //Rename the table
                        dtShipmentOrders.TableName = "FarmJalriNoShipmentOrders";
                        // The table produced by CreateSaveDtTV is new and has default element
                        // mapping, so the attribute mapping set before the split must be applied
                        // again here.
                        foreach (DataColumn column in dtShipmentOrders.Columns)
                            column.ColumnMapping = MappingType.Attribute;

                        // The command is shared by every call in this method, so it starts each
                        // call with its parameter list cleared.
                        cmd.Parameters.Clear();
                        StringBuilder sb = new StringBuilder("");
                        StringWriter strw = new StringWriter(sb);
                        // WriteSchema places an inline schema ahead of the rows, so the procedure
                        // receives both column definitions and data in one string.
                        dtShipmentOrders.WriteXml(strw, XmlWriteMode.WriteSchema);
                        cmd.CommandType = CommandType.StoredProcedure;
                        cmd.CommandText = "SaveJalriNoShipmentOrders";
                        DbParameter datasetParam = cmd.CreateParameter();
                        datasetParam.ParameterName = "@dataset";
                        datasetParam.DbType = DbType.String;
                        // Only bare NewDataSet tags are renamed, so the root element the procedure
                        // reads is DocumentElement however the table was written.
                        datasetParam.Value = sb.ToString().Replace("<NewDataSet>", "<DocumentElement>").Replace("</NewDataSet>", "</DocumentElement>");
                        DbParameter FarmParam = cmd.CreateParameter();
                        FarmParam.ParameterName = "@Farm";
                        FarmParam.DbType = DbType.String;
                        // This call sends CompanyCode exactly as given, while the later calls
                        // upper-case it.
                        FarmParam.Value = CompanyCode;

                        cmd.Parameters.Add(datasetParam);
                        cmd.Parameters.Add(FarmParam);

                        adpt.SelectCommand = cmd;
                        // Fill runs the procedure through the SelectCommand and loads its first
                        // result set into dt2. Its rows are expected to carry UserId and Id_Pedido
                        // columns.
                        adpt.Fill(dt2);
                       
                        // The first result row carries the remote UserId. It is read here before
                        // ValidateCylaFenShipmentOrders removes that column from dt2.
                        if(dt2 != null && dt2.Rows.Count >0)
                            UserTV = dt2.Rows[0]["UserId"].ToString().Trim();

                        #region Save Orders in CylaFen
                        // The same first-row UserId is read again, so UserTV does not change here.
                        if (dt2 != null && dt2.Rows.Count > 0)
                        {
                            UserTV = dt2.Rows[0]["UserId"].ToString().Trim();
                            // ValidateCylaFenShipmentOrders returns false when dt2 has any row
                            // with a null Id_Pedido. In that case SaveFarmShipmentOrders is
                            // skipped silently and the method still goes on to the open-market
                            // step.
                            if(ValidateCylaFenShipmentOrders(dt2))
                            {
                                foreach (DataColumn column in dt2.Columns)
                                    column.ColumnMapping = MappingType.Attribute;
                            
                                // The table name becomes the element name of every row in the XML.
                                dt2.TableName = "FarmShipmentOrders"; 
                                
                                cmd.Parameters.Clear();
                                sb = new StringBuilder("");
                                strw = new StringWriter(sb);
                                dt2.WriteXml(strw, XmlWriteMode.WriteSchema);
                                cmd.CommandType = CommandType.StoredProcedure;
                                cmd.CommandText = "SaveFarmShipmentOrders";
                                cmd.Parameters.Add(new SqlParameter("@UserId", UserTV));                         
                                cmd.Parameters.Add(new SqlParameter("@Farm", CompanyCode.ToUpper()));
                                // In a custom format the slash is replaced by the current
                                // culture's date separator, so the text sent depends on the
                                // culture the process runs under.
                                cmd.Parameters.Add(new SqlParameter("@FlightDate", FlightDate.ToString("yyyy/MM/dd")));
                                cmd.Parameters.Add(new SqlParameter("@Flight", Flight.ToUpper()));
                                cmd.Parameters.Add(new SqlParameter("@dataset", sb.ToString().Replace("<NewDataSet>", "<DocumentElement>").Replace("</NewDataSet>", "</DocumentElement>")));

                                DbParameter OverwriteQuantitiesParam = cmd.CreateParameter();
                                OverwriteQuantitiesParam.ParameterName = "@OverwriteQuantities";
                                // The int argument travels as a 16-bit parameter.
                                OverwriteQuantitiesParam.DbType = DbType.Int16;
                                OverwriteQuantitiesParam.Value = OverwriteQuantities;
                                cmd.Parameters.Add(OverwriteQuantitiesParam);
            
                                // The row count returned by the procedure is not read.
                                cmd.ExecuteNonQuery();                        
                            }
                        }
                        #endregion
                    }
                }

                // GetUserTV is used when no UserId came back from SaveJalriNoShipmentOrders. It
                // throws if the farm has no user record, so open-market lines are never sent
                // without a user.
                if(UserTV == "")UserTV = GetUserTV(CompanyCode, TVConnectionString);

                // This block runs even when CreateSaveDtTV failed. GetUserTV can return an empty
                // string when the stored UserId is a database null, and then no open-market lines
                // are sent.
                if (dtOrdersOM != null && dtOrdersOM.Rows.Count > 0 && UserTV != "")
                {
                    // The columns of dtOrdersOM were created from names alone, so they are
                    // string-typed and the loop below can cast each distinct value to string.
                    var distinctClient = dtOrdersOM.Rows.Cast<DataRow>().Select(dRow => dRow["Customer"]).Distinct();
                    // One SaveOpenMarketLines call is made per customer. For example, rows for
                    // customers A, B and A give two calls: the first carries two rows and the
                    // second carries one.
                    foreach (string itemx in distinctClient.ToList())
                    {
                        DataTable dt = null;
                        DataRow[] drs = null;
                        // The rows are matched on the exact stored customer value.
                        drs = dtOrdersOM.Rows.Cast<DataRow>().Where(dRow => dRow["Customer"].ToString() == itemx).ToArray();

                        // dtCustomer gets the same column names as dtOrdersOM, all as string
                        // columns, so imported values keep their text.
                        DataTable dtCustomer = new DataTable();
                        foreach (DataColumn column in dtOrdersOM.Columns)
                            dtCustomer.Columns.Add(new DataColumn(column.ColumnName));

                        // ImportRow copies each row's values into dtCustomer without detaching
                        // them from dtOrdersOM.
                        for (int i = 0; i <= drs.Length - 1; i++)
                            dtCustomer.ImportRow(drs[i]);

                        foreach (DataColumn column in dtCustomer.Columns)
                            column.ColumnMapping = MappingType.Attribute;
                        foreach (DataRow dr in drs)
                            dt = dr.Table;
                        foreach (DataColumn column in dt.Columns)
                            column.ColumnMapping = MappingType.Attribute;
                        // Every row is written as an OpenMarketLines element.
                        dtCustomer.TableName = "OpenMarketLines"; 
                        cmd.Parameters.Clear();
                        StringBuilder sb = new StringBuilder("");
                        StringWriter strw = new StringWriter(sb);
                        dtCustomer.WriteXml(strw, XmlWriteMode.WriteSchema);
                        cmd.CommandType = CommandType.StoredProcedure;
                        cmd.CommandText = "SaveOpenMarketLines";
                        cmd.Parameters.Add(new SqlParameter("@UserId", UserTV));
                        // The customer value sent is trimmed, although the matching above compared
                        // untrimmed values.
                        cmd.Parameters.Add(new SqlParameter("@Customer", dtCustomer.Rows[0]["Customer"].ToString().Trim()));
                        cmd.Parameters.Add(new SqlParameter("@Farm", CompanyCode.ToUpper()));
                        // The flight and date parameters come from orderShipment. The per-row
                        // Farm, FlightDate and Flight columns added by CreateSaveDtTV travel
                        // inside the XML as well.
                        cmd.Parameters.Add(new SqlParameter("@FlightDate", FlightDate.ToString("yyyy/MM/dd")));
                        cmd.Parameters.Add(new SqlParameter("@Flight", Flight.ToUpper()));
                        cmd.Parameters.Add(new SqlParameter("@dataset", sb.ToString().Replace("<NewDataSet>", "<DocumentElement>").Replace("</NewDataSet>", "</DocumentElement>")));
                        cmd.ExecuteNonQuery(); 
                    }
                }

                #endregion
            }
            catch (Exception ex)
            {
                // Callers get a plain Exception holding only the trimmed message; the original
                // exception type and stack trace are not kept.
                throw new Exception(ex.Message.Trim());
            }
            finally
            {
                // The connection opened at the start is closed whether the steps succeeded or
                // threw.
                conn.Close();
                cmd.Dispose();
            }

            // A true result only means nothing threw; skipped steps are not reported.
            return true;
        }

        /// <summary>
        /// Takes add, update and open-market tables that are already split. GetIdPedidoFromTV
        /// returns three tables that replace them, and those are sent to ProposeOrders,
        /// EditOrdersProposals and SaveOpenMarketLines in that order. The status value stays true,
        /// so failures reach the caller only as exceptions.
        /// </summary>
        public Boolean SaveWFShipmentOrders(String CompanyCode, DateTime shipmentDate,
            int OverwriteQuantities, String TVConnectionString, DataTable dtAddOrderShipmentLines,
            DataTable dtUpdateOrderShipmentLines, DataTable dtOrderShipmentOrdersOM)
        {
            String UserTV = "";
            // Flight is never assigned, so SaveOpenMarketLines receives an empty @Flight here.
            String Flight = "";
            Boolean status = true;
            DateTime FlightDate = shipmentDate;
            DataTable dt2 = new DataTable();
            DataTable dtOrdersOM = new DataTable();
            DataSet ds = new DataSet();
            SqlCommand cmd = new SqlCommand();
            SqlConnection conn = new SqlConnection(TVConnectionString);
            DBManagerShipping DBManagerShipmentOrders = new DBManagerShipping(ConnectionString);
            SqlDataAdapter adpt = new SqlDataAdapter();

            conn.Open();
            cmd.Connection = conn;
            cmd.CommandTimeout = 600;

            // All three input tables get attribute mapping before they are serialised for
            // GetIdPedidoFromTV.
            foreach (DataColumn column in dtAddOrderShipmentLines.Columns)
                column.ColumnMapping = MappingType.Attribute;
            foreach (DataColumn column in dtUpdateOrderShipmentLines.Columns)
                column.ColumnMapping = MappingType.Attribute;
            foreach (DataColumn column in dtOrderShipmentOrdersOM.Columns)
                column.ColumnMapping = MappingType.Attribute;

            try
            {
               TimeZone currentTimeZone = TimeZone.CurrentTimeZone;
               TimeSpan currentOffset = currentTimeZone.GetUtcOffset(DateTime.Now);
               int offset = currentOffset.Hours;
                   if (currentTimeZone.IsDaylightSavingTime(DateTime.Now))
                   {
                       offset = offset + 1;
                   }

                // These names become the row element names in the XML the lookup procedure reads.
                // The tables are the caller's own, so the renaming and mapping stay on them after
                // the call.
                dtAddOrderShipmentLines.TableName = "AddOrderShipmentLines";
                dtUpdateOrderShipmentLines.TableName = "UpdateOrderShipmentLines";
                dtOrderShipmentOrdersOM.TableName = "UpdateOrderShipmentLinesOM";

                cmd.CommandType = CommandType.StoredProcedure;
                // All three tables and the farm go to GetIdPedidoFromTV in a single call, which
                // answers with three result sets.
                cmd.CommandText = "GetIdPedidoFromTV";
                cmd.Parameters.Clear();
                
                StringBuilder sb = new StringBuilder("");
                StringWriter strw = new StringWriter(sb);
                dtAddOrderShipmentLines.WriteXml(strw, XmlWriteMode.WriteSchema);
                DbParameter datasetAddParam = cmd.CreateParameter();
                datasetAddParam.ParameterName = "@AddLinesDataset";
                datasetAddParam.DbType = DbType.String;
                datasetAddParam.Value = sb.ToString().Replace("<NewDataSet>", "<DocumentElement>").Replace("</NewDataSet>", "</DocumentElement>");

                sb = new StringBuilder("");
                strw = new StringWriter(sb);
                dtUpdateOrderShipmentLines.WriteXml(strw, XmlWriteMode.WriteSchema);
                DbParameter datasetUpdateParam = cmd.CreateParameter();
                datasetUpdateParam.ParameterName = "@UpdateLinesDataset";
                datasetUpdateParam.DbType = DbType.String;
                datasetUpdateParam.Value = sb.ToString().Replace("<NewDataSet>", "<DocumentElement>").Replace("</NewDataSet>", "</DocumentElement>");

                sb = new StringBuilder("");
                strw = new StringWriter(sb);
                dtOrderShipmentOrdersOM.WriteXml(strw, XmlWriteMode.WriteSchema);
                DbParameter datasetUpdateOMParam = cmd.CreateParameter();
                datasetUpdateOMParam.ParameterName = "@UpdateLinesOMDataset";
                datasetUpdateOMParam.DbType = DbType.String;
                datasetUpdateOMParam.Value = sb.ToString().Replace("<NewDataSet>", "<DocumentElement>").Replace("</NewDataSet>", "</DocumentElement>");

                cmd.Parameters.Add(datasetAddParam);
                cmd.Parameters.Add(datasetUpdateParam);
                cmd.Parameters.Add(datasetUpdateOMParam);
                cmd.Parameters.Add(new SqlParameter("@Farm", CompanyCode.ToUpper()));
            
                adpt.SelectCommand = cmd;
                // Fill puts each result set in its own table in ds. The code reads tables 0 to 2
                // in the order add, update, open market, so fewer than three result sets throws
                // IndexOutOfRangeException.
                adpt.Fill(ds);
               

                dtAddOrderShipmentLines = new DataTable();
                // Only the local variables are repointed at the result tables; the caller's
                // references stay on the tables it passed in.
                dtAddOrderShipmentLines = ds.Tables[0];
                
                dtUpdateOrderShipmentLines = new DataTable();
                dtUpdateOrderShipmentLines = ds.Tables[1];

                dtOrderShipmentOrdersOM = new DataTable();
                dtOrderShipmentOrdersOM = ds.Tables[2];

                // The user is resolved before any write, so an unregistered farm stops the method
                // before ProposeOrders runs.
                UserTV = GetUserTV(CompanyCode, TVConnectionString);

                    if (dtAddOrderShipmentLines != null && dtAddOrderShipmentLines.Rows.Count > 0)
                    {                             
                        // Tables loaded by Fill have default element mapping, so the attribute
                        // mapping is set again before serialising.
                        foreach (DataColumn column in dtAddOrderShipmentLines.Columns)
                            column.ColumnMapping = MappingType.Attribute;

                        cmd.CommandType = CommandType.StoredProcedure;
                        cmd.CommandText = "ProposeOrders";
                        cmd.Parameters.Clear();
                        sb = new StringBuilder("");
                        strw = new StringWriter(sb);

                        // The table is renamed after its mapping is set, and its rows are written
                        // as FarmShipmentOrders elements.
                        dtAddOrderShipmentLines.TableName = "FarmShipmentOrders"; 
                        dtAddOrderShipmentLines.WriteXml(strw, XmlWriteMode.WriteSchema);
                        DbParameter datasetParam = cmd.CreateParameter();
                        datasetParam.ParameterName = "@Dataset";
                        datasetParam.DbType = DbType.String;
                        datasetParam.Value = sb.ToString().Replace("<NewDataSet>", "<DocumentElement>").Replace("</NewDataSet>", "</DocumentElement>");

                        cmd.Parameters.Add(new SqlParameter("@UserId", UserTV));
                        cmd.Parameters.Add(new SqlParameter("@Farm", CompanyCode.ToUpper()));
                        // ProposeOrders gets the flight date but no flight parameter.
                        cmd.Parameters.Add(new SqlParameter("@FlightDate", FlightDate.ToString("yyyy/MM/dd"))); 
                        cmd.Parameters.Add(datasetParam);

                        cmd.ExecuteNonQuery();                        
                    }

                    if (dtUpdateOrderShipmentLines != null && dtUpdateOrderShipmentLines.Rows.Count > 0)
                    {
                        // Fechavue is rebuilt in two passes. First it is parsed into a DateTime
                        // column, then it is written back into a new string column of the same
                        // name. A value carrying a time of day comes out as just its date in the
                        // current culture's short date pattern.
                        dtUpdateOrderShipmentLines.Columns.Add("fechavue2", Type.GetType("System.DateTime"));
                        foreach (DataRow dr in dtUpdateOrderShipmentLines.Rows)
                        {
                            // DataTable column names are case-insensitive, so "Fechavue2" resolves
                            // to the "fechavue2" column. The short date string is converted back
                            // into a DateTime at midnight when stored. DateTime.Parse uses the
                            // current culture and throws on an empty or null value, which ends the
                            // whole call in the catch below.
                            dr["Fechavue2"] = DateTime.Parse(dr["Fechavue"].ToString()).ToShortDateString();
                        }
                        dtUpdateOrderShipmentLines.Columns.Remove("Fechavue");
                        dtUpdateOrderShipmentLines.AcceptChanges();
                        // The re-added Fechavue column is string-typed and sits at the end of the
                        // column list, so it is the last attribute of each row element.
                        dtUpdateOrderShipmentLines.Columns.Add("Fechavue", Type.GetType("System.String"));
                        foreach (DataRow dr in dtUpdateOrderShipmentLines.Rows)
                        {
                            dr["Fechavue"] = DateTime.Parse(dr["Fechavue2"].ToString()).ToShortDateString();
                        }
                        dtUpdateOrderShipmentLines.Columns.Remove("Fechavue2");
                        // AcceptChanges marks every row Unchanged after the column swap.
                        dtUpdateOrderShipmentLines.AcceptChanges();

                        foreach (DataColumn column in dtUpdateOrderShipmentLines.Columns)
                            column.ColumnMapping = MappingType.Attribute;

                        cmd.CommandType = CommandType.StoredProcedure;
                        // EditOrdersProposals gets the user, the farm and the rows, without any
                        // flight or date parameter.
                        cmd.CommandText = "EditOrdersProposals";
                        cmd.Parameters.Clear();
                        sb = new StringBuilder("");
                        strw = new StringWriter(sb);

                        dtUpdateOrderShipmentLines.TableName = "FarmShipmentOrders"; 
                        dtUpdateOrderShipmentLines.WriteXml(strw, XmlWriteMode.WriteSchema);
                        DbParameter datasetParam = cmd.CreateParameter();
                        datasetParam.ParameterName = "@Dataset";
                        datasetParam.DbType = DbType.String;
                        datasetParam.Value = sb.ToString().Replace("<NewDataSet>", "<DocumentElement>").Replace("</NewDataSet>", "</DocumentElement>");

                        cmd.Parameters.Add(new SqlParameter("@UserId", UserTV));
                        cmd.Parameters.Add(new SqlParameter("@Farm", CompanyCode.ToUpper()));
                        cmd.Parameters.Add(datasetParam);

                        cmd.ExecuteNonQuery();                        
                    }

                    // The open-market lines here are the third result table from
                    // GetIdPedidoFromTV, not the caller's input, and they are grouped by customer
                    // as in SaveWFShipmentOrders_.
                    if (dtOrderShipmentOrdersOM != null && dtOrderShipmentOrdersOM.Rows.Count > 0 && UserTV != "")
                    {
                        // Values are grouped by the stored Customer value, so customers that
                        // differ only in trailing spaces are sent in separate calls.
                        var distinctClient = dtOrderShipmentOrdersOM.Rows.Cast<DataRow>().Select(dRow => dRow["Customer"]).Distinct();
                        foreach (string itemx in distinctClient.ToList())
                        {
                            DataTable dt = null;
                            DataRow[] drs = null;
                            // A table loaded by Fill keeps its database column types, so the
                            // string cast in the loop above assumes Customer comes back as text.
                            drs = dtOrderShipmentOrdersOM.Rows.Cast<DataRow>().Where(dRow => dRow["Customer"].ToString() == itemx).ToArray();

                            DataTable dtCustomer = new DataTable();
                            foreach (DataColumn column in dtOrderShipmentOrdersOM.Columns)
                                dtCustomer.Columns.Add(new DataColumn(column.ColumnName));

                            for (int i = 0; i <= drs.Length - 1; i++)
                                dtCustomer.ImportRow(drs[i]);

                            foreach (DataColumn column in dtCustomer.Columns)
                                column.ColumnMapping = MappingType.Attribute;
                            foreach (DataRow dr in drs)
                                dt = dr.Table;
                            foreach (DataColumn column in dt.Columns)
                                column.ColumnMapping = MappingType.Attribute;
                            dtCustomer.TableName = "OpenMarketLines"; 
                            cmd.Parameters.Clear();
                            sb = new StringBuilder("");
                            strw = new StringWriter(sb);
                            dtCustomer.WriteXml(strw, XmlWriteMode.WriteSchema);
                            cmd.CommandType = CommandType.StoredProcedure;
                            cmd.CommandText = "SaveOpenMarketLines";
                            cmd.Parameters.Add(new SqlParameter("@UserId", UserTV));
                            // The customer parameter is the trimmed value from the first row of
                            // the group.
                            cmd.Parameters.Add(new SqlParameter("@Customer", dtCustomer.Rows[0]["Customer"].ToString().Trim()));
                            cmd.Parameters.Add(new SqlParameter("@Farm", CompanyCode.ToUpper()));                        
                            cmd.Parameters.Add(new SqlParameter("@FlightDate", FlightDate.ToString("yyyy/MM/dd")));
                            cmd.Parameters.Add(new SqlParameter("@Flight", Flight.ToUpper()));
                            cmd.Parameters.Add(new SqlParameter("@dataset", sb.ToString().Replace("<NewDataSet>", "<DocumentElement>").Replace("</NewDataSet>", "</DocumentElement>")));
                            cmd.ExecuteNonQuery(); 
                        }
                    }
            }
            catch (Exception ex)
            {
                // Only the trimmed message of the failure reaches the caller.
                throw new Exception(ex.Message.Trim());
            }
            finally
            {
                conn.Close();
                cmd.Dispose();
            }

            // The status is never set to false, so the method returns true whenever it does not
            // throw.
            return status;
        }

        /// <summary>
        /// Deletes proposals by sending the delete lines through GetIdPedidoFromTV in its update
        /// slot and passing the second result table to DeleteOrdersProposals.
        /// </summary>
        public Boolean DeleteWFShipmentOrders(String CompanyCode, DateTime shipmentDate,
            int OverwriteQuantities, String TVConnectionString, DataTable dtDeleteOrderShipmentLines)
        {
            String UserTV = "";
            String Flight = "";
            Boolean status = true;
            DateTime FlightDate = shipmentDate;
            // dt and dt3 are empty tables that fill the add and open-market slots, so
            // GetIdPedidoFromTV gets the same three parameters it gets from SaveWFShipmentOrders.
            DataTable dt = new DataTable();
            DataTable dt2 = new DataTable();
            DataTable dt3 = new DataTable();
            DataTable dtOrdersOM = new DataTable();
            DataSet ds = new DataSet();
            SqlCommand cmd = new SqlCommand();
            SqlConnection conn = new SqlConnection(TVConnectionString);
            DBManagerShipping DBManagerShipmentOrders = new DBManagerShipping(ConnectionString);
            SqlDataAdapter adpt = new SqlDataAdapter();

            conn.Open();
            cmd.Connection = conn;
            cmd.CommandTimeout = 600;

            foreach (DataColumn column in dt.Columns)
                column.ColumnMapping = MappingType.Attribute;
            foreach (DataColumn column in dtDeleteOrderShipmentLines.Columns)
                column.ColumnMapping = MappingType.Attribute;
            foreach (DataColumn column in dt3.Columns)
                column.ColumnMapping = MappingType.Attribute;

            try
            {
                // The delete lines go out named UpdateOrderShipmentLines, so the lookup procedure
                // reads them exactly like update lines.
                dt.TableName = "AddOrderShipmentLines";
                dtDeleteOrderShipmentLines.TableName = "UpdateOrderShipmentLines";
                dt3.TableName = "UpdateOrderShipmentLinesOM";

                cmd.CommandType = CommandType.StoredProcedure;
                cmd.CommandText = "GetIdPedidoFromTV";
                cmd.Parameters.Clear();

                StringBuilder sb = new StringBuilder("");
                StringWriter strw = new StringWriter(sb);
                dt.WriteXml(strw, XmlWriteMode.WriteSchema);
                DbParameter datasetAddParam = cmd.CreateParameter();
                datasetAddParam.ParameterName = "@AddLinesDataset";
                datasetAddParam.DbType = DbType.String;
                datasetAddParam.Value = sb.ToString().Replace("<NewDataSet>", "<DocumentElement>").Replace("</NewDataSet>", "</DocumentElement>");

                sb = new StringBuilder("");
                strw = new StringWriter(sb);
                dtDeleteOrderShipmentLines.WriteXml(strw, XmlWriteMode.WriteSchema);
                DbParameter datasetUpdateParam = cmd.CreateParameter();
                datasetUpdateParam.ParameterName = "@UpdateLinesDataset";
                datasetUpdateParam.DbType = DbType.String;
                datasetUpdateParam.Value = sb.ToString().Replace("<NewDataSet>", "<DocumentElement>").Replace("</NewDataSet>", "</DocumentElement>");

                sb = new StringBuilder("");
                strw = new StringWriter(sb);
                dt3.WriteXml(strw, XmlWriteMode.WriteSchema);
                DbParameter datasetUpdateOMParam = cmd.CreateParameter();
                datasetUpdateOMParam.ParameterName = "@UpdateLinesOMDataset";
                datasetUpdateOMParam.DbType = DbType.String;
                datasetUpdateOMParam.Value = sb.ToString().Replace("<NewDataSet>", "<DocumentElement>").Replace("</NewDataSet>", "</DocumentElement>");

                cmd.Parameters.Add(datasetAddParam);
                cmd.Parameters.Add(datasetUpdateParam);
                cmd.Parameters.Add(datasetUpdateOMParam);
                cmd.Parameters.Add(new SqlParameter("@Farm", CompanyCode.ToUpper()));
                
                 adpt.SelectCommand = cmd;
                 // As in SaveWFShipmentOrders, at least three result sets must come back or the
                 // indexing below throws.
                 adpt.Fill(ds);

                dt = new DataTable();
                dt = ds.Tables[0];

                dtDeleteOrderShipmentLines = new DataTable();
                // Only this second result table drives the delete.
                dtDeleteOrderShipmentLines = ds.Tables[1];

                dt3 = new DataTable();
                dt3 = ds.Tables[2];

                // The user is looked up before deleting, so an unregistered farm leaves all
                // proposals untouched.
                UserTV = GetUserTV(CompanyCode, TVConnectionString);
                               
                foreach (DataColumn column in dt.Columns)
                    column.ColumnMapping = MappingType.Attribute;

                // The result table loses the attribute mapping, so it is set again before
                // serialising.
                foreach (DataColumn column in dtDeleteOrderShipmentLines.Columns)
                    column.ColumnMapping = MappingType.Attribute;

                if (dtDeleteOrderShipmentLines != null && dtDeleteOrderShipmentLines.Rows.Count > 0)
                    {                        
                        cmd.CommandType = CommandType.StoredProcedure;
                        cmd.CommandText = "DeleteOrdersProposals";
                        cmd.Parameters.Clear();
                        sb = new StringBuilder("");
                        strw = new StringWriter(sb);

                        // Rows are written as ProposalsToDelete elements for
                        // DeleteOrdersProposals.
                        dtDeleteOrderShipmentLines.TableName = "ProposalsToDelete"; 
                        dtDeleteOrderShipmentLines.WriteXml(strw, XmlWriteMode.WriteSchema);
                        DbParameter datasetParam = cmd.CreateParameter();
                        datasetParam.ParameterName = "@Dataset";
                        datasetParam.DbType = DbType.String;
                        datasetParam.Value = sb.ToString().Replace("<NewDataSet>", "<DocumentElement>").Replace("</NewDataSet>", "</DocumentElement>");

                        cmd.Parameters.Add(new SqlParameter("@UserId", UserTV));
                        cmd.Parameters.Add(new SqlParameter("@Farm", CompanyCode.ToUpper()));
                        cmd.Parameters.Add(datasetParam);

                        cmd.ExecuteNonQuery();   

                    }
            }
            catch (Exception ex)
            {
                // The caller gets a plain Exception carrying only the trimmed message.
                throw new Exception(ex.Message.Trim());
            }
            finally
            {
                conn.Close();
                cmd.Dispose();
            }

            // The result is true on every non-throwing path, even when there were no rows to
            // delete.
            return status;
        }

        /// <summary>
        /// Returns true only when the table has at least one row and every row has a non-null
        /// Id_Pedido. For example, three rows with one null Id_Pedido give false, and an empty
        /// table gives false too.
        /// </summary>
        public Boolean ValidateCylaFenShipmentOrders(DataTable dtCylaFenShipmentOrders)
        {
            Boolean status = true; ;
            // The UserId column is removed from the caller's table before anything is checked, so
            // it is gone even when false is returned. A table without that column makes Remove
            // throw an ArgumentException.
            dtCylaFenShipmentOrders.Columns.Remove("UserId");
            if (dtCylaFenShipmentOrders.Rows.Count > 0)
            {
                // IsNull matches DBNull values, and a table without an Id_Pedido column throws
                // here.
                List<DataRow> itemcollection = dtCylaFenShipmentOrders.Rows.Cast<DataRow>().Where(
                         line => line.IsNull("Id_Pedido")).ToList();
                if (itemcollection.Count > 0)
                {
                    status = false;
                }
            }
            else
            {
                status = false;
            }
            return status;
        }

        /// <summary>
        /// The rows are split by the first letter of Sopo. An empty value, or any letter other than
        /// S, D or P, makes the row open market. S or D makes it Market, and P makes it Sample. For
        /// example, "S123" goes to dtCylaFen and "X9" goes to dtOrdersOM.
        /// </summary>
        public Boolean CreateSaveDtTV(ref DataTable dtOrdersOM, ref DataTable dtCylaFenShipmentOrders, ThinOrderShipment orderShipment, string CompanyCode)
        {
            // dtCylaFen gathers the Market and Sample rows before they are copied into a fresh
            // table for the caller.
            DataTable dtCylaFen = new DataTable();
            Boolean status = true;
            String sopoValue = "";
            // The program is reassigned for every row, so this starting value never decides a row.
            Enums.SalesProgram salesProgram = Enums.SalesProgram.Sample;
            try
            {
                // The open-market table copies every input column name as a string column, then
                // gets three extra columns filled in after the split.
                foreach (System.Data.DataColumn Column in dtCylaFenShipmentOrders.Columns)
                    dtOrdersOM.Columns.Add(new System.Data.DataColumn(Column.ColumnName));
                dtOrdersOM.Columns.Add("Farm", System.Type.GetType("System.String"));
                dtOrdersOM.Columns.Add("FlightDate", System.Type.GetType("System.DateTime"));
                dtOrdersOM.Columns.Add("Flight", System.Type.GetType("System.String"));

                foreach (System.Data.DataColumn Column in dtCylaFenShipmentOrders.Columns)
                    dtCylaFen.Columns.Add(new System.Data.DataColumn(Column.ColumnName));

                foreach (System.Data.DataRow drOrd in dtCylaFenShipmentOrders.Rows)
                {
                    // A null Sopo reads as DBNull, whose ToString gives an empty string, so such a
                    // row becomes open market.
                    sopoValue = drOrd["Sopo"].ToString();
                    // The first-letter test is case-sensitive, so "s12" is open market, while
                    // "S12" and "D4" are Market and "P7" is Sample.
                    if (sopoValue == "")
                        salesProgram = Enums.SalesProgram.OpenMarket;
                    else if (sopoValue.Substring(0, 1) == "S" || sopoValue.Substring(0, 1) == "D")
                        salesProgram = Enums.SalesProgram.Market;
                    else if (sopoValue.Substring(0, 1) == "P")
                        salesProgram = Enums.SalesProgram.Sample;
                    else
                        salesProgram = Enums.SalesProgram.OpenMarket;

                    // Market and Sample rows both land in dtCylaFen, and only open-market rows are
                    // separated out.
                    if (salesProgram == Enums.SalesProgram.OpenMarket)
                        dtOrdersOM.ImportRow(drOrd);
                    else
                        dtCylaFen.ImportRow(drOrd);
                }

                // Every open-market row gets the same farm, shipment date and shipment name.
                foreach (DataRow dr in dtOrdersOM.Rows)
                {
                    dr["Farm"] = CompanyCode.ToString();
                    dr["FlightDate"] = orderShipment.ShipmentDate;
                    dr["Flight"] = orderShipment.Name;
                }

                // Each of these columns must exist in the input, because Remove throws
                // ArgumentException on a missing name. That makes the method return false after
                // dtOrdersOM has already been filled, and the caller still sends those rows.
                dtOrdersOM.Columns.Remove("Sopo");
                dtOrdersOM.Columns.Remove("SalesProgram");
                dtOrdersOM.Columns.Remove("DueDate");
                dtOrdersOM.Columns.Remove("FlorColor");
                dtOrdersOM.Columns.Remove("UnidadesCaja");
                dtOrdersOM.Columns.Remove("Cajas");
                dtOrdersOM.Columns.Remove("Comercia");

                // Program rows lose Name, Description, BoxCode and IsDeleted but keep Sopo and the
                // other order columns.
                dtCylaFen.Columns.Remove("Name");
                dtCylaFen.Columns.Remove("Description");
                dtCylaFen.Columns.Remove("BoxCode");
                dtCylaFen.Columns.Remove("IsDeleted");

                // The caller's reference is replaced only here, so any earlier failure leaves the
                // caller holding its original table. The new table is unnamed, has string columns,
                // and is renamed by the caller.
                dtCylaFenShipmentOrders = new DataTable();

                foreach (System.Data.DataColumn Column in dtCylaFen.Columns)
                    dtCylaFenShipmentOrders.Columns.Add(new System.Data.DataColumn(Column.ColumnName));

                foreach (System.Data.DataRow drOrd in dtCylaFen.Rows)
                    dtCylaFenShipmentOrders.ImportRow(drOrd);                
            }
            catch (Exception)
            {
                // Every exception becomes a false result with no message. Work done before the
                // failure is kept in dtOrdersOM.
                status = false;
            }

            return status;
        }

        /// <summary>
        /// Looks up the UserId whose UserName equals the trimmed company code in the second
        /// database and returns it as a string.
        /// </summary>
        public String GetUserTV(String companyCode, String TVConnectionString)
        {
            SqlCommand cmd = new SqlCommand();
            string userTV = "";
            try
            {
                // The lookup opens its own connection, so during the save methods a second
                // connection to the same database is open while the caller's one is still held.
                cmd.Connection = new SqlConnection(TVConnectionString);
                cmd.Connection.Open();

                string commandText = "SELECT UserId FROM System.Users where UserName = @UserName";
                cmd.CommandText = commandText;
                cmd.Parameters.Add(new SqlParameter("@UserName", companyCode.Trim()));
                // ExecuteScalar returns null when no user row matches, and the query then runs a
                // second time to read the value. A matching row with a null UserId gives DBNull,
                // whose ToString is an empty string, so an empty string is returned rather than an
                // exception thrown.
                if(cmd.ExecuteScalar() != null)
                {
                  userTV = cmd.ExecuteScalar().ToString();
                }else
                {
                  throw new Exception("El Usuario " + companyCode.Trim() + " no esta registrado.");
                }
                return userTV;
            }
            catch (Exception ex)
            {
                // The not-registered exception thrown above is caught here and rethrown with its
                // trimmed message.
                throw new Exception(ex.Message.Trim());
            }
            finally
            {
                // The lookup connection is closed and disposed on every path, so nothing from this
                // call stays open once it returns or throws.
                cmd.Connection.Close();
                cmd.Connection.Dispose();
                cmd.Dispose();
            }
        }
    }
}
