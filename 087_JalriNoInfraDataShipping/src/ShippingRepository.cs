/*
 * Saves shipment requests and shipment status changes through Enterprise Library stored
 * procedures, and reads order line statuses, request causes, business unit endpoint paths and user
 * e-mails with SQL text. Save picks the write path by the item's runtime type: a ShipmentProposal
 * goes to SaveOrdersRequest and a ShipmentChange goes to SaveReceivedOrderLinesShipmentStatuses,
 * while SaveSync always sends the item to SaveOrdersRequestSync. Each write path opens a
 * connection from the Database it is given and runs its procedure inside one transaction that is
 * committed on success or rolled back and rethrown. Order and line ids are resolved through
 * EscalarValue, which opens its own SqlConnection outside that transaction. The read methods build
 * a SqlDatabase from the connection string that the constructor loads from configuration.
 */
#region Using Directives

using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Configuration;
using System.Data;
using System.Data.SqlClient;
using Microsoft.Practices.EnterpriseLibrary.Data;
using Microsoft.Practices.EnterpriseLibrary.Data.Sql;
using System.Data.Common;
using JalriNo.Domain.Shipping;
using JalriNo.Domain.Shipping.Entities;
using JalriNo.BusinessEntities;

#endregion

namespace JalriNo.Infra.Data.Shipping
{
    /// <summary>
    /// Implements a generic repository. 
    /// </summary>
    /// <typeparam name="TEntity">Entity type</typeparam>
    public class ShippingRepository<TEntity> : IShippingRepository<TEntity> where TEntity : class
    {
        #region Declarations

        /// <summary>
        /// Configuration key passed to the constructor; it is only stored here, and the resolved
        /// string is kept in stringConnection.
        /// </summary>
        protected string connectionStringName;
        /// <summary>
        /// Resolved connection string that every read method uses to build its own SqlDatabase,
        /// independent of any Database passed in.
        /// </summary>
        protected string stringConnection;
        /// <summary>
        /// Instance of TEntity created in the constructor; Activator.CreateInstance&lt;TEntity&gt;
        /// needs a public parameterless constructor, otherwise the repository cannot be built.
        /// </summary>
        protected TEntity currentType;

        /// <summary>
        /// Saves a ShipmentProposal through the SaveOrdersRequestSync procedure and returns the
        /// Guid the procedure selects. Unlike SaveOrdersRequest, it keeps the proposal's own
        /// OrderLineStatusId, sends ManagedUser, and resolves OrderLineId by searching tblOrders
        /// and tblOrderLines rather than parsing it from the proposal.
        /// </summary>
        protected Guid SaveOrdersRequestSync(TEntity item, Database objDB)
        {

            // If item is not a ShipmentProposal, the cast yields null and the first member access
            // inside the try throws, which rolls back and is rethrown with the "Error Guardando. "
            // prefix.
            ShipmentProposal ShipmentProposal = item as ShipmentProposal;

            Guid savedId = Guid.Empty;

            // Stays 0 for orders of type "O", since the lookup below is skipped for them and no
            // OrderLineId parameter is added at all.
            int? NumOrder = 0;
            // Plain SqlCommand for the order lookup; it is not enlisted in the transaction because
            // EscalarValue runs it on a separate connection.
            SqlCommand commandOrders = new SqlCommand();
            DbConnection connection = objDB.CreateConnection();

            using (DbCommand command = objDB.GetStoredProcCommand("SaveOrdersRequestSync"))
            {

                // The connection must be open before BeginTransaction; passing the transaction to
                // ExecuteScalar later runs the procedure on this connection.
                connection.Open();

                DbTransaction transaction = connection.BeginTransaction();
                try
                {
                    Guid OrderLineGuid = Guid.NewGuid();
                    // Convert.ToDateTime parses with the current culture and returns
                    // DateTime.MinValue for a null string, so the text sent below is always
                    // two-digit month, two-digit day and four-digit year.
                    string Duedate = Convert.ToDateTime(ShipmentProposal.DueDate).ToString("MM/dd/yyyy");
                    string causes = "";

                    objDB.AddInParameter(command, "OrderLineStatusHistoryId", DbType.Guid, OrderLineGuid);
                    objDB.AddInParameter(command, "OrderLineStatusId", DbType.Guid, ShipmentProposal.OrderLineStatusId);


                    objDB.AddInParameter(command, "RequestedDate", DbType.DateTime, ShipmentProposal.RequestedDate);
                    objDB.AddInParameter(command, "ManagedDate", DbType.DateTime, ShipmentProposal.ManagedDate);
                    objDB.AddInParameter(command, "Boxes", DbType.Int32, ShipmentProposal.Boxes);
                    objDB.AddInParameter(command, "ManagedOrigin", DbType.String, ShipmentProposal.ManagedOrigin);
                    objDB.AddInParameter(command, "Comments", DbType.String, ShipmentProposal.Comments);
                    objDB.AddInParameter(command, "RequestCategoryId", DbType.Int32, ShipmentProposal.RequestCategoryId);
                    objDB.AddInParameter(command, "RequestStatus", DbType.Int32, ShipmentProposal.RequestStatus);
                    objDB.AddInParameter(command, "CreationUser", DbType.String, ShipmentProposal.CreationUser);
                    objDB.AddInParameter(command, "ManagedUser", DbType.String, ShipmentProposal.ManagedUser);
                    objDB.AddInParameter(command, "GlobalId", DbType.Guid, ShipmentProposal.GlobalId);
                    objDB.AddInParameter(command, "UC", DbType.String, ShipmentProposal.UC);
                    objDB.AddInParameter(command, "UP", DbType.String, ShipmentProposal.UP);
                    // DueDate goes to the procedure as text in the format built above, not as a
                    // DateTime.
                    objDB.AddInParameter(command, "DueDate", DbType.String, Duedate);
                    objDB.AddInParameter(command, "Item", DbType.Int32, ShipmentProposal.Item);
                    objDB.AddInParameter(command, "OrderNumber", DbType.String, ShipmentProposal.OrderNumber);

                    // ToUpper on a null OrderType throws inside the try, so the whole save is
                    // rolled back.
                    if (ShipmentProposal.OrderType.ToUpper() != "O")
                    {
                        // First attempt matches the order number against PONumber, limited to
                        // orders delivered on the due day between 00:00 and 23:59 of that date.
                        commandOrders.CommandText = "SELECT OrderId FROM tblOrders WHERE PONumber = @OrderNumber";
                        commandOrders.CommandText = commandOrders.CommandText + " AND DeliveryDate >= @DeliveryDateFrom ";
                        commandOrders.CommandText = commandOrders.CommandText + " AND DeliveryDate <= @DeliveryDateTo ";
                        commandOrders.Parameters.AddWithValue("@OrderNumber", ShipmentProposal.OrderNumber ?? string.Empty);
                        commandOrders.Parameters.AddWithValue("@DeliveryDateFrom", Duedate + " 00:00");
                        commandOrders.Parameters.AddWithValue("@DeliveryDateTo", Duedate + " 23:59");
                        // EscalarValue returns 0 when no row matches and null when the query
                        // fails, so the two outcomes take different branches below.
                        NumOrder = EscalarValue(commandOrders, objDB.ConnectionString);

                        // Only a result of exactly 0 triggers the fallback; a null from a failed
                        // query is not equal to 0, skips the fallback, also fails the > 0 test and
                        // ends with a null OrderLineId.
                        if (NumOrder == 0)
                        {
                            // Fallback matches the same order number against OrderReference,
                            // keeping the parameters already attached to commandOrders and only
                            // changing the text.
                            commandOrders.CommandText = "SELECT OrderId FROM tblOrders WHERE OrderReference = @OrderNumber";
                            commandOrders.CommandText = commandOrders.CommandText + " AND DeliveryDate >= @DeliveryDateFrom ";
                            commandOrders.CommandText = commandOrders.CommandText + " AND DeliveryDate <= @DeliveryDateTo ";
                            NumOrder = EscalarValue(commandOrders, objDB.ConnectionString);
                        }

                        if (NumOrder > 0)
                        {
                            int? LineId = 0;

                            // A fresh command is needed because EscalarValue disposes the command
                            // it runs.
                            commandOrders = new SqlCommand();
                            commandOrders.CommandText = " SELECT LineId FROM tblOrderLines ";
                            commandOrders.CommandText = commandOrders.CommandText + " WHERE OrderId = " + NumOrder.ToString();
                            // The order id and item are written into the text as integers; a null
                            // Item converts to 0, so the line lookup then matches sequence number
                            // 0.
                            commandOrders.CommandText = commandOrders.CommandText + " AND ExternalSequenceNumber = " + Convert.ToInt32(ShipmentProposal.Item);
                            LineId = EscalarValue(commandOrders, objDB.ConnectionString);

                            // A line is found only when the result is positive; 0 (no row) and
                            // null (failed query) both send a null OrderLineId.
                            if (LineId > 0)
                            {
                                objDB.AddInParameter(command, "OrderLineId", DbType.Int32, LineId);
                            }
                            else
                            {
                                objDB.AddInParameter(command, "OrderLineId", DbType.Int32, null);
                            }

                        }
                        else
                        {
                            objDB.AddInParameter(command, "OrderLineId", DbType.Int32,null);
                        }
                    }


                    // Causes goes to the procedure as one comma-separated string of RequestCauseId
                    // values; a null or empty list sends an empty string.
                    if (ShipmentProposal.Causes == null)
                    {
                        objDB.AddInParameter(command, "Causes", DbType.String, "");
                    }
                    else
                    {
                        if (ShipmentProposal.Causes.Count > 0)
                        {

                            if (ShipmentProposal.Causes != null)
                            {
                                foreach (RequestAuthorizationCauses Cause in ShipmentProposal.Causes)
                                {
                                    // With causes whose ids are 3 and 7 this builds "3,7," and the
                                    // Remove below trims the last character to give "3,7".
                                    causes = causes + Cause.RequestCauseId + ",";
                                }
                                causes = causes.Remove(causes.Length - 1);
                                objDB.AddInParameter(command, "Causes", DbType.String, causes);
                            }
                        }
                        else
                        {
                            objDB.AddInParameter(command, "Causes", DbType.String, "");
                        }
                    }

                    // The procedure must return a value whose text parses as a Guid; a null result
                    // throws on ToString and any other text throws FormatException, both ending in
                    // a rollback.
                    savedId = Guid.Parse(objDB.ExecuteScalar(command, transaction).ToString());

                    // Commit comes before the return so the finally block only closes a connection
                    // whose work is already committed.
                    transaction.Commit();
                    return savedId;
                }
                catch (Exception Ex)
                {
                    transaction.Rollback();
                    // Callers receive a plain Exception whose message is the prefix plus the
                    // original message; the original exception is not attached as InnerException.
                    throw new Exception("Error Guardando. " + Ex.Message);
                }
                finally
                {
                    connection.Close();
                    connection.Dispose();
                }
            }
        }

        /// <summary>
        /// Saves a ShipmentProposal through the SaveOrdersRequest procedure and returns the Guid it
        /// selects; the order line id comes from the proposal itself instead of a lookup.
        /// </summary>
        protected Guid SaveOrdersRequest(TEntity item, Database objDB)
        {

            ShipmentProposal ShipmentProposal = item as ShipmentProposal;

            Guid savedId = Guid.Empty;
            DbConnection connection = objDB.CreateConnection();

            using (DbCommand command = objDB.GetStoredProcCommand("SaveOrdersRequest"))
            {

                connection.Open();

                DbTransaction transaction = connection.BeginTransaction();
                try
                {
                    Guid OrderLineGuid = Guid.NewGuid();
                    // A new status id is generated on every call, so the proposal's own
                    // OrderLineStatusId is not sent by this path.
                    Guid OrderLineStatuseGuid = Guid.NewGuid();
                    string causes = "";
                    // An empty or null DueDate sends an empty string; otherwise the date is
                    // written month/day/year without leading zeros.
                    string Duedate = string.IsNullOrEmpty(ShipmentProposal.DueDate) ? "" : string.Format("{0:M/d/yyyy}", Convert.ToDateTime(ShipmentProposal.DueDate));

                    objDB.AddInParameter(command, "OrderLineStatusHistoryId", DbType.Guid, OrderLineGuid);
                    objDB.AddInParameter(command, "OrderLineStatusId", DbType.Guid, OrderLineStatuseGuid);
                    // int.Parse throws for a null or non-numeric OrderLineId, which rolls back the
                    // transaction before anything is written.
                    objDB.AddInParameter(command, "OrderLineId", DbType.Int32, int.Parse(ShipmentProposal.OrderLineId));
                    objDB.AddInParameter(command, "RequestedDate", DbType.DateTime, ShipmentProposal.RequestedDate);
                    objDB.AddInParameter(command, "ManagedDate", DbType.DateTime, ShipmentProposal.ManagedDate);
                    objDB.AddInParameter(command, "Boxes", DbType.Int32, ShipmentProposal.Boxes);
                    objDB.AddInParameter(command, "ManagedOrigin", DbType.String, ShipmentProposal.ManagedOrigin);
                    objDB.AddInParameter(command, "Comments", DbType.String, ShipmentProposal.Comments);
                    objDB.AddInParameter(command, "RequestCategoryId", DbType.Int32, ShipmentProposal.RequestCategoryId);
                    objDB.AddInParameter(command, "RequestStatus", DbType.Int32, ShipmentProposal.RequestStatus);
                    objDB.AddInParameter(command, "CreationUser", DbType.String, ShipmentProposal.CreationUser);
                    // A proposal without a GlobalId gets a newly generated one.
                    objDB.AddInParameter(command, "GlobalId", DbType.Guid, ShipmentProposal.GlobalId ?? Guid.NewGuid());
                    objDB.AddInParameter(command, "UC", DbType.String, ShipmentProposal.UC);
                    objDB.AddInParameter(command, "UP", DbType.String, ShipmentProposal.UP);
                    objDB.AddInParameter(command, "DueDate", DbType.String, Duedate);
                    objDB.AddInParameter(command, "Item", DbType.Int32, ShipmentProposal.Item);
                    objDB.AddInParameter(command, "OrderNumber", DbType.String, ShipmentProposal.OrderNumber);
                    objDB.AddInParameter(command, "Email", DbType.String, ShipmentProposal.Email);





                    // Same cause handling as in SaveOrdersRequestSync: ids joined with commas and
                    // the trailing comma removed, or an empty string for a null or empty list.
                    if (ShipmentProposal.Causes == null)
                    {
                        objDB.AddInParameter(command, "Causes", DbType.String, "");
                    }
                    else
                    {
                        if (ShipmentProposal.Causes.Count > 0)
                        {

                            if (ShipmentProposal.Causes != null)
                            {
                                foreach (RequestAuthorizationCauses Cause in ShipmentProposal.Causes)
                                {
                                    causes = causes + Cause.RequestCauseId + ",";
                                }
                                causes = causes.Remove(causes.Length - 1);
                                objDB.AddInParameter(command, "Causes", DbType.String, causes);
                            }
                        }
                        else
                        {
                            objDB.AddInParameter(command, "Causes", DbType.String, "");
                        }
                    }

                    // The returned text must parse as a Guid; a null result or other text throws
                    // and leads to the rollback below.
                    savedId = Guid.Parse(objDB.ExecuteScalar(command, transaction).ToString());

                    transaction.Commit();
                    return savedId;
                }
                catch (Exception Ex)
                {
                    transaction.Rollback();
                    connection.Close();
                    connection.Dispose();

                    throw new Exception("Error Guardando. " + Ex.Message);
                }
                finally
                {
                    connection.Close();
                    connection.Dispose();
                }
            }

        }

        /// <summary>
        /// Runs the SaveAuthorizationCause procedure with a status id and a cause id list inside
        /// the caller's transaction, discarding its result. The caller owns the connection and the
        /// transaction and must commit or roll back.
        /// </summary>
        protected void SaveAuthorizationCause(string CauseIds, string OrderLinStatusId, Database objDB, DbTransaction transaction)
        {

            using (DbCommand command = objDB.GetStoredProcCommand("SaveAuthorizationCause"))
            {
                objDB.AddInParameter(command, "OrderLineStatusId", DbType.String, OrderLinStatusId);
                objDB.AddInParameter(command, "CauseIds", DbType.String, CauseIds);

                objDB.ExecuteScalar(command, transaction);
            }


        }

        /// <summary>
        /// Saves a ShipmentChange through the SaveReceivedOrderLinesShipmentStatuses procedure. The
        /// action text selects a status code, the code selects which date, group and AWB values are
        /// sent, and AssignAWB or RemoveAWB run the procedure once per detail, while other actions
        /// run it once using only the first detail.
        /// </summary>
        protected Guid SaveReceivedOrderLinesShipmentStatuses(TEntity item, Database objDB)
        {

            Guid savedId = Guid.Empty;
            // Lookup command for EscalarValue; it is replaced for each detail and for each line
            // lookup because EscalarValue disposes it.
            SqlCommand command = new SqlCommand();
            DbConnection connection = objDB.CreateConnection();
            var data = item as ShipmentChange;

            using (DbCommand command1 = objDB.GetStoredProcCommand("SaveReceivedOrderLinesShipmentStatuses"))
            {

                connection.Open();
                DbTransaction transaction = connection.BeginTransaction();
                try
                {

                    // Action is compared case-insensitively, so "assignawb" becomes "ASSIGNAWB"
                    // and maps to 3; any unrecognised action falls through to 0, the same as
                    // Proposed, and a null Action throws inside the try.
                    int? shipmentStatus = 0;

                    if (data.Action.ToUpper() == "Proposed".ToUpper())
                    {
                        shipmentStatus = 0;
                    }
                    else
                    if (data.Action.ToUpper() == "Confirmed".ToUpper())
                    {
                        shipmentStatus = 1;
                    }
                    else
                        if (data.Action.ToUpper() == "Cancelled".ToUpper())
                    {
                        shipmentStatus = 2;
                    }
                    else
                        if (data.Action.ToUpper() == "AssignAWB".ToUpper())
                    {
                        shipmentStatus = 3;
                    }

                    else
                            if (data.Action.ToUpper() == "RemoveAWB".ToUpper())
                    {
                        shipmentStatus = 4;
                    }

                    else
                    {
                        shipmentStatus = 0;
                    }

                    // Added once before any loop, so the status parameter stays on the command for
                    // every execution below.
                    objDB.AddInParameter(command1, "ShipmentStatus", DbType.Int32, shipmentStatus);

                    // Proposed sends the option date as ProposalDate together with UP, and blanks
                    // the group and AWB fields.
                    if (shipmentStatus == 0)
                    {
                        objDB.AddInParameter(command1, "ProposalDate", DbType.String, data.DateOption);
                        objDB.AddInParameter(command1, "ConfirmationDate", DbType.String, null);
                        objDB.AddInParameter(command1, "ShipmentGroup", DbType.String, "");
                        objDB.AddInParameter(command1, "MAWB", DbType.String, "");
                        objDB.AddInParameter(command1, "HAWB", DbType.String, "");
                        objDB.AddInParameter(command1, "UP", DbType.String, data.UP);
                    }
                    else
                        if (shipmentStatus == 1)
                    {
                        objDB.AddInParameter(command1, "ProposalDate", DbType.String, null);
                        objDB.AddInParameter(command1, "ConfirmationDate", DbType.String, data.DateOption);
                        objDB.AddInParameter(command1, "ShipmentGroup", DbType.String, data.ShipmentGroup);
                        objDB.AddInParameter(command1, "MAWB", DbType.String, data.AWB);
                        objDB.AddInParameter(command1, "HAWB", DbType.String, data.HAWB);
                        objDB.AddInParameter(command1, "UP", DbType.String, null);
                    }
                    else
                            if (shipmentStatus == 2)
                    {
                        objDB.AddInParameter(command1, "ProposalDate", DbType.String, null);
                        objDB.AddInParameter(command1, "ConfirmationDate", DbType.String, null);
                        objDB.AddInParameter(command1, "ShipmentGroup", DbType.String, "");
                        objDB.AddInParameter(command1, "MAWB", DbType.String, "");
                        objDB.AddInParameter(command1, "HAWB", DbType.String, "");
                        objDB.AddInParameter(command1, "UP", DbType.String, null);


                    }
                    else
                                if (shipmentStatus == 3)
                    {
                        objDB.AddInParameter(command1, "ProposalDate", DbType.String, null);
                        objDB.AddInParameter(command1, "ConfirmationDate", DbType.String, null);
                        objDB.AddInParameter(command1, "ShipmentGroup", DbType.String, "");
                        objDB.AddInParameter(command1, "MAWB", DbType.String, data.AWB);
                        objDB.AddInParameter(command1, "HAWB", DbType.String, data.HAWB);
                        objDB.AddInParameter(command1, "UP", DbType.String, null);


                    }
                    else
                                    if (shipmentStatus == 4)
                    {
                        objDB.AddInParameter(command1, "ProposalDate", DbType.String, null);
                        objDB.AddInParameter(command1, "ConfirmationDate", DbType.String, null);
                        objDB.AddInParameter(command1, "ShipmentGroup", DbType.String, "");
                        objDB.AddInParameter(command1, "MAWB", DbType.String, "");
                        objDB.AddInParameter(command1, "HAWB", DbType.String, "");
                        objDB.AddInParameter(command1, "UP", DbType.String, null);
                    }

                    // Both AWB actions apply to every detail in the list, each through its own
                    // execution of the same procedure command within one transaction.
                    if (shipmentStatus == 3 || shipmentStatus == 4)
                    {
                        foreach (ShipmentChangeDetail Det in data.ShipmentDetailList)
                        {

                            // Reset for each detail so a previous detail's order id cannot carry
                            // over.
                            int? NumOrde = 0;
                            string Duedate = string.Format("{0:M/d/yyyy}", Det.DueUC);
                            command = new SqlCommand();

                            // Per-detail parameters are added to the shared procedure command and
                            // removed again after it runs, because the next iteration adds
                            // parameters with the same names.
                            objDB.AddInParameter(command1, "OrderType", DbType.String, Det.OrderType);
                            objDB.AddInParameter(command1, "Boxes", DbType.Int32, Det.Boxes);
                            objDB.AddInParameter(command1, "GlobalId", DbType.Guid, Det.Id);
                            objDB.AddInParameter(command1, "Comments", DbType.String, "");
                            objDB.AddInParameter(command1, "CreationUser", DbType.String, "");

                            objDB.AddInParameter(command1, "DueDate", DbType.String, Duedate);

                            objDB.AddInParameter(command1, "OrderNumber", DbType.String, Det.OrderNumber);
                            objDB.AddInParameter(command1, "Item", DbType.Int32, Det.Item);




                            // Same two-step order lookup as in SaveOrdersRequestSync, first by
                            // PONumber and then by OrderReference, both limited to the detail's
                            // due day; type "O" details get no OrderLineId.
                            if (Det.OrderType.ToUpper() != "O")
                            {
                                command.CommandText = "SELECT OrderId FROM tblOrders WHERE PONumber = @OrderNumber";
                                command.CommandText = command.CommandText + " AND DeliveryDate >= @DeliveryDateFrom ";
                                command.CommandText = command.CommandText + " AND DeliveryDate <= @DeliveryDateTo ";
                                command.Parameters.AddWithValue("@OrderNumber", Det.OrderNumber ?? string.Empty);
                                command.Parameters.AddWithValue("@DeliveryDateFrom", Duedate + " 00:00");
                                command.Parameters.AddWithValue("@DeliveryDateTo", Duedate + " 23:59");

                                NumOrde = EscalarValue(command, objDB.ConnectionString);

                                if (NumOrde == 0)
                                {
                                    command.CommandText = "SELECT OrderId FROM tblOrders WHERE OrderReference = @OrderNumber";
                                    command.CommandText = command.CommandText + " AND DeliveryDate >= @DeliveryDateFrom ";
                                    command.CommandText = command.CommandText + " AND DeliveryDate <= @DeliveryDateTo ";

                                    NumOrde = EscalarValue(command, objDB.ConnectionString);


                                }

                                if (NumOrde > 0)
                                {

                                    int? LinId = 0;

                                    command = new SqlCommand();
                                    command.CommandText = " SELECT LineId FROM tblOrderLines ";
                                    command.CommandText = command.CommandText + " WHERE OrderId = " + NumOrde.ToString(); ;
                                    command.CommandText = command.CommandText + " AND ExternalSequenceNumber = " + Convert.ToInt32(Det.Item);
                                    LinId = EscalarValue(command, objDB.ConnectionString);

                                    if (LinId > 0)
                                    {
                                        objDB.AddInParameter(command1, "OrderLineId", DbType.Int32, LinId);
                                    }
                                    else
                                    {
                                        objDB.AddInParameter(command1, "OrderLineId", DbType.Int32, null);
                                    }

                                }
                                else
                                {
                                    objDB.AddInParameter(command1, "OrderLineId", DbType.Int32, null);
                                }
                            }

                            // savedId is overwritten on each pass, so the method returns the Guid
                            // from the last detail; an empty detail list commits nothing and
                            // returns Guid.Empty.
                            savedId = Guid.Parse(objDB.ExecuteScalar(command1, transaction).ToString());
                            // Removal uses the "@"-prefixed names that SqlDatabase builds from the
                            // names given to AddInParameter.
                            command1.Parameters.RemoveAt("@OrderType");
                            command1.Parameters.RemoveAt("@Boxes");
                            command1.Parameters.RemoveAt("@GlobalId");
                            command1.Parameters.RemoveAt("@Comments");
                            command1.Parameters.RemoveAt("@CreationUser");
                            command1.Parameters.RemoveAt("@DueDate");
                            command1.Parameters.RemoveAt("@OrderNumber");
                            command1.Parameters.RemoveAt("@Item");
                            // OrderLineId is only present when the detail's type is not "O", so it
                            // is checked before removal.
                            if (command1.Parameters.Contains("@OrderLineId"))
                            {
                                command1.Parameters.RemoveAt("@OrderLineId");
                            }
                        }
                        // One commit after the loop, so a failure on any detail rolls back the
                        // details already sent.
                        transaction.Commit();
                        return savedId;
                    }
                    else
                    {

                        // Non-AWB actions use only the first detail; with an empty list the
                        // procedure runs without any of the per-detail parameters.
                        if (data.ShipmentDetailList.Count > 0)
                        {
                            ShipmentChangeDetail Det = data.ShipmentDetailList[0];
                            int? NumOrde = 0;
                            string Duedate = string.Format("{0:M/d/yyyy}", Det.DueUC);
                            command = new SqlCommand();

                            objDB.AddInParameter(command1, "OrderType", DbType.String, Det.OrderType);
                            objDB.AddInParameter(command1, "Boxes", DbType.Int32, Det.Boxes);
                            objDB.AddInParameter(command1, "GlobalId", DbType.Guid, Det.Id);
                            objDB.AddInParameter(command1, "Comments", DbType.String, "");
                            objDB.AddInParameter(command1, "CreationUser", DbType.String, "");

                            objDB.AddInParameter(command1, "DueDate", DbType.String, Duedate);

                            objDB.AddInParameter(command1, "OrderNumber", DbType.String, Det.OrderNumber);
                            objDB.AddInParameter(command1, "Item", DbType.Int32, Det.Item);




                            if (Det.OrderType.ToUpper() != "O")
                            {
                                command.CommandText = "SELECT OrderId FROM tblOrders WHERE PONumber = @OrderNumber";
                                command.CommandText = command.CommandText + " AND DeliveryDate >= @DeliveryDateFrom ";
                                command.CommandText = command.CommandText + " AND DeliveryDate <= @DeliveryDateTo ";
                                command.Parameters.AddWithValue("@OrderNumber", Det.OrderNumber ?? string.Empty);
                                command.Parameters.AddWithValue("@DeliveryDateFrom", Duedate + " 00:00");
                                command.Parameters.AddWithValue("@DeliveryDateTo", Duedate + " 23:59");

                                NumOrde = EscalarValue(command, objDB.ConnectionString);

                                if (NumOrde == 0)
                                {
                                    command.CommandText = "SELECT OrderId FROM tblOrders WHERE OrderReference = @OrderNumber";
                                    command.CommandText = command.CommandText + " AND DeliveryDate >= @DeliveryDateFrom ";
                                    command.CommandText = command.CommandText + " AND DeliveryDate <= @DeliveryDateTo ";

                                    NumOrde = EscalarValue(command, objDB.ConnectionString);


                                }

                                if (NumOrde > 0)
                                {

                                    int? LinId = 0;

                                    command = new SqlCommand();
                                    command.CommandText = " SELECT LineId FROM tblOrderLines ";
                                    command.CommandText = command.CommandText + " WHERE OrderId = " + NumOrde.ToString(); ;
                                    command.CommandText = command.CommandText + " AND ExternalSequenceNumber = " + Convert.ToInt32(Det.Item);
                                    LinId = EscalarValue(command, objDB.ConnectionString);

                                    if (LinId > 0)
                                    {
                                        objDB.AddInParameter(command1, "OrderLineId", DbType.Int32, LinId);
                                    }
                                    else
                                    {
                                        objDB.AddInParameter(command1, "OrderLineId", DbType.Int32, null);
                                    }

                                }
                                else
                                {
                                    objDB.AddInParameter(command1, "OrderLineId", DbType.Int32, null);
                                }
                            }
                        }

                        // Runs once, whether or not a detail was found, and its Guid is the
                        // method's result.
                        savedId = Guid.Parse(objDB.ExecuteScalar(command1, transaction).ToString());
                        transaction.Commit();
                        return savedId;
                    }
                }
                catch (Exception Ex)
                {
                    transaction.Rollback();
                    throw new Exception("Error Guardando. " + Ex.Message);
                }
                finally
                {
                    connection.Close();
                    connection.Dispose();
                }
            }

        }

        /// <summary>
        /// Runs a lookup on its own new SqlConnection and returns its first value as an int. No row
        /// gives null from ExecuteScalar, which Convert.ToInt32 turns into 0; a DBNull value, a
        /// non-numeric value or a query error is logged through Trace and gives null. The command
        /// is disposed along with the connection, so callers build a new one for the next lookup.
        /// </summary>
        private int? EscalarValue(SqlCommand command, string connectionString)
        {
            int? Result = null;
            using (SqlConnection connection = new SqlConnection(connectionString))
            {
                connection.Open();
                command.Connection = connection;

                try
                {
                    Result = Convert.ToInt32(command.ExecuteScalar());
                }
                catch (Exception e)
                {
                    Result = null;
                    Trace.TraceError(e.Message);
                }
                finally
                {
                    connection.Close();
                    connection.Dispose();
                    command.Dispose();
                }
            }



            return Result;
        }

        #endregion

        #region Constructors

        /// <summary>
        /// Initializes a new instance of the <see cref="ShippingRepository{TEntity}"/> class.
        /// </summary>
        /// <param name="ConnectionStringName">Name of the connection string.</param>
        public ShippingRepository(string ConnectionStringName)
        {
            connectionStringName = ConnectionStringName;
            // ConnectionStrings returns null for an unknown name, so the constructor throws
            // NullReferenceException on this line.
            stringConnection = ConfigurationManager.ConnectionStrings[ConnectionStringName].ConnectionString;
            // Requires TEntity to have a public parameterless constructor, as
            // Activator.CreateInstance<TEntity> throws otherwise.
            currentType = Activator.CreateInstance<TEntity>();
        }

        #endregion

        #region Methods

        #region Save

        /// <summary>
        /// Chooses the write path from the item's runtime type and returns that path's Guid, or
        /// Guid.Empty when the item is neither a ShipmentProposal nor a ShipmentChange.
        /// </summary>
        public Guid Save(TEntity item, Database db)
        {
            Guid Result = Guid.Empty;

            if (item as ShipmentProposal != null)
            {
                Result = SaveOrdersRequest(item, db);
            }

            if (item as ShipmentChange != null)
            {
                Result = SaveReceivedOrderLinesShipmentStatuses(item, db);
            }

            return Result;
        }

        int Domain.Core.IRepository<TEntity>.Save(TEntity item)
        {
            throw new NotImplementedException();


        }

        TEntity Domain.Core.IRepository<TEntity>.Get(string id)
        {
            throw new NotImplementedException();
        }

        List<TEntity> Domain.Core.IRepository<TEntity>.GetItems(List<string> ids)
        {
            throw new NotImplementedException();
        }
        #endregion

        /// <summary>
        /// Reads every status row with the given GlobalId into ShipmentProposal objects and then
        /// fills each one's Causes with a separate query per row; Guid.Empty returns an empty list
        /// without touching the database.
        /// </summary>
        public List<ShipmentProposal> GetOrderLineShipmentStatusById(Guid globalId)
        {
            List<ShipmentProposal> OrderLineStatus = new List<ShipmentProposal>();

            SqlDatabase sqlDatabase = new SqlDatabase(stringConnection);
            if (globalId == Guid.Empty)
                return OrderLineStatus;

            // The Guid is written into the text inside quotes in its standard hyphenated form.
            using (DbCommand cmd = sqlDatabase.GetSqlStringCommand("Select * from tblOrderLineStatuses Where GlobalId = '" + globalId + "'"))
            {
                DataSet Ds = sqlDatabase.ExecuteDataSet(cmd);

                if (Ds.Tables.Count > 0)
                {
                    DataTable dtData = new DataTable("data");
                    // RequestedDate and Boxes are read as non-nullable types, so a DBNull in
                    // either column throws; nullable OrderLineId and DueDate become empty strings
                    // when null, and a present DueDate becomes text in the current culture's
                    // format.
                    OrderLineStatus = Ds.Tables[0].AsEnumerable().Select(dr => new ShipmentProposal
                    {
                        OrderLineStatusId = dr.Field<Guid?>("OrderLineStatusId"),
                        OrderLineId = dr.Field<int?>("OrderLineId").ToString(),
                        RequestedDate = dr.Field<DateTime>("RequestedDate"),
                        ManagedDate = dr.Field<DateTime?>("ManagedDate"),
                        Boxes = dr.Field<int>("Boxes"),
                        OrderType = dr.Field<string>("OrderType"),
                        OrderNumber = dr.Field<string>("OrderNumber"),
                        Item = dr.Field<int?>("Item"),
                        ManagedOrigin = dr.Field<string>("ManagedOrigin"),
                        Responsible = dr.Field<string>("Responsible"),
                        Origin = dr.Field<string>("Origin"),
                        UC = dr.Field<string>("UC"),
                        UP = dr.Field<string>("UP"),
                        DueDate = dr.Field<DateTime?>("DueDate").ToString(),
                        RequestCategoryId = dr.Field<int?>("RequestCategoryId"),
                        RequestStatus = dr.Field<int?>("RequestStatus"),
                        Comments = dr.Field<string>("Comments"),
                        GlobalId = dr.Field<Guid?>("GlobalId"),
                        CreationUser = dr.Field<string>("CreationUser"),
                        ManagedUser = dr.Field<string>("ManagedUser"),
                        Email = dr.Field<string>("Email"),
                        Causes = new List<RequestAuthorizationCauses>()
                    }).ToList();
                }

                // Causes starts as an empty list in the projection and is then replaced for each
                // status by CausesById.
                foreach (ShipmentProposal Temp in OrderLineStatus)
                {
                    CausesById(Temp.OrderLineStatusId, sqlDatabase, Ds, Temp);
                }
            }

            return OrderLineStatus;

        }
       
        /// <summary>
        /// Reads every row of PendingStatusForMessages into OrderLineStatuses objects, keeping
        /// Causes as the raw text column instead of a list.
        /// </summary>
        public List<OrderLineStatuses> GetOrderlineStatusBymessage(Database cone)
        {
            List<OrderLineStatuses> OrderLineStatus = new List<OrderLineStatuses>();

            SqlDatabase sqlDatabase = new SqlDatabase(stringConnection);

            using (DbCommand cmd = sqlDatabase.GetSqlStringCommand("select * from PendingStatusForMessages"))
            {
                DataSet Ds = sqlDatabase.ExecuteDataSet(cmd);

                if (Ds.Tables.Count > 0)
                {
                    DataTable dtData = new DataTable("data");
                    // Columns read with non-nullable types (OrderLineId, Item, DueDate,
                    // RequestCategoryId, RequestStatus, CustomerId, FinalCustomerId, DueUp) throw
                    // on DBNull, failing the whole call; CustomerId is read as short, so that
                    // column must be a smallint for the cast to succeed.
                    OrderLineStatus = Ds.Tables[0].AsEnumerable().Select(dr => new OrderLineStatuses
                    {
                        OrderLineStatusId = dr.Field<Guid?>("OrderLineStatusId"),
                        OrderLineId =  dr.Field<int>("OrderLineId"),
                        RequestedDate = dr.Field<DateTime>("RequestedDate"),
                        ManagedDate = dr.Field<DateTime?>("ManagedDate"),
                        Boxes = dr.Field<int>("Boxes"),
                        OrderType = dr.Field<string>("OrderType"),
                        OrderNumber = dr.Field<string>("OrderNumber"),
                        Item = dr.Field<int>("item"),
                        ManagedOrigin = dr.Field<string>("ManagedOrigin"),
                        Responsible = dr.Field<string>("Responsible"),
                        Origin = dr.Field<string>("Origin"),
                        UC = dr.Field<string>("UC"),
                        UP = dr.Field<string>("UP"),
                        DueDate = dr.Field<DateTime>("DueDate"),
                        RequestCategoryId = dr.Field<int>("RequestCategoryId"),
                        RequestStatus = dr.Field<int>("RequestStatus"),
                        Comments = dr.Field<string>("Comments"),
                        GlobalId = dr.Field<Guid?>("GlobalId"),
                        CreationUser = dr.Field<string>("CreationUser"),
                        ManagedUser = dr.Field<string>("ManagedUser"),
                        CustomerId = dr.Field<short>("CustomerId"),
                        Customer = dr.Field<string>("Customer"),
                        FinalCustomerId = dr.Field<int>("FinalCustomerId"),
                        FinalCustomer = dr.Field<string>("FinalCustomer"),
                        Causes = dr.Field<string>("Causes"),
                        NameCategory = dr.Field<string>("CategoryName"),
                        NameSubCategory = dr.Field<string>("Subcategoryname"),
                        DueDateUP = dr.Field<DateTime>("DueUp"),
                        email = dr.Field<string>("Email"),
                    }).ToList();
                }              
            }

            return OrderLineStatus;
        
        }
        /// <summary>
        /// Returns the name of each request cause whose id is in the list. The ids are joined with
        /// commas into an IN clause, so ids 2 and 9 give "in(2,9)"; an empty list gives "in()",
        /// which SQL Server rejects, so callers pass at least one id.
        /// </summary>
        public List<string> GetCausesBymessage(Database cone, List<int> RequestCauseId)
        {
            SqlDatabase sqlDatabase = new SqlDatabase(stringConnection);
            List<string> Causes = new List<string>();

            using (DbCommand cmd = sqlDatabase.GetSqlStringCommand("select name from tblrequestcauses where RequestCauseId in(" + string.Join(",", RequestCauseId.Select(x => x.ToString()).ToList()) + ")"))
            {
                DataSet Ds = sqlDatabase.ExecuteDataSet(cmd);

                if (Ds.Tables.Count > 0)
                {
                    DataTable dtData = new DataTable("data");
                    // Takes the first column of each row, which is the selected name, as a string.
                    Causes = Ds.Tables[0].AsEnumerable().ToList().Select(x => x.ItemArray[0].ToString()).ToList();
                }
            }
            return Causes;
        }

        /// <summary>
        /// Returns the ServicePath and WebFlowerPath of the business unit with the given code,
        /// joined by a comma into a single string.
        /// </summary>
        public string GetEnpointCompany(string cone, string code)
        {
            SqlDatabase sqlDatabase = new SqlDatabase(stringConnection);
            string path = "";
            using (DbCommand cmd = sqlDatabase.GetSqlStringCommand("Select code,ServicePath,WebFlowerPath From  [System].[BusinessUnitConfiguration] inner join[BusinessCore].[BusinessUnits] on[System].[BusinessUnitConfiguration].BusinessUnitId = [BusinessCore].[BusinessUnits].BusinessUnitId where code = @code"))
            {
                sqlDatabase.AddInParameter(cmd, "code", DbType.String, code ?? string.Empty);
                DataSet Ds = sqlDatabase.ExecuteDataSet(cmd);
               
                // A result set is returned even with no rows, so this check does not protect
                // Rows[0]; the code must match a row, and when several match only the first is
                // used.
                if (Ds.Tables.Count > 0)
                {
                    DataTable dtData = new DataTable("data");

                    dtData = Ds.Tables[0];
                    // DBNull values convert to empty strings, so a missing path still yields a
                    // string containing the comma.
                    path = dtData.Rows[0]["ServicePath"].ToString()+",";
                    path = path + dtData.Rows[0]["WebFlowerPath"].ToString(); 
                }
            }
            return path;
        }

        /// <summary>
        /// Returns e-mail addresses for the given recipient type, taking the first column of each
        /// row as a string. After trimming, "Farm" selects non-empty e-mails of users in two fixed
        /// groups and "UC" runs the GetUsersMessage procedure for the given order; a null Type
        /// throws on Trim.
        /// </summary>
        public List<string> GetUsersEmail(string Type, string Order)
        {
            List<string> Causes = new List<string>(); 
            SqlDatabase sqlDatabase = new SqlDatabase(stringConnection);
            string query = "";
            switch (Type.Trim())
            {
                case "Farm":
                    query = string.Format("SELECT Email FROM dbo.tblUsers AS u INNER JOIN dbo.tblUserGroups AS gr ON u.UserGroupId = gr.UserGroupId WHERE gr.name in('Director Poscosecha','Auxiliar Poscosecha') and Email is not null and Email !=''");
                    break;
                case "UC":
                    // The procedure name is the first statement of the text batch, so SQL Server
                    // runs it without EXEC, with @Order supplied below.
                    query = "GetUsersMessage @Order";
                    break;
                default:
                    break;
            }

            using (DbCommand cmd = sqlDatabase.GetSqlStringCommand(query))
            {
                if (Type.Trim() == "UC")
                {
                    // The @Order parameter is added only for "UC", the only query text that refers
                    // to it; a null Order is sent as DBNull.
                    sqlDatabase.AddInParameter(cmd, "Order", DbType.String, (object)Order ?? DBNull.Value);
                }

                DataSet Ds = sqlDatabase.ExecuteDataSet(cmd);

                if (Ds.Tables.Count > 0)
                {
                    DataTable dtData = new DataTable("data");
                    Causes = Ds.Tables[0].AsEnumerable().ToList().Select(x => x.ItemArray[0].ToString()).ToList();
                }
            }
            return Causes;
        }

        /// <summary>
        /// Runs GetUsersMessage for a work order and maps each row to a UsersEmail by column
        /// position: the first column becomes PO and the second Email, so the procedure's column
        /// order must stay the same.
        /// </summary>
        public List<UsersEmail> users(string WorkOrder) {

            List<UsersEmail> UsersEmail = new List<UsersEmail>();
            SqlDatabase sqlDatabase = new SqlDatabase(stringConnection);
         
            using (DbCommand cmd = sqlDatabase.GetSqlStringCommand("GetUsersMessage @WorkOrder"))
            {
                // A null work order is sent as DBNull rather than omitted, so the procedure always
                // receives the parameter.
                sqlDatabase.AddInParameter(cmd, "WorkOrder", DbType.String, (object)WorkOrder ?? DBNull.Value);
                DataSet Ds = sqlDatabase.ExecuteDataSet(cmd);

                if (Ds.Tables[0].Rows.Count>0)
                {
                    DataTable dtData = new DataTable("data");                   
                    UsersEmail = (Ds.Tables[0].AsEnumerable().ToList().Select(x => new UsersEmail {
                    PO = x.ItemArray[0].ToString(),
                    Email = x.ItemArray[1].ToString()

                    })).ToList();
                }
            }

            return UsersEmail;

        
        }

        /// <summary>
        /// Replaces item.Causes with the rows for this status id. The guard checks the caller's
        /// dataset rather than causesData, and a null id produces an empty string literal in the query.
        /// </summary>
        private static void CausesById(Guid? OderLineStatusId, SqlDatabase Db, DataSet dataset, ShipmentProposal item)
        {
            using (DbCommand causesCommand = Db.GetSqlStringCommand("Select * from tblOrderLineStatusCauses Where OrderLineStatusId = '" + OderLineStatusId + "'"))
            {
                DataSet causesData = Db.ExecuteDataSet(causesCommand);
                if (dataset.Tables.Count > 0)
                {
                    DataTable dtData = new DataTable("data");
                    dtData = causesData.Tables[0];
                    // Each row's two int columns become strings; OrderLineStatusCauseId is stored
                    // as OrderLineShipmentStatusId, and a DBNull in either column throws.
                    item.Causes = dtData.AsEnumerable().Select(dr => new RequestAuthorizationCauses
                    {
                        OrderLineShipmentStatusId = dr.Field<int>("OrderLineStatusCauseId").ToString(),
                        RequestCauseId = dr.Field<int>("RequestCauseId").ToString()
                    }).ToList();
                }    
            }
        }

        /// <summary>
        /// Maps a stored status code to an action name: 0, 5, 6, null and any unlisted code give
        /// "Proposed", 1 "Confirmed", 2 "Rejected", 3 "Cancelled" and 4 "ContraProposal". These
        /// codes differ from the ones the change path derives from action names, where 2 is
        /// Cancelled and 3 is AssignAWB.
        /// </summary>
        private string ActionStatus(int? status)
        {
            if (status == 0 || status == 5 || status == 6)
            {
                return "Proposed";
            }
            if (status == 1)
            {
                return "Confirmed";
            }
            if (status == 4)
            {
                return "ContraProposal";
            }
            if (status == 3)
            {
                return "Cancelled";
            }
            if (status == 2)
            {
                return "Rejected";
            }

            return "Proposed";

        }

        /// <summary>
        /// Sends the item to SaveOrdersRequestSync without checking its type, so it must be a
        /// ShipmentProposal, and returns that method's Guid.
        /// </summary>
        public Guid SaveSync(TEntity shipmentProposal, Database db)
        {
            Guid Result = Guid.Empty;

            Result = SaveOrdersRequestSync(shipmentProposal, db);

            return Result;
        }
        #endregion
    }
}
