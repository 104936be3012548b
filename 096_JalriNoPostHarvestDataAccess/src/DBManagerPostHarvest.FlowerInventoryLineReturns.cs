/*
 * Stores and reads flower inventory return lines for post-harvest, together with the products each
 * line carries. Saving a line writes its row first, then numbers its products from 1 in list order
 * and saves each one on the same command, so the whole save shares one connection and transaction.
 * Each product save writes a product row, a link row and a component row that points at a flower
 * product, which is found or created from the flower's type, grade, colour and variety. Reads
 * rebuild each line from a reader row and then load its products with a separate query on a
 * separate connection. Label scripts are built from one template, one line after another, inside a
 * single transaction.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Data.SqlClient;
using System.Data;

using JalriNo.Common.DataAccess;
using JalriNo.PostHarvest.BusinessEntities;
using JalriNo.Flowers.BusinessEntities;
using JalriNo.Flowers.DataAccess;
using JalriNo.DataAccess.Datasets;

namespace JalriNo.PostHarvest.DataAccess
{
    public partial class DBManagerPostHarvest : DBManagerCommon
    {
        #region FlowerInventoryLineReturn

        /// <summary>
        /// Saves one return line and all its products as one unit. The line row is written first so
        /// its Id, whether new or existing, can be stamped on every product before
        /// SaveFlowerInventoryLineReturnProduct runs on the shared command. Any exception rolls
        /// back every write and is rethrown, so the method either returns true or throws, and the
        /// connection is closed in both cases.
        /// </summary>
        public bool SaveFlowerInventoryLineReturn(FlowerInventoryLineReturn flowerInventoryLineReturn)
        {
            bool success = false;
            string query = string.Empty;
            SqlCommand sqlCommand = new SqlCommand();

            // The connection is opened before the try, so if Open fails the method leaves before
            // any transaction, rollback or cleanup exists.
            sqlCommand.Connection = new SqlConnection(ConnString);
            sqlCommand.Connection.Open();
            try
            {
                // Creating Transaction
                sqlCommand.Transaction = sqlCommand.Connection.BeginTransaction();

                // An Id of -1 marks a line that is not stored yet; any other value is taken as an
                // existing FlowerInventoryLineReturnId and updated.
                if (flowerInventoryLineReturn.Id == -1)
                {
                    // The insert text is built per call. A ProductCode or Comments that is blank
                    // after trimming becomes a literal NULL instead of its parameter, and a null
                    // Length becomes NULL while any other Length is quoted.
                    // FlowerInventoryReturnTypeId and Boxes go in as number text,
                    // ModificationUtcDate starts as NULL, and CreationUtcDate is computed on the
                    // server.
                    query = "INSERT INTO tblFlowersInventoryLineReturns(FlowerInventoryReturnTypeId, BoxCode, PlannedReturnDate, ProductCode, ProductName, Boxes, CreationUtcDate, ModificationUtcDate, Comments, Length)";
                    query += " VALUES(" + flowerInventoryLineReturn.FlowerInventoryReturnTypeId.ToString() + ", @BoxCode, @PlannedReturnDate";
                    query += ", " + (flowerInventoryLineReturn.ProductCode.Trim() == "" ? "NULL" : "@ProductCode") + ", @ProductName, " + flowerInventoryLineReturn.Boxes.ToString();
                    query += ", dbo.GetDateApplyingOffsetTimeZone(GETUTCDATE()), NULL," + (flowerInventoryLineReturn.Comments.Trim() == "" ? "NULL" : "@Comments");
                    query += ", " + (flowerInventoryLineReturn.Length == null ? "NULL" : "'" + flowerInventoryLineReturn.Length.ToString() + "'");
                    query += ")";

                    sqlCommand.CommandText = query;
                    // All four text parameters are added even when the SQL text uses NULL in place
                    // of one of them. The Trim calls here and in the query text throw on a null
                    // string, so BoxCode, ProductCode, ProductName and Comments must all be set.
                    sqlCommand.Parameters.AddWithValue("@BoxCode", flowerInventoryLineReturn.BoxCode.Trim());
                    sqlCommand.Parameters.AddWithValue("@ProductCode", flowerInventoryLineReturn.ProductCode.Trim());
                    sqlCommand.Parameters.AddWithValue("@ProductName", flowerInventoryLineReturn.ProductName.Trim());
                    sqlCommand.Parameters.AddWithValue("@Comments", flowerInventoryLineReturn.Comments.Trim());
                    sqlCommand.Parameters.AddWithValue("@PlannedReturnDate", flowerInventoryLineReturn.PlannedReturnDate);
                    sqlCommand.ExecuteNonQuery();
                    // Parameters are cleared so that the identity query and the product saves that
                    // reuse this command start with an empty parameter set.
                    sqlCommand.Parameters.Clear();
                    // @@IDENTITY is read on the same connection right after the insert and becomes
                    // the line's Id; if nothing comes back, the Id stays -1.
                    sqlCommand.CommandText = "SELECT @@IDENTITY";
                    object lastId = sqlCommand.ExecuteScalar();
                    if (lastId != null && lastId != DBNull.Value)
                        flowerInventoryLineReturn.Id = Convert.ToInt32(lastId);
                }
                else
                {
                    // The update does not touch FlowerInventoryReturnTypeId, PlannedReturnDate or
                    // the date columns. A blank ProductCode or Comments and a null Length are
                    // written as NULL, the same as in the insert.
                    query = "UPDATE tblFlowersInventoryLineReturns SET BoxCode = @BoxCode";
                    query += " , ProductCode = " + (flowerInventoryLineReturn.ProductCode.Trim() == "" ? "NULL" : "@ProductCode");
                    query += " , ProductName = @ProductName";
                    query += " , Comments = " + (flowerInventoryLineReturn.Comments.Trim() == "" ? "NULL" : "@Comments");
                    query += " , Boxes = " + flowerInventoryLineReturn.Boxes.ToString();
                    query += " , Length = " + (flowerInventoryLineReturn.Length == null ? "NULL" : "'" + flowerInventoryLineReturn.Length.ToString() + "'");
                    query += " WHERE FlowerInventoryLineReturnId = " + flowerInventoryLineReturn.Id.ToString();

                    sqlCommand.CommandText = query;
                    sqlCommand.Parameters.AddWithValue("@BoxCode", flowerInventoryLineReturn.BoxCode.Trim());
                    sqlCommand.Parameters.AddWithValue("@ProductCode", flowerInventoryLineReturn.ProductCode.Trim());
                    sqlCommand.Parameters.AddWithValue("@ProductName", flowerInventoryLineReturn.ProductName.Trim());
                    sqlCommand.Parameters.AddWithValue("@Comments", flowerInventoryLineReturn.Comments.Trim());
                    sqlCommand.ExecuteNonQuery();
                    sqlCommand.Parameters.Clear();
                }

                // SequenceOrder is rewritten on every save from list position. For example, a list
                // of three products saved again without its first item gives the remaining two
                // orders 1 and 2.
                int contProd = 0;
                foreach (FlowerInventoryLineReturnProduct fip in flowerInventoryLineReturn.FlowersInventoryLineReturnsProducts)
                {
                    contProd += 1;
                    fip.FlowerInventoryLineReturnId = flowerInventoryLineReturn.Id;
                    fip.SequenceOrder = contProd;

                    // Insert or Update DB
                    SaveFlowerInventoryLineReturnProduct(fip, sqlCommand);
                }

                // The commit comes only after every product has been written.
                sqlCommand.Transaction.Commit();
                success = true;
            }
            catch (Exception ex)
            {
                // Rolls back the line row together with any product rows already written on this
                // transaction.
                sqlCommand.Transaction.Rollback();
                throw ex;
            }
            finally
            {
                sqlCommand.Connection.Close();
                sqlCommand.Connection.Dispose();
                sqlCommand.Dispose();
            }

            return success;
        }

        /// <summary>
        /// Writes one product of a return line. If a command is passed in, the method runs on that
        /// command's connection and transaction and leaves closing to the caller. If none is
        /// passed, it opens its own connection with no transaction, so each of its statements
        /// commits on its own. A new product (Id -1) needs FlowerInventoryLineReturnId and
        /// SequenceOrder set beforehand, as SaveFlowerInventoryLineReturn does.
        /// </summary>
        public bool SaveFlowerInventoryLineReturnProduct(FlowerInventoryLineReturnProduct flowerInventoryLineReturnProduct, SqlCommand sqlCommand = null)
        {
            bool success = false;
            int partProductId = -1;
            Flower flower;
            string query = string.Empty;
            SqlCommand SqlCommand = null;

            //Conexion
            if (sqlCommand != null)
            {  // Connection exists

                SqlCommand = sqlCommand;
            }
            else
            {
                SqlCommand = new SqlCommand();

                SqlCommand.Connection = new SqlConnection(ConnString);
                SqlCommand.Connection.Open();
            }

            try
            {
                // A new product creates three rows in order, each one needing the identity of the
                // one before. First the tblProducts row, whose identity becomes ProductId. Then
                // the link row to the line, whose identity becomes Id. Last the
                // tblProductComponents row that ties ProductId to the flower product, whose
                // identity becomes ProductComponentId.
                if (flowerInventoryLineReturnProduct.Id == -1)
                {
                    // Insert tblProducts and tblFlowersInventoryLineReturnProducts
                    query = "INSERT INTO tblProducts(ProductTypeId, Name, Code) VALUES (4, @Name, " + (flowerInventoryLineReturnProduct.Code.Trim() == "" ? "NULL" : "@Code") + ")";
                    SqlCommand.CommandText = query;
                    SqlCommand.Parameters.AddWithValue("@Name", flowerInventoryLineReturnProduct.Name.Trim());
                    SqlCommand.Parameters.AddWithValue("@Code", flowerInventoryLineReturnProduct.Code.Trim());
                    SqlCommand.ExecuteNonQuery();
                    SqlCommand.Parameters.Clear();
                    SqlCommand.CommandText = "SELECT @@IDENTITY";
                    object ProductId = SqlCommand.ExecuteScalar();
                    // If no product identity is read back, neither the link row nor the component
                    // row is written, and the method ends without an error, leaving PartProductId
                    // at -1.
                    if (ProductId != null && ProductId != DBNull.Value)
                    {
                        flowerInventoryLineReturnProduct.ProductId = Convert.ToInt32(ProductId);

                        query = "INSERT INTO tblFlowersInventoryLineReturnsProducts(FlowerInventoryLineReturnId, ProductId, SequenceOrder, Units)";
                        // Bunches is stored in the link row's Units column and Stems in the
                        // component row's Units column; the read query separates them again with
                        // column aliases.
                        query += "VALUES (" + flowerInventoryLineReturnProduct.FlowerInventoryLineReturnId.ToString() + ", " + flowerInventoryLineReturnProduct.ProductId.ToString() + ", ";
                        query += flowerInventoryLineReturnProduct.SequenceOrder.ToString() + ", " + flowerInventoryLineReturnProduct.Bunches.ToString() + ")";
                        SqlCommand.CommandText = query;
                        SqlCommand.ExecuteNonQuery();
                        SqlCommand.CommandText = "SELECT @@IDENTITY";
                        object id = SqlCommand.ExecuteScalar();
                        if (id != null && id != DBNull.Value)
                        {
                            flowerInventoryLineReturnProduct.Id = Convert.ToInt32(id);
                        }

                        flower = flowerInventoryLineReturnProduct.Flower;
                        // The flower product is resolved on this same command, so a flower product
                        // created here belongs to the caller's transaction too.
                        partProductId = getFlowerProductId(flower, SqlCommand);

                        // Insert ProductComponents
                        query = "INSERT INTO tblProductComponents (ProductId, PartProductType, PartProductId, Units) VALUES ";
                        query += "(" + flowerInventoryLineReturnProduct.ProductId.ToString() + ", " + flowerInventoryLineReturnProduct.PartProductType.ToString() + ", " + partProductId.ToString() + ", " + flowerInventoryLineReturnProduct.Stems.ToString() + ")";
                        SqlCommand.CommandText = query;
                        SqlCommand.ExecuteNonQuery();
                        SqlCommand.CommandText = "SELECT @@IDENTITY";
                        id = SqlCommand.ExecuteScalar();
                        if (id != null && id != DBNull.Value)
                        {
                            flowerInventoryLineReturnProduct.ProductComponentId = Convert.ToInt32(id);
                        }
                    }
                }
                else // Update
                {
                    // Update tblProducts and tblFlowersInventoryLineReturnProducts
                    query = "UPDATE tblProducts SET Name = @Name, Code =" + (flowerInventoryLineReturnProduct.Code.Trim() == "" ? "NULL" : "@Code") ?? "";
                    // The update path needs ProductId, Id and ProductComponentId to already hold
                    // the stored keys, as LoadFlowerInventoryLineReturnProduct fills them. A blank
                    // Code is written as NULL.
                    query += " WHERE ProductId = " + flowerInventoryLineReturnProduct.ProductId.ToString();
                    SqlCommand.CommandText = query;
                    SqlCommand.Parameters.AddWithValue("@Name", flowerInventoryLineReturnProduct.Name.Trim());
                    SqlCommand.Parameters.AddWithValue("@Code", flowerInventoryLineReturnProduct.Code.Trim());
                    SqlCommand.ExecuteNonQuery();
                    SqlCommand.Parameters.Clear();

                    // Stores Bunches in Units and writes the SequenceOrder that the caller has
                    // just renumbered.
                    query = "UPDATE tblFlowersInventoryLineReturnsProducts SET Units = " + flowerInventoryLineReturnProduct.Bunches.ToString();
                    query += " , SequenceOrder = " + flowerInventoryLineReturnProduct.SequenceOrder.ToString();
                    query += " WHERE FlowerInventoryLineReturnProductId = " + flowerInventoryLineReturnProduct.Id.ToString();
                    SqlCommand.CommandText = query;
                    SqlCommand.ExecuteNonQuery();


                    // Update ProductComponents
                    flower = flowerInventoryLineReturnProduct.Flower;
                    // The flower may have changed, so its flower product is looked up again, and
                    // created if it is missing, before the component is pointed at it.
                    partProductId = getFlowerProductId(flower, SqlCommand);

                    query = "UPDATE tblProductComponents SET PartProductId = " + partProductId.ToString();
                    query += " , PartProductType = " + flowerInventoryLineReturnProduct.PartProductType.ToString();
                    query += " , Units = " + flowerInventoryLineReturnProduct.Stems;
                    query += " WHERE ProductComponentId = " + flowerInventoryLineReturnProduct.ProductComponentId.ToString();

                    SqlCommand.CommandText = query;
                    SqlCommand.ExecuteNonQuery();
                }

                // Records which flower product was used. The value is -1 only on the insert path
                // when the product identity could not be read.
                flowerInventoryLineReturnProduct.PartProductId = partProductId;
            }
            catch (Exception ex)
            {
                throw ex;
            }
            finally
            {
                // Only a connection this method opened is closed here; a command passed in by the
                // caller stays open for the rest of that caller's transaction.
                if (sqlCommand == null)
                {
                    SqlCommand.Connection.Close();
                    SqlCommand.Connection.Dispose();
                    SqlCommand.Dispose();
                }
            }

            return success;
        }

        /// <summary>
        /// Returns the tblFlowerProducts id that matches the flower's type, grade, colour and
        /// variety, inserting a row first if none matches. A grade or variety Id of -1 is matched
        /// with IS NULL and stored as NULL, while type and colour are always matched by value. For
        /// example, type 3, grade -1, colour 5 and variety 8 gives "FlowerTypeId = 3 AND
        /// FlowerGradeId IS NULL AND FlowerColorId = 5 AND FlowerVarietyId = 8". The method returns
        /// -1 if neither the lookup nor the insert yields an id.
        /// </summary>
        public int getFlowerProductId(Flower flower, SqlCommand sqlCommand = null)
        {
            int productId = -1;
            string query = string.Empty;

            SqlCommand SqlCommand = null;

            //Conection
            if (sqlCommand != null)
            {  // Connection exists
                SqlCommand = sqlCommand;
            }
            else
            {
                SqlCommand = new SqlCommand();
                SqlCommand.Connection = new SqlConnection(ConnString);
                SqlCommand.Connection.Open();
            }

            query = "SELECT FlowerProductId FROM tblFlowerProducts WHERE FlowerTypeId = " + flower.Type.Id.ToString();
            query += " AND FlowerGradeId " + (flower.Grade.Id == -1 ? "IS NULL" : "= " + flower.Grade.Id.ToString()) + " AND FlowerColorId = " + flower.Color.Id.ToString();
            query += " AND FlowerVarietyId " + (flower.Variety.Id == -1 ? "IS NULL" : "= " + flower.Variety.Id.ToString());

            SqlCommand.CommandText = query;
            // ExecuteScalar takes the first column of the first row, so if several rows match, the
            // first one returned is used.
            object id = SqlCommand.ExecuteScalar();
            if (id != null && id != DBNull.Value)
            {
                productId = Convert.ToInt32(id);
            }

            // No matching flower product was found, so one is inserted with the same NULL handling
            // for grade and variety, and its identity is returned.
            if (productId < 0)
            {
                query = "INSERT INTO tblFlowerProducts (FlowerTypeId, FlowerGradeId, FlowerColorId, FlowerVarietyId) VALUES ";
                query += "(" + flower.Type.Id.ToString() + ", " + (flower.Grade.Id == -1 ? "NULL" : flower.Grade.Id.ToString());
                query += ", " + flower.Color.Id.ToString() + ", " + (flower.Variety.Id == -1 ? "NULL" : flower.Variety.Id.ToString()) + ")";
                SqlCommand.CommandText = query;
                SqlCommand.ExecuteNonQuery();
                SqlCommand.CommandText = "SELECT @@IDENTITY";
                id = SqlCommand.ExecuteScalar();
                if (id != null && id != DBNull.Value)
                {
                    productId = Convert.ToInt32(id);
                }
            }

            return productId;
        }

        /// <summary>
        /// Returns every line of the given return type whose PlannedReturnDate falls on the given
        /// day. CONVERT(DATE, …) drops the time of day, and the date string is sent as a parameter
        /// for the server to compare. For each row, LoadFlowerInventoryLineReturn loads that line's
        /// products through another connection while this reader stays open. If nothing matches,
        /// the list is empty.
        /// </summary>
        public List<FlowerInventoryLineReturn> GetFlowersInventoryLineReturns(int flowerInventoryReturnTypeId, string date)
        {
            List<FlowerInventoryLineReturn> returnList = new List<FlowerInventoryLineReturn>();

            SqlCommand sqlCommand = new SqlCommand();
            SqlDataReader reader = null;
            string sqlQuery = string.Empty;

            sqlCommand.Connection = new SqlConnection(ConnString);
            sqlCommand.Connection.Open();

            try
            {
                sqlQuery = "SELECT FlowerInventoryLineReturnId,FlowerInventoryReturnTypeId,BoxCode,PlannedReturnDate,ProductCode,ProductName,Boxes,BoxesPrinted,BoxesReceived,Comments, Length";
                sqlQuery += " FROM tblFlowersInventoryLineReturns";
                sqlQuery += " WHERE FlowerInventoryReturnTypeId = " + flowerInventoryReturnTypeId.ToString() + " AND CONVERT(DATE, PlannedReturnDate) = @Date";

                sqlCommand.CommandText = sqlQuery;
                sqlCommand.Parameters.AddWithValue("@Date", date.Trim());
                reader = sqlCommand.ExecuteReader();
                while (reader.Read())
                {
                    FlowerInventoryLineReturn flowerInventoryLineReturn = new FlowerInventoryLineReturn();
                    flowerInventoryLineReturn = LoadFlowerInventoryLineReturn(reader);
                    returnList.Add(flowerInventoryLineReturn);
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
            finally
            {
                // The reader is closed before its connection, whether the loop finished or threw.
                if (reader != null && !reader.IsClosed)
                {
                    reader.Close();
                }

                sqlCommand.Connection.Close();
                sqlCommand.Connection.Dispose();
                sqlCommand.Dispose();
            }

            return returnList;
        }

        /// <summary>
        /// The argument is a comma-separated list of FlowerInventoryLineReturnId values, since it
        /// is matched against that column.
        /// </summary>
        public List<FlowerInventoryLineReturn> GetFlowersInventoryLineReturnsbyFlowerInventoryLineReturnId(string flowerInventoryReturnTypeIds)
        {
            List<FlowerInventoryLineReturn> returnList = new List<FlowerInventoryLineReturn>();

            SqlCommand sqlCommand = new SqlCommand();
            SqlDataReader reader = null;
            string sqlQuery = string.Empty;

            sqlCommand.Connection = new SqlConnection(ConnString);
            sqlCommand.Connection.Open();

            try
            {
                // Each piece is trimmed and kept only if it parses as an int, so "4, 7,x, 9"
                // becomes "4,7,9" before it goes into the IN list.
                string ids = string.Join(",", flowerInventoryReturnTypeIds.Split(',')
                    .Select(s => s.Trim())
                    .Where(s => { int value; return int.TryParse(s, out value); }));

                sqlQuery = "SELECT FlowerInventoryLineReturnId,FlowerInventoryReturnTypeId,BoxCode,PlannedReturnDate,ProductCode,ProductName,Boxes,BoxesPrinted,BoxesReceived,Comments, Length";
                sqlQuery += " FROM tblFlowersInventoryLineReturns";
                sqlQuery += " WHERE FlowerInventoryLineReturnId IN(" + ids + ")";

                sqlCommand.CommandText = sqlQuery;
                reader = sqlCommand.ExecuteReader();
                while (reader.Read())
                {
                    FlowerInventoryLineReturn flowerInventoryLineReturn = new FlowerInventoryLineReturn();
                    flowerInventoryLineReturn = LoadFlowerInventoryLineReturn(reader);
                    returnList.Add(flowerInventoryLineReturn);
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
            finally
            {
                if (reader != null && !reader.IsClosed)
                {
                    reader.Close();
                }

                sqlCommand.Connection.Close();
                sqlCommand.Connection.Dispose();
                sqlCommand.Dispose();
            }

            return returnList;
        }

        /// <summary>
        /// Maps the current reader row to a line. Length is the only field read with Cast's third
        /// argument set to true and stored as int?. The line's products are fetched by a separate
        /// query for each row.
        /// </summary>
        public FlowerInventoryLineReturn LoadFlowerInventoryLineReturn(SqlDataReader reader)
        {
            FlowerInventoryLineReturn flowerInventoryLineReturn = new FlowerInventoryLineReturn();

            string ProductCode = (string)Cast(reader["ProductCode"], TypeCode.String, false);

            flowerInventoryLineReturn.Id = (int)Cast(reader["FlowerInventoryLineReturnId"], TypeCode.Int32, false);
            flowerInventoryLineReturn.FlowerInventoryReturnTypeId = (int)Cast(reader["FlowerInventoryReturnTypeId"], TypeCode.Int32, false);
            flowerInventoryLineReturn.BoxCode = (string)Cast(reader["BoxCode"], TypeCode.String, false);
            flowerInventoryLineReturn.PlannedReturnDate = (DateTime)Cast(reader["PlannedReturnDate"], TypeCode.DateTime, false);
            flowerInventoryLineReturn.ProductCode = ProductCode;
            flowerInventoryLineReturn.ProductName = (string)Cast(reader["ProductName"], TypeCode.String, false);
            flowerInventoryLineReturn.Boxes = (int)Cast(reader["Boxes"], TypeCode.Int32, false);
            flowerInventoryLineReturn.BoxesPrinted = (int)Cast(reader["BoxesPrinted"], TypeCode.Int32, false);
            flowerInventoryLineReturn.BoxesReceived = (int)Cast(reader["BoxesReceived"], TypeCode.Int32, false);
            flowerInventoryLineReturn.FlowersInventoryLineReturnsProducts = GetFlowersInventoryLineReturnsProducts(flowerInventoryLineReturn.Id);
            flowerInventoryLineReturn.Comments = (string)Cast(reader["Comments"], TypeCode.String, false);
            flowerInventoryLineReturn.Length = (int?)Cast(reader["Length"], TypeCode.Int32, true);

            return flowerInventoryLineReturn;
        }

        /// <summary>
        /// Joins each link row to its product, its component and its flower product. Because these
        /// are inner joins, a product that lacks a component or a flower product row is left out.
        /// The query has no ORDER BY, so SequenceOrder carries the saved order.
        /// </summary>
        public List<FlowerInventoryLineReturnProduct> GetFlowersInventoryLineReturnsProducts(int flowerInventoryLineReturnId)
        {
            List<FlowerInventoryLineReturnProduct> returnList = new List<FlowerInventoryLineReturnProduct>();

            SqlCommand sqlCommand = new SqlCommand();
            SqlDataReader reader = null;
            string sqlQuery = string.Empty;

            sqlCommand.Connection = new SqlConnection(ConnString);
            sqlCommand.Connection.Open();

            try
            {
                // Both Units columns are aliased, as Bunches and stems.
                // LoadFlowerInventoryLineReturnProduct reads reader["Stems"], which still finds
                // the alias because SqlDataReader falls back to a case-insensitive name match.
                sqlQuery = "SELECT FlowerInventoryLineReturnProductId, FlowerInventoryLineReturnId, tblProducts.ProductId, SequenceOrder, tblFlowersInventoryLineReturnsProducts.Units AS Bunches, Name";
                sqlQuery += ", Code, PartProductType, PartProductId, tblProductComponents.Units AS stems, ProductComponentId, FlowerTypeId, FlowerGradeId, FlowerColorId, FlowerVarietyId";
                sqlQuery += " FROM tblFlowersInventoryLineReturnsProducts INNER JOIN tblProducts ON tblFlowersInventoryLineReturnsProducts.ProductId = tblProducts.ProductId";
                sqlQuery += " INNER JOIN tblProductComponents ON tblProducts.ProductId = tblProductComponents.ProductId";
                sqlQuery += " INNER JOIN tblFlowerProducts ON tblProductComponents.PartProductId = tblFlowerProducts.FlowerProductId";
                sqlQuery += " WHERE FlowerInventoryLineReturnId = " + flowerInventoryLineReturnId.ToString();

                sqlCommand.CommandText = sqlQuery;
                reader = sqlCommand.ExecuteReader();
                while (reader.Read())
                {
                    FlowerInventoryLineReturnProduct flowerInventoryLineReturnProduct = new FlowerInventoryLineReturnProduct();
                    flowerInventoryLineReturnProduct = LoadFlowerInventoryLineReturnProduct(reader);
                    returnList.Add(flowerInventoryLineReturnProduct);
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
            finally
            {
                if (reader != null && !reader.IsClosed)
                {
                    reader.Close();
                }

                sqlCommand.Connection.Close();
                sqlCommand.Connection.Dispose();
                sqlCommand.Dispose();
            }

            return returnList;
        }

        /// <summary>
        /// Maps one joined row to a product. The four flower ids read from the row are used to
        /// rebuild the Flower through DBManagerFlowers.GetFlower, which runs once for each row.
        /// </summary>
        public FlowerInventoryLineReturnProduct LoadFlowerInventoryLineReturnProduct(SqlDataReader reader)
        {
            DBManagerFlowers dbManagerFlowers = new DBManagerFlowers(connectionString);

            FlowerInventoryLineReturnProduct flowerInventoryLineReturnProduct = new FlowerInventoryLineReturnProduct();

            int FlowerTypeId = (int)Cast(reader["FlowerTypeId"], TypeCode.Int32, false);
            int FlowerGradeId = (int)Cast(reader["FlowerGradeId"], TypeCode.Int32, false);
            int FlowerColorId = (int)Cast(reader["FlowerColorId"], TypeCode.Int32, false);
            int FlowerVarietyId = (int)Cast(reader["FlowerVarietyId"], TypeCode.Int32, false);
            string Code = (string)Cast(reader["Code"], TypeCode.String, false);

            flowerInventoryLineReturnProduct.Id = (int)Cast(reader["FlowerInventoryLineReturnProductId"], TypeCode.Int32, false);
            flowerInventoryLineReturnProduct.FlowerInventoryLineReturnId = (int)Cast(reader["FlowerInventoryLineReturnId"], TypeCode.Int32, false);
            flowerInventoryLineReturnProduct.ProductId = (int)Cast(reader["ProductId"], TypeCode.Int32, false);
            flowerInventoryLineReturnProduct.SequenceOrder = (int)Cast(reader["SequenceOrder"], TypeCode.Int32, false);
            flowerInventoryLineReturnProduct.Bunches = (int)Cast(reader["Bunches"], TypeCode.Int32, false);
            flowerInventoryLineReturnProduct.Name = (string)Cast(reader["Name"], TypeCode.String, false);
            flowerInventoryLineReturnProduct.Code = Code;
            flowerInventoryLineReturnProduct.PartProductType = (int)Cast(reader["PartProductType"], TypeCode.Int32, false);
            flowerInventoryLineReturnProduct.PartProductId = (int)Cast(reader["PartProductId"], TypeCode.Int32, false);
            flowerInventoryLineReturnProduct.Stems = (int)Cast(reader["Stems"], TypeCode.Int32, false);
            flowerInventoryLineReturnProduct.ProductComponentId = (int)Cast(reader["ProductComponentId"], TypeCode.Int32, false);

            flowerInventoryLineReturnProduct.Flower = dbManagerFlowers.GetFlower(FlowerTypeId, FlowerVarietyId, FlowerGradeId, FlowerColorId);

            return flowerInventoryLineReturnProduct;
        }

        /// <summary>
        /// Builds one printer script for a batch of lines. The label template for the label name
        /// and printer model is fetched once, then the output of
        /// GetPrintLabelFlowerInventoryLineReturn for each line is appended in list order. Every
        /// line is handled on one shared command inside one transaction, so whatever those calls do
        /// through it is committed together, or rolled back if any line throws. An empty list gives
        /// an empty string.
        /// </summary>
        public string GetPostHarvestLabelPrinterScript(List<FlowerInventoryLineReturn> flowersInventoryLineReturns, string postharvestReceptionLabelName, int printerModelId, int companyId, string userName, int zoneId)
        {
            DataManagerPrinting dataManagerPrinting = new DataManagerPrinting(connectionString);

            string printLabelScript = string.Empty;
            StringBuilder retLabelScript = new StringBuilder(String.Empty);
            string query = string.Empty;

            SqlCommand sqlCommand = new SqlCommand();

            sqlCommand.Connection = new SqlConnection(ConnString);
            sqlCommand.Connection.Open();
            try
            {
                // Creating Transaction
                sqlCommand.Transaction = sqlCommand.Connection.BeginTransaction();

                // The template is read through DataManagerPrinting and not on this command.
                printLabelScript = dataManagerPrinting.GetPostHarvestLabelPrinterModelScript(postharvestReceptionLabelName, printerModelId);

                foreach (FlowerInventoryLineReturn fplr in flowersInventoryLineReturns)
                {
                    retLabelScript.Append(GetPrintLabelFlowerInventoryLineReturn(fplr, printLabelScript, companyId, userName, zoneId, sqlCommand));
                }

                // Commit Transaction
                sqlCommand.Transaction.Commit();
            }
            catch (Exception ex)
            {
                // Rollback Transaction
                sqlCommand.Transaction.Rollback();
                throw ex;
            }
            finally
            {
                sqlCommand.Connection.Close();
                sqlCommand.Connection.Dispose();
                sqlCommand.Dispose();
            }

            return retLabelScript.ToString();
        }

        #endregion
    }
}
