/*
 * Replaces sales estimates for a customer group and week inside one SQL transaction:
 * TransferEstimates opens the connection, DeleteJalreRiaStimates removes the existing rows, and
 * InsertEstimates writes the new ones, all through a single shared SqlCommand bound to that
 * transaction. Each helper clears the command's parameters and resets its text before every
 * statement, so they must run in this order on the same command. Any exception, including the one
 * InsertEstimates raises when a single row fails, rolls back the delete too.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Data.SqlClient;
using GalviNor.Core.DataAccess;
using JalriNo.Integration.Evrizo.BusinessEntity;

namespace JalriNo.Integration.Evrizo.DataAccess
{
    public class EvrizoSalesDataAccess : BaseDataAccess
    {
        /// <summary>
        /// Passes the "dbo" schema and the connection string to the base class; the
        /// connectionString used by TransferEstimates is inherited from there.
        /// </summary>
        public EvrizoSalesDataAccess(string connectionString)
            : base("dbo", connectionString)
        {

        }

        /// <summary>
        /// Reemplaza los estimados de la semana indicada (o desde ella) por los recibidos
        /// </summary>
        /// <param name="week">Semana desde la cual se reemplazan los estimados</param>
        /// <returns>Resumen del proceso</returns>
        public string TransferEstimates(List<EvrizoSalesBusinessEntity> estimates, string week, string CustomerGroupAccountNumber, bool FromThisWeekOn)
        {
            string step = "";
            SqlCommand command = new SqlCommand();
            SqlConnection connection = null;
            SqlTransaction transaction;
            string message = "";
            try
            {
                step = "Iniciando conexión";

                connection = new SqlConnection(connectionString);
                command = new SqlCommand();
                connection.Open();

                // Both helpers run on this one transaction, so the delete and the inserts are
                // committed together at the end or not at all.
                transaction = connection.BeginTransaction();
                command.Connection = connection;
                command.Transaction = transaction;

                step = "Borrar Estimados";
                int RowsDeleted = DeleteJalreRiaStimates(week, CustomerGroupAccountNumber, FromThisWeekOn, command);
                message += "\r\n";
                message = message + "Se borraron: " + RowsDeleted.ToString() + " registros en evrizo \r\n";
                message += "\r\n";
                message += "\r\n";

                // With an empty list the call only deletes, and the returned message reports just
                // the deleted count.
                if (estimates.Count > 0)
                {
                    step = "Insertar estimados";
                    string messageInsert = InsertEstimates(estimates, command);
                    message = message + messageInsert + "\r\n";
                }

                // Reached only if InsertEstimates did not throw, which means every received row
                // was inserted.
                command.Transaction.Commit();
                connection.Close();
                connection.Dispose();
                command.Dispose();

                return message.ToString();
            }
            catch(Exception ex)
            {
                // Transaction is still null if the failure happened before BeginTransaction, for
                // example when Open fails, so there is nothing to roll back.
                if (command.Transaction != null)
                {
                    command.Transaction.Rollback();
                }
                throw ex;
            }
            finally
            {
                if (command.Transaction != null)
                {
                    command.Transaction.Dispose();
                }
                command.Dispose();
                if (connection != null)
                {
                    connection.Dispose();
                }
            }
        }
        /// <summary>
        /// Deletes one week, or that week and all later ones, optionally narrowed to one customer
        /// group; returns the affected row count.
        /// </summary>
        private int DeleteJalreRiaStimates(string WeekNumber, string Cliente, bool FromThisWeekOn, SqlCommand contextCommand)
        {
            try
            {
                contextCommand.Parameters.Clear();
                string stringCommand = "Delete from GS.AllocationEstimadosGrupoCliente where ";
                // FromThisWeekOn switches the filter from an exact week to every week from it
                // onward.
                if (!FromThisWeekOn)
                {
                    stringCommand += "SemanaId = @WeekNumber";
                }
                else
                {
                    stringCommand += "SemanaId >= @WeekNumber";
                }
                

                // A client of "-1" means all groups, so only the week filter applies.
                if (Cliente != "-1")//si no es todos
                {
                    string sqlString = "Select AllocationGrupoClienteId from GS.AllocationGruposCliente where Comercia = @Cliente";
                    contextCommand.CommandText = sqlString;
                    contextCommand.Parameters.AddWithValue("@Cliente", (object)Cliente ?? DBNull.Value);
                    object result = contextCommand.ExecuteScalar();
                    // A missing group becomes -1, so the delete then only matches rows whose group
                    // id is -1 instead of failing.
                    int AllocationGrupoClienteId = (result == null || result == DBNull.Value) ? -1 : Convert.ToInt32(result);
                    // The lookup's parameters must go before the delete's are added, since the
                    // same command is reused.
                    contextCommand.Parameters.Clear();

                    stringCommand += "  AND AllocationGrupoClienteId = @AllocationGrupoClienteId";
                    contextCommand.Parameters.AddWithValue("@AllocationGrupoClienteId", AllocationGrupoClienteId);
                }

                // The text is set here, after the lookup, because the lookup overwrote
                // CommandText.
                contextCommand.CommandText = stringCommand;
                contextCommand.Parameters.AddWithValue("@WeekNumber", (object)WeekNumber ?? DBNull.Value);
                int registrosAfectados = contextCommand.ExecuteNonQuery();
                return registrosAfectados;
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }
        /// <summary>
        /// Inserts each estimate after resolving its group and flower-color ids, counting successes
        /// and failures; throws with the full summary if any row failed, which makes the caller
        /// roll back everything.
        /// </summary>
        private string InsertEstimates(List<EvrizoSalesBusinessEntity> estimates, SqlCommand contextCommand)
        {
            try
            {
                StringBuilder ErroresMessage = new StringBuilder();
                int RowsSuccess = 0;
                int RowsFailed = 0;

                for (int i = 0; i < estimates.Count; i++)
                {
                    EvrizoSalesBusinessEntity datas = estimates[i];
                    // Takes the first seven characters of the week and drops the one at index 4:
                    // "1234-56" gives "123456" and 123456. A malformed week throws here, outside
                    // the inner handlers, and aborts the whole transfer.
                    int semanaId = int.Parse(datas.week.Substring(0, 7).Remove(4, 1));

                    int AllocationGrupoClienteId = -1;

                    string CodigoFlorColorId = "";

                    try
                    {
                        // Only checks that the received number exists as a group id; isnull maps a
                        // null column to -1.
                        string sqlString0 = "Select isnull(AllocationGrupoClienteId,-1) from GS.AllocationGruposCliente where AllocationGrupoClienteId = @CustomerGroupAccountNumber";
                        contextCommand.CommandText = sqlString0;
                        contextCommand.Parameters.Clear();
                        contextCommand.Parameters.AddWithValue("@CustomerGroupAccountNumber", (object)datas.CustomerGroupAccountNumber ?? DBNull.Value);
                        // When no row matches, ExecuteScalar gives null and ToString throws, so
                        // the catch below records the group as not found.
                        AllocationGrupoClienteId = int.Parse(contextCommand.ExecuteScalar().ToString());
                    }
                    catch
                    {
                        AllocationGrupoClienteId = -1;
                        ErroresMessage.AppendLine("Línea: " +  i.ToString() + " No se encontró: AllocationGrupoClienteId, Comercia: " + datas.comercia +" --   CustomerGroupAccountNumber: " + datas.CustomerGroupAccountNumber);
                    }

                    try
                    {
                        // isnull returns an empty string for a null id, which the insert condition
                        // below treats as not found.
                        string sqlString1 = "Select isnull(CodigoFlorColorId,'') from GS.CodigosFlorColor where CodigoFlor = @FlowerCode AND  CodigoColor = @ColorCode";
                        contextCommand.CommandText = sqlString1;
                        contextCommand.Parameters.Clear();
                        contextCommand.Parameters.AddWithValue("@FlowerCode", (object)datas.FlowerCode ?? DBNull.Value);
                        contextCommand.Parameters.AddWithValue("@ColorCode", (object)datas.ColorCode ?? DBNull.Value);
                        CodigoFlorColorId = contextCommand.ExecuteScalar().ToString();
                    }
                    catch
                    {
                        CodigoFlorColorId = "";
                        ErroresMessage.AppendLine("Línea: " + i.ToString() + " No se encontró: CodigoFlorColorId,  CodigoFlor = '" + datas.FlowerCode + "' AND  CodigoColor = '" + datas.ColorCode + "'");
                    }

                    // Both lookups must succeed; a group id of -1 or an empty code skips the
                    // insert and counts the row as failed.
                    if (AllocationGrupoClienteId > 0 && CodigoFlorColorId != "")
                    {
                        string sqlString = "INSERT INTO GS.AllocationEstimadosGrupoCliente ";
                        sqlString += " (AllocationGrupoClienteId, SemanaId ,CodigoFlorColorId,UnidadesTotales) ";
                        sqlString += "  VALUES";
                        // The group column receives the received CustomerGroupAccountNumber, the
                        // same value the first lookup confirmed.
                        sqlString += "  (@CustomerGroupAccountNumber, @SemanaId, @CodigoFlorColorId";
                        sqlString += "  ,@TotalStems )";

                        try
                        {
                            contextCommand.CommandText = sqlString;
                            contextCommand.Parameters.Clear();
                            contextCommand.Parameters.AddWithValue("@CustomerGroupAccountNumber", (object)datas.CustomerGroupAccountNumber ?? DBNull.Value);
                            contextCommand.Parameters.AddWithValue("@SemanaId", semanaId);
                            contextCommand.Parameters.AddWithValue("@CodigoFlorColorId", CodigoFlorColorId);
                            contextCommand.Parameters.AddWithValue("@TotalStems", (object)datas.TotalStems ?? DBNull.Value);
                            int Rows = contextCommand.ExecuteNonQuery();
                            // A statement that affects no rows is counted neither as success nor
                            // as failure.
                            if (Rows > 0)
                            {
                                RowsSuccess++;
                            }
                        }
                        catch (Exception ex)
                        {
                            
                            // Insert errors are collected per line so the final message lists
                            // every problem, not only the first.
                            ErroresMessage.AppendLine("Línea: " + i.ToString() + ex.Message);
                            RowsFailed++;
                        }
                    
                    }
                    else
                    {//si no lo encuentra se guarda como error
                        RowsFailed++;
                    }
                }

                StringBuilder strMessage = new StringBuilder();
                strMessage.AppendLine("Líneas correctas: " + RowsSuccess);
                strMessage.AppendLine();
                strMessage.AppendLine(ErroresMessage.ToString());
                // One failed line is enough to throw, so the summary reaches the caller as the
                // exception message rather than as a return value.
                if (RowsFailed > 0)
                {
                    strMessage.AppendLine("Líneas con error: " + RowsFailed);
                    throw new Exception(strMessage.ToString());
                }

                return strMessage.ToString();
            }
            catch (Exception ex)
            {
                throw ex;
                
            }
        }
    }
}
