' Holds sales data-access helpers that run SQL Server stored procedures and queries for special
' orders, order consecutives, local market and bulk flower order checks, and order snapshots. Most
' methods open and dispose their own connection from ConnString. SaveConsecutiveWF and
' UpdateProductOrderLineFromSaleOrderLine instead reuse a caller's SqlCommand, overwrite its text
' and parameters, and restore its command type afterward. Consecutive numbers come from a second
' database reached through TVConnectionString and are gated by general and accounting settings;
' failures in that request go to the event log through SaveLogConsecutiveGeneration.
' SaveOrderSnapshot chains the snapshot steps: product snapshots, then the order data from
' GetOrderSnapshot, a tblOrderSnapshots row, a stored JSON document keyed by the same GUID, a link
' step and an optional integration queue send.
Imports System.Data.SqlClient
Imports JalriNo.Common.DataAccess
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Products.BusinessEntities
Imports JalriNo.Products.DataAccess
Imports JalriNo.SupplyChain.BusinessEntities
Imports JalriNo.BusinessEntities
Imports System.Linq
Imports JalriNo.General.BusinessEntities
Imports JalriNo.General.DataAccess
Imports JalriNo.Flowers.BusinessEntities
Imports JalriNo.Hardgoods.BusinessEntities
Imports JalriNo.Hardgoods.DataAccess
Imports JalriNo.Flowers.DataAccess
Imports System.Text
Imports GalviNorAzure.CrossCutting
Imports Microsoft.ServiceBus
Imports JalriNo.Infra.ServiceBus
Imports JalriNo.Integration.Core
Imports GalviNor.Core.Win.DataAccess
Imports LZStringCSharp

Partial Public Class DBManagerSales
    Inherits DBManagerCommon

#Region "Properties"
#End Region

#Region "Methods"

    ''' <summary>
    ''' Dates are sent as yyyyMMdd, e.g. 3 February 2024 becomes '20240203'.
    ''' </summary>
    Public Function GetSpecialOrdersByStoreOrderId(StoreOrderId As Integer, DeliveryDateFrom As Date, DeliveryDateTo As Date) As DataTable

        ' The invariant culture keeps the date text in yyyyMMdd form whatever the thread culture
        ' is. The whole EXEC statement is built as text and run through GetDataTable, so the
        ' procedure receives the id and both dates as literals.
        Dim strSQL As String = $"EXEC GetSpecialOrdersByStoreOrder {StoreOrderId.ToString()}, '{DeliveryDateFrom.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture)}', '{DeliveryDateTo.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture)}'"


        Return GetDataTable(strSQL)

    End Function
    ''' <summary>
    ''' Runs MSPApplyRules for a single order on a connection it creates itself. Any error is
    ''' rethrown to the caller only after the Finally block has closed the connection and disposed
    ''' the connection and command.
    ''' </summary>
    Public Sub ApplyProductionCenterRules(orderId As Integer)
        Dim connection As SqlConnection = New SqlConnection(ConnString)
        Dim command As SqlCommand = New SqlCommand()
        Dim param As SqlParameter = Nothing

        param = New SqlParameter()
        param.ParameterName = "@orderId"
        param.Direction = ParameterDirection.Input
        param.Value = orderId
        command.Parameters.Add(param)

        command.CommandText = "MSPApplyRules"
        command.CommandType = CommandType.StoredProcedure

        Try
            connection.Open()
            command.Connection = connection
            command.ExecuteNonQuery()
        Catch ex As Exception
            Throw ex
        Finally
            connection.Close()
            connection.Dispose()
            command.Dispose()
        End Try
    End Sub

    Private Sub ApplySaveSaleOrderValidations(OrderId As Integer)
        Dim connection As SqlConnection = New SqlConnection(ConnString)
        Dim command As SqlCommand = New SqlCommand()
        Dim param As SqlParameter = Nothing

        param = New SqlParameter()
        param.ParameterName = "@SaleOrderId"
        param.Direction = ParameterDirection.Input
        param.Value = OrderId
        command.Parameters.Add(param)

        command.CommandText = "ApplySaveSaleOrderValidations"
        command.CommandType = CommandType.StoredProcedure

        Try
            connection.Open()
            command.Connection = connection
            command.ExecuteNonQuery()
        Catch ex As Exception
            Throw ex
        Finally
            connection.Close()
            connection.Dispose()
            command.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' The Orders string is passed unchanged to the procedure. Only the rows of the first result
    ''' table are turned into SaleOrder objects. CastDataRowsToSaleOrders also receives the whole
    ''' DataSet and a products manager built on the same connection string.
    ''' </summary>
    Public Function GetSaleOrdersOrderLinesStoreOrders(Orders As String) As List(Of SaleOrder)

        Dim ds As New DataSet()
        Dim dt As New DataTable()
        Dim da As New SqlDataAdapter()

        Dim conn As New SqlConnection(ConnString)
        Dim cmd As New SqlCommand
        Dim dbProduct As New JalriNo.Products.DataAccess.DBManagerProducts(ConnString)

        conn.Open()
        cmd.Connection = conn
        Try
            cmd.CommandText = "GetSaleOrdersOrderLinesStoreOrders"
            cmd.CommandType = CommandType.StoredProcedure
            cmd.Parameters.AddWithValue("@Orders", Orders)

            da.SelectCommand = cmd
            da.Fill(ds)
            ' Return runs before the Finally block, so the connection and command are still
            ' disposed after the list is built.
            Return CastDataRowsToSaleOrders(ds.Tables(0).Rows.Cast(Of DataRow)(), ds, dbProduct)
        Catch ex As Exception
            Throw ex
        Finally
            conn.Close()
            conn.Dispose()
            cmd.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' A fixed in-memory lookup that makes no database call. For ids 0 to 4 it sets Id, Code and
    ''' Name; for example 3 gives Code "CB" and Name "Consumer Bunch". Any other id returns a new
    ''' entity whose fields this method leaves unset.
    ''' </summary>
    Public Function GetProductType(ProductTypeId As Integer) As JalriNo.Products.BusinessEntities.ProductType

        Dim productTypeEntity As New JalriNo.Products.BusinessEntities.ProductType

        Select Case ProductTypeId
            Case 0
                productTypeEntity.Id = 0
                productTypeEntity.Code = "BQ"
                productTypeEntity.Name = "Mix Bouquet"
            Case 1
                productTypeEntity.Id = 1
                productTypeEntity.Code = "BR"
                productTypeEntity.Name = "Rose Bouquet"
            Case 2
                productTypeEntity.Id = 2
                productTypeEntity.Code = "AR"
                productTypeEntity.Name = "Arragement"
            Case 3
                productTypeEntity.Id = 3
                productTypeEntity.Code = "CB"
                productTypeEntity.Name = "Consumer Bunch"
            Case 4
                productTypeEntity.Id = 4
                productTypeEntity.Code = "BK"
                productTypeEntity.Name = "Bulk"
        End Select

        Return productTypeEntity

    End Function

    ''' <summary>
    ''' Returns True only when ExecuteNonQuery finishes. On a database error the exception is
    ''' rethrown, so callers see the exception rather than a False result.
    ''' </summary>
    Public Function UpdateProductName(ComboId As Integer, ProductName As String, UserName As String) As Boolean

        Dim conn As New SqlConnection(ConnString)
        Dim cmd As New SqlCommand
        Dim success As Boolean = False

        Dim da As New SqlDataAdapter

        conn.Open()
        cmd.Connection = conn

        Try
            cmd.CommandType = CommandType.StoredProcedure
            cmd.CommandText = "UpdateProductName"
            cmd.Parameters.AddWithValue("@ComboId", ComboId)
            cmd.Parameters.AddWithValue("@ProductName", ProductName)
            cmd.Parameters.AddWithValue("@UserName", UserName)
            cmd.ExecuteNonQuery()
            success = True
        Catch ex As Exception
            success = False
            Throw ex
        Finally
            conn.Close()
            conn.Dispose()
            cmd.Dispose()
        End Try

        Return success

    End Function

    ''' <summary>
    ''' Asks the external database for a consecutive number and returns -1 when the settings skip
    ''' the request. A missing CompanyTypeId falls back to 0, and a missing GetConsecutive
    ''' accounting setting falls back to False.
    ''' </summary>
    Private Function GetConsecutive(TypeOrder As Integer, OrderNumber As Integer, CustomerId As Integer) As Integer
        Dim settingsManager As New DBManagerSettings(ConnString)
        Dim customerManager As New DBManagerCustomers(ConnString)
        Dim companyType As Integer = CInt(If(settingsManager.GetGeneralSettings()("CompanyTypeId"), 0))
        Dim getConsecutiveSetting As Boolean = CBool(If(settingsManager.GetAccountingSettings(Nothing)("GetConsecutive"), 0))
        Dim dt As New DataTable
        Dim consecutive As Integer = -1

        Try
            ' The customer check runs on every call, even when the gating below ends up False.
            Dim localMarketCustomer = customerManager.IsLocalMarketCustomer(CustomerId)

            ' The request goes ahead only when the setting is on and the company type is 0, or the
            ' type is 2 and the customer is a local market customer. For example, type 2 with a
            ' non-local customer skips the request and returns -1.
            If getConsecutiveSetting And (companyType = 0 Or (companyType = 2 And localMarketCustomer)) Then
                If Not String.IsNullOrEmpty(TVConnectionString) Then
                    ' The company code is the first column of the first row of tblCompanies, read
                    ' from the main database and sent to the external procedure.
                    Dim companyCode As String = ExecuteScalar("SELECT Code FROM tblCompanies").ToString()

                    Using conn As New SqlConnection(TVConnectionString)
                        Using cmd As New SqlCommand("[Integration].[GetConsecutive]", conn)
                            cmd.CommandType = CommandType.StoredProcedure
                            cmd.Parameters.AddWithValue("@CompanyCode", companyCode)
                            cmd.Parameters.AddWithValue("@OrderType", TypeOrder)
                            cmd.Parameters.AddWithValue("@OrderNumber", OrderNumber)
                            cmd.Parameters.AddWithValue("@UCs", String.Empty)
                            cmd.Connection.Open()
                            Using da As New SqlDataAdapter(cmd)
                                da.Fill(dt)
                                ' Only the Consecutive column of the first returned row is read.
                                ' An empty result makes Rows(0) throw, and that error is logged
                                ' and rethrown by the outer Catch.
                                Dim ok As Boolean = Integer.TryParse(dt.Rows(0)("Consecutive").ToString(), consecutive)
                                If Not ok Then
                                    consecutive = -1
                                    ' This path logs twice: once here, and again in the outer
                                    ' Catch when the thrown exception arrives there.
                                    SaveLogConsecutiveGeneration(OrderNumber, "El consecutivo no se genero correctamente " & dt.Rows(0)("Consecutive").ToString())
                                    Throw New Exception("El consecutivo no se genero correctamente " & dt.Rows(0)("Consecutive").ToString())
                                End If
                            End Using
                        End Using
                    End Using
                Else
                    ' A blank TVConnectionString is an error only when the gating above passed;
                    ' otherwise the method quietly returns -1.
                    SaveLogConsecutiveGeneration(OrderNumber, "MDS Connection String is NULL")
                    Throw New Exception("MDS Connection String is NULL")
                End If
            End If
        Catch ex As Exception
            SaveLogConsecutiveGeneration(OrderNumber, ex.Message)
            Throw ex
        End Try

        ' Holds the parsed number, or -1 when the settings skipped the request.
        Return consecutive
    End Function

    ''' <summary>
    ''' Bulk flower variant of GetConsecutive. It gates only on the setting and on company types 0
    ''' or 2, with no local market check, and it sends the given Consecutive along with the order.
    ''' It never throws for request failures: they are logged and -1 is returned, so callers must
    ''' test for -1.
    ''' </summary>
    Private Function GetConsecutiveBulkFlowerOrder(Consecutive As Integer, TypeOrder As Integer, OrderNumber As Integer) As Integer
        Dim settingsManager As New DBManagerSettings(ConnString)
        Dim companyType As Integer = CInt(If(settingsManager.GetGeneralSettings()("CompanyTypeId"), 0))
        Dim getConsecutive As Boolean = CBool(If(settingsManager.GetAccountingSettings(Nothing)("GetConsecutive"), 0))
        Dim dt As New DataTable

        Dim auxConsecutive As Integer = -1

        ' Validation of Bulk Flower job
        If (Consecutive = 0) Then
            ' A zero input consecutive is logged and rejected before any settings gating or
            ' external call.
            SaveLogConsecutiveGeneration(OrderNumber, "Consecutive for Bulk flower Order is 0")
            Return auxConsecutive
        End If

        If getConsecutive And (companyType = 0 Or companyType = 2) Then
            If Not String.IsNullOrEmpty(TVConnectionString) Then
                Try
                    Dim companyCode As String = ExecuteScalar("SELECT Code FROM tblCompanies").ToString()

                    Using conn As New SqlConnection(TVConnectionString)
                        Using cmd As New SqlCommand("[Integration].[GetConsecutiveBulkFlowerOrder]", conn)
                            cmd.CommandType = CommandType.StoredProcedure
                            cmd.Parameters.AddWithValue("@CompanyCode", companyCode)
                            cmd.Parameters.AddWithValue("@OrderType", TypeOrder)
                            cmd.Parameters.AddWithValue("@Consecutive", Consecutive)
                            cmd.Parameters.AddWithValue("@OrderNumber", OrderNumber)
                            cmd.Parameters.AddWithValue("@UCs", String.Empty)
                            cmd.Connection.Open()
                            Using da As New SqlDataAdapter(cmd)
                                da.Fill(dt)
                                ' When TryParse fails it sets auxConsecutive to 0, so the next
                                ' lines put it back to -1.
                                Dim ok As Boolean = Integer.TryParse(dt.Rows(0)("Consecutive").ToString(), auxConsecutive)
                                If Not ok Then
                                    auxConsecutive = -1
                                    SaveLogConsecutiveGeneration(OrderNumber, "El consecutivo no se genero correctamente " & dt.Rows(0)("Consecutive").ToString())
                                End If
                            End Using
                        End Using
                    End Using
                Catch ex As Exception
                    ' The exception is swallowed here, so auxConsecutive is still -1 unless the
                    ' parse had already succeeded.
                    SaveLogConsecutiveGeneration(OrderNumber, ex.Message)
                End Try
            Else
                SaveLogConsecutiveGeneration(OrderNumber, "MDS Connection String is NULL")
            End If
        End If

        Return auxConsecutive
    End Function

    ''' <summary>
    ''' Used only for its side effect of writing an error entry through
    ''' DBManagerCommon.SaveEventLogItem under the integration name "SAGTransfer". For OrderNumber
    ''' 1234 and message "X", the entry has Message "Error X" and Value "Order Id: 1234".
    ''' </summary>
    Private Function SaveLogConsecutiveGeneration(OrderNumber As Integer, Message As String)
        Dim commonManager As New JalriNo.Common.DataAccess.DBManagerCommon(ConnString)

        Dim integrationName As String = "SAGTransfer"
        Dim eventLogItem As New JalriNo.Common.BusinessEntities.EventLogItem
        With eventLogItem
            .EventType = EventLogType.Error
            .LogDateTime = Now()
            .User = "SyncSAG"
            .Category = "Invoice"
            .Source = "WSSAG"
            .Message = "Error " & Message
            .Value = String.Format("Order Id: {0}", OrderNumber)
        End With
        commonManager.SaveEventLogItem(integrationName, eventLogItem)
    End Function

    ''' <summary>
    ''' Stores a consecutive through SaveOutputOrder using the caller's command, with whatever
    ''' connection it already has, and does nothing when Command is Nothing. Errors are logged with
    ''' the same fields as SaveLogConsecutiveGeneration and are not rethrown.
    ''' </summary>
    Private Function SaveConsecutiveWF(Consecutive As Integer, OrderId As Integer, Command As SqlCommand, CreatedBy As String)
        If Command IsNot Nothing Then
            Dim oldCommandType As CommandType = Command.CommandType
            Try
                Command.CommandType = CommandType.StoredProcedure
                Command.CommandText = "SaveOutputOrder"
                Command.Parameters.Clear()

                Command.Parameters.AddWithValue("@OrderId", OrderId)
                Command.Parameters.AddWithValue("@Consecutive", Consecutive)
                Command.Parameters.AddWithValue("@UserName", CreatedBy)
                Command.ExecuteNonQuery()
            Catch ex As Exception
                Dim commonManager As New JalriNo.Common.DataAccess.DBManagerCommon(ConnString)

                Dim integrationName As String = "SAGTransfer"
                Dim eventLogItem As New JalriNo.Common.BusinessEntities.EventLogItem
                With eventLogItem
                    .EventType = EventLogType.Error
                    .LogDateTime = Now()
                    .User = "SyncSAG"
                    .Category = "Invoice"
                    .Source = "WSSAG"
                    .Message = "Error " & ex.Message
                    .Value = String.Format("Order Id: {0}", OrderId)
                End With
                commonManager.SaveEventLogItem(integrationName, eventLogItem)
            End Try

            ' Runs after both success and a caught error. It restores only the command type and
            ' clears the parameters, so CommandText is left as "SaveOutputOrder" and the caller
            ' must set its own text again before reuse.
            Command.CommandType = oldCommandType
            Command.Parameters.Clear()
        End If
    End Function

    ''' <summary>
    ''' Reads consecutive data for an order from the main database's GetConsecutive procedure, which
    ''' is separate from the external [Integration].[GetConsecutive] procedure. The connection is
    ''' never opened here, so Fill opens it and closes it itself.
    ''' </summary>
    Public Function GetConsecutiveWF(OrderId As Integer) As DataTable
        Dim command As New SqlCommand
        Dim adapter As New SqlDataAdapter
        Dim connection As New SqlConnection(ConnString)
        Dim dt As New DataTable

        Try
            command.Connection = connection
            command.CommandType = CommandType.StoredProcedure
            command.CommandText = "GetConsecutive"
            command.Parameters.AddWithValue("@OrderId", OrderId)
            adapter.SelectCommand = command
            adapter.Fill(dt)

        Catch e As Exception
            Throw
        Finally
            If command.Connection.State = ConnectionState.Open Then
                connection.Close()
            End If

            connection.Dispose()
            command.Dispose()
        End Try

        command.Parameters.Clear()
        Return dt
    End Function

    ''' <summary>
    ''' Returns the OrderId and Consecutive columns for one order through a parameterized query. An
    ''' unknown id gives an empty table rather than an error.
    ''' </summary>
    Public Function GetOrderInfo(OrderId As Integer) As DataTable
        Dim connection As New SqlConnection(ConnString)
        Dim command As New SqlCommand
        Dim adapter As New SqlDataAdapter
        Dim dt As New DataTable
        Try
            command.Connection = connection
            command.CommandType = CommandType.Text
            command.CommandText = "SELECT OrderId, Consecutive FROM tblOrders WHERE OrderId = @OrderId"
            command.Parameters.AddWithValue("@OrderId", OrderId)

            ' Opening the connection explicitly means Fill leaves it open, which is why the
            ' Finally block checks the state and closes it.
            If command.Connection.State = ConnectionState.Closed Then
                command.Connection.Open()
            End If
            adapter.SelectCommand = command
            adapter.Fill(dt)

        Catch ex As Exception
            Throw
        Finally
            If command.Connection.State = ConnectionState.Open Then
                connection.Close()
            End If

            connection.Dispose()
            command.Dispose()
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Newtonsoft.Json writes each DataTable as a JSON array with one object per row, keyed by
    ''' column name. The procedure receives both arrays as text, and nothing is returned.
    ''' </summary>
    Public Function SaveOutputOrderLineStems(dtProducts As DataTable, dtOrders As DataTable)

        Dim linesJson = Newtonsoft.Json.JsonConvert.SerializeObject(dtProducts)
        Dim ordersJson = Newtonsoft.Json.JsonConvert.SerializeObject(dtOrders)

        Using conn As New SqlConnection(ConnString)
            Using cmd As New SqlCommand("SaveOutputOrderLineStems", conn)
                cmd.CommandType = System.Data.CommandType.StoredProcedure

                cmd.Parameters.AddWithValue("@jsonLines", linesJson)
                cmd.Parameters.AddWithValue("@jsonOrders", ordersJson)

                cmd.Connection.Open()
                cmd.ExecuteNonQuery()
            End Using
        End Using

    End Function

    ''' <summary>
    ''' The option price is passed as text to the procedure, exactly as given.
    ''' </summary>
    Public Function SaveOptionPriceForLocalMarket(outputId As Integer, optionPrice As String)

        Using conn As New SqlConnection(ConnString)
            Using cmd As New SqlCommand("SaveOptionPriceForLocalMarket", conn)
                cmd.CommandType = CommandType.StoredProcedure

                cmd.Parameters.AddWithValue("@OutputId", outputId)
                cmd.Parameters.AddWithValue("@OptionPrice", optionPrice)

                cmd.Connection.Open()
                cmd.ExecuteNonQuery()
            End Using
        End Using

    End Function

    ''' <summary>
    ''' ExecuteScalar returns the first column of the first row. When the procedure returns no rows,
    ''' result stays Nothing.
    ''' </summary>
    Public Function GetOptionPriceForLocalMarket(OrderId As Integer, OutputId As Integer) As String
        Dim result As String
        Using conn As New SqlConnection(ConnString)
            Using cmd As New SqlCommand("GetOptionPriceForLocalMarket", conn)
                cmd.CommandType = CommandType.StoredProcedure

                cmd.Parameters.AddWithValue("@OrderId", OrderId)
                cmd.Parameters.AddWithValue("@OutputId", OutputId)

                cmd.Connection.Open()
                result = cmd.ExecuteScalar()
            End Using
        End Using
        Return result
    End Function

    ''' <summary>
    ''' Returns the procedure's rows unchanged. Fill runs on a connection that was opened
    ''' beforehand, and the Using blocks close it.
    ''' </summary>
    Public Function GetOutputOrderLinesIds(OutputOrderId As Integer) As DataTable
        Dim dtResults As New DataTable()
        Using conn As New SqlConnection(ConnString)
            Using cmd As New SqlCommand("GetOutputOrderLinesIds", conn)
                cmd.CommandType = CommandType.StoredProcedure

                cmd.Parameters.AddWithValue("@OutputOrderId", OutputOrderId)

                cmd.Connection.Open()
                Using da As New SqlDataAdapter(cmd)
                    da.Fill(dtResults)
                End Using
            End Using
        End Using

        Return dtResults
    End Function
    ''' <summary>
    ''' The id list is sent as a JSON array; for example {12, 15} becomes "[12,15]". The scalar
    ''' result is converted to Integer, and a call that returns no row yields 0.
    ''' </summary>
    Public Function CanReturnOrCancelOrderstoBulkFlower(OrderIds As List(Of Integer)) As Integer
        Dim dt As New DataTable()
        Dim result As Integer = 0
        'Convert the list to json
        Dim listTojson = Newtonsoft.Json.JsonConvert.SerializeObject(OrderIds)


        Using conn As New SqlConnection(ConnString)
            Using cmd As New SqlCommand("CanReturnOrCancelOrders", conn)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@orderIds", listTojson)
                cmd.Connection.Open()
                result = cmd.ExecuteScalar()
            End Using
        End Using

        Return result

    End Function
    ''' <summary>
    ''' Returns the procedure's first scalar value as an Integer. A result of Nothing converts to 0.
    ''' </summary>
    Public Function GetAccessToCreateNewLineForBulkFlower(OrderId As Integer) As Integer
        Dim dt As New DataTable()
        Dim result As Integer = 0

        Using conn As New SqlConnection(ConnString)
            Using cmd As New SqlCommand("GetAccessBulkFlowerLines", conn)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@OrderId", OrderId)
                cmd.Connection.Open()
                result = cmd.ExecuteScalar()
            End Using
        End Using

        Return result

    End Function

    ''' <summary>
    ''' The scalar is converted to Date. When no row comes back, the result is the default Date
    ''' value rather than an error.
    ''' </summary>
    Public Function GetDateReturned(OrderId As Integer) As Date
        Dim result As Date

        Using conn As New SqlConnection(ConnString)
            Using cmd As New SqlCommand("GetDateReturnedForLocalMarketRemission", conn)
                cmd.CommandType = CommandType.StoredProcedure

                cmd.Parameters.AddWithValue("@OrderId", OrderId)

                cmd.Connection.Open()
                result = cmd.ExecuteScalar()
            End Using
        End Using

        Return result
    End Function

    ''' <summary>
    ''' Returns the procedure's scalar as an Integer. Nothing becomes 0 when no row is returned.
    ''' </summary>
    Public Function GetCustomerIdForLocalMarketRemission(OrderId As Integer) As Integer
        Dim result As Integer
        Using conn As New SqlConnection(ConnString)
            Using cmd As New SqlCommand("GetCustomerIdForLocalMarketRemission", conn)
                cmd.CommandType = CommandType.StoredProcedure

                cmd.Parameters.AddWithValue("@OrderId", OrderId)
                cmd.Connection.Open()
                result = cmd.ExecuteScalar()
            End Using
        End Using

        Return result
    End Function

    Public Function GetConsecutiveForPrinted(OrderId As Integer, CustomerId As Integer) As Integer
        Dim TypeOrder As Integer = 1 ' Printed
        ' The order id is passed as GetConsecutive's OrderNumber, so it is the value sent as
        ' @OrderNumber and written into any log entries.
        Return GetConsecutive(TypeOrder, OrderId, CustomerId)
    End Function

    ''' <summary>
    ''' Calls the same SaveOutputOrder procedure as SaveConsecutiveWF, but on its own connection,
    ''' and errors here propagate to the caller instead of being logged.
    ''' </summary>
    Public Function SaveConsecutive(OrderId As Integer, Consecutive As Integer, UserName As String)
        Using conn As New SqlConnection(ConnString)
            Using cmd As New SqlCommand("SaveOutputOrder", conn)
                cmd.CommandType = CommandType.StoredProcedure

                cmd.Parameters.AddWithValue("@OrderId", OrderId)
                cmd.Parameters.AddWithValue("@Consecutive", Consecutive)
                cmd.Parameters.AddWithValue("@UserName", UserName)

                cmd.Connection.Open()
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Function

    ''' <summary>
    ''' ReturnedId is sent to the procedure as a single string, exactly as given.
    ''' </summary>
    Public Function UpdateMultiReturnPrintedEstatus(ReturnedId As String)
        Using conn As New SqlConnection(ConnString)
            Using cmd As New SqlCommand("UpdateMultiReturnPrintedEstatus", conn)
                cmd.CommandType = CommandType.StoredProcedure

                cmd.Parameters.AddWithValue("@ReturnedId", ReturnedId)

                cmd.Connection.Open()
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Order of steps: save each product line snapshot, read the order, insert a tblOrderSnapshots
    ''' row, store the JSON document, link order and product snapshots, and optionally queue it.
    ''' There is no shared transaction, so a failure partway leaves the earlier steps in place.
    ''' </summary>
    Public Sub SaveOrderSnapshot(SaleOrderId As Integer, LinesProductsId As List(Of Integer), CreateBy As String, SalesProgram As Integer, Optional OrderTypeSaleOrder As Integer = 1)

        Dim containerName As String = "ordersnapshot"
        Dim commonManager As New DBManagerCommon(ConnString)
        Dim dbManagerProduct As New DBManagerProducts(connectionString)

        ' One GUID per call serves as the row key, the stored document name, and the id that is
        ' linked and queued.
        Dim snapshotId As Guid = Guid.NewGuid()

        Dim companyCode = ExecuteScalar("SELECT Code FROM tblCompanies").ToString()

        ' Product snapshots are saved before the order data is even read, so they exist even when
        ' the order query below returns nothing.
        For Each productLineId As Integer In LinesProductsId
            dbManagerProduct.SaveProductSnapshot(productLineId, companyCode, CreateBy)
        Next

        Dim dsOrder As DataSet = GetOrderSnapshot(SaleOrderId, OrderTypeSaleOrder)

        ' When the query returns no tables or no rows, nothing beyond the product snapshots is
        ' written.
        If dsOrder.Tables.Count > 0 AndAlso dsOrder.Tables(0).Rows.Count > 0 Then
            Dim jsonString As Object
            Dim jsonByte As Byte()
            Dim contentType = "json"

            ' The order type recorded and compared below comes from the returned data, not from
            ' the OrderTypeSaleOrder argument.
            Dim orderType = dsOrder.Tables(0).Rows(0)("OrderTypeId")

            jsonString = commonManager.ConvertDataSetToJson(dsOrder)
            jsonByte = Encoding.UTF8.GetBytes(jsonString)

            Using conn As New SqlConnection(ConnString)
                conn.Open()
                Dim sqlCommandText As String = " INSERT INTO tblOrderSnapshots (OrderSnapshotId, OrderId, OrderTypeId, CreationUtcDate, CreatedBy) VALUES
                                                   (@OrderSnapshotId, @OrderId, @OrderTypeId, GETUTCDATE(), @CreatedBy)"
                Using cmd As New SqlCommand(sqlCommandText, conn)
                    ' The GUID is stored in its string form, the same text used as the document
                    ' name.
                    cmd.Parameters.AddWithValue("@OrderSnapshotId", snapshotId.ToString())
                    cmd.Parameters.AddWithValue("@OrderId", SaleOrderId)
                    cmd.Parameters.AddWithValue("@OrderTypeId", orderType)
                    cmd.Parameters.AddWithValue("@CreatedBy", CreateBy.ToString())
                    cmd.ExecuteNonQuery()
                End Using
            End Using

            ' The document is stored after the row insert, so if this call throws, the row already
            ' exists without its document.
            commonManager.SaveDocumentToBlob(snapshotId.ToString(), companyCode, jsonByte, contentType, containerName)

            LinkOrderAndProductSnapshots(snapshotId)

            ' The snapshot is queued only when the returned type equals OrderTypeSaleOrder and
            ' SalesProgram is 0. For example, with the default 1, a row type of 1 and SalesProgram
            ' 0 it is queued; with SalesProgram 3 it is not.
            If orderType = OrderTypeSaleOrder AndAlso SalesProgram = 0 Then
                SendOrderSnapshotToIntegrationQueue(snapshotId.ToString(), companyCode)
            End If
        End If
    End Sub

    ''' <summary>
    ''' SaleOrderId is declared as String, so an Integer argument is converted to text before it is
    ''' bound. Every result set the procedure returns becomes its own table, in order.
    ''' </summary>
    Public Function GetOrderSnapshot(SaleOrderId As String, OrderType As Integer) As DataSet
        Dim ds As New DataSet()

        Using conn As New SqlConnection(ConnString)
            Using cmd As New SqlCommand("[dbo].[GetOrderSnapshot]", conn)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@OrderId", SaleOrderId)
                cmd.Parameters.AddWithValue("@OrderTypeId", OrderType)

                cmd.Connection.Open()

                Using da As New SqlDataAdapter(cmd)
                    da.Fill(ds)
                End Using
            End Using
        End Using

        Return ds
    End Function

    ''' <summary>
    ''' Runs on the caller's command and connection, which must already be usable for
    ''' ExecuteNonQuery. An empty list returns early without changing the command.
    ''' </summary>
    Public Sub UpdateProductOrderLineFromSaleOrderLine(lineIds As List(Of Integer), ByRef command As SqlCommand)

        If lineIds.Count <= 0 Then
            Return
        End If

        Dim oldCommandType As Object = command.CommandType

        command.CommandText = "UpdateProductOrderLineFromSaleOrderLine"
        command.CommandType = CommandType.StoredProcedure
        command.Parameters.Clear()

        ' The ids are joined with commas into one value; for example {4, 9, 21} becomes "4,9,21".
        command.Parameters.Add("@LineIds", String.Join(",", lineIds))
        command.ExecuteNonQuery()

        ' This restore is skipped if ExecuteNonQuery throws, and even on success CommandText keeps
        ' the procedure name.
        command.Parameters.Clear()
        command.CommandType = oldCommandType

    End Sub

    ''' <summary>
    ''' Records that an order was created from an order in another company, keyed by the company
    ''' code, on its own connection.
    ''' </summary>
    Public Sub SaveIntercompanyLog(companyCode As String, orderIdOrigin As Integer, orderId As Integer)
        Using conn As New SqlConnection(ConnString)
            Using cmd As New SqlCommand("SaveIntercompanyLog", conn)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@OrderIdOrigin", orderIdOrigin)
                cmd.Parameters.AddWithValue("@OrderId", orderId)
                cmd.Parameters.AddWithValue("@CompanyCode", companyCode)
                cmd.Connection.Open()
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub
#End Region

End Class
