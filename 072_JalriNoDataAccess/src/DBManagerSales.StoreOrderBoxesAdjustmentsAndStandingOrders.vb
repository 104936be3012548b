' Reads and updates sales-order data in SQL Server: line quantities and prices, order lookups,
' approval checks, store-order box splits, order adjustments, bulk-flower order procedures and
' sale standing orders. Most methods open a private connection from ConnString and close and
' dispose it in a Finally block. Overloads that take a SqlCommand reuse the caller's connection
' and transaction instead. The multi-step writes (box updates, adjustment deletes, standing-order
' deactivation) run inside one SqlTransaction, so a failure at any step rolls back all earlier
' steps. The generic helpers GetDataTable, GetEntities, GetEntity and SaveEntity come from the
' shared base class.
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Runtime.CompilerServices
Imports System.Web
Imports Microsoft.ServiceBus.Messaging
Imports JalriNo.BusinessEntities
Imports GalviNor.Core
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Common.DataAccess
Imports JalriNo.Companies.BusinessEntities
Imports JalriNo.Companies.DataAccess
Imports JalriNo.Enums
Imports JalriNo.Flowers.BusinessEntities
Imports JalriNo.Flowers.DataAccess
Imports JalriNo.General.BusinessEntities
Imports JalriNo.General.DataAccess
Imports JalriNo.Integration.Core.Sale
Imports JalriNo.Products.BusinessEntities
Imports JalriNo.Products.DataAccess
Imports JalriNo.SupplyChain.BusinessEntities
Imports JalriNo.SupplyChain.DataAccess
Imports JalriNo.Tools.ModificationReportItem

Partial Public Class DBManagerSales
    Inherits DBManagerCommon

#Region "Methods"

    ''' <summary>
    ''' Builds a fresh report entry from the line's order id and line id plus the given field
    ''' change. The ModificationReportItem argument is replaced, not filled in, so callers must use
    ''' the returned object.
    ''' </summary>
    Private Function ModificarEncabezados(Product As Product, SaleOrderLine As SaleOrderLine, ModificationReportItem As ModificationReportItem, ProductName As String, FieldName As String, OldValue As String, NewValue As String, ModifiedBy As String) As ModificationReportItem
        ModificationReportItem = New ModificationReportItem

        ModificationReportItem.Id = SaleOrderLine.OrderId
        ModificationReportItem.LineId = SaleOrderLine.Id
        ModificationReportItem.Product = ProductName
        ModificationReportItem.FieldName = FieldName
        ModificationReportItem.OldValue = OldValue
        ModificationReportItem.NewValue = NewValue
        ModificationReportItem.CreatedBy = ModifiedBy

        Return ModificationReportItem
    End Function

    ''' <summary>
    ''' Counts the specifications whose product name, trimmed, equals ProductName exactly.
    ''' ProductName itself is not trimmed and the comparison is case-sensitive. A spec with a
    ''' missing product or name is skipped.
    ''' </summary>
    Public Function FindProductNameInObject(ProductName As String, ProductSpecifications As List(Of ProductSpecification)) As Integer
        Dim counter As Integer = 0
        Dim ProductSpecification As ProductSpecification


        For Each ProductSpecification In ProductSpecifications
            Try
                If ProductSpecification.Product IsNot Nothing AndAlso ProductSpecification.Product.Name IsNot Nothing AndAlso ProductName = ProductSpecification.Product.Name.Trim Then
                    counter = counter + 1
                End If
            Catch ex As Exception
                ' An exception on one element resets the running count to zero, but the loop goes
                ' on and later matches are counted again from there.
                counter = 0
            End Try
        Next

        Return counter

    End Function

    ''' <summary>
    ''' Returns 0 when the line does not exist, because a Nothing scalar converts to 0. It also
    ''' returns 0 when the query or the conversion fails.
    ''' </summary>
    Public Function GetBunchesFromLineId(ByVal LineId As Integer) As Decimal

        Dim Query As String
        Dim Connection As SqlConnection = New SqlConnection(Me.ConnString)
        Dim Command As SqlCommand = New SqlCommand()
        Dim _Bunches As Decimal


        Try
            Connection.Open()
            Command.Connection = Connection

            Query = "SELECT Bunches FROM tblOrderLines WHERE LineId =" & LineId.ToString
            Command.CommandText = Query
            _Bunches = Command.ExecuteScalar

        Catch ex As Exception
            _Bunches = 0
        Finally
            Connection.Close()
            Command.Dispose()
            Connection.Dispose()
        End Try

        Return _Bunches

    End Function

    ''' <summary>
    ''' Same pattern as GetBunchesFromLineId, reading the Boxes column. A missing line or any
    ''' failure yields 0.
    ''' </summary>
    Public Function GetBoxesFromLineId(ByVal LineId As Integer) As Decimal

        Dim Query As String
        Dim Connection As SqlConnection = New SqlConnection(Me.ConnString)
        Dim Command As SqlCommand = New SqlCommand()
        Dim _Boxes As Decimal


        Try
            Connection.Open()
            Command.Connection = Connection

            Query = "SELECT Boxes FROM tblOrderLines WHERE LineId =" & LineId.ToString
            Command.CommandText = Query
            _Boxes = Command.ExecuteScalar

        Catch ex As Exception
            _Boxes = 0
        Finally
            Connection.Close()
            Command.Dispose()
            Connection.Dispose()
        End Try

        Return _Boxes

    End Function

    ''' <summary>
    ''' Finds a sales order by customer account, optionally narrowed by PO number and by due date.
    ''' Quotes in the inputs are doubled before they are embedded in the SQL.
    ''' </summary>
    Public Function GetOrderId(ByVal PONumber As String, ByVal AccountNumber As String, ByVal DueDate As String, Optional ContextCommand As SqlCommand = Nothing) As Integer
        Dim Query As String = " SELECT tblOrders.OrderId, tblCustomers.AccountNumber, tblOrders.PONumber "
        Query = Query & " FROM tblCustomers INNER JOIN tblOrders ON tblCustomers.CustomerId = tblOrders.CustomerId "
        Query = Query & " WHERE tblCustomers.AccountNumber = '" & AccountNumber.Trim().Replace("'", "''") & "'"
        If PONumber <> "" Then
            Query = Query & " AND PONumber = '" & PONumber.Trim().Replace("'", "''") & "'"
        End If
        ' A due date D is expanded to the range D 00:00 through D 23:59, so any time on that
        ' calendar day matches.
        If DueDate <> "" Then
            Query = Query & " AND DueDate>= '" & DueDate.Trim().Replace("'", "''") & " 00:00' AND tblOrders.DueDate <= '" & DueDate.Trim().Replace("'", "''") & " 23:59'"
        End If
        Query = Query & " AND tblOrders.SalesProgram = 2 "
        Dim Order As DataTable
        ' When a ContextCommand is supplied it goes to GetDataTable, so the lookup can run on the
        ' caller's command instead of a new connection.
        If ContextCommand Is Nothing Then
            Order = Me.GetDataTable(Query)
        Else
            Order = Me.GetDataTable(Query, ContextCommand)
        End If

        ' Only a single unambiguous match returns an id. Zero matches and two or more matches both
        ' return -1, so callers cannot tell "not found" from "duplicate".
        If Order.Rows.Count > 0 And Order.Rows.Count < 2 Then
            Return Order.Rows(0)("OrderId").ToString.Trim
        Else
            Return -1
        End If
    End Function


    ''' <summary>
    ''' lineIds, StoreOrderIds and Boxes are parallel comma-separated lists, where the i-th entries
    ''' together describe one change. A list shorter than lineIds throws on indexing, and that is
    ''' caught and rolled back like any other error. The result is a status string, not an
    ''' exception: the success text, or the message of the error that caused the rollback.
    ''' </summary>
    Public Function UpdateStoreOrderBoxes(ByVal lineIds As String, ByVal StoreOrderIds As String, ByVal Boxes As String) As String
        Dim Connection As SqlConnection = New SqlConnection(ConnString)
        Dim Command As SqlCommand = New SqlCommand()
        Dim Transaction As SqlTransaction

        Dim str, str1, str2, element As String()
        Dim i As Integer = 0
        Dim queryString As String
        Dim newBox As Integer

        Dim boxesProduced As Integer
        Dim boxesInvoiced As Integer
        Dim storeId As Integer
        Dim newBoxes As Integer
        Dim row As DataRow()
        Dim filter As String = ""
        Dim dt As DataTable = New DataTable()
        ' The snapshot rows, including BoxesProduced and Invoice, are read before the transaction
        ' opens, so the checks below use the values as they were at the start of the call.
        dt = GetStoreOrderLinesDataTable(lineIds)

        Connection.Open()
        Transaction = Connection.BeginTransaction
        Command.Connection = Connection
        Command.Transaction = Transaction

        Try
            str = lineIds.Split(",")
            str1 = Boxes.Split(",")
            str2 = StoreOrderIds.Split(",")


            While i <= str.Length - 1

                newBox = CInt(str1(i))
                Dim lineId = CInt(str(i))
                Dim storeOrderId As Integer = CInt(str2(i))

                filter = "LineId = " & lineId.ToString() & " AND StoreOrderId = " & storeOrderId.ToString()

                ' Only snapshot rows matching both the line and the store order are processed. A
                ' pair with no matching row is silently skipped.
                row = dt.[Select](filter)

                For Each rowDb As DataRow In row

                    boxesInvoiced = CInt(rowDb("BoxesInvoiced"))
                    boxesProduced = CInt(rowDb("BoxesProduced"))
                    storeId = CInt(rowDb("StoreId"))
                    storeOrderId = CInt(rowDb("StoreOrderId"))
                    Dim orderId As Integer = CInt(rowDb("OrderId"))

                    ' A new box count of zero or less is ignored, so this method can never clear a
                    ' store's allocation.
                    If newBox > 0 Then
                        Dim InvoiceId = rowDb("Invoice")

                        ' Changes are allowed only while the line is not yet invoiced. An invoiced
                        ' line aborts the whole batch through the Throw below.
                        If InvoiceId Is DBNull.Value Then
                            queryString = " UPDATE tblOrderLinesAndCustomers SET Boxes = " & newBox.ToString
                            queryString = queryString & " WHERE LineId = " & lineId.ToString & " AND CustomerId = " & storeId.ToString

                            Command.CommandText = queryString
                            Command.ExecuteNonQuery()

                            ' The line total is recomputed as the sum over all stores after this
                            ' store's change. For example, stores holding 3 and 5 boxes with the
                            ' first changed to 4 give 9. If BoxesProduced is 10, the exception
                            ' below rolls back every change in the batch.
                            queryString = "SELECT SUM(Boxes) AS Boxes FROM tblOrderLinesAndCustomers"
                            queryString = queryString & " WHERE LineId = " & lineId.ToString

                            Command.CommandText = queryString
                            newBoxes = CInt(Command.ExecuteScalar())
                            If newBoxes < boxesProduced Then
                                Throw New Exception("Error: boxes cannot be less than boxes produced")
                            End If
                            queryString = " UPDATE tblOrderLines SET Boxes = " & newBoxes.ToString
                            queryString = queryString & " WHERE LineId = " & lineId.ToString

                            Command.CommandText = queryString
                            Command.ExecuteNonQuery()

                            ' The store order's amount and box totals are re-summed from
                            ' qryStoreOrderLines on the same command. The per-store update above
                            ' is therefore already visible inside the transaction when these sums
                            ' run.
                            queryString = "SELECT SUM(Amount) FROM qryStoreOrderLines WHERE storeOrderId = " & storeOrderId.ToString
                            Command.CommandText = queryString
                            Dim amount As Decimal = CDec(Command.ExecuteScalar())

                            queryString = "SELECT SUM(Boxes) AS Boxes FROM qryStoreOrderLines"
                            queryString = queryString & " WHERE StoreOrderId = " & storeOrderId.ToString

                            Command.CommandText = queryString
                            Dim storeOrderBoxes As Integer = CInt(Command.ExecuteScalar())


                            queryString = "UPDATE tblStoreorders SET Boxes = " & storeOrderBoxes.ToString
                            queryString = queryString & "WHERE StoreOrderId = " & storeOrderId.ToString
                            Command.CommandText = queryString
                            Command.ExecuteNonQuery()


                            ' The invariant culture keeps the decimal separator a dot regardless
                            ' of the server's regional settings.
                            queryString = "UPDATE tblStoreorders SET Amount = " & amount.ToString(System.Globalization.CultureInfo.InvariantCulture)
                            queryString = queryString & "WHERE StoreOrderId = " & storeOrderId.ToString
                            Command.CommandText = queryString
                            Command.ExecuteNonQuery()
                        Else
                            Throw New Exception("Error: Order " & orderId.ToString & "  is already invoiced ")
                        End If
                    End If
                Next

                i = i + 1

            End While
            ' The commit happens only after every list entry has been processed, so the batch is
            ' all-or-nothing.
            Transaction.Commit()
            Return "Boxes has been updated successfully"
        Catch ex As Exception
            Dim Message As String = ex.Message
            Transaction.Rollback()
            Return Message
        Finally
            Connection.Close()
            Connection.Dispose()
            Command.Dispose()
        End Try


    End Function

    ''' <summary>
    ''' Despite the parameter name, the ids are matched against LineId. Each comma-separated entry
    ''' is trimmed and kept only if it parses as an integer, so " 12" becomes "12" and non-numeric
    ''' text is dropped before it reaches the SQL.
    ''' </summary>
    Public Function GetStoreOrderLinesDataTable(ByVal StoreOrderIds As String) As DataTable

        Dim Query As String = "  SELECT * FROM qryStoreOrderLines "
        Dim SafeIds As New List(Of String)
        Dim ParsedId As Integer
        If StoreOrderIds IsNot Nothing Then
            For Each Item As String In StoreOrderIds.Split(","c)
                If Integer.TryParse(Item.Trim(), ParsedId) Then SafeIds.Add(ParsedId.ToString)
            Next
        End If
        Query = Query & " WHERE LineId IN (" & String.Join(",", SafeIds) & ")"

        Return Me.GetDataTable(Query)

    End Function

    ''' <summary>
    ''' Runs on the caller's command, replacing its CommandText, so it can take part in the caller's
    ''' open transaction.
    ''' </summary>
    Public Function IsSaleOrderLineApproved(LineId As Integer, Command As SqlCommand) As String
        Dim Result As String = ""
        Command.CommandText = " SELECT ApprovedBy FROM tblOrderLines WHERE LineId = " & LineId.ToString


        Try
            Dim reader As Object = Command.ExecuteScalar
            ' Returns the approver text, or an empty string when ApprovedBy is null. A missing
            ' line gives a Nothing scalar whose ToString throws, and the Catch turns that into an
            ' empty string too.
            If reader IsNot DBNull.Value Then Result = reader.ToString

        Catch ex As Exception
            Result = ""
        End Try


        Return Result

    End Function

    ''' <summary>
    ''' True when at least one line of the order has a non-null ApprovedBy. A query failure is
    ''' reported as false, the same as no approved lines.
    ''' </summary>
    Public Function OrderHasAnyLinesApproved(OrderId As Integer) As Boolean
        Dim _Result As Boolean = False
        Dim val As Integer


        Dim sqlConnection As SqlConnection = New SqlConnection(ConnString)
        Dim cmd As SqlCommand = New SqlCommand()
        Dim Reader As SqlDataReader


        Try
            sqlConnection.Open()
            cmd.Connection = sqlConnection

            cmd.CommandText = "SELECT COUNT(*) FROM tblOrderLines WHERE OrderId = " & OrderId.ToString & " AND ApprovedBy IS NOT NULL"
            val = cmd.ExecuteScalar

        Catch ex As Exception
            val = 0
        Finally
            sqlConnection.Close()
            cmd.Dispose()
            sqlConnection.Dispose()
        End Try

        If val = 0 Then
            _Result = False
        Else
            _Result = True
        End If
        Return _Result

    End Function

    ''' <summary>
    ''' Same check as the overload above, but on the caller's command so it sees uncommitted changes
    ''' in the caller's transaction. Errors again count as not approved.
    ''' </summary>
    Public Function OrderHasAnyLinesApproved(OrderId As Integer, Command As SqlCommand) As Boolean
        Dim _Result As Boolean = False
        Dim val As Integer

        Try
            Command.CommandText = "SELECT COUNT(*) FROM tblOrderLines WHERE OrderId = " & OrderId.ToString & " AND ApprovedBy IS NOT NULL"
            val = Command.ExecuteScalar

        Catch ex As Exception
            val = 0
        End Try

        If val = 0 Then
            _Result = False
        Else
            _Result = True
        End If
        Return _Result

    End Function

    ''' <summary>
    ''' Takes the price from the recipe's line with the highest LineId. A recipe with no lines
    ''' yields 0 through the Nothing-to-Decimal conversion, and any failure also gives 0.
    ''' </summary>
    Public Function GetLastPriceSold(RecipeId As Integer) As Decimal


        Dim sqlConnection As SqlConnection = New SqlConnection(ConnString)
        Dim cmd As SqlCommand = New SqlCommand()
        Dim Reader As SqlDataReader
        Dim _Price As Decimal

        Try
            sqlConnection.Open()
            cmd.Connection = sqlConnection

            cmd.CommandText = " SELECT TOP(1) Price FROM tblOrderLines WHERE RecipeId = " & RecipeId.ToString
            cmd.CommandText += " ORDER BY LineId DESC"
            _Price = cmd.ExecuteScalar

        Catch ex As Exception
            _Price = 0
        Finally
            sqlConnection.Close()
            cmd.Dispose()
            sqlConnection.Dispose()
        End Try

        Return _Price

    End Function


    ''' <summary>
    ''' Returns an empty list when the order has no adjustments, but Nothing when reading fails
    ''' partway. Callers must handle both cases. The connection is opened outside the Try, so a
    ''' failure to connect propagates to the caller.
    ''' </summary>
    Public Function GetOrderAdjustments(OrderId As Integer) As List(Of OrderAdjustment)
        Dim Connection As SqlConnection = New SqlConnection(Me.ConnString)
        Dim Command As SqlCommand = New SqlCommand()
        Dim DataReader As IDataReader = Nothing
        Dim _OrderAdjustment As OrderAdjustment = New OrderAdjustment
        Dim _OrderAdjustments As List(Of OrderAdjustment) = New List(Of OrderAdjustment)

        Connection.Open()
        Command.Connection = Connection
        Command.CommandText = " SELECT * FROM tblOrdersAdjustments WHERE OrderId = " & OrderId.ToString
        Try
            DataReader = Command.ExecuteReader
            Do While DataReader.Read
                ' Each row is mapped by LoadOrderAdjustment while the reader is positioned on it.
                _OrderAdjustment = LoadOrderAdjustment(DataReader)
                _OrderAdjustments.Add(_OrderAdjustment)
            Loop
        Catch ex As Exception
            _OrderAdjustments = Nothing
        Finally
            If DataReader IsNot Nothing Then
                If Not DataReader.IsClosed Then
                    DataReader.Close()
                    DataReader.Dispose()
                End If
            End If
            Connection.Close()
            Connection.Dispose()
            Command.Dispose()
        End Try
        Return _OrderAdjustments
    End Function


    ''' <summary>
    ''' Calls the GetBulkFlowerOrder stored procedure with the order id. The connection is never
    ''' opened here: SqlDataAdapter.Fill opens a closed connection itself and closes it again
    ''' afterwards.
    ''' </summary>
    Public Function GetBulkFlowerOrder(ByVal OrderId As Integer) As DataTable
        Dim Command As New SqlClient.SqlCommand
        Dim Adapter As New SqlClient.SqlDataAdapter
        Dim Connection As New SqlClient.SqlConnection(ConnString)
        Dim Data As New DataTable

        Try
            Command.Connection = Connection
            Command.CommandType = CommandType.StoredProcedure
            Command.CommandText = "GetBulkFlowerOrder"


            Command.Parameters.AddWithValue("@OrderId", OrderId)

            Adapter.SelectCommand = Command

            Adapter.Fill(Data)

        Catch ex As Exception

            ' Errors propagate to the caller unchanged. The Finally block still disposes the
            ' connection and command.
            Throw

        Finally

            If Command.Connection.State = ConnectionState.Open Then Connection.Close()
            Connection.Dispose()
            Command.Dispose()

        End Try

        ' The parameters are cleared after the command is disposed, and the returned table is
        ' unaffected by it.
        Command.Parameters.Clear()

        Return Data

    End Function

    ''' <summary>
    ''' Declared as a Function but never returns a value, so callers always receive Nothing. Its
    ''' effect is only the stored procedure call, and errors are rethrown after cleanup.
    ''' </summary>
    Public Function DeleteOrderLinesFromBulkProduct(ByVal OrderId As Integer)
        Dim Connection As New SqlConnection(ConnString)
        Dim Command As New SqlClient.SqlCommand
        Dim validationDetail As Boolean = False
        Dim IsEoq As Boolean
        Dim _Adapter As SqlDataAdapter = New SqlDataAdapter()

        Connection.Open()
        Command.Connection = Connection
        Try
            Command.CommandType = CommandType.StoredProcedure
            Command.CommandText = "DeleteOrderLinesFromBulkProduct"

            Command.Parameters.AddWithValue("@OrderId", OrderId)
            Command.ExecuteNonQuery()
        Catch ex As Exception
            Throw ex
        Finally
            If Command.Connection.State = ConnectionState.Open Then Connection.Close()
            Connection.Dispose()
            Command.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Maps the reader's current row into an OrderAdjustment with a nested AdjustmentType. The
    ''' caller must have already advanced the reader with Read.
    ''' </summary>
    Public Function LoadOrderAdjustment(DataReader As IDataReader) As OrderAdjustment
        Dim OrderAdjustment As OrderAdjustment = New OrderAdjustment
        Dim DBManagerGeneral As DBManagerGeneral = New DBManagerGeneral(ConnString)
        Dim AdjustmentType As AdjustmentType

        ' The ids and the application mode are assigned directly, so a DBNull in these columns
        ' fails the conversion and aborts the caller's read loop. The name, value and amount
        ' columns go through Cast instead.
        OrderAdjustment.Id = DataReader("OrderAdjustmentId")
        OrderAdjustment.OrderId = DataReader("OrderId")
        AdjustmentType = New AdjustmentType()
        AdjustmentType.Id = DataReader("AdjustmentTypeId")
        AdjustmentType.ApplicationMode = DataReader("AdjustmentApplicationModeId")
        AdjustmentType.Name = Cast(DataReader("AdjustmentName"), TypeCode.String, False)
        OrderAdjustment.AdjustmentType = AdjustmentType
        OrderAdjustment.Value = Cast(DataReader("Value"), TypeCode.Decimal, False)
        OrderAdjustment.Amount = Cast(DataReader("Amount"), TypeCode.Decimal, False)

        Return OrderAdjustment
    End Function

    ''' <summary>
    ''' Removes one adjustment type from an order, first its line-level rows and then the
    ''' order-level row, in a single transaction. On failure the transaction is rolled back and the
    ''' error rethrown.
    ''' </summary>
    Public Sub DeleteOrderAdjustment(AdjustmentTypeId As Integer, OrderId As Integer)
        Dim Connection As SqlConnection = New SqlConnection(Me.ConnString)
        Dim Command As SqlCommand = New SqlCommand()
        Dim Transaction As SqlTransaction
        Dim Query As String
        Dim Lines As DataTable = New DataTable()
        Dim LineIds As String = ""
        Dim OrderAdjustmentId As Integer

        ' The order's line ids are gathered before the transaction opens. They limit the
        ' line-level delete to this order's lines.
        Lines = GetOrderLinesDataTable(OrderId)

        For Each row As DataRow In Lines.Rows
            LineIds += row("LineId").ToString + ","
        Next
        ' An order with no lines leaves LineIds empty. The line-level delete is then skipped.
        LineIds = LineIds.TrimEnd(",")

        Connection.Open()
        Transaction = Connection.BeginTransaction
        Command.Connection = Connection
        Command.Transaction = Transaction

        Try
            ' ExecuteScalar returns the first matching OrderAdjustmentId. The line-level delete
            ' below targets only that id, while the order-level delete removes every row of this
            ' type on the order.
            Query = "SELECT OrderAdjustmentId FROM tblOrdersAdjustments WHERE AdjustmentTypeId = " & AdjustmentTypeId.ToString & " AND OrderId = " & OrderId.ToString
            Command.CommandText = Query
            OrderAdjustmentId = Command.ExecuteScalar

            If LineIds <> "" Then
                ' Line-level rows must go before the order-level row, because they are located
                ' through its OrderAdjustmentId.
                Query = "DELETE FROM tblOrderLinesAdjustments WHERE OrderAdjustmentId = " & OrderAdjustmentId.ToString & " AND OrderLineId IN (" & LineIds & ")"
                Command.CommandText = Query
                Command.ExecuteNonQuery()
            End If

            Query = "DELETE FROM tblOrdersAdjustments WHERE OrderId = " & OrderId.ToString & " AND AdjustmentTypeId = " & AdjustmentTypeId.ToString
            Command.CommandText = Query
            Command.ExecuteNonQuery()

            Transaction.Commit()
        Catch ex As Exception
            Transaction.Rollback()
            Throw ex
        Finally
            Connection.Close()
            Connection.Dispose()
            Command.Dispose()
        End Try
    End Sub


    ''' <summary>
    ''' GetEntities maps every row of the table with IsActive = 1 into SaleStandingOrder objects.
    ''' </summary>
    Public Function GetActiveSaleStandingOrders() As List(Of SaleStandingOrder)
        Dim Query As String

        Query = "SELECT * FROM tblSaleStandingOrders WHERE IsActive = 1"

        Return GetEntities(Of SaleStandingOrder)(Query)

    End Function

    ''' <summary>
    ''' Loads one standing order by id through the base class's GetEntity.
    ''' </summary>
    Public Function GetSaleStandingOrder(SaleStandingOrderId As Integer) As SaleStandingOrder
        Dim Query As String

        Query = "SELECT * FROM tblSaleStandingOrders WHERE SaleStandingOrderId = " & SaleStandingOrderId.ToString

        Return GetEntity(Of SaleStandingOrder)(Query)
    End Function

    ''' <summary>
    ''' Looks up the standing order for the customer and trimmed PO number. If it exists it is
    ''' reactivated with a refreshed week range and due day; otherwise a new one is created. Either
    ''' way the stored entity is returned.
    ''' </summary>
    Public Function CreateOrActivateSaleStandingOrder(SaleOrder As SaleOrder, InAdvanceWeeks As Integer) As SaleStandingOrder
        Dim ThisWeek As CalendarWeek
        Dim DBManagerGeneral As New DBManagerGeneral(ConnString)
        Dim Connection As SqlConnection = New SqlConnection(ConnString)
        Dim Command As SqlCommand = New SqlCommand()
        Dim ExistingOrderId As Integer?
        Dim SaleStandingOrder As SaleStandingOrder
        Dim CalendarWeeks As List(Of CalendarWeek)
        Dim ToWeekId As Integer

        ' The current calendar week marks the start of the range, and WeekTo is found by index
        ' position in the full list of calendar weeks.
        ThisWeek = DBManagerGeneral.GetCalendarWeekByDate(Now())
        CalendarWeeks = DBManagerGeneral.GetCalendarWeeks

        ToWeekId = -1

        Connection.Open()
        Command.Connection = Connection

        Try
            Dim DueWeek As Object = (From item As CalendarWeek In CalendarWeeks Where item.Id = ThisWeek.Id Select item).FirstOrDefault

            ' For example, with this week at index 10 and InAdvanceWeeks = 4, WeekTo is the id at
            ' index 14 when the list has more than 14 weeks. With 12 weeks the range runs past the
            ' end, so WeekTo stays -1.
            If CalendarWeeks.IndexOf(DueWeek) + InAdvanceWeeks < CalendarWeeks.Count Then
                ToWeekId = CalendarWeeks(CalendarWeeks.IndexOf(DueWeek) + InAdvanceWeeks).Id
            End If

            ' The stored OrderNumber is right-trimmed in SQL and the PO number is trimmed here, so
            ' trailing spaces on either side do not prevent a match.
            Command.CommandText = "SELECT SaleStandingOrderId FROM tblSaleStandingOrders WHERE CustomerId = " + SaleOrder.Customer.Id.ToString + " AND RTRIM(OrderNumber) = " + DBManagerCommon.FormatSQLString(SaleOrder.PONumber.Trim())
            ExistingOrderId = Command.ExecuteScalar()
            ' ExecuteScalar gives Nothing when no row matches, which leaves the nullable id
            ' without a value and sends control to the create branch.
            If ExistingOrderId.HasValue Then
                Command.CommandText = "UPDATE tblSaleStandingOrders SET LastActivationDate = GETDATE(), IsActive = 1, " & _
                                                                       " WeekFrom = " & ThisWeek.Id.ToString & ", " & _
                                                                       " WeekTo = " & ToWeekId.ToString & ", " & _
                                                                       " DueDay = " & SaleOrder.StandingOrderDayOfWeek.ToString & _
                                                                       " WHERE SaleStandingOrderId = " & ExistingOrderId.Value.ToString
                Command.ExecuteNonQuery()
                ' The row is re-read after the update, so the returned object reflects the stored
                ' values, including the database-side LastActivationDate.
                SaleStandingOrder = GetSaleStandingOrder(ExistingOrderId.Value)
            Else
                SaleStandingOrder = New SaleStandingOrder
                SaleStandingOrder.CustomerId = SaleOrder.Customer.Id
                SaleStandingOrder.OrderNumber = SaleOrder.PONumber.Trim()
                SaleStandingOrder.DueDay = SaleOrder.StandingOrderDayOfWeek
                SaleStandingOrder.WeekFrom = ThisWeek.Id
                SaleStandingOrder.WeekTo = ToWeekId
                SaleStandingOrder.CreatedBy = SaleOrder.CreatedBy
                SaleStandingOrder.CreationDate = Now()
                SaleStandingOrder.DateModified = Now()
                SaleStandingOrder.LastActivationDate = Now()
                SaleStandingOrder.IsActive = True

                ' SaveEntity's return value replaces the local object, so the caller receives what
                ' the base class saved.
                SaleStandingOrder = SaveEntity(Of SaleStandingOrder)(SaleStandingOrder)
            End If
        Catch ex As Exception
            Throw ex
        Finally
            Connection.Close()
            Connection.Dispose()
            Command.Dispose()
        End Try

        Return SaleStandingOrder
    End Function

    ''' <summary>
    ''' Deactivates each standing order and voids its instances, all in one transaction. A failure
    ''' on any order rolls back every order in the list and rethrows the error.
    ''' </summary>
    Public Sub InactiveSaleStandingOrders(SaleStandingOrders As List(Of SaleStandingOrder))
        Dim Connection As SqlConnection = New SqlConnection(ConnString)
        Dim Command As SqlCommand = New SqlCommand()
        Dim Transaction As SqlTransaction

        Connection.Open()
        Transaction = Connection.BeginTransaction
        Command.Connection = Connection
        Command.Transaction = Transaction
        ' The command timeout is one hour, because voiding instances for many standing orders on a
        ' single command can run long.
        Command.CommandTimeout = 3600

        Try
            For Each SaleStandingOrder As SaleStandingOrder In SaleStandingOrders
                Command.CommandText = "UPDATE tblSaleStandingOrders SET IsActive = 0 WHERE SaleStandingOrderId = " & SaleStandingOrder.Id.ToString
                Command.ExecuteNonQuery()

                ' The shared command carries the open transaction, so the voiding done there
                ' commits or rolls back together with the IsActive updates.
                VoidSaleStandingOrdersInstances(SaleStandingOrder, Command)

            Next
            Transaction.Commit()
        Catch ex As Exception
            Transaction.Rollback()
            Throw ex
        Finally
            Connection.Close()
            Connection.Dispose()
            Command.Dispose()
        End Try
    End Sub

#End Region

End Class
