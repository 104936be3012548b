/*
 * Reads dispatch, order and USDA label data from a second SQL Server database, reached through the
 * TVConnectionString argument, and runs two stored procedures on the database named by
 * ConnectionString. Each method builds its own command and connection, fills a DataTable or
 * DataSet from a SELECT assembled in code or from a stored procedure, and closes the connection in
 * a finally block. Errors inside each try come back as a plain Exception holding only the trimmed
 * message. Several results are turned into text with DataTable.WriteXml plus schema or with
 * XmlSerializer. SaveRealShipmentOrdersFromTV shifts the dates of a three-table DataSet and posts
 * each table as XML.
 */
using System;
using System.Data;
using System.Data.Common;
using System.Data.SqlClient;
using System.Text;
using System.IO;
using System.Xml.Serialization;
using System.Xml;
using JalriNo.Common.DataAccess;
using JalriNo.DataAccess;
using JalriNo.Flowers.DataAccess;
using JalriNo.General.BusinessEntities;
using JalriNo.Enums;

using System.Xml.Schema;

namespace JalriNo.Shipping.Controller
{
    public partial class ShippingController : DBManagerCommon
    {
        private string companyCode;

        /// <summary>
        /// In every method below that has a CompanyCode parameter, that name refers to the
        /// parameter, which hides this property; the methods that filter by company take the code
        /// as an argument.
        /// </summary>
        public string CompanyCode
        {
            get { return companyCode; }
            set { companyCode = value; }
        }

        private string connectionString;

        /// <summary>
        /// Names the database that GetShipmentOrdersFromWF and SaveRealShipmentOrdersFromTV open
        /// and that each DBManagerShipping created here receives; it has to be set before those
        /// calls, since the connection built from it is opened immediately.
        /// </summary>
        public string ConnectionString
        {
            get { return connectionString; }
            set { connectionString = value; }
        }

        /// <summary>
        /// Lists the customer rows whose AccountNumber matches an IdComercialziadora value from
        /// SI_GS_COMERCIALIZADORAS in the TV database. The lookup runs on the TV connection opened
        /// here. The tblCustomers query is then handed to GetDataTable without a command, so it
        /// does not go through that TV connection. The quoted IN list is built in code from the
        /// first query's rows.
        /// </summary>
        public DataTable GetComercializadoras(string TVConnectionString)
        {
            DataTable dtComercializadoras = new DataTable();
            SqlCommand sqlComando = new SqlCommand();
            SqlDataAdapter sqAdaptador = new SqlDataAdapter();
            string commandText = "";

            try
            {
                
                sqlComando.Connection= new SqlConnection(TVConnectionString);
                sqlComando.Connection.Open();
                string selectQuery = "SELECT * FROM SI_GS_COMERCIALIZADORAS ";
                sqlComando.CommandText = selectQuery;
                // SqlDataAdapter.Fill leaves an already open connection open, so the connection
                // stays open until the finally block closes it.
                sqAdaptador = new SqlDataAdapter(selectQuery, sqlComando.Connection);
                sqAdaptador.Fill(dtComercializadoras);
                // When the lookup table is empty, the IN list is never built, and the caller gets
                // this same empty table with the SI_GS_COMERCIALIZADORAS columns.
                if (dtComercializadoras != null && dtComercializadoras.Rows.Count > 0)
                {
                    foreach (DataRow reg in dtComercializadoras.Rows)
                        commandText = commandText + "'" + reg["IdComercialziadora"].ToString().Replace("'", "''") + "',";

                    // Drops the final comma, leaving 'A1','O''B'. The loop has run at least once
                    // by this point, so the string is never empty here.
                    commandText = commandText.Substring(0,commandText.Length - 1);
                    selectQuery = "SELECT * FROM tblCustomers WHERE AccountNumber IN (" +commandText.ToString()+")" ;
                    // Replaces the lookup table with the result of the tblCustomers query, so the
                    // returned columns are those of tblCustomers.
                    dtComercializadoras = GetDataTable(selectQuery);

                }
                return dtComercializadoras;
            }
            catch (Exception ex)
            {
                throw new Exception(ex.Message.Trim());
            }
            finally
            {
                sqlComando.Connection.Close();
                sqlComando.Connection.Dispose();
                sqlComando.Dispose();
            }
        }

        /// <summary>
        /// Returns the distinct IdOrdenDespacho values from SI_GS_DESPACHO_DEV for one flight date,
        /// customer and flight name, limited to rows with Estatus 2. The query text is built in
        /// code and run through GetDataTable on the TV command.
        /// </summary>
        public DataTable GetIdOrdenDespachoFromTV(DateTime shipmentDate, string customer, string shipmentName, string TVConnectionString)
        {
            SqlCommand sqlComando = new SqlCommand();
            DataTable dtIdOrdenDespacho = new DataTable();
            // The connection is opened before the try. If opening fails, the caller gets the
            // original SqlException rather than the wrapped one, and the finally does not run.
            sqlComando.Connection = new SqlConnection(TVConnectionString);
            sqlComando.Connection.Open();

            try
            {
                // ToShortDateString follows the culture of the running process, so the literal
                // compared with fechavue depends on that culture and on SQL Server's date
                // conversion. The customer is trimmed on both sides. shipmentName is not trimmed,
                // but because = in SQL Server ignores trailing spaces, only leading spaces in it
                // stop a match against LTRIM(vuelo).
                string commandText = "SELECT DISTINCT IdOrdenDespacho  FROM SI_GS_DESPACHO_DEV  WHERE fechavue = '" + shipmentDate.ToShortDateString() + "' AND LTRIM(comercia) = '" + customer.Trim().Replace("'", "''") + "' AND Estatus = 2 AND LTRIM(vuelo) = '" + shipmentName.Replace("'", "''") + "'";
                // GetDataTable receives the command, so the query runs on the TV connection opened
                // above.
                dtIdOrdenDespacho = GetDataTable(commandText, sqlComando);
            }
            catch (Exception ex)
            {
                throw new Exception(ex.Message.Trim());
            }
            finally
            {
                sqlComando.Connection.Close();
                sqlComando.Connection.Dispose();
                sqlComando.Dispose();
            }

            return dtIdOrdenDespacho;
        }

        /// <summary>
        /// Obtiene los datos en una cadena XML desde el despacho de despacho de TV.
        /// </summary>
        /// <param name="CompanyCode">Código de la finca.</param>
        /// <param name="shipmentDate">Fecha de Embarque/Vuelo.</param>
        /// <returns>xmlDataTable</returns>
        public string GetIdOrdenDespachoFromTV_Azure(DateTime shipmentDate, string CompanyCode, string TVConnectionString)
        {
            SqlCommand sqlComando = new SqlCommand();
            DataTable dtIdOrdenDespacho = new DataTable();
            string xmlDataTable = string.Empty; 
            sqlComando.Connection = new SqlConnection(TVConnectionString);
            sqlComando.Connection.Open();

            try
            {
                // With SQL Server's default CONCAT_NULL_YIELDS_NULL setting, a NULL vuelo or
                // Comercia makes the joined vuelo value NULL.
                string commandText = "SELECT DISTINCT IdOrdenDespacho, (vuelo + '-' + Comercia) as vuelo  FROM SI_GS_DESPACHO_DEV  WHERE fechavue = '" + shipmentDate.Month + "/" + shipmentDate.Day + "/" 
                        + shipmentDate.Year + "' AND LTRIM(dimemp) = '" + CompanyCode.Trim().Replace("'", "''") + "' AND Estatus = 2";

                dtIdOrdenDespacho = GetDataTable(commandText, sqlComando);
                // DataTable.WriteXml throws when the table has no name. The name set here also
                // becomes the element name of each row, so a reader of the XML has to expect
                // dtIdOrdenDespacho.
                dtIdOrdenDespacho.TableName = "dtIdOrdenDespacho";
                StringWriter sw = new StringWriter();
                // WriteSchema puts the column definitions in front of the rows, so
                // DataTable.ReadXml on the receiving side can rebuild the same columns and types;
                // an empty result still yields the schema.
                dtIdOrdenDespacho.WriteXml(sw, XmlWriteMode.WriteSchema);
                xmlDataTable = sw.ToString();
                sw.Flush();
            }
            catch (Exception ex)
            {
                throw new Exception(ex.Message.Trim());
            }
            finally
            {
                sqlComando.Connection.Close();
                sqlComando.Connection.Dispose();
                sqlComando.Dispose();
            }

            return xmlDataTable;
        }

        /// <summary>
        /// Looks up the Id of one dispatch line that matches a row's customer, box size, color code
        /// and units per box for the given farm and date. The first two characters of FlorColor go
        /// to flor and the next two to variedad, so ABCD gives AB and CD. A FlorColor shorter than
        /// four characters makes Substring throw, and a non-numeric UnidadesCaja makes
        /// Convert.ToInt32 throw; both arrive as the wrapped Exception.
        /// </summary>
        public string GetIdOMFromTV(DataRow dr, string farm, DateTime shipmentDate, string TVConnectionString)
        {
            string sizeCode, customer, color = "";
            int quantity;
            SqlCommand sqlComando = new SqlCommand();
            DataTable dtIdOrdenDespacho = new DataTable();
            sqlComando.Connection = new SqlConnection(TVConnectionString);
            sqlComando.Connection.Open();

            try
            {
                sizeCode = dr["BoxSizeCode"].ToString();
                customer = dr["Comercia"].ToString();
                color = dr["FlorColor"].ToString();
                // The number is turned back into text for the query, so an UnidadesCaja of 012 is
                // compared as 12 against LTRIM(unitporcaj).
                quantity = Convert.ToInt32(dr["UnidadesCaja"].ToString());
                // As in GetIdOrdenDespachoFromTV, the date text follows the current culture. Farm,
                // the color parts and sizeCode have their quotes doubled before they are embedded.
                string commandText = "SELECT Id  FROM SI_GS_DESPACHO_DEV  WHERE fechavue = '" + shipmentDate.ToShortDateString() + "' AND LTRIM(comercia) = '" + customer.Trim().Replace("'", "''") + "' AND " +
                                     "LTRIM(dimemp) = '" + farm.Replace("'", "''") + "' AND LTRIM(flor) = '" + color.Substring(0, 2).Replace("'", "''") + "' AND LTRIM(variedad) = '" + color.Substring(2, 2).Replace("'", "''") + "' AND " +
                                     "LTRIM(tipcaja) = '" + sizeCode.Trim().Replace("'", "''") + "' AND LTRIM(unitporcaj) = '" + quantity.ToString().Trim() + "'";
                
                dtIdOrdenDespacho = GetDataTable(commandText, sqlComando);

                
            }
            catch (Exception ex)
            {
                throw new Exception(ex.Message.Trim());
            }
            finally
            {
                sqlComando.Connection.Close();
                sqlComando.Connection.Dispose();
                sqlComando.Dispose();
            }
            // With no match the result is an empty string. With several matches, the query has no
            // ORDER BY, so SQL Server decides which Id comes first.
            if (dtIdOrdenDespacho != null && dtIdOrdenDespacho.Rows.Count > 0)
                return dtIdOrdenDespacho.Rows[0]["Id"].ToString();
            else
                return "";
        }


        /// <summary>
        /// Runs GetOrdersForShipmentManagement on the TV database with the caller's XML filter,
        /// sort text and user id, and returns every result set as a table of the DataSet. An
        /// xmlParameters that is empty or only spaces skips the call and returns an empty DataSet;
        /// a null one throws on Trim inside the try.
        /// </summary>
        public DataSet GetShipmentOrdersFromTV(string xmlParameters, string TVConnectionString, string userId, string SortText)
        {
            DataSet dsShipmentOrdersFromTV = new DataSet();
            DBManagerShipping dbManager = new DBManagerShipping(this.ConnectionString);
            SqlCommand sqlComando = new SqlCommand();
            SqlConnection sqlCon = new SqlConnection(TVConnectionString);
            SqlDataAdapter sqAdaptador = new SqlDataAdapter();
            sqlCon.Open();
            sqlComando.Connection = sqlCon;
            // Allows the stored procedure up to 600 seconds instead of the 30-second SqlCommand
            // default.
            sqlComando.CommandTimeout = 600;

            try
            {
                if (xmlParameters.Trim() != "")
                {

                    sqlComando.Parameters.Clear();
                    StringBuilder strBuilder = new StringBuilder("");
                    StringWriter stWriter = new StringWriter(strBuilder);
                    sqlComando.CommandType = CommandType.StoredProcedure;
                    sqlComando.CommandText = "GetOrdersForShipmentManagement";

                    DbParameter parameterXmlParameters = sqlComando.CreateParameter();
                    parameterXmlParameters.ParameterName = "@Parameters";
                    // DbType.Xml sends the text as an XML parameter, so SQL Server parses it and
                    // malformed XML fails the call.
                    parameterXmlParameters.DbType = DbType.Xml;
                    parameterXmlParameters.Value = xmlParameters;
                    DbParameter parameterCampaignType = sqlComando.CreateParameter();
                    parameterCampaignType.ParameterName = "@SortText";
                    parameterCampaignType.DbType = DbType.String;
                    parameterCampaignType.Value = SortText;


                    DbParameter parameterUserId = sqlComando.CreateParameter();
                    parameterUserId.ParameterName = "@UserId";
                    parameterUserId.DbType = DbType.String;
                    parameterUserId.Value = userId;

                    // For a stored procedure, SqlClient binds parameters by name, so the order of
                    // these Add calls does not have to match the procedure's declaration.
                    sqlComando.Parameters.Add(parameterUserId);
                    sqlComando.Parameters.Add(parameterXmlParameters);
                    sqlComando.Parameters.Add(parameterCampaignType);

                    sqAdaptador.SelectCommand = sqlComando;
                    // Fill names the result tables Table, Table1 and so on, in the order the
                    // procedure returns them.
                    sqAdaptador.Fill(dsShipmentOrdersFromTV);
                }

            }
            catch (Exception ex)
            {
                throw new Exception(ex.Message.Trim());
            }
            finally
            {
                sqlCon.Close();
                sqlComando.Dispose();
            }

            return dsShipmentOrdersFromTV;
        }

        /// <summary>
        /// Runs the same procedure as GetShipmentOrdersFromTV, but takes the user id from GetUserTV
        /// for the company instead of from the caller. The three result tables are returned
        /// serialized into one XML string. An empty xmlParameters returns string.Empty.
        /// </summary>
        public string GetSerialShipmentOrdersFromTV(string xmlParameters, string TVConnectionString, string CompanyCode, string SortText)
        {
            DataSet dsShipmentOrdersFromTV = new DataSet("dtsShipmentOrdersFromTV");
            DBManagerShipping dbManager = new DBManagerShipping(this.ConnectionString);
            SqlCommand sqlComando = new SqlCommand();
            SqlConnection sqlCon = new SqlConnection(TVConnectionString);
            SqlDataAdapter sqAdaptador = new SqlDataAdapter();
            string userId = "";
            string recordWithError = string.Empty;
            TextWriter stringWriter = null;
            sqlCon.Open();
            sqlComando.Connection = sqlCon;
            sqlComando.CommandTimeout = 600;
            // userId is always empty here, so GetUserTV runs on every call. It runs before the
            // try, so its errors reach the caller unwrapped.
            if (userId == "")
                userId = GetUserTV(CompanyCode, TVConnectionString);

            try
            {
                if (xmlParameters.Trim() != "")
                {

                    sqlComando.Parameters.Clear();
                    StringBuilder strBuilder = new StringBuilder("");
                    StringWriter stWriter = new StringWriter(strBuilder);
                    sqlComando.CommandType = CommandType.StoredProcedure;
                    sqlComando.CommandText = "GetOrdersForShipmentManagement";
                    
                    DbParameter parameterXmlParameters = sqlComando.CreateParameter();
                    parameterXmlParameters.ParameterName = "@Parameters";
                    parameterXmlParameters.DbType = DbType.Xml;
                    parameterXmlParameters.Value = xmlParameters;
                    DbParameter parameterCampaignType = sqlComando.CreateParameter();
                    parameterCampaignType.ParameterName = "@SortText";
                    parameterCampaignType.DbType = DbType.String;
                    parameterCampaignType.Value = SortText;
                    
                    DbParameter parameterUserId = sqlComando.CreateParameter();
                    parameterUserId.ParameterName = "@UserId";
                    parameterUserId.DbType = DbType.String;
                    parameterUserId.Value = userId;

                    sqlComando.Parameters.Add(parameterUserId);
                    sqlComando.Parameters.Add(parameterXmlParameters);
                    sqlComando.Parameters.Add(parameterCampaignType);

                    sqAdaptador.SelectCommand = sqlComando;
                    sqAdaptador.Fill(dsShipmentOrdersFromTV);

                    // The procedure must return at least three result sets, or indexing Tables[2]
                    // throws. Renaming them to 0, 1 and 2 makes those the table names in the
                    // serialized XML.
                    dsShipmentOrdersFromTV.Tables[0].TableName = "0";
                    dsShipmentOrdersFromTV.Tables[1].TableName = "1";
                    dsShipmentOrdersFromTV.Tables[2].TableName = "2";
                    using (MemoryStream stream = new MemoryStream())
                    {
                        using (TextWriter writer = new StreamWriter(stream))
                        {
                            // XmlSerializer on a DataSet writes its schema followed by a diffgram
                            // of the rows, so row states travel with the data.
                            var serializer = new XmlSerializer(typeof(DataSet));
                            serializer.Serialize(writer, dsShipmentOrdersFromTV);
                            // A StreamWriter built without an encoding writes UTF-8 without a
                            // byte-order mark, so decoding the bytes with Encoding.UTF8 gives back
                            // the same text. The bytes are read inside the using, after Serialize
                            // has returned.
                            recordWithError = System.Text.Encoding.UTF8.GetString(stream.ToArray());
                        }
                    }
                }

            }
            catch (Exception ex)
            {
                throw new Exception(ex.Message.Trim());
            }
            finally
            {
                sqlCon.Close();
                sqlComando.Dispose();
            }
            
            return recordWithError;
        }

        /// <summary>
        /// Returns, as one XML string, the dispatch rows for a company whose fechavue or fechafin
        /// equals fechaVuelo, that have no Id_Pedido and that have a positive ncajas, ordered by
        /// comercia and then item. For each row, tallosRamo and unidadEmpaque come from the first
        /// SI_PRODUCTO row whose COD_PRODUCTO is flor followed by variedad, so AB and CD look up
        /// ABCD. With no such product, both values are NULL.
        /// </summary>
        public string GetOpenMarketOrdersFromTV(string fechaVuelo, string TVConnectionString, string CompanyCode, string SortText)
        {
            DataSet dsShipmentOrdersFromTV = new DataSet("dtsShipmentOrdersFromTV");
            DBManagerShipping dbManager = new DBManagerShipping(this.ConnectionString);
            SqlCommand sqlComando = new SqlCommand();
            SqlConnection sqlCon = new SqlConnection(TVConnectionString);
            SqlDataAdapter sqAdaptador = new SqlDataAdapter();
            string commandText = "";
            string userId = "";
            string recordWithError = string.Empty;
            TextWriter stringWriter = null;
            sqlCon.Open();
            sqlComando.Connection = sqlCon;
            sqlComando.CommandTimeout = 600;
            if (userId == "")
                userId = GetUserTV(CompanyCode, TVConnectionString);

            try
            {
                // The command gets a second, new connection. The adapter uses that one, and the
                // finally closes it along with sqlCon.
                sqlComando.Connection = new SqlConnection(TVConnectionString);
                sqlComando.Connection.Open();
                // Because Id is one of the grouping columns, Sum(ncajas) only adds up rows that
                // share the same Id along with the other grouped values.
                commandText = "SELECT Sum(ncajas) as ncajas, comercia, item, Id_Pedido,FechaVue, SOPO, TipCaja,flor,unitporcaj,variedad, Id, ";
                commandText += " (SELECT TOP 1 TALLOS_RAMO FROM SI_PRODUCTO WHERE COD_PRODUCTO = flor + variedad) AS tallosRamo, ";
                commandText += " (SELECT TOP 1 UNIDAD_VENTA FROM SI_PRODUCTO WHERE COD_PRODUCTO = flor + variedad) AS unidadEmpaque ";
                commandText += " FROM SI_GS_DESPACHO_DEV ";
                commandText += " WHERE (fechavue = @fechaVuelo OR fechafin = @fechaVuelo)";
                commandText += " AND Id_Pedido IS NULL AND dimemp = @companyCode AND ncajas >0 ";
                commandText += " GROUP BY comercia, item, Id_Pedido,FechaVue, SOPO, TipCaja,flor,unitporcaj,variedad, Id order by comercia, item";
                sqlComando.CommandText = commandText;
                // This adapter constructor creates its own SelectCommand on the same connection.
                // The parameters therefore go onto that command, and it runs with the default
                // timeout rather than the 600 seconds set on sqlComando.
                sqAdaptador = new SqlDataAdapter(commandText, sqlComando.Connection);
                // AddWithValue with a string sends fechaVuelo as text, and SQL Server converts it
                // when comparing with fechavue and fechafin, so the caller's text decides the date
                // format.
                sqAdaptador.SelectCommand.Parameters.AddWithValue("@fechaVuelo", fechaVuelo.ToString());
                sqAdaptador.SelectCommand.Parameters.AddWithValue("@companyCode", CompanyCode.ToString());
                sqAdaptador.Fill(dsShipmentOrdersFromTV);

                // Only one table is read here. It is renamed to 0, which matches the first table
                // name used by GetSerialShipmentOrdersFromTV.
                dsShipmentOrdersFromTV.Tables[0].TableName = "0";
                using (MemoryStream stream = new MemoryStream())
                {
                    using (TextWriter writer = new StreamWriter(stream))
                    {
                        var serializer = new XmlSerializer(typeof(DataSet));
                        serializer.Serialize(writer, dsShipmentOrdersFromTV);
                        recordWithError = System.Text.Encoding.UTF8.GetString(stream.ToArray());
                    }
                }


            }
            catch (Exception ex)
            {
                throw new Exception(ex.Message.Trim());
            }
            finally
            {
                sqlComando.Connection.Close();
                sqlCon.Close();
                sqlComando.Dispose();
            }

            return recordWithError;
        }

        /// <summary>
        /// Obtiene las series del embarque real desde TV como una cadena XML.
        /// </summary>
        /// <param name="CompanyCode">Código de la finca.</param>
        /// <param name="ShipmentDate">Fecha de Embarque/Vuelo.</param>
        /// <param name="ShipmentName"></param>
        /// <param name="TVConnectionString"></param>
        /// <returns>realShipmentSerialsFromTV</returns>
        public string GetRealShipmentSerialsFromTV(string CompanyCode, DateTime ShipmentDate, string ShipmentName, string TVConnectionString)
        {
            DataSet dsRealShipmentSerialsFromTV = new DataSet("RealShipmentSerialsFromTV");
            DBManagerShipping dbManager = new DBManagerShipping(this.ConnectionString);
            SqlCommand sqlComando = new SqlCommand();
            SqlConnection sqlCon = new SqlConnection(TVConnectionString);
            SqlDataAdapter sqAdaptador = new SqlDataAdapter();
            string realShipmentSerialsFromTV = string.Empty;
            string userId = "";
            sqlCon.Open();
            sqlComando.Connection = sqlCon;
            sqlComando.CommandTimeout = 600;            

            try
            {


                if (userId == "")
                    userId = GetUserTV(CompanyCode, TVConnectionString);

                sqlComando.Parameters.Clear();
                StringBuilder strBuilder = new StringBuilder("");
                StringWriter stWriter = new StringWriter(strBuilder);
                sqlComando.CommandType = CommandType.StoredProcedure;
                sqlComando.CommandText = "GetOrdersShipmentFromTV";

                DbParameter parameterUserid = sqlComando.CreateParameter();
                parameterUserid.ParameterName = "@UserId";
                parameterUserid.DbType = DbType.String;
                parameterUserid.Value = userId;
                DbParameter parameterCompanyCode = sqlComando.CreateParameter();
                parameterCompanyCode.ParameterName = "@Farm";
                parameterCompanyCode.DbType = DbType.String;
                parameterCompanyCode.Value = CompanyCode;
                DbParameter parameterShipmentDate = sqlComando.CreateParameter();
                parameterShipmentDate.ParameterName = "@FlightDate";
                // DbType.Date sends only the date part, so any time of day in ShipmentDate is
                // dropped.
                parameterShipmentDate.DbType = DbType.Date;
                parameterShipmentDate.Value = ShipmentDate;

                sqlComando.Parameters.Add(parameterUserid);
                sqlComando.Parameters.Add(parameterCompanyCode);
                sqlComando.Parameters.Add(parameterShipmentDate);

                sqAdaptador.SelectCommand = sqlComando;
                sqAdaptador.Fill(dsRealShipmentSerialsFromTV);
                
                        using (MemoryStream stream = new MemoryStream())
                        {
                            using (TextWriter writer = new StreamWriter(stream))
                            {
                                var serializer = new XmlSerializer(typeof(DataSet));
                                serializer.Serialize(writer, dsRealShipmentSerialsFromTV);
                                realShipmentSerialsFromTV = System.Text.Encoding.UTF8.GetString(stream.ToArray());
                            }
                        }

            }
            catch (Exception ex)
            {
                throw new Exception(ex.Message.Trim());
            }
            finally
            {
                sqlCon.Close();
                sqlComando.Dispose();
            }

            return realShipmentSerialsFromTV;
        }

        /// <summary>
        /// Obtiene los datos de la etiqueta USDA en el despacho de TV.
        /// </summary>
        /// <param name="CompanyCode">Código de la finca.</param>
        /// <param name="idDespacho">Id de la orden de despacho.</param>
        /// <returns>xmlDataTable</returns>
        public string GetUDASFromTV(string CompanyCode, string idDespacho, string TVConnectionString)
        {
            string xmlDataTable = "";        
            string userId="";
            DataTable dtUsdaLabels = new DataTable();
            SqlCommand sqlComando = new SqlCommand();
            SqlConnection sqlCon = new SqlConnection(TVConnectionString);
            SqlDataAdapter sqAdaptador = new SqlDataAdapter();
            sqlCon.Open();
            sqlComando.Connection = sqlCon;
            sqlComando.CommandTimeout = 600;
            try
            {

                if (userId == "")
                    userId = GetUserTV(CompanyCode, TVConnectionString);

                sqlComando.Parameters.Clear();
                StringBuilder strBuilder = new StringBuilder("");
                StringWriter stWriter = new StringWriter(strBuilder);
                sqlComando.CommandType = CommandType.StoredProcedure;
                sqlComando.CommandText = "GetUSDALabels";

                DbParameter parameterUserid = sqlComando.CreateParameter();
                parameterUserid.ParameterName = "@UserId";
                parameterUserid.DbType = DbType.String;
                parameterUserid.Value = userId;
                DbParameter parameterCompanyCode = sqlComando.CreateParameter();
                parameterCompanyCode.ParameterName = "@IdOrdenDespacho";
                parameterCompanyCode.DbType = DbType.Int64;
                // The id arrives as text and is converted to a 64-bit value. Non-numeric or empty
                // text throws FormatException, and a value beyond the Int64 range throws
                // OverflowException; both are wrapped by the catch.
                parameterCompanyCode.Value = Convert.ToInt64(idDespacho.ToString());
                DbParameter parameterFarm = sqlComando.CreateParameter();
                parameterFarm.ParameterName = "@Farm";
                parameterFarm.DbType = DbType.String;
                parameterFarm.Value = CompanyCode;

                sqlComando.Parameters.Add(parameterUserid);
                sqlComando.Parameters.Add(parameterCompanyCode);
                sqlComando.Parameters.Add(parameterFarm);

                sqAdaptador.SelectCommand = sqlComando;
                // Filling a DataTable keeps only the first result set of the procedure.
                sqAdaptador.Fill(dtUsdaLabels);

                dtUsdaLabels.TableName = "dtUsdaLabelsFromTV";
                
                StringWriter sw = new StringWriter();
                dtUsdaLabels.WriteXml(sw, XmlWriteMode.WriteSchema);
                xmlDataTable = sw.ToString();
                sw.Flush();
                

            }
            catch (Exception ex)
            {
                throw new Exception(ex.Message.Trim());
            }
            finally
            {
                sqlCon.Close();
                sqlComando.Dispose();
            }
            return xmlDataTable;
        }
        
        /// <summary>
        /// Sends the caller's table as XML to GetShipmentOrders on the ConnectionString database
        /// and returns what the procedure selects. With no rows, the procedure is not called and an
        /// empty table comes back.
        /// </summary>
        public DataTable GetShipmentOrdersFromWF(DataTable dtCylaFenShipmentOrders)
        {
            DataTable dtShipmentOrdersFromWF = new DataTable();
            DBManagerShipping dbManager = new DBManagerShipping(this.ConnectionString);
            SqlCommand sqlComando = new SqlCommand();
            SqlDataAdapter sqAdaptador = new SqlDataAdapter();
            SqlConnection sqlCon = new SqlConnection(this.ConnectionString);
            sqlCon.Open();
            sqlComando.Connection = sqlCon;
            sqlComando.CommandTimeout = 600;

            // This changes the caller's table. Every column is written as an attribute, so each
            // row becomes a single element named after the table, with one attribute per column.
            // The change runs before the row check, so even an empty table is altered.
            foreach (DataColumn dc in dtCylaFenShipmentOrders.Columns)
            {
                dc.ColumnMapping = MappingType.Attribute;
            }

            try
            {
                if (dtCylaFenShipmentOrders.Rows.Count > 0)
                {
                    sqlComando.Parameters.Clear();

                    StringBuilder strBuilder = new StringBuilder("");
                    StringWriter stWriter = new StringWriter(strBuilder);
                    dtCylaFenShipmentOrders.WriteXml(stWriter, XmlWriteMode.WriteSchema);

                    sqlComando.CommandType = CommandType.StoredProcedure;
                    sqlComando.CommandText = "GetShipmentOrders";

                    DbParameter parameterdataset = sqlComando.CreateParameter();
                    parameterdataset.ParameterName = "@dataset";
                    parameterdataset.DbType = DbType.String;
                    // WriteXml uses DocumentElement as the root for a table outside a DataSet. For
                    // a table that belongs to a DataSet, the root is the DataSet name, which is
                    // NewDataSet by default. The Replace makes the default-named case arrive with
                    // a DocumentElement root as well; any other DataSet name is left as it is.
                    // DbType.String sends the XML as text.
                    parameterdataset.Value = strBuilder.ToString().Replace("<NewDataSet>", "<DocumentElement>").Replace("</NewDataSet>", "</DocumentElement>"); 
                    sqlComando.Parameters.Add(parameterdataset);

                    sqAdaptador.SelectCommand = sqlComando;
                    sqAdaptador.Fill(dtShipmentOrdersFromWF);
                }
            }
            catch (Exception ex)
            {
                throw new Exception(ex.Message.Trim());
            }
            finally
            {
                sqlCon.Close();
                sqlComando.Dispose();
            }

            return dtShipmentOrdersFromWF;
        }

        /// <summary>
        /// Makes the same GetOrdersShipmentFromTV call as GetRealShipmentSerialsFromTV, but with
        /// the caller's userId. The filled DataSet is returned as it is, with tables named Table,
        /// Table1 and so on.
        /// </summary>
        public DataSet GetRealShipmentFromTV(string CompanyCode, DateTime ShipmentDate, string ShipmentName, string TVConnectionString, string userId)
        {
            DataSet dsShipmentOrdersFromWF = new DataSet();
            DBManagerShipping dbManager = new DBManagerShipping(this.ConnectionString);
            SqlCommand sqlComando = new SqlCommand();
            SqlConnection sqlCon = new SqlConnection(TVConnectionString);
            SqlDataAdapter sqAdaptador = new SqlDataAdapter();
            sqlCon.Open();
            sqlComando.Connection = sqlCon;
            sqlComando.CommandTimeout = 600;

            

            try
            {
                sqlComando.Parameters.Clear();
                StringBuilder strBuilder = new StringBuilder("");
                StringWriter stWriter = new StringWriter(strBuilder);
                sqlComando.CommandType = CommandType.StoredProcedure;
                sqlComando.CommandText = "GetOrdersShipmentFromTV";

                DbParameter parameterUserid = sqlComando.CreateParameter();
                parameterUserid.ParameterName = "@UserId";
                parameterUserid.DbType = DbType.String;
                parameterUserid.Value = userId;
                DbParameter parameterCompanyCode = sqlComando.CreateParameter();
                parameterCompanyCode.ParameterName = "@Farm";
                parameterCompanyCode.DbType = DbType.String;
                parameterCompanyCode.Value = CompanyCode;
                DbParameter parameterShipmentDate = sqlComando.CreateParameter();
                parameterShipmentDate.ParameterName = "@FlightDate";
                parameterShipmentDate.DbType = DbType.Date;
                parameterShipmentDate.Value = ShipmentDate;
                
                sqlComando.Parameters.Add(parameterUserid);
                sqlComando.Parameters.Add(parameterCompanyCode);
                sqlComando.Parameters.Add(parameterShipmentDate);

                sqAdaptador.SelectCommand = sqlComando;
                sqAdaptador.Fill(dsShipmentOrdersFromWF);

            }
            catch (Exception ex)
            {
                throw new Exception(ex.Message.Trim());
            }
            finally
            {
                sqlCon.Close();
                sqlComando.Dispose();
            }

            return dsShipmentOrdersFromWF;
        }

        /// <summary>
        /// Guarda en WF las órdenes, líneas y series del embarque real de TV.
        /// </summary>
        /// <param name="dtsShipmentOrdersFromTV"></param>
        /// <returns></returns>
        public DataSet SaveRealShipmentOrdersFromTV(DataSet dtsShipmentOrdersFromTV)
        {
            // The shift is the hour part of the local UTC offset without its sign, plus one when
            // daylight time is in effect now. GetUtcOffset already includes daylight time. At
            // UTC-5 this gives 5 in winter, and 4 plus 1, also 5, in summer; at UTC+1 it gives 1
            // in winter and 2 plus 1, which is 3, in summer. Minutes are dropped, so UTC+5:30
            // gives 5. Both checks use the current moment, not the row dates.
            TimeZone tz = TimeZone.CurrentTimeZone;
            TimeSpan diferenciaHoraria = tz.GetUtcOffset(DateTime.Now);
            int betweenTimes = 0;
            if (diferenciaHoraria.Hours < 0)
                betweenTimes = diferenciaHoraria.Hours * -1;
            else
                betweenTimes = diferenciaHoraria.Hours;
            if (tz.IsDaylightSavingTime(DateTime.Now))
                betweenTimes = betweenTimes + 1;
            // Each date is parsed from its text with the current culture and moved forward. A
            // DBNull gives an empty string, and DateTime.Parse then throws FormatException; this
            // runs outside the try, so the exception reaches the caller unwrapped.
            foreach (DataRow row in dtsShipmentOrdersFromTV.Tables[0].Rows)
                row["FechaVuelo"] = DateTime.Parse(row["FechaVuelo"].ToString()).AddHours(betweenTimes);

            foreach (DataRow row in dtsShipmentOrdersFromTV.Tables[1].Rows)
            {
                row["DueDate"] = DateTime.Parse(row["DueDate"].ToString()).AddHours(betweenTimes);
                row["FechaVuelo"] = DateTime.Parse(row["FechaVuelo"].ToString()).AddHours(betweenTimes);
            }

            foreach (DataRow row in dtsShipmentOrdersFromTV.Tables[2].Rows)
            {
                row["DueDate"] = DateTime.Parse(row["DueDate"].ToString()).AddHours(betweenTimes);
                row["FechaVuelo"] = DateTime.Parse(row["FechaVuelo"].ToString()).AddHours(betweenTimes);
            }
            DataTable dtShipmentOrdersDataset = new DataTable();
            DataTable dtShipmentOrdersLinesDataset = new DataTable();
            DataTable dtShipmentOrdersLinesSerialsDataset = new DataTable();
            DataSet dsCylaFenShipmentOrders = new DataSet();
            
            // The names set here become the row element names in the XML that each table writes.
            dtShipmentOrdersDataset = dtsShipmentOrdersFromTV.Tables[0];
            dtShipmentOrdersDataset.TableName = "ShipmentOrdersDataset";
            dtShipmentOrdersLinesDataset = dtsShipmentOrdersFromTV.Tables[1];
            dtShipmentOrdersLinesDataset.TableName = "ShipmentOrdersLinesDataset";
            dtShipmentOrdersLinesSerialsDataset = dtsShipmentOrdersFromTV.Tables[2];
            dtShipmentOrdersLinesSerialsDataset.TableName = "ShipmentOrdersLinesSerialsDataset";

            foreach (DataColumn dc in dtShipmentOrdersDataset.Columns)
            {
                dc.ColumnMapping = MappingType.Attribute;
            }

            foreach (DataColumn dc in dtShipmentOrdersLinesDataset.Columns)
            {
                dc.ColumnMapping = MappingType.Attribute;
            }

            foreach (DataColumn dc in dtShipmentOrdersLinesSerialsDataset.Columns)
            {
                dc.ColumnMapping = MappingType.Attribute;
            }

            SqlCommand sqlComando = new SqlCommand();
            SqlConnection sqlCon = new SqlConnection(this.ConnectionString);
            SqlDataAdapter sqAdaptador = new SqlDataAdapter();
            sqlCon.Open();
            sqlComando.Connection = sqlCon;
            sqlComando.CommandTimeout = 600;

            try
            {
                sqlComando.Parameters.Clear();
                sqlComando.CommandType = CommandType.StoredProcedure;
                sqlComando.CommandText = "SaveWFSerialNumberLinesFromTV";

                StringBuilder strBuilder = new StringBuilder("");
                StringWriter stWriter = new StringWriter(strBuilder);
                // Each table still belongs to the caller's DataSet, so its XML root is that
                // DataSet's name. The Replace turns only the default NewDataSet root into
                // DocumentElement.
                dtShipmentOrdersDataset.WriteXml(stWriter, XmlWriteMode.WriteSchema);

                DbParameter parameterdataset4 = sqlComando.CreateParameter();
                parameterdataset4.ParameterName = "@ShipmentOrdersDataset";
                parameterdataset4.DbType = DbType.String;
                parameterdataset4.Value = strBuilder.ToString().Replace("<NewDataSet>", "<DocumentElement>").Replace("</NewDataSet>", "</DocumentElement>");
                sqlComando.Parameters.Add(parameterdataset4);

                StringBuilder strBuilder1 = new StringBuilder("");
                StringWriter stWriter1 = new StringWriter(strBuilder1);
                dtShipmentOrdersLinesDataset.WriteXml(stWriter1, XmlWriteMode.WriteSchema);

                DbParameter parameterdataset5 = sqlComando.CreateParameter();
                parameterdataset5.ParameterName = "@ShipmentOrdersLinesDataset";
                parameterdataset5.DbType = DbType.String;
                parameterdataset5.Value = strBuilder1.ToString().Replace("<NewDataSet>", "<DocumentElement>").Replace("</NewDataSet>", "</DocumentElement>");
                sqlComando.Parameters.Add(parameterdataset5);

                StringBuilder strBuilder2 = new StringBuilder("");
                StringWriter stWriter2 = new StringWriter(strBuilder2);
                dtShipmentOrdersLinesSerialsDataset.WriteXml(stWriter2, XmlWriteMode.WriteSchema);

                DbParameter parameterdataset6 = sqlComando.CreateParameter();
                parameterdataset6.ParameterName = "@ShipmentOrdersLinesSerialsDataset";
                parameterdataset6.DbType = DbType.String;
                parameterdataset6.Value = strBuilder2.ToString().Replace("<NewDataSet>", "<DocumentElement>").Replace("</NewDataSet>", "</DocumentElement>");
                sqlComando.Parameters.Add(parameterdataset6);

                sqAdaptador.SelectCommand = sqlComando;
                // The three XML texts go as string parameters. Whatever result sets the procedure
                // selects are returned as the tables of a new DataSet.
                sqAdaptador.Fill(dsCylaFenShipmentOrders);

            }
            catch (Exception ex)
            {
                throw new Exception(ex.Message.Trim());
            }
            finally
            {
                sqlCon.Close();
                sqlComando.Dispose();
            }

            return dsCylaFenShipmentOrders;
        }


        /// <summary>
        /// Obtiene los datos de la etiqueta USDA de una orden de despacho.
        /// </summary>
        /// <param name="userId"></param>
        /// <param name="idDespacho"></param>
        /// <param name="companyCode"></param>
        /// <param name="TVConnectionString"></param>
        /// <returns></returns>
        public DataTable GetUsdaLabels(string userId, int idDespacho, string companyCode, string TVConnectionString)
        {
            DataTable dtUsdaLabelsResult = new DataTable();
            SqlCommand sqlComando = new SqlCommand();
            SqlConnection sqlCon = new SqlConnection(TVConnectionString);
            SqlDataAdapter sqAdaptador = new SqlDataAdapter();
            sqlCon.Open();
            sqlComando.Connection = sqlCon;
            sqlComando.CommandTimeout = 600;

            try
            {
                sqlComando.Parameters.Clear();
                StringBuilder strBuilder = new StringBuilder("");
                StringWriter stWriter = new StringWriter(strBuilder);
                sqlComando.CommandType = CommandType.StoredProcedure;
                sqlComando.CommandText = "GetUSDALabels";

                DbParameter parameterUserid = sqlComando.CreateParameter();
                parameterUserid.ParameterName = "@UserId";
                parameterUserid.DbType = DbType.String;
                parameterUserid.Value = userId;
                DbParameter parameterCompanyCode = sqlComando.CreateParameter();
                parameterCompanyCode.ParameterName = "@IdOrdenDespacho";
                parameterCompanyCode.DbType = DbType.Int32;
                parameterCompanyCode.Value = idDespacho;
                DbParameter parameterFarm = sqlComando.CreateParameter();
                parameterFarm.ParameterName = "@Farm";
                parameterFarm.DbType = DbType.String;
                parameterFarm.Value = companyCode;
                
                sqlComando.Parameters.Add(parameterUserid);
                sqlComando.Parameters.Add(parameterCompanyCode);
                sqlComando.Parameters.Add(parameterFarm);

                sqAdaptador.SelectCommand = sqlComando;
                sqAdaptador.Fill(dtUsdaLabelsResult);

            }
            catch (Exception ex)
            {
                throw new Exception(ex.Message.Trim());
            }
            finally
            {
                sqlCon.Close();
                sqlComando.Dispose();
            }
            return dtUsdaLabelsResult;
        }
    }
}
