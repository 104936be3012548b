/*
 * Reads and writes output orders with their lines and adjustments, and reads flower assortment
 * definitions with their items, using SqlCommand and SqlDataReader on ConnString. SaveOutputOrders
 * opens one connection and one transaction and writes the order header. It then passes that same
 * command to InsertOutputOrdersLines and SaveOutputOrderAdjustments, so all writes commit or roll
 * back together, and afterwards reloads the order through GetOutputOrder. Each Get method opens
 * and closes its own connection, and its Load helper maps one reader row to an entity. Those
 * helpers call further Get methods or DBManagerFlowers lookups while the outer reader is still
 * open. An Id of -1 marks an order or adjustment that has not been inserted yet.
 */
using JalriNo.Common.DataAccess;
using JalriNo.DataAccess.Datasets;
using JalriNo.PostHarvest.BusinessEntities;
using JalriNo.Flowers.BusinessEntities;
using JalriNo.Flowers.DataAccess;
using JalriNo.Hardgoods.BusinessEntities;
using JalriNo.SupplyChain.BusinessEntities;
using System;
using JalriNo.Common.BusinessEntities;

namespace JalriNo.PostHarvest.DataAccess
{
    /// <summary>
    /// DataAccess implementation for Postharvest File
    /// </summary>
    public partial class DBManagerPostHarvest : DBManagerCommon
    {

        #region "OutputOrders"

        /// <summary>
        /// Save (Insert/Update) Output Order with its lines and adjustments
        /// </summary>
        /// <param name="outputOrder"></param>
        /// <returns></returns>
        public OutputOrder SaveOutputOrders(OutputOrder outputOrder)
        {

            // SaveOutputOrders owns this command and its connection for the whole save. The
            // helpers receive the command itself, so every statement they run shares this
            // connection and the transaction begun below.
            string SQL = "";
            var myCommand = new System.Data.SqlClient.SqlCommand();
            myCommand.Connection = new System.Data.SqlClient.SqlConnection(ConnString);
            // This is opened before the try, so a connection failure reaches the caller before any
            // id is fetched or any transaction begins.
            myCommand.Connection.Open();
            // This is captured before the insert overwrites outputOrder.Id, so the catch block can
            // still tell a new order from an existing one and restore -1.
            bool _isNewOrder = outputOrder.Id == -1;
            bool _committed = false;
            // This is also captured up front, because SaveOutputOrderAdjustments replaces each -1
            // with a real id; these are the objects the catch block resets. A null adjustment list
            // gives null here, and then there is nothing to reset.
            var _newAdjustments = outputOrder.OutputOrderAdjustments == null ? null : outputOrder.OutputOrderAdjustments.FindAll(a => a.Id == -1);

            try
            {
                //Get next Id
                int _transferId = (int)GetNextID("tblOutputOrders", "OutputOrderId");

                // From here on, every statement run on myCommand belongs to this transaction until
                // Commit or Rollback, including the statements in the two helpers.
                myCommand.Transaction = myCommand.Connection.BeginTransaction();
                myCommand.Parameters.Clear();
                // These nine parameters serve both the INSERT and the UPDATE. ToDbParameterValue
                // sends a null property as DBNull.Value.
                myCommand.Parameters.AddWithValue("@Reference", ToDbParameterValue(outputOrder.Reference));
                myCommand.Parameters.AddWithValue("@CustomerId", ToDbParameterValue(outputOrder.CustomerId));
                myCommand.Parameters.AddWithValue("@EmployeeId", ToDbParameterValue(outputOrder.EmployeeId));
                myCommand.Parameters.AddWithValue("@OutputOrderTypeId", ToDbParameterValue(outputOrder.OutputOrderTypeId));
                myCommand.Parameters.AddWithValue("@OutputDate", ToDbParameterValue(outputOrder.OutputDate));
                myCommand.Parameters.AddWithValue("@CreatedBy", ToDbParameterValue(outputOrder.CreatedBy));
                myCommand.Parameters.AddWithValue("@VoidedBy", ToDbParameterValue(outputOrder.VoidedBy));
                myCommand.Parameters.AddWithValue("@DateVoided", ToDbParameterValue(outputOrder.DateVoided));
                myCommand.Parameters.AddWithValue("@CurrencyCode", ToDbParameterValue(outputOrder.CurrencyCode));

                // -1 marks an order that is not yet in the database; any other id is treated as an
                // existing row to update.
                if (outputOrder.Id == -1)
                {
                    // DateCreated is set by the server through GETDATE(), not taken from the
                    // entity.
                    SQL = " INSERT INTO [dbo].[tblOutputOrders] " +
                          "( [OutputOrderId],[Reference],[CustomerId],[EmployeeId],[OutputOrderTypeId],[OutputDate],[DateCreated],[CreatedBy],[VoidedBy],[DateVoided],[CurrencyCode]) VALUES (" +
                          "@OutputOrderId," +
                          "@Reference," +
                          "@CustomerId," +
                          "@EmployeeId," +
                          "@OutputOrderTypeId," +
                          "@OutputDate," +
                          "GETDATE()" + "," +
                          "@CreatedBy," +
                          "@VoidedBy," +
                          "@DateVoided," +
                         "@CurrencyCode)";

                    // @OutputOrderId is added separately because its value differs by branch: the
                    // fresh id here, the existing id in the update branch.
                    myCommand.Parameters.AddWithValue("@OutputOrderId", _transferId);
                    myCommand.CommandText = SQL;
                    myCommand.ExecuteNonQuery();
                    // This is set only after the insert succeeds, so the lines and adjustments
                    // saved next are linked to the new header id. If a later step fails, the catch
                    // block puts -1 back.
                    outputOrder.Id = _transferId;
                }
                else
                {
                    // Assigning [DateCreated] to itself leaves the creation date untouched. If no
                    // row has this id, the update affects nothing, and the save still goes on to
                    // the lines and adjustments.
                    SQL = "UPDATE tblOutputOrders SET " +
                                    "[Reference] = @Reference" +
                                    ",[CustomerId] = @CustomerId" +
                                    ",[EmployeeId] = @EmployeeId" +
                                    ",[OutputOrderTypeId] = @OutputOrderTypeId" +
                                ",[OutputDate] = @OutputDate" +
                                ",[DateCreated] = [DateCreated]" +
                                ",[CreatedBy] = @CreatedBy" +
                                ", [VoidedBy] = @VoidedBy" +
                                ", [DateVoided] = @DateVoided" +
                                ", [CurrencyCode] = @CurrencyCode" +
                        " WHERE OutputOrderId = @OutputOrderId";

                    myCommand.Parameters.AddWithValue("@OutputOrderId", outputOrder.Id);
                    myCommand.CommandText = SQL;
                    myCommand.ExecuteNonQuery();
                }
                // This clears the header parameters before the command is reused for the line
                // DELETE and the line inserts.
                myCommand.Parameters.Clear();

                //Save Output orders Lines
                outputOrder = InsertOutputOrdersLines(outputOrder, myCommand);
                //Save Output orders Adjustment
                outputOrder.OutputOrderAdjustments =   SaveOutputOrderAdjustments(outputOrder, myCommand);
                // One commit covers header, lines and adjustments. _committed is set right after
                // it, so a failure in the reload below does not attempt to roll back a finished
                // transaction.
                myCommand.Transaction.Commit();
                _committed = true;

                //Reload saved Output order
                outputOrder = GetOutputOrder(outputOrder.Id);

            }
            catch (Exception ex)
            {
                // Every step ran on this transaction, so this undoes the header, line and
                // adjustment changes together. Nothing is undone once the commit has run.
                if (!_committed)
                {
                    // Transaction is null when the failure came before BeginTransaction, for
                    // example inside GetNextID. Its Connection is null once the transaction has
                    // completed, so Rollback is attempted only on a live transaction.
                    if (myCommand.Transaction != null && myCommand.Transaction.Connection != null)
                        myCommand.Transaction.Rollback();
                    // A new order and its new adjustments get the new marker back.
                    if (_isNewOrder)
                        outputOrder.Id = -1;
                    if (_newAdjustments != null)
                        foreach (var adjustment in _newAdjustments)
                            adjustment.Id = -1;
                }
                // The exception goes on to the caller after the rollback and the id reset.
                throw ex;
            }
            finally
            {
                // This runs on success and on failure alike, after the reload has finished with
                // its own connections.
                myCommand.Connection.Close();
                myCommand.Connection.Dispose();
                myCommand.Dispose();
            }

            // On success this is the reloaded object, not the instance that was passed in.
            return outputOrder;
        }

        /// <summary>
        /// This maps null to DBNull.Value so AddWithValue sends SQL NULL; any other value passes
        /// through unchanged. A nullable int with no value boxes to null, so a missing CustomerId
        /// becomes NULL, while 42 stays 42.
        /// </summary>
        private static object ToDbParameterValue(object value)
        {
            return value ?? DBNull.Value;
        }

        /// <summary>
        /// Replace the lines of an Output Order
        /// </summary>
        /// <param name="outputOrder"></param>
        /// <param name="command"></param>
        /// <returns></returns>
        private OutputOrder InsertOutputOrdersLines(OutputOrder outputOrder, System.Data.SqlClient.SqlCommand command)
        {
            // This works only on the caller's command and transaction; it opens and commits
            // nothing itself.
            try
            {
                //Delete lines
                var SQL = "DELETE tblOutputOrderLines WHERE OutputOrderId = " + outputOrder.Id;

                command.CommandText = SQL;
                command.ExecuteNonQuery();

                // A null OutputOrderLines throws here, and SaveOutputOrders then rolls back the
                // whole save. An empty list leaves the order with no lines.
                foreach (var OutputLine in outputOrder.OutputOrderLines)
                {
                    // OutputOrderLineId is not in the column list because the database generates
                    // it; the value is read back below. DateCreated comes from GETDATE().
                    SQL = " INSERT INTO [dbo].[tblOutputOrderLines] " +
                          "( [OutputOrderId],[FlowerTypeId],[FlowerColorId],[FlowerVarietyId],[FlowerGradeId],[PackUnit]," +
                          "[Units],[StemsPerBunch],[Price],[DateCreated],[TotalAmount],IssuesId" +
                          ")" +
                          "VALUES (" +
                          "@OutputOrderId," +
                          "@FlowerTypeId," +
                          "@FlowerColorId," +
                          "@FlowerVarietyId," +
                          "@FlowerGradeId," +
                          "@PackUnit," +
                          "@Units," +
                          "@StemsPerBunch," +
                          "@Price," +
                          "GETDATE()" + "," +
                        "@TotalAmount," +
                        "@IssuesId)";

                    // The parameters are cleared and rebuilt for each line, since the same command
                    // runs every insert.
                    command.Parameters.Clear();
                    // When the order was just inserted, outputOrder.Id already holds the new
                    // header id.
                    command.Parameters.AddWithValue("@OutputOrderId", ToDbParameterValue(outputOrder.Id));
                    command.Parameters.AddWithValue("@FlowerTypeId", ToDbParameterValue(OutputLine.FlowerTypeId));
                    command.Parameters.AddWithValue("@FlowerColorId", ToDbParameterValue(OutputLine.FlowerColorId));
                    command.Parameters.AddWithValue("@FlowerVarietyId", ToDbParameterValue(OutputLine.FlowerVarietyId));
                    command.Parameters.AddWithValue("@FlowerGradeId", ToDbParameterValue(OutputLine.FlowerGradeId));
                    command.Parameters.AddWithValue("@PackUnit", ToDbParameterValue(OutputLine.PackUnit));
                    command.Parameters.AddWithValue("@Units", ToDbParameterValue(OutputLine.Units));
                    command.Parameters.AddWithValue("@StemsPerBunch", ToDbParameterValue(OutputLine.StemsPerBunch));
                    command.Parameters.AddWithValue("@Price", ToDbParameterValue(OutputLine.Price));
                    command.Parameters.AddWithValue("@TotalAmount", ToDbParameterValue(OutputLine.TotalAmount));
                    command.Parameters.AddWithValue("@IssuesId", ToDbParameterValue(OutputLine.IssuesId));

                    command.CommandText = SQL;
                    command.ExecuteNonQuery();
                    command.Parameters.Clear();

                    //Get last Identity
                    command.CommandText = "SELECT @@IDENTITY";
                    // @@IDENTITY returns the last identity value produced on this connection,
                    // which is the line just inserted. It is copied into the in-memory line so its
                    // Id matches the stored row.
                    object resultObj = command.ExecuteScalar();
                    // If no identity comes back, the line keeps its previous Id.
                    if (resultObj != null && resultObj != DBNull.Value)
                        OutputLine.Id = Convert.ToInt32(resultObj);
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }



            // This returns the same instance it was given, with its line ids updated.
            return outputOrder;
        }

        /// <summary>
        /// Save (Insert/Update) the adjustments of an Output Order
        /// </summary>
        /// <param name="outputOrder"></param>
        /// <param name="command"></param>
        /// <returns></returns>
        private System.Collections.Generic.List<OutputOrderAdjustments> SaveOutputOrderAdjustments(OutputOrder outputOrder, System.Data.SqlClient.SqlCommand command)
        {
            // Like the line helper, this works only through the caller's command and transaction.
            try
            {
                // A null list skips all work and null is returned, which SaveOutputOrders assigns
                // back to the order.
                if (outputOrder.OutputOrderAdjustments != null)
                {
                    foreach (var OutputOrderAdjustment in outputOrder.OutputOrderAdjustments)
                    {
                        string SQL;
                        var Id = 0;
                        // An Id of -1 marks an adjustment not yet stored, so it gets a new id and
                        // an INSERT. Any other id is updated in place by that id.
                        if (OutputOrderAdjustment.Id == -1)
                        {
                            // The shared command is passed to GetNextID here, unlike the header
                            // id, which is fetched without it.
                            Id = (int)GetNextID("tblOutputOrderAdjustments", "OutputOrderAdjustmentId", command);
                            SQL = " INSERT INTO [dbo].[tblOutputOrderAdjustments] " +
                                  "( [OutputOrderAdjustmentId],[OutputOrderId],[AdjustmentTypeId],[AdjustmentName],[AdjustmentApplicationModeId],[Value],[Amount])" +
                                  "VALUES (" +
                                  "@OutputOrderAdjustmentId," +
                                  "@OutputOrderId," +
                                  "@AdjustmentTypeId," +
                                  "@AdjustmentName," +
                                  "@AdjustmentApplicationModeId," +
                                  "@Value," +
                                  "@Amount)";
                        }
                        else
                        {
                            // An existing adjustment keeps its id. Because OutputOrderId is also
                            // set, the update can move the adjustment to this order.
                            Id = OutputOrderAdjustment.Id;
                            SQL = " UPDATE [dbo].[tblOutputOrderAdjustments] " +
                                  "SET [OutputOrderId] = @OutputOrderId" +
                                  ",[AdjustmentTypeId] = @AdjustmentTypeId" +
                                  ",[AdjustmentName] = @AdjustmentName" +
                                  ",[AdjustmentApplicationModeId] = @AdjustmentApplicationModeId" +
                                  ",[Value] = @Value" +
                                  ",[Amount] = @Amount" +
                                  " WHERE OutputOrderAdjustmentId = @OutputOrderAdjustmentId";
                        }
                        command.Parameters.Clear();
                        // Id holds the new id for an insert or the existing one for an update, so
                        // one parameter set serves both statements.
                        command.Parameters.AddWithValue("@OutputOrderAdjustmentId", Id);
                        command.Parameters.AddWithValue("@OutputOrderId", ToDbParameterValue(outputOrder.Id));
                        command.Parameters.AddWithValue("@AdjustmentTypeId", ToDbParameterValue(OutputOrderAdjustment.AdjustmentTypeId));
                        command.Parameters.AddWithValue("@AdjustmentName", ToDbParameterValue(OutputOrderAdjustment.AdjustmentName));
                        // The entity's AdjustmentModeProviderTypeId is stored in the
                        // AdjustmentApplicationModeId column; LoadOutputOrderAdjustments maps it
                        // back the same way.
                        command.Parameters.AddWithValue("@AdjustmentApplicationModeId", ToDbParameterValue(OutputOrderAdjustment.AdjustmentModeProviderTypeId));
                        command.Parameters.AddWithValue("@Value", ToDbParameterValue(OutputOrderAdjustment.Value));
                        command.Parameters.AddWithValue("@Amount", ToDbParameterValue(OutputOrderAdjustment.Amount));
                        command.CommandText = SQL;
                        command.ExecuteNonQuery();
                        command.Parameters.Clear();

                        // The id is written back only after the statement succeeds. If a later
                        // statement fails, SaveOutputOrders resets the new adjustments to -1 from
                        // the list it captured beforehand.
                        OutputOrderAdjustment.Id = Id;
                    }
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            // This is the same list instance, now with a real id on every entry.
            return outputOrder.OutputOrderAdjustments;
        }

        /// <summary>
        /// Get OutputOrders
        /// </summary>
        /// <param name="OutputOrderId"></param>
        /// <returns></returns>
        public OutputOrder GetOutputOrder(int OutputOrderId)
        {
            // This default is returned as is when no row matches, so a missing order comes back as
            // an empty OutputOrder rather than null.
            var _OutputOrders = new OutputOrder();
            System.Data.SqlClient.SqlCommand myCommand = new System.Data.SqlClient.SqlCommand();
            System.Data.SqlClient.SqlDataReader dr = null;
            var SQL = "";

            myCommand.Connection = new System.Data.SqlClient.SqlConnection(ConnString);
            // The connection is opened before the try, so a failure to connect reaches the caller
            // directly.
            myCommand.Connection.Open();

            try
            {
                SQL = "SELECT * FROM tblOutputOrders WHERE OutputOrderId = " + OutputOrderId;

                myCommand.CommandText = SQL;

                dr = myCommand.ExecuteReader();
                // Each row read replaces the result; with one matching row, that row is what is
                // returned.
                while (dr.Read())
                {
                    // LoadOutputOrder calls GetOutputOrderLines and GetOutputOrderAdjustments,
                    // which open their own connections while this reader stays open.
                    _OutputOrders = LoadOutputOrder(dr);
                }

            }
            catch (Exception ex)
            {
                throw ex;
            }
            finally
            {
                // The reader is closed before its connection, on success and on failure.
                if (dr != null)
                    if (!dr.IsClosed)
                        dr.Close();

                myCommand.Connection.Close();
                myCommand.Connection.Dispose();
                myCommand.Dispose();
            }

            return _OutputOrders;
        }

        /// <summary>
        /// Load OutputOrder
        /// </summary>
        /// <param name="reader"></param>
        /// <returns></returns>
        private OutputOrder LoadOutputOrder(System.Data.SqlClient.SqlDataReader reader)
        {
            OutputOrder _OutputOrder = new OutputOrder();

            // These five columns are cast without a DBNull check, so a NULL in any of them throws
            // InvalidCastException. The columns below are checked first and keep their default
            // when NULL.
            _OutputOrder.Id = (int)reader["OutputOrderId"];
            _OutputOrder.OutputOrderTypeId = (int)reader["OutputOrderTypeId"];
            _OutputOrder.OutputDate = (DateTime)reader["OutputDate"];
            _OutputOrder.DateCreated = (DateTime)reader["DateCreated"];
            _OutputOrder.CreatedBy = (string)reader["CreatedBy"];

            if (reader["CurrencyCode"] != DBNull.Value)
                _OutputOrder.CurrencyCode = (string)reader["CurrencyCode"];
            if (reader["Reference"] != DBNull.Value)
                _OutputOrder.Reference = (string)reader["Reference"];
            if (reader["CustomerId"] != DBNull.Value)
                _OutputOrder.CustomerId = (int)reader["CustomerId"];
            if (reader["EmployeeId"] != DBNull.Value)
                _OutputOrder.EmployeeId = (int)(short)reader["EmployeeId"];
            if (reader["VoidedBy"] != DBNull.Value)
                _OutputOrder.VoidedBy = (string)reader["VoidedBy"];
            if (reader["DateVoided"] != DBNull.Value)
                _OutputOrder.DateVoided = (DateTime)reader["DateVoided"];

            // Lines and adjustments are fetched by the id just read, each through its own query
            // and connection.
            _OutputOrder.OutputOrderLines = GetOutputOrderLines(_OutputOrder.Id);
            _OutputOrder.OutputOrderAdjustments = GetOutputOrderAdjustments(_OutputOrder.Id);

            return _OutputOrder;
        }

        /// <summary>
        /// Get OutputOrder lines
        /// </summary>
        /// <param name="OutputOrderId"></param>
        /// <returns></returns>
        public System.Collections.Generic.List<OutputOrderLine> GetOutputOrderLines(int OutputOrderId)
        {
            // This is a placeholder; each row below replaces it with a fresh object.
            var _OutputOrders = new OutputOrderLine();
            System.Collections.Generic.List<OutputOrderLine> OutputOrderList = new System.Collections.Generic.List<OutputOrderLine>();
            System.Data.SqlClient.SqlCommand myCommand = new System.Data.SqlClient.SqlCommand();
            System.Data.SqlClient.SqlDataReader dr = null;
            var SQL = "";

            myCommand.Connection = new System.Data.SqlClient.SqlConnection(ConnString);
            myCommand.Connection.Open();

            try
            {
                // This selects all lines of the order. If there are none, the result is an empty
                // list, never null.
                SQL = "SELECT * FROM tblOutputOrderLines WHERE OutputOrderId = " + OutputOrderId;

                myCommand.CommandText = SQL;

                dr = myCommand.ExecuteReader();
                while (dr.Read())
                {
                    // Each row becomes a new OutputOrderLine, added in the order the reader
                    // returns the rows.
                    _OutputOrders = LoadOutputOrderLines(dr);
                    OutputOrderList.Add(_OutputOrders);
                }

            }
            catch (Exception ex)
            {
                throw ex;
            }
            finally
            {
                if (dr != null)
                    if (!dr.IsClosed)
                        dr.Close();

                myCommand.Connection.Close();
                myCommand.Connection.Dispose();
                myCommand.Dispose();
            }

            return OutputOrderList;
        }

        /// <summary>
        /// Load OutputOrderLine
        /// </summary>
        /// <param name="reader"></param>
        /// <returns></returns>
        private OutputOrderLine LoadOutputOrderLines(System.Data.SqlClient.SqlDataReader reader)
        {

            // Each line gets its own Flower and its own DBManagerFlowers, so every row triggers
            // separate color, type, variety and grade lookups.
            OutputOrderLine _OutputOrder = new OutputOrderLine();
            _OutputOrder.Flower = new JalriNo.Flowers.BusinessEntities.Flower();
            JalriNo.Flowers.DataAccess.DBManagerFlowers DBManagerFlowers = new JalriNo.Flowers.DataAccess.DBManagerFlowers(ConnString);

            _OutputOrder.Id = (int)reader["OutputOrderLineId"];
            _OutputOrder.OutputOrderId = (int)reader["OutputOrderId"];
            // Color, type, pack unit, units, stems, price, dates and amounts are cast directly;
            // only FlowerVarietyId, FlowerGradeId and IssuesId are treated as nullable.
            _OutputOrder.FlowerColorId = (int)reader["FlowerColorId"];
            //Load color
            _OutputOrder.Flower.Color = DBManagerFlowers.GetFlowerColor((int)reader["FlowerColorId"]);
            _OutputOrder.FlowerTypeId = (int)reader["FlowerTypeId"];
            //Load Type
            _OutputOrder.Flower.Type = DBManagerFlowers.GetFlowerType((int)reader["FlowerTypeId"]);
            _OutputOrder.PackUnit = (int)reader["PackUnit"];
            _OutputOrder.Units = (int)reader["Units"];
            _OutputOrder.StemsPerBunch = (int)reader["StemsPerBunch"];
            _OutputOrder.Price = (decimal)reader["Price"];
            // TotaStems, SubTotalAmount and AdjustmentAmount are not among the columns
            // InsertOutputOrdersLines writes, so their values come from the database side.
            _OutputOrder.TotalStems = (int)reader["TotaStems"];
            _OutputOrder.DateCreated = (DateTime)reader["DateCreated"];
            _OutputOrder.SubTotalAmount = (decimal)reader["SubTotalAmount"];
            _OutputOrder.TotalAmount = (decimal)reader["TotalAmount"];
            _OutputOrder.AdjustmentAmount = (decimal)reader["AdjustmentAmount"];

            // Inventory is looked up only for a line with neither variety nor grade, using type
            // and color alone. For any other line, InInventory keeps its default.
            if (reader["FlowerVarietyId"] == DBNull.Value && reader["FlowerGradeId"] == DBNull.Value)
                _OutputOrder.InInventory = GetInventoryFlowersDowngrade((int)reader["FlowerTypeId"], (int)reader["FlowerColorId"]);

            // Variety and grade are optional. A NULL leaves the id property at its default and
            // sets the matching Flower part to null.
            if (reader["FlowerVarietyId"] != DBNull.Value)
            {
                _OutputOrder.FlowerVarietyId = (int)reader["FlowerVarietyId"];
                //Load Variety
                _OutputOrder.Flower.Variety = DBManagerFlowers.GetFlowerVariety((int)reader["FlowerVarietyId"]);
            }
            else
            {
                _OutputOrder.Flower.Variety = null;
            }

            if (reader["FlowerGradeId"] != DBNull.Value)
            {
                _OutputOrder.FlowerGradeId = (int)reader["FlowerGradeId"];
                //Load Grade
                _OutputOrder.Flower.Grade = DBManagerFlowers.GetFlowerGrade((int)reader["FlowerGradeId"]);
            }
            else
            {
                _OutputOrder.Flower.Grade = null;
            }

            // IssuesId is optional; the insert path writes it as NULL when the entity has none.
            if (reader["IssuesId"] != DBNull.Value)
                _OutputOrder.IssuesId = (int)reader["IssuesId"];

            return _OutputOrder;

        }

        /// <summary>
        /// Get OutputOrderAdjustment
        /// </summary>
        /// <param name="OutputOrderId"></param>
        /// <returns></returns>
        public System.Collections.Generic.List<OutputOrderAdjustments> GetOutputOrderAdjustments(int OutputOrderId)
        {
            // This is a placeholder, replaced by each loaded row.
            var _OutputOrders = new OutputOrderAdjustments();
            System.Collections.Generic.List<OutputOrderAdjustments> AdjustmentsList = new System.Collections.Generic.List<OutputOrderAdjustments>();
            System.Data.SqlClient.SqlCommand myCommand = new System.Data.SqlClient.SqlCommand();
            System.Data.SqlClient.SqlDataReader dr = null;
            var SQL = "";

            myCommand.Connection = new System.Data.SqlClient.SqlConnection(ConnString);
            myCommand.Connection.Open();

            try
            {
                // This selects all adjustments of the order in reader order. If there are none,
                // the result is an empty list.
                SQL = "SELECT * FROM tblOutputOrderAdjustments WHERE OutputOrderId = " + OutputOrderId;

                myCommand.CommandText = SQL;

                dr = myCommand.ExecuteReader();
                while (dr.Read())
                {
                    _OutputOrders = LoadOutputOrderAdjustments(dr);
                    AdjustmentsList.Add(_OutputOrders);
                }

            }
            catch (Exception ex)
            {
                throw ex;
            }
            finally
            {
                if (dr != null)
                    if (!dr.IsClosed)
                        dr.Close();

                myCommand.Connection.Close();
                myCommand.Connection.Dispose();
                myCommand.Dispose();
            }

            return AdjustmentsList;
        }

        /// <summary>
        /// Load OutputOrderAdjustments
        /// </summary>
        /// <param name="reader"></param>
        /// <returns></returns>
        private OutputOrderAdjustments LoadOutputOrderAdjustments(System.Data.SqlClient.SqlDataReader reader)
        {

            OutputOrderAdjustments _OutputOrder = new OutputOrderAdjustments();
            var _adjustmenModeProviderType = new AdjustmentModeProviderType();

            // Amount is read back here, so loaded adjustments keep their stored Amount.
            _OutputOrder.Id = (int)reader["OutputOrderAdjustmentId"];
            _OutputOrder.OutputOrderId = (int)reader["OutputOrderId"];
            _OutputOrder.AdjustmentTypeId = (int)reader["AdjustmentTypeId"];
            // AdjustmentName, the mode id and Value are cast directly, so a NULL in any of them
            // throws.
            _OutputOrder.AdjustmentName = (string)reader["AdjustmentName"];
            // The AdjustmentApplicationModeId column maps back to AdjustmentModeProviderTypeId,
            // mirroring SaveOutputOrderAdjustments.
            _OutputOrder.AdjustmentModeProviderTypeId = (int)reader["AdjustmentApplicationModeId"];
            _OutputOrder.Value = (decimal)reader["Value"];
            // A NULL Amount leaves the entity's Amount at its default.
            if (reader["Amount"] != DBNull.Value)
                _OutputOrder.Amount = (decimal)reader["Amount"];

            return _OutputOrder;
        }

        #endregion

        #region FlowerAssortmentsDefinitionItems

        /// <summary>
        /// Get FlowerAssortmentsDefinition by id
        /// </summary>
        /// <param name="flowerAssortmentsDefinitionId"></param>
        /// <returns></returns>
        public FlowerAssortmentsDefinition GetFlowerAssortmentsDefinitionById(int flowerAssortmentsDefinitionId)
        {

            // This default is returned when no definition has this id.
            var _FlowerAssortmentsDefinition = new FlowerAssortmentsDefinition();
            System.Data.SqlClient.SqlCommand myCommand = new System.Data.SqlClient.SqlCommand();
            System.Data.SqlClient.SqlDataReader dr = null;
            var SQL = "";

            myCommand.Connection = new System.Data.SqlClient.SqlConnection(ConnString);
            // The connection is opened outside the try, so a failure to connect reaches the caller
            // directly.
            myCommand.Connection.Open();

            try
            {
                SQL = "SELECT * FROM tblFlowerAssortmentsDefinition WHERE FlowerAssortmentDefinitionId = " + flowerAssortmentsDefinitionId;

                myCommand.CommandText = SQL;
                dr = myCommand.ExecuteReader();

                while (dr.Read())
                {
                    // LoadFlowerAssortmentsDefinition also loads the definition's items through a
                    // separate connection while this reader is open.
                    _FlowerAssortmentsDefinition = LoadFlowerAssortmentsDefinition(dr);
                }

            }
            catch (Exception ex)
            {
                throw ex;
            }
            finally
            {
                if (dr != null)
                    if (!dr.IsClosed)
                        dr.Close();

                myCommand.Connection.Close();
                myCommand.Connection.Dispose();
                myCommand.Dispose();
            }

            return _FlowerAssortmentsDefinition;
        }

        /// <summary>
        /// Get FlowerAssortmentsDefinition by flower type and color
        /// </summary>
        /// <param name="flowerId"></param>
        /// <param name="colorId"></param>
        /// <returns></returns>
        public System.Collections.Generic.List<FlowerAssortmentsDefinition> GetFlowerAssortmentsDefinition(int flowerId, int colorId)
        {
            // This collects every definition for the given type and color pair. If there are none,
            // the result is an empty list.
            var flowerAssortmentsDefinitions = new System.Collections.Generic.List<FlowerAssortmentsDefinition>();
            var _FlowerAssortmentsDefinition = new FlowerAssortmentsDefinition();
            System.Data.SqlClient.SqlCommand myCommand = new System.Data.SqlClient.SqlCommand();
            System.Data.SqlClient.SqlDataReader dr = null;
            var SQL = "";

            myCommand.Connection = new System.Data.SqlClient.SqlConnection(ConnString);
            myCommand.Connection.Open();

            try
            {
                // Both filters must match; grade and box size play no part in the selection.
                SQL = "SELECT * FROM tblFlowerAssortmentsDefinition WHERE FlowerTypeId = " + flowerId + " AND FlowerColorId = " + colorId;

                myCommand.CommandText = SQL;
                dr = myCommand.ExecuteReader();

                while (dr.Read())
                {
                    _FlowerAssortmentsDefinition = new FlowerAssortmentsDefinition();
                    // Each row yields its own instance from LoadFlowerAssortmentsDefinition, so
                    // list entries never share one object.
                    _FlowerAssortmentsDefinition = LoadFlowerAssortmentsDefinition(dr);
                    flowerAssortmentsDefinitions.Add(_FlowerAssortmentsDefinition);
                }

            }
            catch (Exception ex)
            {
                throw ex;
            }
            finally
            {
                if (dr != null)
                    if (!dr.IsClosed)
                        dr.Close();

                myCommand.Connection.Close();
                myCommand.Connection.Dispose();
                myCommand.Dispose();
            }

            return flowerAssortmentsDefinitions;
        }

        /// <summary>
        /// Load FlowerAssortmentsDefinition
        /// </summary>
        /// <param name="reader"></param>
        /// <returns></returns>
        private FlowerAssortmentsDefinition LoadFlowerAssortmentsDefinition(System.Data.SqlClient.SqlDataReader reader)
        {

            
            //DataAccess for flowerManager
            JalriNo.Flowers.DataAccess.DBManagerFlowers DMF = new JalriNo.Flowers.DataAccess.DBManagerFlowers(this.ConnString);

            var _FlowerAssortmentsDefinition = new FlowerAssortmentsDefinition();

            // The Flower is built from the row's ids through DBManagerFlowers lookups, one call
            // each for grade, type and color.
            _FlowerAssortmentsDefinition.Flower = new JalriNo.Flowers.BusinessEntities.Flower();
            _FlowerAssortmentsDefinition.Id = (int)reader["FlowerAssortmentDefinitionId"];
            _FlowerAssortmentsDefinition.FlowerTypeId = (int)reader["FlowerTypeId"];
            _FlowerAssortmentsDefinition.FlowerColorId = (int)reader["FlowerColorId"];
            _FlowerAssortmentsDefinition.Flower.Grade = DMF.GetFlowerGrade((int)reader["FlowerGradeId"]);
            _FlowerAssortmentsDefinition.Flower.Type = DMF.GetFlowerType((int)reader["FlowerTypeId"]);
            _FlowerAssortmentsDefinition.Flower.Color = DMF.GetFlowerColor((int)reader["FlowerColorId"]);

            // BoxSizeCode is optional and keeps its default when NULL.
            if (reader["BoxSizeCode"] != DBNull.Value)
                _FlowerAssortmentsDefinition.BoxSizeCode = (string)reader["BoxSizeCode"];
            if (reader["FlowerGradeId"] != DBNull.Value)
                _FlowerAssortmentsDefinition.FlowerGradeId = (int)reader["FlowerGradeId"];

            // Items are fetched by the id just read, so each definition costs one more query and
            // connection, plus the flower lookups for every item.
            _FlowerAssortmentsDefinition.FlowerAssortmentsDefinitionItemLines = GetFlowerAssortmentsDefinitionItems(_FlowerAssortmentsDefinition.Id);

            

            return _FlowerAssortmentsDefinition;
        }

        /// <summary>
        /// Get FlowerAssortmentsDefinitionItems
        /// </summary>
        /// <param name="flowerAssortmentsDefinitionId"></param>
        /// <returns></returns>
        public System.Collections.Generic.List<FlowerAssortmentsDefinitionItems> GetFlowerAssortmentsDefinitionItems(int flowerAssortmentsDefinitionId)
        {
            // This is a placeholder, replaced for each row below.
            var flowerAssortmentsDefinitionItem = new FlowerAssortmentsDefinitionItems();
            System.Collections.Generic.List<FlowerAssortmentsDefinitionItems> _FlowerAssortmentsDefinitionsItems = new System.Collections.Generic.List<FlowerAssortmentsDefinitionItems>();
            System.Data.SqlClient.SqlCommand myCommand = new System.Data.SqlClient.SqlCommand();
            System.Data.SqlClient.SqlDataReader dr = null;
            var SQL = "";

            myCommand.Connection = new System.Data.SqlClient.SqlConnection(ConnString);
            myCommand.Connection.Open();

            try
            {
                // This selects every item of one definition. If there are none, the result is an
                // empty list.
                SQL = "SELECT * FROM tblFlowerAssortmentsDefinitionItems WHERE FlowerAssortmentDefinitionId = " + flowerAssortmentsDefinitionId;

                myCommand.CommandText = SQL;

                dr = myCommand.ExecuteReader();
                while (dr.Read())
                {
                    flowerAssortmentsDefinitionItem = new FlowerAssortmentsDefinitionItems();
                    flowerAssortmentsDefinitionItem = LoadFlowerAssortmentsDefinitionItems(dr);

                    _FlowerAssortmentsDefinitionsItems.Add(flowerAssortmentsDefinitionItem);
                }

            }
            catch (Exception ex)
            {
                throw ex;
            }
            finally
            {
                if (dr != null)
                    if (!dr.IsClosed)
                        dr.Close();

                myCommand.Connection.Close();
                myCommand.Connection.Dispose();
                myCommand.Dispose();
            }

            return _FlowerAssortmentsDefinitionsItems;
        }


        /// <summary>
        /// Load FlowerAssortmentsDefinitionItems
        /// </summary>
        /// <param name="reader"></param>
        /// <returns></returns>
        private FlowerAssortmentsDefinitionItems LoadFlowerAssortmentsDefinitionItems(System.Data.SqlClient.SqlDataReader reader)
        {

            //DataAccess for flowerManager
            JalriNo.Flowers.DataAccess.DBManagerFlowers DMF = new JalriNo.Flowers.DataAccess.DBManagerFlowers(this.ConnString);

            var _FlowerAssortmentsDefinitionItems = new FlowerAssortmentsDefinitionItems();
            // These strings stay empty unless the matching id is read. They decide below whether a
            // commercial code name can be built.
            var varietyId = "";
            var gradeId = "";
            var colorId = "";
            var typeId = "";
            

            _FlowerAssortmentsDefinitionItems.Flower = new JalriNo.Flowers.BusinessEntities.Flower();

            _FlowerAssortmentsDefinitionItems.Id = (int)reader["FlowerAssortmentDefinitionItemId"];
            _FlowerAssortmentsDefinitionItems.FlowerAssortmentDefinitionId = (int)reader["FlowerAssortmentDefinitionId"];
            _FlowerAssortmentsDefinitionItems.FlowerTypeId = (int)reader["FlowerTypeId"];
            _FlowerAssortmentsDefinitionItems.FlowerColorId = (int)reader["FlowerColorId"];
            // Contribution is cast directly, so a NULL throws.
            _FlowerAssortmentsDefinitionItems.Contribution = (decimal)reader["Contribution"];

            //Load FlowerType and FlowerColor
            _FlowerAssortmentsDefinitionItems.Flower.Type = DMF.GetFlowerType((int)reader["FlowerTypeId"]);
            _FlowerAssortmentsDefinitionItems.Flower.Color = DMF.GetFlowerColor((int)reader["FlowerColorId"]);

            // Variety and grade are optional. When NULL, the id property, the Flower part and the
            // string above are all left unset.
            if (reader["FlowerVarietyId"] != DBNull.Value)
            {
                _FlowerAssortmentsDefinitionItems.FlowerVarietyId = (int)reader["FlowerVarietyId"];
                _FlowerAssortmentsDefinitionItems.Flower.Variety = DMF.GetFlowerVariety((int)reader["FlowerVarietyId"]);
                varietyId = _FlowerAssortmentsDefinitionItems.FlowerVarietyId.Value.ToString();
            }
            if (reader["FlowerGradeId"] != DBNull.Value)
            {
                _FlowerAssortmentsDefinitionItems.FlowerGradeId = (int)reader["FlowerGradeId"];
                _FlowerAssortmentsDefinitionItems.Flower.Grade = DMF.GetFlowerGrade((int)reader["FlowerGradeId"]);
                gradeId = _FlowerAssortmentsDefinitionItems.FlowerGradeId.Value.ToString();
            }
            // The date range is optional; a NULL bound leaves that date unset.
            if (reader["DateFrom"] != DBNull.Value)
                _FlowerAssortmentsDefinitionItems.DateFrom = (DateTime)reader["DateFrom"];
            if (reader["DateTo"] != DBNull.Value)
                _FlowerAssortmentsDefinitionItems.DateTo = (DateTime)reader["DateTo"];

            // Type and color are ints read from required columns, so these two strings are never
            // empty. The test below therefore in effect checks only variety and grade.
            colorId = _FlowerAssortmentsDefinitionItems.FlowerColorId.ToString();
            typeId = _FlowerAssortmentsDefinitionItems.FlowerTypeId.ToString();

            // For example, type 3, color 7, variety 12 with grade NULL leaves gradeId empty, so
            // CodeName becomes "-". With grade 2 as well, the lookup is called with (3, 2, 12, 7),
            // in the order type, grade, variety, color.
            if (colorId != "" && gradeId != "" && typeId != "" && varietyId != "")
                _FlowerAssortmentsDefinitionItems.CodeName = GetFlowerComercialSpecificationsByComercialCodes(Convert.ToInt32(typeId), Convert.ToInt32(gradeId), Convert.ToInt32(varietyId), Convert.ToInt32(colorId));
            else
                _FlowerAssortmentsDefinitionItems.CodeName = "-";


            return _FlowerAssortmentsDefinitionItems;
        }

        #endregion 
    }
}
