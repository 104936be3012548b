' Data access for sales orders: rescheduling farm order lines, running a production-planning
' stored procedure per line, logging order changes, deleting order lines, setting PO numbers, and
' looking up orders, invoices, customer codes and lookup tables. Methods that create their own
' SqlConnection from ConnString open it, run their SQL and close it in a Finally block. The others
' build SQL text and hand it to the helpers GetDataTable, ExecuteScalar and GetScalar. Overloads
' that take a caller's SqlCommand run on that command's connection and transaction and overwrite
' its CommandText, so the caller must open the connection and finish the transaction.
' DeleteSaleOrderLines runs one command through an invoice check, the deletes and the change
' records, then commits them together.
Imports JalriNo.BusinessEntities
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Common.DataAccess
Imports System.Data.SqlClient
Imports System.Text

Partial Public Class DBManagerSales
    Inherits DBManagerCommon

#Region "Business Methods"

#End Region

#Region "Get Scalar Methods"

#End Region

#Region "Update Methods"

    ''' <summary>
    ''' This method updates the requested ship date based on a collection of order line ids
    ''' </summary>
    ''' <param name="OrderLineChangeDateAttrs"></param>
    ''' <returns> A list of order line change date object attributes updated </returns>
    Public Function ChangeFarmOrderLinesDatesByLineId(ByVal OrderLineChangeDateAttrs As System.Collections.Generic.List(Of JalriNo.BusinessEntities.OrderLineChangeDateAttribute)) As System.Collections.Generic.List(Of JalriNo.BusinessEntities.OrderLineChangeDateAttribute)
        ' All updates go out as one batch of statements on one command. Each line gets its own
        ' index-suffixed parameters so names never collide: two lines produce @RequestDate0 and
        ' @RequestDate1. The input list is returned as passed in. With an empty list the command
        ' text stays empty, which SqlCommand rejects when executed.
        Dim Command As New SqlClient.SqlCommand
        Command.Connection = New SqlClient.SqlConnection(ConnString)
        Dim CommandString As New StringBuilder
        Dim Index As Integer = 0

        Command.Connection.Open()
        Try
            ' The server date is read once, before any statement text is set, so every updated row
            ' gets the same DateModified.
            Dim CurrentServerDate As DateTime = GetServerDate(Command)

            For Each OrderLineChangeDateAttr As OrderLineChangeDateAttribute In OrderLineChangeDateAttrs
                ' Index counts lines in list order and is the only thing that keeps each
                ' statement's parameter names apart.
                Dim SIndex As String = Index.ToString
                CommandString.Append("UPDATE tblFarmLines SET RequestDate = @RequestDate" & SIndex & ", DateModified = @DateModified" & SIndex & ", ModifiedBy = @ModifiedBy" & SIndex & " WHERE LineId = @SubLineId" & SIndex & "; ")

                ' Only the date part is kept, so a request date at 14:30 is stored as 00:00 of
                ' that day.
                Command.Parameters.AddWithValue("@RequestDate" & SIndex, New Date(OrderLineChangeDateAttr.NewRequestDate.Year, OrderLineChangeDateAttr.NewRequestDate.Month, OrderLineChangeDateAttr.NewRequestDate.Day))
                Command.Parameters.AddWithValue("@DateModified" & SIndex, CurrentServerDate)
                Command.Parameters.AddWithValue("@ModifiedBy" & SIndex, OrderLineChangeDateAttr.ModifiedBy)
                Command.Parameters.AddWithValue("@SubLineId" & SIndex, OrderLineChangeDateAttr.OrderLineId)
                Index += 1
            Next

            ' The batch is sent only after the loop, so either every statement is sent together
            ' or, if building fails, none is.
            Command.CommandText = CommandString.ToString()

            Command.ExecuteNonQuery()
        Catch ex As Exception
            Throw ex
        Finally
            Command.Connection.Close()
        End Try
        Return OrderLineChangeDateAttrs
    End Function

    Public Function SaveProductionPlanningOrderLinesBoxes(ByVal Orderlines As System.Collections.Generic.List(Of Integer)) As Object


        ' Runs the stored procedure once per order line id, reusing one parameter whose value
        ' changes on each pass. There is no transaction, so if a call fails partway, the calls
        ' already made stay applied.
        Dim Command As New System.Data.SqlClient.SqlCommand

        Command.Connection = New System.Data.SqlClient.SqlConnection(ConnString)
        Command.CommandType = System.Data.CommandType.StoredProcedure

        Command.CommandText = "SaveProductionPlanningOrderLinesBoxes"


        ' Add Parameters 
        Dim param As New System.Data.SqlClient.SqlParameter
        param.ParameterName = "@OrderLineId"
        param.Direction = System.Data.ParameterDirection.Input
        Command.Parameters.Add(param)

        Try
            Command.Connection.Open()
            For Each Orderline As Integer In Orderlines
                param.Value = Orderline
                Command.ExecuteNonQuery()

            Next


        Catch ex As Exception
            Throw ex
        Finally


            ' Cleanup goes through the CloseConnection and CloseCommand helpers instead of closing
            ' and disposing directly.
            CloseConnection(Command.Connection())
            CloseCommand(Command)

        End Try

    End Function


    ''' <summary>
    ''' This method generate a new order change after updating the total boxes or bunches
    ''' in Tbl
    ''' </summary>
    ''' <param name="ChangedBy"></param>
    ''' <param name="LineId"></param>
    ''' <param name="FieldName"></param>
    ''' <param name="OldTotalPack"></param>
    ''' <param name="NewTotalPack"></param>
    ''' <returns></returns>
    Public Function InsertOrderChange(ByVal ChangedBy As String, ByVal LineId As Integer, ByVal FieldName As String, ByVal OldTotalPack As Integer, ByVal NewTotalPack As Integer) As Boolean
        ' Finds the order of the line, then calls the other InsertOrderChange overload with the
        ' old and new pack counts, an empty string and -1. Any exception from either step is
        ' swallowed and reported as False.
        Dim result As Boolean
        Dim CommandText As String = ""
        Dim OrderId As Integer = -1

        CommandText = "SELECT OrderId FROM tblOrderLines WHERE LineId = " & LineId.ToString()
        Try
            OrderId = Convert.ToInt32(GetScalar(CommandText))
            InsertOrderChange(OrderId, ChangedBy, FieldName, OldTotalPack, NewTotalPack, "", LineId, -1)
            result = True
        Catch ex As Exception
            result = False
        End Try

        Return result
    End Function

    Public Function GetOrderIdByLineId(ByVal LineId As Integer, ByRef Command As SqlClient.SqlCommand) As Integer

        Dim CommandString As String
        Dim OrderId As Integer
        Try
            CommandString = "SELECT OrderId From tblOrderLines WHERE LineId = " & LineId.ToString
            Command.CommandText = CommandString

            ' Uses the caller's command with its connection and transaction, and replaces its
            ' CommandText. A missing line converts to 0. A failure is passed to the caller.
            OrderId = Command.ExecuteScalar()
        Catch ex As Exception
            Throw
        End Try

        Return OrderId

    End Function
    ''' <summary>
    ''' Standalone version that opens its own connection for the single lookup and disposes the
    ''' command afterwards.
    ''' </summary>
    Public Function GetOrderIdByLineId(ByVal LineId As Integer) As Integer

        Dim CommandString As String
        Dim OrderId As Integer
        Dim Command As New SqlClient.SqlCommand
        Command.Connection = New SqlClient.SqlConnection(ConnString)
        Command.Connection.Open()
        CommandString = "SELECT OrderId From tblOrderLines WHERE LineId = " & LineId.ToString
        Command.CommandText = CommandString
        Try
            ' The scalar converts implicitly to Integer, so a line that does not exist yields 0
            ' rather than an error.
            OrderId = Command.ExecuteScalar()
        Catch ex As Exception
            Throw ex
        Finally
            Command.Connection.Close()
            Command.Dispose()
        End Try
        Return OrderId

    End Function
    Public Function GetSalesProgram() As DataTable

        Dim CommandText As String

        ' Returns every row and column of the sales program table, unfiltered.
        CommandText = " SELECT * FROM tblSalesPrograms"
        Return GetDataTable(CommandText)
    End Function

    Public Function GetSalesProgramBalance() As DataTable

        Dim CommandText As String
        Dim SalesPrograms As String = "Sale"

        ' Excludes the program named "Sale". Rows whose Name is NULL also drop out, because a
        ' comparison with NULL is never true.
        CommandText = " SELECT * FROM tblSalesPrograms WHERE Name != '" & SalesPrograms & "'"
        Return GetDataTable(CommandText)

    End Function

    Public Function GetSaleTypes() As DataTable

        Dim CommandText As String

        ' Returns every row and column of the sale types table.
        CommandText = " SELECT * FROM tblSaleTypes"

        Return GetDataTable(CommandText)


    End Function

    Public Sub DeleteSaleOrderLines(ByVal OrderId As Integer, ByVal User As String, ByVal fieldName As String, ByVal RecipeIds As List(Of String), ByVal LinesIds As List(Of Integer))

        Dim LineId As Integer
        Dim iCounter As Integer = 0

        Dim InvoiceId As Integer?

        Dim CommandText As String = ""

        Dim cnx As New SqlClient.SqlConnection(ConnString)
        Dim Command As New SqlClient.SqlCommand
        Dim Transaction As SqlClient.SqlTransaction
        Try
            cnx.Open()
            Command.Connection = cnx
            Transaction = cnx.BeginTransaction
            Command.Transaction = Transaction

            'validate the Order has no Invoices associated
            CommandText = "SELECT TOP 1 Invoice FROM tblInvoices WHERE OrderId = " & OrderId.ToString
            Command.CommandText = CommandText
            ' With no invoice row the scalar is Nothing, so InvoiceId has no value and deletion
            ' proceeds.
            InvoiceId = Command.ExecuteScalar

            If InvoiceId.HasValue Then
                ' Throwing inside the Try sends control to the Catch, which rolls back before
                ' rethrowing.
                Throw New Exception("The Order was already Invoiced, Lines cannot be deleted")
            End If

            For Each LineId In LinesIds
                ' OrderId is also in the WHERE clause, so a line id belonging to another order
                ' deletes nothing here.
                CommandText = "DELETE FROM tblOrderLines WHERE OrderId = " & OrderId.ToString & " AND LineId = " & LineId.ToString
                Command.CommandText = CommandText
                Command.ExecuteNonQuery()

                ' Customer links are removed by line id alone.
                CommandText = "DELETE FROM tblOrderLinesAndCustomers WHERE LineId = " & LineId.ToString
                Command.CommandText = CommandText
                Command.ExecuteNonQuery()

                ' The change record is written with this same command, which carries the
                ' transaction, so it is committed or rolled back together with the deletes.
                InsertOrderChange(OrderId, User, fieldName, "-", "-", RecipeIds(iCounter), LineId, -1, Command)
                iCounter += 1
            Next

            Transaction.Commit()

        Catch ex As Exception
            ' Transaction is still Nothing if opening the connection or starting the transaction
            ' failed, so there is nothing to roll back.
            If Transaction IsNot Nothing Then Transaction.Rollback()
            Throw ex
        Finally
            cnx.Close()
            If Transaction IsNot Nothing Then Transaction.Dispose()
            Command.Dispose()
            cnx.Dispose()
        End Try

    End Sub
    ''' <summary>
    ''' Checks if there is an existing Sale for a customer and due date, it is used to avoid duplicated sales
    ''' </summary>
    ''' <param name="PONumber"></param>
    ''' <param name="CustomerId"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetExistingSaleOrderId(ByVal CustomerId As Integer, ByVal DueDate As Date, ByVal PONumber As String) As Integer?
        ' Passing 0 days selects the exact due-date match in the overload.
        Return GetExistingSaleOrderId(CustomerId, DueDate, PONumber, 0)
    End Function
    ''' <summary>
    ''' Checks if there is an existing Sale for a customer and due date, it is used to avoid duplicated sales
    ''' </summary>
    ''' <param name="PONumber"></param>
    ''' <param name="CustomerId"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetExistingSaleOrderId(ByVal CustomerId As Integer, ByVal DueDate As Date, ByVal PONumber As String, ByVal BetweenDays As Integer) As Integer?
        ' When BetweenDays is positive, half of it is applied on each side of the due date, using
        ' floating division and keeping only the date part. For a due date D at midnight, 4 gives
        ' D-2 00:00 to D+2 23:59. 3 gives D-1.5 and D+1.5, which format as D-2 and D+1, so the
        ' window becomes D-2 00:00 to D+1 23:59.
        Dim Result As Object
        Dim CommandText As String = "  SELECT OrderId FROM tblOrders "

        CommandText += " WHERE PONumber = " + FormatSQLString(PONumber)
        CommandText += " AND CustomerId = " + FormatSQLString(CustomerId)
        If BetweenDays > 0 Then
            CommandText += " AND DueDate BETWEEN '" & DueDate.AddDays(-(BetweenDays / 2)).ToString("yyyy-MM-dd") & " 00:00'"
            CommandText += " AND '" & DueDate.AddDays((BetweenDays / 2)).ToString("yyyy-MM-dd") & " 23:59'"
        Else
            ' The exact branch matches midnight only, so a stored due date with a time of day is
            ' not found.
            CommandText += " AND DueDate = '" & DueDate.ToString("yyyy-MM-dd") & " 00:00'"
        End If

        CommandText += " AND PONumber IS NOT NULL "

        ' The SQL has no ORDER BY, so when several orders match, which OrderId comes back is not
        ' fixed.
        Result = ExecuteScalar(CommandText)
        ' No row or a NULL result becomes an empty Integer?, which callers read as "no existing
        ' sale".
        If Result Is Nothing OrElse Result Is DBNull.Value Then
            Return Nothing
        Else
            Return CInt(Result)
        End If
    End Function

    ''' <summary>
    ''' Checks if there is an existing Sale for a customer and due date, it is used to avoid duplicated sales
    ''' </summary>
    ''' <param name="PONumber"></param>
    ''' <param name="StoreId"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetExistingSaleStoreOrderId(ByVal StoreId As Integer, ByVal DueDate As Date, ByVal PONumber As String) As Integer?
        Return GetExistingSaleStoreOrderId(StoreId, DueDate, PONumber, 0)
    End Function
    ''' <summary>
    ''' Checks if there is an existing Sale for a customer and due date, it is used to avoid duplicated sales
    ''' </summary>
    ''' <param name="PONumber"></param>
    ''' <param name="StoreId"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetExistingSaleStoreOrderId(ByVal StoreId As Integer, ByVal DueDate As Date, ByVal PONumber As String, ByVal BetweenDays As Integer) As Integer?
        ' Same matching as GetExistingSaleOrderId, but PO number and store come from
        ' tblStoreOrders, the due date comes from the joined tblOrders, and the value returned is
        ' the StoreOrderId.
        Dim Result As Object
        Dim CommandText As String = "  SELECT tblStoreOrders.StoreOrderId "
        CommandText += " FROM tblStoreOrders INNER JOIN tblOrders ON tblStoreOrders.OrderId = tblOrders.OrderId "
        CommandText += " WHERE tblStoreOrders.PONumber = " + FormatSQLString(PONumber)
        CommandText += " AND tblStoreOrders.StoreId = " + FormatSQLString(StoreId)
        If BetweenDays > 0 Then
            CommandText += " AND tblOrders.DueDate BETWEEN '" & DueDate.AddDays(-(BetweenDays / 2)).ToString("yyyy-MM-dd") & " 00:00'"
            CommandText += " AND '" & DueDate.AddDays((BetweenDays / 2)).ToString("yyyy-MM-dd") & " 23:59'"
        Else
            CommandText += " AND tblOrders.DueDate = '" & DueDate.ToString("yyyy-MM-dd") & " 00:00'"
        End If
        CommandText += " AND tblStoreOrders.PONumber IS NOT NULL "

        Result = ExecuteScalar(CommandText)
        If Result Is Nothing OrElse Result Is DBNull.Value Then
            Return Nothing
        Else
            Return CInt(Result)
        End If
    End Function

    Public Function GetNumberOfInvoicesByIntegrationNumber(ByVal InvoiceIntegrationNumber As String) As Integer
        Dim CommandText As String

        ' COUNT always returns one row, so the scalar parsed below is a whole number.
        CommandText = " SELECT ISNULL(COUNT(*),0) FROM dbo.tblInvoices "
        ' Trailing spaces are ignored on both sides, because the column is RTRIMmed and the input
        ' is trimmed. Single quotes in the input are doubled.
        CommandText += "WHERE RTRIM(InvoiceIntegrationNumber) = '" & InvoiceIntegrationNumber.Trim.Replace("'", "''") & "'"

        Return Integer.Parse(ExecuteScalar(CommandText))


    End Function

    Public Function GetTermOfSalesDataTable() As DataTable
        Dim CommandText As String

        ' Returns every row and column of the terms-of-sale table.
        CommandText = " SELECT * FROM tblTermsOfSale"
        Return GetDataTable(CommandText)
    End Function

    Public Function GetSalesCustomerVendorAccountId(ByVal OrderId As Integer) As Integer?

        Dim CustomerVendorAccountId As Integer?
        Dim Command As New SqlClient.SqlCommand
        Command.Connection = New SqlClient.SqlConnection(ConnString)
        Command.CommandText = " SELECT CustomerVendorAccountId FROM tblOrders " & _
                              " WHERE OrderId = " & OrderId.ToString

        Command.Connection.Open()

        Try
            ' CInt turns a missing order, where the scalar is Nothing, into 0. A NULL column fails
            ' the cast and lands in the Catch, which returns an empty value. Any query error also
            ' returns an empty value.
            CustomerVendorAccountId = CInt(Command.ExecuteScalar())
        Catch ex As Exception
            CustomerVendorAccountId = Nothing
        Finally
            Command.Connection.Close()
            Command.Connection.Dispose()
            Command.Dispose()
        End Try
        Return CustomerVendorAccountId

    End Function

    ''' <summary>
    ''' Only codes whose vendor account row exists are returned, because of the inner join.
    ''' </summary>
    Public Function GetEdiInternalVendorAccountNumber(ByVal EDIInternalVendorAccountId As Integer?) As String

        Dim Command As New SqlClient.SqlCommand
        Dim InternalVendorAccountNumber As String = ""

        Command.Connection = New SqlClient.SqlConnection(ConnString)
        Command.CommandText = " SELECT tblEDIInternalVendorAccountCodes.Code "
        Command.CommandText &= "FROM tblEDIInternalVendorAccountCodes INNER JOIN tblEDIInternalVendorAccounts "
        Command.CommandText &= "ON tblEDIInternalVendorAccountCodes.EDIInternalVendorAccountId = tblEDIInternalVendorAccounts.EDIInternalVendorAccountId "
        Command.CommandText &= "WHERE tblEDIInternalVendorAccountCodes.EDIInternalVendorAccountId = " & EDIInternalVendorAccountId.ToString

        Command.Connection.Open()
        Try
            ' A missing row makes ExecuteScalar return Nothing, and calling ToString on it throws.
            ' The Catch turns that, and any other failure, into an empty string. An empty id
            ' renders as empty text, which leaves the SQL incomplete and ends the same way.
            InternalVendorAccountNumber = Command.ExecuteScalar.ToString.Trim
        Catch ex As Exception
            InternalVendorAccountNumber = ""
        Finally
            Command.Connection.Close()
            Command.Connection.Dispose()
            Command.Dispose()
        End Try

        Return InternalVendorAccountNumber

    End Function

    ''' <summary>
    ''' This function returns the customer code.
    ''' </summary>
    ''' <param name="OrderId"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetSalesCustomerCode(ByVal OrderId As Integer) As String


        Dim Command As New SqlClient.SqlCommand
        Dim CustomerCode As String = ""

        Command.Connection = New SqlClient.SqlConnection(ConnString)
        Command.CommandText = " SELECT CustomerCode FROM tblOrders " & _
                              " WHERE OrderId = " & OrderId.ToString

        Command.Connection.Open()
        Try
            ' A NULL code becomes an empty string through DBNull.ToString. A missing order or any
            ' error also gives an empty string.
            CustomerCode = Command.ExecuteScalar.ToString.Trim
        Catch ex As Exception
            CustomerCode = ""
        Finally
            Command.Connection.Close()
            Command.Connection.Dispose()
            Command.Dispose()
        End Try

        Return CustomerCode

    End Function

    ''' <summary>
    ''' This function returns the customer codes by order ids.
    ''' </summary>
    ''' <param name="OrderIds"></param>
    ''' <returns></returns>
    ''' <remarks>
    ''' </remarks>
    Public Function GetSalesCustomerCodeByOrderIds(ByVal OrderIds As String) As Data.DataTable

        ' Each comma-separated id is parsed as an integer and written back, so "12, 7" becomes
        ' "12,7". A non-numeric or empty entry throws FormatException before any query runs.
        Dim CommandText As String = ""
        Dim Ids As New List(Of String)
        For Each Id As String In OrderIds.Split(","c)
            Ids.Add(Integer.Parse(Id, System.Globalization.CultureInfo.InvariantCulture).ToString(System.Globalization.CultureInfo.InvariantCulture))
        Next
        ' ISNULL makes a NULL code come back as an empty string, so callers always get text.
        CommandText = "SELECT OrderId, ISNULL(CustomerCode,'') AS CustomerCode FROM tblOrders WHERE OrderId IN(" & String.Join(",", Ids) & ")"

        Return GetDataTable(CommandText)

    End Function

    ''' <summary>
    ''' Gets the open market order ids of a customer for a due date
    ''' </summary>
    ''' <param name="CustomerId">Identifies the customer of the orders</param>
    ''' <returns>the order ids based on the customerid and sales starting in OMM</returns>
    Public Function GetOpenMarketOrderIdByCustomerAndDueDate(ByVal CustomerId As Integer, ByVal DueDate As String) As List(Of Integer)

        Dim CommandText As String
        Dim OrderIds As New List(Of Integer)

        ' DueDate is used as date text with quotes doubled. The filter covers 00:00 to 23:59 of
        ' that day, and only orders with SalesProgram = 2 are included.
        CommandText = "SELECT OrderId FROM tblOrders WHERE CustomerId = " & CustomerId & " AND DueDate >= '"
        CommandText &= Replace(DueDate, "'", "''") & " 00:00' AND DueDate <= '" & Replace(DueDate, "'", "''") & " 23:59' AND SalesProgram = 2"


        Dim Orders As DataTable = GetDataTable(CommandText)

        ' Every matching order is returned. An empty list means no match.
        For Each dr As DataRow In Orders.Rows
            OrderIds.Add(CInt(dr("OrderId")))
        Next

        Return OrderIds

    End Function
    Public Function GetOpenMarketOrderIdByCustomerAndDueDateAndShipmentName(ByVal CustomerId As Integer, ByVal DueDate As String, ByVal ShipmentName As String) As List(Of Integer)

        Dim CommandText As String
        Dim OrderIds As New List(Of Integer)

        CommandText = "SELECT OrderId FROM tblOrders WHERE CustomerId = " & CustomerId & " AND DueDate >= '"
        CommandText &= Replace(DueDate, "'", "''") & " 00:00' AND DueDate <= '" & Replace(DueDate, "'", "''") & " 23:59' AND SalesProgram = 2 "
        ' Every "OM" is removed from the PO number, then every occurrence of the order id digits,
        ' and what remains must equal the trimmed shipment name. A PO number "OM1234ABC" on order
        ' 1234 leaves "ABC".
        CommandText &= " AND REPLACE(REPLACE(PONumber,'OM',''),OrderId,'') = '" & ShipmentName.Trim.Replace("'", "''") & "'"


        Dim Orders As DataTable = GetDataTable(CommandText)

        For Each dr As DataRow In Orders.Rows
            OrderIds.Add(CInt(dr("OrderId")))
        Next

        Return OrderIds

    End Function

    ''' <summary>
    ''' This method updates the PO number of an order
    ''' </summary>
    ''' <param name="OrderId"></param>
    ''' <param name="PONumber"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function UpdatePONumber(ByVal OrderId As Integer, ByVal PONumber As String) As Boolean

        ' Opens its own connection and transaction for one parameterized update. Failures return
        ' False instead of throwing. An order id that matches no row still returns True, because
        ' the affected row count is not checked.
        Dim UpdateOk As Boolean = True

        Dim Cn = New SqlClient.SqlConnection(ConnString)
        Cn.Open()
        Dim Tran = Cn.BeginTransaction()
        Dim Cmd As New SqlClient.SqlCommand("UPDATE tblOrders SET PONumber = @PONumber WHERE OrderId = @OrderId", Cn)
        Cmd.Parameters.AddWithValue("@OrderId", OrderId)
        Cmd.Parameters.AddWithValue("@PONumber", PONumber)
        Cmd.Connection = Cn
        Cmd.CommandType = CommandType.Text
        Cmd.Transaction = Tran

        Try
            Cmd.ExecuteNonQuery()
            Cmd.Transaction.Commit()
        Catch ex As Exception
            ' Rollback runs on the same transaction the command was bound to, so a failed update
            ' leaves the PO number unchanged.
            Cmd.Transaction.Rollback()
            UpdateOk = False
        Finally
            Cn.Close()
            Tran.Dispose()
            Cn.Dispose()
            Cmd.Dispose()
        End Try

        Return UpdateOk

    End Function

    Public Function GetRecipeIdOrderIsInvoiced(ByVal RecipeId As String) As Boolean
        Dim CommandText As String

        ' Counts the lines with this trimmed recipe id whose order has an invoice. The query
        ' always yields one row, so Rows(0) exists.
        CommandText = " SELECT ISNULL(COUNT(*),0) AS CountInvoiced "
        CommandText &= " FROM tblOrders INNER JOIN tblOrderLines ON tblOrders.OrderId = tblOrderLines.OrderId "
        CommandText &= " WHERE tblOrders.Invoice IS NOT NULL AND tblOrderLines.RecipeId = '" + RecipeId.Trim.Replace("'", "''") + "'"

        Dim dt As DataTable = GetDataTable(CommandText)

        ' Any count above zero means at least one invoiced order uses the recipe.
        If CInt(dt.Rows(0).Item("CountInvoiced").ToString) > 0 Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Runs on the caller's command, so it joins that command's connection and transaction and
    ''' overwrites its CommandText and CommandType. Unlike the other overload, this one trims the PO
    ''' number. Failures propagate to the caller, so the return value is True whenever the method
    ''' returns.
    ''' </summary>
    Public Function UpdatePONumber(ByVal OrderId As Integer, ByVal PONumber As String, ByVal Command As SqlClient.SqlCommand) As Boolean

        Dim UpdateOk As Boolean = True

        Command.CommandText = "UPDATE tblOrders SET PONumber = '" & PONumber.Trim.Replace("'", "''") & "' WHERE OrderId = " & OrderId.ToString.Trim
        Command.CommandType = CommandType.Text

        Try
            Command.ExecuteNonQuery()

        Catch ex As Exception
            Throw ex
        Finally
        End Try


        Return UpdateOk

    End Function

#End Region

End Class
