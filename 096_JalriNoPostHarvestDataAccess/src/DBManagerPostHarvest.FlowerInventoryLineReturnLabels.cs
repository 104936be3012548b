/*
 * Builds the printable label text for the boxes of one flower inventory return line, and records
 * every printed box in the database through the caller's SqlCommand.
 * GetPrintLabelFlowerInventoryLineReturn first checks through validateBoxesToPrint that the
 * requested count fits the boxes not yet printed. It then reads the inventory settings and the
 * return type row, and derives the label fields from the line's products. For each box it saves an
 * inventory item and its link, inserts a tblFlowersInventory row when ReturnInboundMode is 0, and
 * fills the template. After the loop it writes back the counters and increments the printed and
 * received totals on the shared command. The other helpers read generations and facilities,
 * serialize a DataTable to XML, and call a delete stored procedure.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.IO;
using System.Linq;
using System.Text;
using JalriNo.BusinessEntities;
using JalriNo.Common.BusinessEntities;
using JalriNo.Common.DataAccess;
using JalriNo.DataAccess;
using JalriNo.Enums;
using JalriNo.Flowers.BusinessEntities;
using JalriNo.Flowers.DataAccess;
using JalriNo.General.BusinessEntities;
using JalriNo.Hardgoods.DataAccess;
using JalriNo.Localization;
using JalriNo.PostHarvest.BusinessEntities;
using JalriNo.SupplyChain.BusinessEntities;
using JalriNo.SupplyChain.DataAccess;
using JalriNo.Tools;

namespace JalriNo.PostHarvest.DataAccess
{
    public partial class DBManagerPostHarvest : DBManagerCommon
    {
        /// <summary>
        /// Metodo que ingresa el flower inventory line Return
        /// </summary>
        /// <param name="flowerInventoryLineReturn">Linea de retorno de flores</param>
        /// <param name="scriptTemplate">script de la etiqueta por defecto</param>
        /// <param name="companyId">id de la compañia</param>
        /// <param name="userName">id de la usuario</param>
        /// <param name="zoneId">id de la zona de retono</param>
        /// <param name="command">comand para ligar todo en una trasaccion</param>
        /// <returns></returns>
        public string GetPrintLabelFlowerInventoryLineReturn(FlowerInventoryLineReturn flowerInventoryLineReturn, string scriptTemplate, int companyId, string userName, int zoneId, SqlCommand command)
        {
            // Collects one filled template per box. It is returned empty when validation fails,
            // and in that case nothing is saved.
            StringBuilder result = new StringBuilder(string.Empty);
            string Script = string.Empty;

            // Continues only when ToPrint does not exceed Boxes minus BoxesPrinted. Example: with
            // Boxes 10 and BoxesPrinted 7, a ToPrint of 3 passes and a ToPrint of 4 returns an
            // empty string.
            if (this.validateBoxesToPrint(flowerInventoryLineReturn, command))
            {
                string sqlText = string.Empty;
                DataRow dataRowFlowerReturnType;
                DataRow dataRow;
                DBManagerSettings dbManagerSettings = new DBManagerSettings(this.connectionString);
                DBManagerProcurement dbManagerProcurement = new DBManagerProcurement(this.connectionString);
                DBManagerFlowers dbManagerFlowers = new DBManagerFlowers(this.connectionString);
                // The settings and procurement calls below receive the same command, so they run
                // on its connection together with the inserts and updates in this method.
                dataRow = dbManagerSettings.GetInventorySettings(command);
                dataRowFlowerReturnType = this.GetFlowerInventoryReturnType(flowerInventoryLineReturn.Id, command);
                InventoryItem inventoryItem;
                PurchaseOrderInventoryItem purchaseOrderInventoryItem;
                // Both running counters are advanced locally for each box and written back only
                // once, after the loop.
                int flowersInventoryBoxId = int.Parse(dataRow["FlowersInventoryBoxId"].ToString());
                int boxIdentifierCounter = (int)Cast(dataRow["BoxIdentifierCounter"], TypeCode.Int32);
                string boxIdentifierFormat = (string)Cast(dataRow["BoxIdentifierFormat"], TypeCode.String);
                int boxIdentifierMaxValue = (int)Cast(dataRow["BoxIdentifierMaxValue"], TypeCode.Int32);
                // When this value is 0, each printed box is also inserted into tblFlowersInventory
                // and counted as received. Any other value only saves the items and prints.
                int returnInboundMode = (int)Cast(dataRow["ReturnInboundMode"], TypeCode.Int32);

                string Grade = string.Empty;
                string ColorCode = string.Empty;
                string FlowerCode = string.Empty;
                string Variety = string.Empty;
                string Length = string.Empty;
                string StemsPerBunch = string.Empty;
                int BunchesPerBox = 0;
                string TotalStems = string.Empty;
                // The return type row supplies the label caption and the planned return date. That
                // date fills the ingress fields and is the base of the expiry calculation.
                string flowerInventoryReturnType = (string)Cast(dataRowFlowerReturnType["DisplayName"], TypeCode.String);
                DateTime dateIngress = (DateTime)Cast(dataRowFlowerReturnType["PlannedReturnDate"], TypeCode.DateTime);
                // Marker for "no expiry". The expiry fields are left blank when dateExperiation
                // still equals defaulDate by short date string.
                DateTime dateExperiation = Convert.ToDateTime("1/1/1111");
                DateTime defaulDate = Convert.ToDateTime("1/1/1111");
                string companyCode = string.Empty;

                // Both codes are passed unchanged to the two integration code lookups below.
                string inventoryModeMaxDay = "GR";

                string inventoryModeCode = "EVRIZO";
                ThinFlower flower = new ThinFlower();

                companyCode = (string)GetScalar("SELECT Code FROM tblCompanies WHERE CompanyId =" + companyId);

                // A line without a length prints an empty Length field.
                Length = (!flowerInventoryLineReturn.Length.HasValue) ? "" : flowerInventoryLineReturn.Length.ToString();

                // With more than one product the label shows generic text and the sum of bunches.
                // For example, products with 5 and 7 bunches give 12. The stem, flower code and
                // expiry fields stay blank because no expiry is computed.
                if (flowerInventoryLineReturn.FlowersInventoryLineReturnsProducts.Count > 1)
                {
                    Grade = "Varios";
                    ColorCode = "Varios";
                    Variety = "Varias";
                    StemsPerBunch = "";
                    BunchesPerBox = flowerInventoryLineReturn.FlowersInventoryLineReturnsProducts.Select(flowerInventoryLineReturnsProduct => flowerInventoryLineReturnsProduct.Bunches).Sum();
                    TotalStems = "";
                }
                else
                {
                    // An id of -1 is treated as no grade, which leaves the field blank. The same
                    // rule applies to the variety below.
                    Grade = (flowerInventoryLineReturn.FlowersInventoryLineReturnsProducts[0].Flower.Grade.Id == -1) ? "" : flowerInventoryLineReturn.FlowersInventoryLineReturnsProducts[0].Flower.Grade.Name;
                    flower = flowerInventoryLineReturn.FlowersInventoryLineReturnsProducts[0].Flower;
                    // The new-product-model lookup is tried first, and the type-and-color lookup
                    // is used only when it returns null. If both return null, ColorCode and
                    // FlowerCode stay empty.
                    string integrationCode = dbManagerFlowers.GetFlowerIntegrationCodeForNewProductModel(inventoryModeMaxDay, inventoryModeCode, flower);
                    if (integrationCode == null)
                    {
                        integrationCode = dbManagerFlowers.GetFlowerIntegrationCodeByTypeAndColor(inventoryModeMaxDay, inventoryModeCode, flower);
                    }

                    if (integrationCode != null)
                    {
                        // The last two characters become the color code and the first two the
                        // flower code, so the integration code needs at least two characters.
                        ColorCode = integrationCode.Substring(integrationCode.Length - 2, 2);
                        FlowerCode = integrationCode.Substring(0, 2);
                    }

                    Variety = (flowerInventoryLineReturn.FlowersInventoryLineReturnsProducts[0].Flower.Variety.Id == -1) ? "" : flowerInventoryLineReturn.FlowersInventoryLineReturnsProducts[0].Flower.Variety.Name;
                    StemsPerBunch = flowerInventoryLineReturn.FlowersInventoryLineReturnsProducts[0].Stems.ToString();
                    BunchesPerBox = flowerInventoryLineReturn.FlowersInventoryLineReturnsProducts[0].Bunches;
                    // Total stems are stems per bunch times bunches, for example 25 × 10 = 250.
                    TotalStems = (flowerInventoryLineReturn.FlowersInventoryLineReturnsProducts[0].Stems * BunchesPerBox).ToString();
                    string returnTypeName = (string)Cast(dataRowFlowerReturnType["Name"], TypeCode.String);
                    string columnMaxDay = string.Empty;

                    // A return type named exactly "Guarde" uses MaxInventoryDays. Every other name
                    // uses MaxRotationDays.
                    if (returnTypeName == "Guarde")
                    {
                        columnMaxDay = "MaxInventoryDays";
                    }
                    else
                    {
                        columnMaxDay = "MaxRotationDays";
                    }

                    // Returns the planned return date plus the chosen number of days, or the
                    // marker date when no day count is found.
                    dateExperiation = CaculateFlowerInventoryExperationDate(flowerInventoryLineReturn.FlowersInventoryLineReturnsProducts[0].Flower, columnMaxDay, dateIngress, command);
                }

                // A ToPrint of zero or less skips both the loop and the write-backs below.
                for (int i = 0; i < flowerInventoryLineReturn.ToPrint; i++)
                {
                    inventoryItem = new InventoryItem();
                    inventoryItem.Pack = BunchesPerBox;
                    inventoryItem.ContainerCode = flowerInventoryLineReturn.BoxCode;
                    // The counter is advanced before use and wraps to 1 once it passes the
                    // maximum. Example: counter 9999 with max 9999 becomes 10000, then 1.
                    boxIdentifierCounter++;

                    if (boxIdentifierCounter > boxIdentifierMaxValue)
                    {
                        boxIdentifierCounter = 1;
                    }

                    // BoxIdentifierFormat is applied as a numeric format string. For example,
                    // "00000" turns 42 into "00042".
                    inventoryItem.Identifier = boxIdentifierCounter.ToString(boxIdentifierFormat.ToString());

                    // The returned item carries the InventoryItemId that links it to the return
                    // line and to the inventory row.
                    inventoryItem = dbManagerProcurement.SaveInventoryItem(inventoryItem, ref command);
                    purchaseOrderInventoryItem = new PurchaseOrderInventoryItem();
                    purchaseOrderInventoryItem.InventoryItemId = inventoryItem.InventoryItemId;
                    // The link points to the return line through POLineId, with the return-line
                    // module id as POTypeId and no shipment line.
                    purchaseOrderInventoryItem.POLineId = flowerInventoryLineReturn.Id;
                    purchaseOrderInventoryItem.POTypeId = (int)ModuleIds.FlowerInventoryLineReturn;
                    purchaseOrderInventoryItem.FlowerOrderShipmentLineId = -1;
                    dbManagerProcurement.SavePurchaseOrderIventoryItem(purchaseOrderInventoryItem, ref command);

                    if (returnInboundMode == 0)
                    {
                        // Box ids continue sequentially from the settings value, and the last one
                        // used is saved after the loop.
                        flowersInventoryBoxId++;
                        // Insert into Inventory (FlowersInventory table)
                        sqlText = "INSERT INTO tblFlowersInventory (BoxId, CompanyId, POLineId, BoxType, Pack, ZoneId, StatusId, DateCreated, InventoryItemId, InPhysicalInventory, ApprovedBy  ) VALUES (";
                        sqlText += flowersInventoryBoxId.ToString() + ", " + companyId.ToString() + ", " + flowerInventoryLineReturn.Id + ", " + Convert.ToString((int)ModuleIds.FlowerInventoryLineReturn) + ", " + BunchesPerBox.ToString() + ", ";
                        sqlText += zoneId.ToString() + ", " + Convert.ToString((int)FlowerInventoryStatuses.OnInventory) + ", dbo.GetDateApplyingOffsetTimeZone(GetUTCDate()), '" + inventoryItem.InventoryItemId.ToString() + "', 1, @ApprovedBy)";
                        command.CommandText = sqlText;
                        // Parameters are cleared before and after, so @ApprovedBy does not carry
                        // over into later statements on the shared command. A null userName is
                        // stored as an empty string.
                        command.Parameters.Clear();
                        command.Parameters.AddWithValue("@ApprovedBy", userName ?? string.Empty);
                        command.ExecuteNonQuery();
                        command.Parameters.Clear();
                    }

                    // Each box starts from a fresh copy of the template. Replace substitutes every
                    // occurrence of a placeholder, ignores placeholders that are absent, and is
                    // case-sensitive (for example "<monthIngress>").
                    Script = scriptTemplate;
                    Script = Script.Replace("<CompanyCode>", companyCode.Trim());
                    Script = Script.Replace("<FlowerInventoryReturnType>", flowerInventoryReturnType);
                    Script = Script.Replace("<Grade>", Grade);
                    Script = Script.Replace("<ColorCode>", ColorCode);
                    Script = Script.Replace("<StemsPerBunch>", StemsPerBunch.ToString());
                    Script = Script.Replace("<BunchesPerBox>", BunchesPerBox.ToString());
                    Script = Script.Replace("<TotalStems>", TotalStems.ToString());
                    Script = Script.Replace("<BoxId>", inventoryItem.Identifier.ToString());
                    Script = Script.Replace("<Variety>", Variety);
                    Script = Script.Replace("<YearIngress>", dateIngress.Year.ToString());
                    Script = Script.Replace("<DayIngress>", dateIngress.Day.ToString());
                    // "MMM" gives the abbreviated month name of the current culture.
                    Script = Script.Replace("<monthIngress>", dateIngress.ToString("MMM"));
                    // Each expiry part is blank while the expiry still equals the marker date,
                    // which covers lines with several products and flowers with no day count.
                    Script = Script.Replace("<YearExpiry>", ((dateExperiation.ToShortDateString() == defaulDate.ToShortDateString()) ? "" : dateExperiation.Year.ToString()));
                    Script = Script.Replace("<DayExpiry>", ((dateExperiation.ToShortDateString() == defaulDate.ToShortDateString()) ? "" : dateExperiation.Day.ToString()));
                    Script = Script.Replace("<monthExpiry>", ((dateExperiation.ToShortDateString() == defaulDate.ToShortDateString()) ? "" : dateExperiation.ToString("MMM")));
                    Script = Script.Replace("<Length>", Length);
                    Script = Script.Replace("<FlowerCode>", FlowerCode);

                    result.Append(Script);
                }

                // The final counter values are stored once, so the next call continues from the
                // last box printed here.
                if (flowerInventoryLineReturn.ToPrint > 0)
                {
                    DBManagerSettings.UpdateInventoryBoxIdentifierCounter(boxIdentifierCounter, ref command);
                    // Adding ToPrint to BoxesPrinted shrinks the remaining count that
                    // validateBoxesToPrint allows on the next call.
                    UpdateFlowerInventoryLineReturnBoxesPrinted(flowerInventoryLineReturn.Id, flowerInventoryLineReturn.ToPrint, command);

                    if (returnInboundMode == 0)
                    {
                        dbManagerSettings.UpdateInventoryFlowersInventoryBoxId(flowersInventoryBoxId, ref command);
                        // In mode 0 the boxes were already inserted into inventory, so they also
                        // count as received.
                        UpdateFlowerInventoryLineReturnBoxesReceived(flowerInventoryLineReturn.Id, flowerInventoryLineReturn.ToPrint, command);
                    }
                }
            }

            return result.ToString();
        }


        /// <summary>
        /// Metodo que valida que existan cajas para imprimir
        /// </summary>
        /// <param name="flowerInventoryLineReturn">Linea de retorno de flores</param>
        /// <returns></returns>
        private bool validateBoxesToPrint(FlowerInventoryLineReturn flowerInventoryLineReturn, SqlCommand command = null)
        {
            // The result is true only when ToPrint fits the remaining boxes. A missing row or a
            // NULL counts as 0 remaining, so any positive ToPrint fails, while a ToPrint of 0
            // passes.
            bool missingBoxesState = false;
            string SQLText = string.Empty;
            int missingBoxes = 0;

            // Runs on the caller's command, so the read sees the same connection that the later
            // updates use.
            SQLText = "SELECT (Boxes - BoxesPrinted) AS MissingBoxes FROM tblFlowersInventoryLineReturns WHERE FlowerInventoryLineReturnId = " + flowerInventoryLineReturn.Id.ToString();
            command.CommandText = SQLText;
            object cRes = command.ExecuteScalar();
            if (cRes != null && cRes != DBNull.Value)
                missingBoxes = Convert.ToInt32(cRes);

            // Equal counts pass: 3 remaining and 3 to print is allowed.
            if (missingBoxes - flowerInventoryLineReturn.ToPrint >= 0)
            {
                missingBoxesState = true;
            }

            return missingBoxesState;
        }

        /// <summary>
        /// Metodo para calcular la fecha de vencimiento de las cajas en retorno de inventario
        /// </summary>
        /// <param name="flower">flor</param>
        /// <param name="columnMaxDay">metodo de maximo de dias</param>
        /// <param name="plannedReturnDate">fecha de planificacion de retorno</param>
        /// <param name="sqlCommand">sql command transaction</param>
        /// <returns></returns>
        private DateTime CaculateFlowerInventoryExperationDate(Flower flower, string columnMaxDay, DateTime plannedReturnDate, SqlCommand sqlCommand = null)
        {
            string sqlText = string.Empty;
            int maxDays = 0;
            // Returned unchanged when no day count is found; it matches the caller's defaulDate
            // marker.
            DateTime expirationDate = Convert.ToDateTime("1/1/1111");
            columnMaxDay = columnMaxDay.Trim();
            SqlCommand command = null;

            // Uses the caller's command when one is given; otherwise opens a new connection from
            // ConnString.
            if (sqlCommand != null)
            {
                command = sqlCommand;
            }
            else
            {
                command = new SqlCommand();
                command.Connection = new SqlConnection(ConnString);
                command.Connection.Open();
            }

            // With a variety, the value comes from the row matching type, primary color and
            // variety. Without one, the smallest value across the type applies. For example, days
            // of 7 and 10 give 7.
            if (flower.Variety.Id != -1)
            {
                sqlText = "SELECT " + columnMaxDay + " FROM qryFlowers";
                sqlText += " WHERE TypeId = " + flower.Type.Id + " AND PrimaryColorId = " + flower.Color.Id + " AND FlowerId = " + flower.Variety.Id;
            }
            else
            {
                // The alias keeps the result named after the column, as in the variety query.
                sqlText = "SELECT MIN(" + columnMaxDay + ") AS " + columnMaxDay + " FROM qryFlowers";
                sqlText += " WHERE TypeId = " + flower.Type.Id.ToString();
            }

            command.CommandText = sqlText;
            object cRes = command.ExecuteScalar();
            // A NULL or an empty result keeps the marker date. Otherwise the planned date is moved
            // by the day count; for example, 7 days after the planned date.
            if (cRes != null && cRes != DBNull.Value)
            {
                maxDays = Convert.ToInt32(cRes);
                expirationDate = plannedReturnDate;
                expirationDate = expirationDate.AddDays(maxDays);
            }
            return expirationDate;
        }

        /// <summary>
        /// update return lineas en retorno de inventario tabla: tblFlowersInventoryLineReturns
        /// </summary>
        /// <param name="flowerInventoryLineReturnId">Id de linea de retorno de inventario de flores</param>
        /// <param name="boxesPrinted">cajas a ser impresas</param>
        /// <param name="sqlCommand">transaccion sql command</param>
        public void UpdateFlowerInventoryLineReturnBoxesPrinted(int flowerInventoryLineReturnId, int boxesPrinted, SqlCommand sqlCommand = null)
        {
            string sqlText = "";
            // Adds to the stored value rather than overwriting it, so repeated print runs
            // accumulate. Runs on the given command, which must not be null.
            sqlText = "UPDATE tblFlowersInventoryLineReturns SET BoxesPrinted = (BoxesPrinted + " + boxesPrinted.ToString() + ")";
            sqlText += " WHERE FlowerInventoryLineReturnId = " + flowerInventoryLineReturnId.ToString();
            try
            {
                sqlCommand.CommandText = sqlText;
                sqlCommand.ExecuteNonQuery();
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        /// <summary>
        /// update return lineas en retorno de inventario tabla: tblFlowersInventoryLineReturns
        /// </summary>
        /// <param name="flowerInventoryLineReturnId">Id de linea de retorno de inventario de flores</param>
        /// <param name="boxesReceived">cajas recividas por retorno de bodega </param>
        /// <param name="sqlCommand">transaccion sql command</param>
        public void UpdateFlowerInventoryLineReturnBoxesReceived(int flowerInventoryLineReturnId, int boxesReceived, SqlCommand sqlCommand = null)
        {
            string sqlText = "";
            // Adds to BoxesReceived in the same way, on the given command, which must not be null.
            sqlText = "UPDATE tblFlowersInventoryLineReturns SET BoxesReceived = (BoxesReceived + " + boxesReceived.ToString() + ")";
            sqlText += " WHERE FlowerInventoryLineReturnId = " + flowerInventoryLineReturnId.ToString();
            try
            {
                sqlCommand.CommandText = sqlText;
                sqlCommand.ExecuteNonQuery();
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }


        private DataRow GetFlowerInventoryReturnType(int flowerInventoryLineReturnId, SqlCommand sqlCommand = null)
        {
            // Joins the return line to its return type and returns the first row, or null when no
            // line matches. The caller reads DisplayName, PlannedReturnDate and Name from this
            // row.
            string SQLText = string.Empty;
            DataTable dataTable = new DataTable();
            SQLText = "SELECT PlannedReturnDate, DisplayName, Name FROM tblFlowersInventoryLineReturns";
            SQLText += " INNER JOIN tblFlowersInventoryReturnTypes ON tblFlowersInventoryLineReturns.FlowerInventoryReturnTypeId = tblFlowersInventoryReturnTypes.FlowerInventoryReturnTypeId";
            SQLText += " WHERE FlowerInventoryLineReturnId = " + flowerInventoryLineReturnId.ToString();
            dataTable = this.GetDataTable(SQLText, sqlCommand);
            DataRow dataRow;
            if (dataTable.Rows.Count > 0)
            {
                dataRow = dataTable.Rows[0];
            }
            else
            {
                dataRow = null;
            }
            return dataRow;
        }

        /// <summary>
        /// Metodo para obtener las generaciones en Plant Shipping
        /// </summary>
        /// <returns>Tabla con la generacion a obtener</returns>
        public DataTable GetGenerations()
        {
            // Returns every generation row without a filter.
            string sqlQuery = "SELECT GenerationId,Sequence,GenerationTypeId FROM tblGenerations";
            return base.GetDataTable(sqlQuery);
        }

        /// <summary>
        /// Metodo para obtener las facilidades relacionadas a la granja en la BD
        /// </summary>
        /// <returns>Tabla con la facilidad</returns>
        public DataTable GetFacilitiesFarm()
        {
            // Returns every facility row without a filter.
            string sqlQuery = "SELECT FacilityId,Code,Name FROM tblFacilities";
            return base.GetDataTable(sqlQuery);
        }

        /// <summary>
        /// Metodo para convertir un DataTable a la forma de XML
        /// </summary>
        /// <param name="dtData">datos a convertir a xml</param>
        /// <returns>Estructura XML</returns>
        public StringBuilder ChangeDataTableToXml(DataTable dtData)
        {
            // Modifies the passed table itself: spaces are removed from column names ("Box Id"
            // becomes "BoxId") and each column is written as an XML attribute.
            foreach (DataColumn column in dtData.Columns)
            {
                column.ColumnName = column.ColumnName.Replace(" ", "");
                column.ColumnMapping = MappingType.Attribute;
            }
            StringBuilder XmlData = new StringBuilder("");
            StringWriter writer = new StringWriter(XmlData);
            // WriteSchema puts an inline schema ahead of the data, so the column types can be
            // restored when the XML is read back.
            dtData.WriteXml(writer, XmlWriteMode.WriteSchema);
            return XmlData;
        }

        /// <summary>
        /// Metodo para Eliminar la asociacion de las cantidades de flor (Packages) a sus localizaciones a la BD
        /// </summary>
        /// <param name="PackageId">Id del package que se desea eliminar la asociacion</param>
        /// <returns>retuns un true si elimina el item</returns>
        public bool DeleteFlowerPropagationItemPackages(int PackageId)
        {
            // Returns true only when the stored procedure's result set has at least one row. An
            // exception from the call is rethrown.
            DataTable dt = new DataTable();
            bool regreso = false;
            SqlConnection con = new SqlConnection(ConnString);
            SqlCommand cmd = new SqlCommand();

            con.Open();
            try
            {
                cmd.Connection = con;
                // Allows the procedure up to 300 seconds.
                cmd.CommandTimeout = 300;
                cmd.CommandText = "DeleteFlowerPropagationItemPackages";
                cmd.CommandType = CommandType.StoredProcedure;
                cmd.Parameters.AddWithValue("@PackageId", PackageId);
                SqlDataAdapter da = new SqlDataAdapter(cmd);
                da.Fill(dt);
                if (dt.Rows.Count > 0)
                {
                    regreso = true;
                }
            }
            catch (Exception exc)
            {
                regreso = false;
                throw exc;
            }
            finally
            {
                // The finally block closes and disposes the connection whether or not the fill
                // throws.
                con.Close();
                con.Dispose();
            }
            return regreso;
        }
    }
}
