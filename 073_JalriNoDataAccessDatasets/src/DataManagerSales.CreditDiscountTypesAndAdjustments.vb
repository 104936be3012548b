' Data-access methods for the sales side build SQL text by concatenation and run it against SQL
' Server through SqlClient. They cover credit and discount type lookups, EDI invoice filtering and
' enabling, freight payments, order flags and status checks, credit and debit adjustments, and a
' few order-line queries. Each write method opens and disposes its own connection. Those that run
' more than one write statement share one SqlTransaction, committing at the end and rolling back
' on any exception. The Boolean methods turn exceptions inside their Try blocks into a False
' result, while the status and slot readers rethrow. Most reads go through GetDataTable, and the
' two shared builders return empty DataTable schemas for callers to fill.
Imports JalriNo.BusinessEntities
Imports System.Data.SqlClient

Partial Public Class DataManagerSales
    Inherits DataManagerCommon

#Region "Credit Types"


#Region "Insert"
    ''' <summary>
    ''' insert a credit type
    ''' </summary>
    ''' <param name="Id">Credit Type Id</param>
    ''' <param name="Name">Credit Type name</param>
    ''' <returns>True if the operation is completed
    ''' False otherwise</returns>
    Public Function InsertCreditType(ByRef Id As Integer, ByVal Name As String) As Boolean

        ' Id is ByRef and is set from GetNextID before the Try, so the caller gets the new id even
        ' when the insert later fails. An exception from GetNextID reaches the caller instead of
        ' becoming False. Single quotes in Name become backticks, so "Grower's" is stored as
        ' "Grower`s".
        Dim sSQL As String
        Dim Connection As New SqlConnection(Me.ConnectionString)
        Dim Command As SqlCommand

        '________________________________________________________________
        'Insert New Record
        Id = GetNextID("tblCreditTypes", "CreditTypeId")
        sSQL = "INSERT INTO tblCreditTypes (CreditTypeId, Name) VALUES "
        sSQL &= "(" & Id.ToString & ",'" & Name.Replace("'", "`") & "')"

        ' Any failure from here on, a duplicate key included, is swallowed and reported as False.
        ' The Finally block still closes and disposes the connection.
        Try
            Connection.Open()

            'Create the command and set its properties
            Command = New SqlCommand
            Command.CommandText = sSQL
            Command.Connection = Connection
            Command.CommandType = CommandType.Text

            Command.ExecuteNonQuery()

            Return True

        Catch ex As System.Exception
            Return False

        Finally
            Connection.Close()
            ' Command stays Nothing when Open throws, hence the check before disposing it.
            If Command IsNot Nothing Then Command.Dispose()
            Connection.Dispose()

        End Try

    End Function
#End Region

#Region "Update"
    ''' <summary>
    ''' Update the Credit Type name
    ''' </summary>
    ''' <param name="Id">Credit Type Id</param>
    ''' <param name="Name">Credit Type name</param>
    ''' <returns>True if the operation is completed
    ''' False otherwise</returns>
    Public Function UpdateCreditType(ByVal Id As Integer, ByVal Name As String) As Boolean

        ' The row count from ExecuteNonQuery is ignored, so an Id with no matching row still
        ' returns True; only an exception gives False. Name gets the same quote-to-backtick change
        ' as on insert.
        Dim sSQL As String
        Dim Connection As New SqlConnection(Me.ConnectionString)
        Dim Command As SqlCommand

        sSQL = "UPDATE tblCreditTypes SET Name = '" & Name.Replace("'", "`") & "'"
        sSQL &= " WHERE CreditTypeId = " & Id.ToString

        Try
            Connection.Open()

            'Create the command and set its properties
            Command = New SqlCommand
            Command.CommandText = sSQL
            Command.Connection = Connection
            Command.CommandType = CommandType.Text

            Command.ExecuteNonQuery()

            Return True

        Catch ex As System.Exception
            Return False

        Finally
            Connection.Close()
            If Command IsNot Nothing Then Command.Dispose()
            Connection.Dispose()

        End Try

    End Function
#End Region

#Region "Delete"
    ''' <summary>
    ''' Delete a credit type
    ''' </summary>
    ''' <param name="Id">Credit Type Id</param>
    ''' <returns>True if the operation is completed</returns>
    Public Function DeleteCreditType(ByVal Id As Integer) As Boolean

        ' The delete and the usage check are one statement. The row goes only if no
        ' tblInvoicesAndPayments row has AccountType 0 with this SubTypeId. False therefore covers
        ' three cases the caller cannot tell apart: the Id is missing, it is still referenced, or
        ' the command threw. Deleting type 5 while a payment row with AccountType 0 and SubTypeId
        ' 5 exists affects 0 rows and returns False.
        Dim sSQL As String
        Dim Connection As New SqlConnection(Me.ConnectionString)
        Dim Command As SqlCommand
        Dim RecsAffected As Integer

        sSQL = "DELETE FROM tblCreditTypes WHERE CreditTypeId = " & Id.ToString
        sSQL &= " AND NOT EXISTS (SELECT SubTypeId FROM tblInvoicesAndPayments WHERE AccountType = 0 AND SubTypeId = " & Id.ToString & ")"

        Try
            Connection.Open()

            'Create the command and set its properties
            Command = New SqlCommand
            Command.CommandText = sSQL
            Command.Connection = Connection
            Command.CommandType = CommandType.Text

            RecsAffected = Command.ExecuteNonQuery()
            If RecsAffected = 0 Then Return False

            Return True

        Catch ex As System.Exception
            Return False

        Finally
            Connection.Close()
            If Command IsNot Nothing Then Command.Dispose()
            Connection.Dispose()

        End Try

    End Function
#End Region

#End Region

#Region "Discount Types"

#Region "Select"
    ''' <summary>
    ''' Get discount types
    ''' </summary>
    '''<returns>Datatable object with the information retrieved from the database</returns>
    Public Function GetDiscountTypes() As DataTable
        ' Sorted by Name so types come back alphabetically, with every column of tblDiscountTypes.
        Dim sSql As String

        sSql = "SELECT * FROM tblDiscountTypes ORDER BY Name ASC"

        Return Me.GetDataTable(sSql)
    End Function
#End Region

#Region "Insert"
    ''' <summary>
    ''' insert a discount type
    ''' </summary>
    ''' <param name="Id">Discount Type Id</param>
    ''' <param name="Name">Discount Type name</param>
    ''' <returns>True if the operation is completed
    ''' False otherwise</returns>
    Public Function InsertDiscountType(ByRef Id As Integer, ByVal Name As String) As Boolean

        ' Mirrors InsertCreditType on tblDiscountTypes. Id is filled from GetNextID before the Try
        ' and reaches the caller even if the insert fails.
        Dim sSQL As String
        Dim Connection As New SqlConnection(Me.ConnectionString)
        Dim Command As SqlCommand

        '________________________________________________________________
        'Insert New Record
        Id = GetNextID("tblDiscountTypes", "DiscountTypeId")
        sSQL = "INSERT INTO tblDiscountTypes (DiscountTypeId, Name) VALUES "
        sSQL &= "(" & Id.ToString & ",'" & Name.Replace("'", "`") & "')"

        Try
            Connection.Open()

            'Create the command and set its properties
            Command = New SqlCommand
            Command.CommandText = sSQL
            Command.Connection = Connection
            Command.CommandType = CommandType.Text

            Command.ExecuteNonQuery()

            Return True

        Catch ex As System.Exception
            Return False

        Finally
            Connection.Close()
            If Command IsNot Nothing Then Command.Dispose()
            Connection.Dispose()

        End Try

    End Function
#End Region

#Region "Update"
    ''' <summary>
    ''' Update the Discount Type name
    ''' </summary>
    ''' <param name="Id">Discount Type Id</param>
    ''' <param name="Name">Discount Type name</param>
    ''' <returns>True if the operation is completed
    ''' False otherwise</returns>
    Public Function UpdateDiscountType(ByVal Id As Integer, ByVal Name As String) As Boolean

        ' As with credit types, an unmatched Id still returns True because the affected row count
        ' is not read.
        Dim sSQL As String
        Dim Connection As New SqlConnection(Me.ConnectionString)
        Dim Command As SqlCommand

        sSQL = "UPDATE tblDiscountTypes SET Name = '" & Name.Replace("'", "`") & "'"
        sSQL &= " WHERE DiscountTypeId = " & Id.ToString

        Try
            Connection.Open()

            'Create the command and set its properties
            Command = New SqlCommand
            Command.CommandText = sSQL
            Command.Connection = Connection
            Command.CommandType = CommandType.Text

            Command.ExecuteNonQuery()

            Return True

        Catch ex As System.Exception
            Return False

        Finally
            Connection.Close()
            If Command IsNot Nothing Then Command.Dispose()
            Connection.Dispose()

        End Try

    End Function
#End Region

#Region "Delete"
    ''' <summary>
    ''' Delete a discount type
    ''' </summary>
    ''' <param name="Id">Discount Type Id</param>
    ''' <returns>True if the operation is completed</returns>
    Public Function DeleteDiscountType(ByVal Id As Integer) As Boolean

        ' Same guarded delete as DeleteCreditType, but the usage check looks at payment rows with
        ' AccountType 3 rather than 0. A referenced or missing Id affects 0 rows and gives False.
        Dim sSQL As String
        Dim Connection As New SqlConnection(Me.ConnectionString)
        Dim Command As SqlCommand
        Dim RecsAffected As Integer

        sSQL = "DELETE FROM tblDiscountTypes WHERE DiscountTypeId = " & Id.ToString
        sSQL &= " AND NOT EXISTS (SELECT SubTypeId FROM tblInvoicesAndPayments WHERE AccountType = 3 AND SubTypeId = " & Id.ToString & ")"

        Try
            Connection.Open()

            'Create the command and set its properties
            Command = New SqlCommand
            Command.CommandText = sSQL
            Command.Connection = Connection
            Command.CommandType = CommandType.Text

            RecsAffected = Command.ExecuteNonQuery()
            If RecsAffected = 0 Then Return False

            Return True

        Catch ex As System.Exception
            Return False

        Finally
            Connection.Close()
            If Command IsNot Nothing Then Command.Dispose()
            Connection.Dispose()

        End Try

    End Function
#End Region

#End Region

#Region "EDI"
    ''' <summary>
    ''' Builds the invoice filter one condition at a time. A value of -1 for the trading partner or
    ''' status, or Nothing for the invoice type, leaves that filter out. The inner join keeps only
    ''' invoices whose EDITradingPartnerId has a row in tblEDITradingPartners, even when no partner
    ''' filter is given.
    ''' </summary>
    Public Function GetEDIInvoices(ByVal EDITradingPartnerId As Integer, ByVal EDIStatus As Integer, ByVal InvoiceType As Nullable(Of Integer), ByVal DueDateFrom As String, ByVal DueDateTo As String,
                                   ByVal SortBy As String, ByVal SortMode As String) As DataTable


        Dim sSql As String = " SELECT qryInvoices.* FROM qryInvoices "
        sSql &= " INNER JOIN tblEDITradingPartners ON qryInvoices.EDITradingPartnerId = tblEDITradingPartners.EDITradingPartnerId "
        ' The always-true condition lets every optional filter below begin with AND.
        sSql &= " WHERE 1 = 1 "

        If InvoiceType.HasValue Then sSql &= " AND InvoiceTypeId = " & InvoiceType.ToString

        If Not EDITradingPartnerId = -1 Then
            sSql &= " AND qryInvoices.EDITradingPartnerId = " & EDITradingPartnerId.ToString
        End If

        If Not EDIStatus = -1 Then
            sSql &= " AND EDIStatus = " & EDIStatus.ToString
        End If

        ' The lower due-date bound is always added, with ' 00:00' appended to make it the start of
        ' that day. Single quotes are doubled so the text stays inside its literal.
        sSql &= " AND DueDate >= '" & Replace(DueDateFrom, "'", "''") & " 00:00'"

        ' The upper bound is optional; ' 23:59' stretches it to the end of the given day.
        If Not DueDateTo = "" Then sSql &= " AND DueDate <= '" & Replace(DueDateTo, "'", "''") & " 23:59'"

        ' ORDER BY is added only when a sort column is given and both parts pass the character
        ' check. Otherwise the rows come back in no set order.
        If Not String.IsNullOrWhiteSpace(SortBy) AndAlso IsSafeSortExpression(SortBy) AndAlso IsSafeSortExpression(SortMode) Then sSql &= " ORDER BY " & SortBy & " " & SortMode

        Return Me.GetDataTable(sSql)

    End Function
#End Region


#Region "Orders"

    ''' <summary>
    ''' OrderIds, CarrierIds, Payments, FullCharges and References are parallel arrays read at the
    ''' same position. Each of the last four must hold at least as many items as OrderIds; a shorter
    ''' one throws, which rolls back every order in the batch and returns False. A Nothing OrderIds
    ''' commits an empty transaction and returns True.
    ''' </summary>
    Public Function ApplyFreightPayment(ByVal OrderIds() As Integer, ByVal CarrierIds() As String, ByVal Payments() As Single,
                                        ByVal FullCharges() As Single, ByVal References() As String, ByVal CreatedBy As String) As Boolean

        Dim OrderId As Integer
        Dim NewCarrierId As Integer
        Dim Index As Integer
        Dim OldCarrierId As Integer
        Dim NewCarrierName As String
        Dim OldCarrierName As String
        Dim Reference As String
        Dim Payment As Single
        Dim FullCharge As Single
        Dim sSql As String
        Dim Connection As New SqlConnection(ConnectionString)
        Dim Command As New SqlCommand
        Dim TR As SqlTransaction
        Dim UpdateCarrier As Boolean
        ' One timestamp is used for every order and log row in the batch.
        Dim DateNow As String = "'" & DateTime.Now.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "'"

        Try

            Connection.Open()
            ' Every update and log insert below runs on this transaction, so the batch is all or
            ' nothing.
            TR = Connection.BeginTransaction()

            Command.Connection = Connection
            Command.Transaction = TR
            Command.CommandType = CommandType.Text

            If OrderIds IsNot Nothing Then
                Index = 0
                For Each OrderId In OrderIds
                    Payment = Payments(Index)
                    FullCharge = FullCharges(Index)

                    ' In Visual Basic a Nothing string compares equal to "", so both Nothing and
                    ' empty references store NULL. A reference of only spaces is trimmed to an
                    ' empty string instead.
                    If References(Index) <> "" Then
                        Reference = "'" & References(Index).Trim.Replace("'", "''") & "'"
                    Else
                        Reference = "NULL"
                    End If

                    ' Amounts use the invariant culture so the decimal separator is always a dot:
                    ' 12.5 is written as "12.5", never "12,5".
                    sSql = "UPDATE tblOrders SET FreightPaid = " & Payment.ToString(System.Globalization.CultureInfo.InvariantCulture) & ", FreightPaymentDate = " & DateNow
                    sSql &= ", FullChargePaid = " & FullCharge.ToString(System.Globalization.CultureInfo.InvariantCulture)
                    sSql &= ", FreightReference = " & Reference

                    '_________________________________________ 
                    'Update the carrier when a valid one was given
                    Try
                        ' A carrier id that CInt cannot convert, such as "" or "abc", jumps to the
                        ' Catch. The order then keeps its carrier and nothing is logged, while the
                        ' freight fields are still updated.
                        NewCarrierId = CInt(CarrierIds(Index))
                        UpdateCarrier = True

                        ' The current carrier is read before the UPDATE below runs, so the log can
                        ' record the value being replaced. Reading it afterwards would return the
                        ' new carrier.
                        Command.CommandText = "SELECT CarrierId FROM tblOrders WHERE OrderId = " & OrderId.ToString
                        OldCarrierId = CInt(Command.ExecuteScalar())

                        ' The carrier column is appended only after both the conversion and the
                        ' lookup succeed, so a failed lookup also leaves the carrier unchanged.
                        sSql &= " , CarrierId = " & NewCarrierId

                    Catch ex As System.Exception
                        UpdateCarrier = False
                    End Try

                    sSql &= " WHERE OrderId=" & OrderId

                    Command.CommandText = sSql
                    Command.ExecuteNonQuery()

                    '_________________________________________ 
                    'Log the carrier change
                    If UpdateCarrier And Not NewCarrierId = OldCarrierId Then
                        Command.CommandText = "SELECT ShortName FROM tblCarriers WHERE CarrierId = " & NewCarrierId.ToString
                        ' If either carrier id has no tblCarriers row, or its ShortName is null,
                        ' this conversion or Trim throws and the whole batch rolls back.
                        NewCarrierName = CStr(Command.ExecuteScalar()).Trim

                        Command.CommandText = "SELECT ShortName FROM tblCarriers WHERE CarrierId = " & OldCarrierId.ToString
                        OldCarrierName = CStr(Command.ExecuteScalar()).Trim

                        sSql = "INSERT INTO tblOrdersAndChanges (OrderId, ChangedBy, "
                        sSql &= "FieldName, OldValue, NewValue, Product, LogDate) VALUES ("
                        sSql &= OrderId.ToString & ","
                        sSql &= "'" & CreatedBy.Replace("'", "''") & "',"
                        sSql &= "'Carrier',"
                        sSql &= "'" & OldCarrierName.Replace("'", "''") & "',"
                        sSql &= "'" & NewCarrierName.Replace("'", "''") & "',"
                        ' Product is logged as NULL, and the batch-wide timestamp gives every
                        ' change from one call the same LogDate.
                        sSql &= "NULL," & DateNow & ")"

                        Command.CommandText = sSql
                        Command.ExecuteNonQuery()
                    End If

                    Index += 1
                Next
            End If

            TR.Commit()
            Return True

        Catch ex As System.Exception
            ' TR is still Nothing when Open or BeginTransaction fails, so the rollback is skipped
            ' then.
            If TR IsNot Nothing Then TR.Rollback()
            Return False

        Finally
            Connection.Close()
            If TR IsNot Nothing Then TR.Dispose()
            Command.Dispose()
            Connection.Dispose()

        End Try

    End Function

    ''' <summary>
    ''' Allow last time changes on an order
    ''' </summary>
    ''' <param name="OrderId">Order Id</param>
    ''' <param name="AllowLastTimeChanges">Allow last time changes</param>
    ''' <param name="ChangedBy">Employee Id</param>
    ''' <returns>True if the update complete
    ''' False otherwise</returns>
    Public Function UpdateOrderPermission(ByVal OrderId As Integer, ByVal AllowLastTimeChanges As Boolean,
                                       ByVal ChangedBy As String) As Boolean

        ' The flag update and its log row share one transaction, so a log row is never kept for an
        ' update that rolled back.
        Dim sSql As String
        Dim Connection As New SqlConnection(ConnectionString)
        Dim Command As New SqlCommand
        Dim TR As SqlTransaction


        Try

            '_________________________________________ 
            'Update Order master

            Connection.Open()
            TR = Connection.BeginTransaction()

            Command.Connection = Connection
            Command.CommandType = CommandType.Text
            Command.Transaction = TR


            sSql = "UPDATE tblOrders SET "
            ' CInt(True) is -1 in Visual Basic, so Math.Abs maps True to 1 and False to 0.
            sSql &= "AllowLastTimeChanges = " & Math.Abs(CInt(AllowLastTimeChanges))
            sSql &= " WHERE OrderId = " & OrderId.ToString

            Command.CommandText = sSql
            Command.ExecuteNonQuery()


            sSql = "INSERT INTO tblOrdersAndChanges (OrderId, ChangedBy, "
            sSql &= "FieldName, OldValue, NewValue, Product, LogDate) VALUES ("
            sSql &= OrderId.ToString & ","
            sSql &= "'" & ChangedBy.Trim.Replace("'", "''") & "',"
            sSql &= "'Allow Last Time Changes',"
            ' The old value is not read from the order; it is written as the opposite of the new
            ' one. Setting True therefore logs False to True even when the flag was already True.
            If AllowLastTimeChanges Then
                sSql &= "'" & "False" & "',"
                sSql &= "'" & "True" & "',"
            Else
                sSql &= "'" & "True" & "',"
                sSql &= "'" & "False" & "',"
            End If
            sSql &= "NULL,"
            sSql &= "'" & Now.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "'"
            sSql &= ")"

            Command.CommandText = sSql
            Command.ExecuteNonQuery()

            TR.Commit()
            Return True

        Catch ex As System.Exception
            If TR IsNot Nothing Then TR.Rollback()
            Return False

        Finally
            Connection.Close()
            If TR IsNot Nothing Then TR.Dispose()
            Command.Dispose()
            Connection.Dispose()

        End Try

    End Function

    ''' <summary>
    ''' Returns three facts about an order through ByRef arguments, all read on one connection
    ''' without a transaction. A failure is rethrown, and the ByRef values keep whatever was set
    ''' before it.
    ''' </summary>
    Public Sub OrderStatus(ByVal OrderId As Integer,
                           ByRef AllowLastTimeChanges As Boolean,
                           ByRef FarmLinesPreBooked As Integer,
                           ByRef BoxesAssignedToProduction As Integer)

        Dim sSql As String
        Dim Connection As New SqlConnection(ConnectionString)
        Dim Command As New SqlClient.SqlCommand


        Try

            '_________________________________________ 
            'Check Last Time Changes Flag

            Connection.Open()

            Command.Connection = Connection
            Command.CommandType = CommandType.Text

            sSql = "SELECT AllowLastTimeChanges FROM tblOrders  "
            sSql &= " WHERE OrderId = " & OrderId.ToString

            Command.CommandText = sSql
            ' When no order has this Id, ExecuteScalar returns Nothing and CBool turns it into
            ' False.
            AllowLastTimeChanges = CBool(Command.ExecuteScalar())

            '_________________________________________ 
            'Check Number Of Farm Alocated 
            sSql = "SELECT FarmLines = ISNULL(COUNT(*),0) FROM tblFarmLines WHERE Boxes > 0 AND (DatePreBooked IS NOT NULL) AND LineId IN"
            ' Counts this order's farm lines that have boxes and a pre-booked date. COUNT already
            ' yields 0 when none match.
            sSql &= " (SELECT LineId FROM tblOrderLines WHERE OrderId = " & OrderId & ")"

            Command.CommandText = sSql
            FarmLinesPreBooked = CInt(Command.ExecuteScalar())

            '_________________________________________ 
            'Check Boxes Assigned To Production
            sSql = "SELECT BoxesAssigned= ISNULL(SUM(BoxesAssigned),0) FROM tblOrderLines WHERE OrderId = " & OrderId
            ' SUM over no rows is NULL, which ISNULL turns into 0, so CInt does not fail for an
            ' order without lines.
            Command.CommandText = sSql
            BoxesAssignedToProduction = CInt(Command.ExecuteScalar())


        Catch ex As Exception
            Throw ex

        Finally
            Connection.Close()
            Command.Dispose()
            Connection.Dispose()

        End Try


    End Sub

    ''' <summary>
    ''' Reads the status rows from the GetInvoiceOrderStatus table-valued function, with the order
    ''' id placed directly in the call. Any error is rethrown to the caller.
    ''' </summary>
    Public Function GetOrderStatus(ByVal OrderId As Integer) As System.Data.DataTable
        Try

            Dim sSql = $" SELECT * FROM [dbo].[GetInvoiceOrderStatus]({OrderId})"
            Dim DT As System.Data.DataTable = GetDataTable(sSql, 3200)
            Return DT

        Catch ex As Exception
            Throw ex
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Shared and free of database access, it compares whole calendar days between today and the
    ''' due date. A due date three days ahead with MinDaysBeforeOrdering 2 gives a difference of 3
    ''' and True. A due date later today gives 0, and a past one gives a negative number.
    ''' </summary>
    Public Shared Function IsStillProducable(ByVal DueDate As Date, ByVal MinDaysBeforeOrdering As Integer) As Boolean

        Dim ToDay = DateTime.Now
        Dim Datediference As Integer
        ' Dropping the time parts makes a due date at 08:00 tomorrow count as one day away when it
        ' is 20:00 today; the raw difference would be 0 days.
        Dim DueDateWithNoTime As New Date(DueDate.Year, DueDate.Month, DueDate.Day, 0, 0, 0)
        Dim ToDayWithNotime As New Date(ToDay.Year, ToDay.Month, ToDay.Day, 0, 0, 0)

        Datediference = DueDateWithNoTime.Subtract(ToDayWithNotime).Days

        If Datediference >= MinDaysBeforeOrdering Then
            Return True
        Else
            Return False
        End If


    End Function
#Region "EDI"
    ''' <summary>
    ''' InvoiceIds is a comma-separated list of integers such as "12,15,20". Every item is parsed
    ''' before the UPDATE runs, so a non-numeric item throws, rolls back and returns False. Only
    ''' invoices still at EDIStatus 0 with InvoiceTypeId 0 move to EDIStatus 1, but a log row is
    ''' written for every listed id.
    ''' </summary>
    Public Function SetInvoiceEDIEnabled(ByVal InvoiceIds As String, ByVal ChangedBy As String) As Boolean

        Dim sSql As String
        Dim Connection As New SqlConnection(ConnectionString)
        Dim Command As New SqlCommand
        Dim TR As SqlTransaction
        Dim Reader As SqlDataReader = Nothing

        Try

            '_________________________________________ 
            'Enable EDI on the invoices

            Connection.Open()
            TR = Connection.BeginTransaction()

            Command.Connection = Connection
            Command.CommandType = CommandType.Text
            Command.Transaction = TR

            ' Rebuilding the list from parsed integers means only digits and an optional sign
            ' reach the IN clause; "007" becomes "7".
            Dim SafeInvoiceIds As String = String.Join(",", InvoiceIds.Split(","c).Select(Function(Item) Integer.Parse(Item).ToString()))

            sSql = "  UPDATE tblInvoices SET "
            sSql &= " EDIStatus = 1"
            sSql &= " WHERE Invoice IN ( " & SafeInvoiceIds & ")"
            sSql &= " AND EDIStatus = 0 AND InvoiceTypeId = 0 "

            Command.CommandText = sSql
            ' Result is not checked; success depends on each invoice being found in the loop
            ' below.
            Dim Result = Command.ExecuteNonQuery()

            Dim arrayinvoicessort = InvoiceIds.Split(","c)


            For Each StringInvoiceId As String In arrayinvoicessort   ' for each Invoiceid selected do:
                Dim OrderId As Integer
                Dim StoreId As Nullable(Of Integer)
                Dim InvoiceId = Integer.Parse(StringInvoiceId)
                OrderId = -1
                StoreId = Nothing
                ' Each invoice is read again to find its order and store order. An id whose
                ' invoice is missing or not of InvoiceTypeId 0 throws, which rolls back the EDI
                ' update as well.
                sSql = "  SELECT * FROM tblInvoices WHERE Invoice = " & InvoiceId.ToString & " AND InvoiceTypeId = 0"


                Command.CommandText = sSql
                Reader = Command.ExecuteReader
                If Reader.Read Then
                    ' A null StoreOrderId leaves StoreId empty, and FormatSQLString receives it
                    ' that way for the StoreId column.
                    If Reader("StoreOrderId") Is DBNull.Value Then
                        StoreId = Nothing
                    Else
                        StoreId = DirectCast(Reader("StoreOrderId"), Integer?)
                    End If
                    OrderId = CInt(Reader("OrderId"))
                Else
                    Throw New Exception("Invoice " & InvoiceId & " does not exists.")

                End If

                ' The reader must be closed before the next command runs on this connection, since
                ' SqlConnection allows only one open reader at a time unless multiple active
                ' result sets are enabled.
                If Reader IsNot Nothing AndAlso Not Reader.IsClosed Then Reader.Close()


                ' Insert Log
                sSql = "  INSERT INTO tblOrdersAndChanges (OrderId, ChangedBy, "
                sSql &= " FieldName, OldValue, NewValue, Product, LogDate, StoreId) VALUES ("
                ' The log time comes from the server's GetDate() rather than the client clock.
                ' Duplicate ids in the list produce duplicate log rows.
                sSql &= FormatSQLString(OrderId) & ","
                sSql &= FormatSQLString(ChangedBy) & ","
                sSql &= " 'EDI Enabled',"
                sSql &= " 'False','True',"
                sSql &= " NULL,"
                sSql &= " GetDate(),"
                sSql &= FormatSQLString(StoreId)
                sSql &= ")"

                Command.CommandText = sSql
                Result = Command.ExecuteNonQuery()
            Next

            TR.Commit()
            Return True

        Catch ex As System.Exception
            ' A reader left open by the throw in the loop is closed first, as the rollback
            ' cannot run while it is open.
            If Reader IsNot Nothing AndAlso Not Reader.IsClosed Then Reader.Close()
            If TR IsNot Nothing Then TR.Rollback()
            Return False

        Finally
            If Reader IsNot Nothing AndAlso Not Reader.IsClosed Then Reader.Close()
            Connection.Close()
            If TR IsNot Nothing Then TR.Dispose()
            Command.Dispose()
            Connection.Dispose()

        End Try

    End Function
#End Region

#Region "Claims"
#Region "Select"
    ''' <summary>
    ''' Filters qryInvoices to InvoiceTypeId 0 rows for the given order; the id is an Integer, so
    ''' only digits reach the SQL.
    ''' </summary>
    Public Function GetOrderInvoice(ByVal OrderId As Integer) As DataTable

        Dim sSql As String = "SELECT * FROM qryInvoices WHERE InvoiceTypeId = 0 "

        sSql &= " AND OrderId = " & OrderId.ToString

        Return Me.GetDataTable(sSql)
    End Function
#End Region
#End Region
#Region "CreditDebit"
#Region "Select"
    ''' <summary>
    ''' Both date bounds are always applied, formatted as yyyyMMdd with the invariant culture so the
    ''' text does not depend on the machine's culture. ClaimDateFrom gets 00:00 and ClaimDateTo
    ''' 23:59, so both end days are included. A CustomerId or Status of -1 drops that filter.
    ''' </summary>
    Public Function GetCreditAndDebitAdjustments(ByVal CustomerId As Integer, ByVal Status As Integer,
                                                 ByVal ClaimDateFrom As Date, ByVal ClaimDateTo As Date,
                                                 ByVal SortBy As String, ByVal SortMode As String) As DataTable


        Dim sSql As String = "SELECT * FROM qryCreditAndDebitAdjustments"

        sSql &= " WHERE ClaimDate >= '" & ClaimDateFrom.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 00:00'"
        sSql &= " AND ClaimDate <= '" & ClaimDateTo.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 23:59'"

        If Not CustomerId = -1 Then
            sSql &= " AND CustomerId = " & CustomerId.ToString
        End If

        If Not Status = -1 Then
            sSql &= " AND Status = " & Status.ToString
        End If

        ' ORDER BY passes the same character check as in GetEDIInvoices. SortBy "ClaimDate,
        ' Customer" with SortMode "DESC" is used, while text holding a semicolon or quote is
        ' dropped and the rows come unsorted.
        If Not String.IsNullOrWhiteSpace(SortBy) AndAlso IsSafeSortExpression(SortBy) AndAlso IsSafeSortExpression(SortMode) Then sSql &= " ORDER BY " & SortBy & " " & SortMode

        Return Me.GetDataTable(sSql)

    End Function
    ''' <summary>
    ''' Lists the customer's InvoiceTypeId 0 invoices whose Balance can take the whole amount,
    ''' lowest invoice number first. Because the test is &gt;=, an invoice with Balance 25.5 is
    ''' included for an amount of 25.5.
    ''' </summary>
    Public Function GetInvoicesToAdjust(ByVal CustomerId As Integer, ByVal AmountToAdjust As Single) As DataTable
        Dim sSQL As String
        sSQL = "SELECT * FROM qryInvoices "
        sSQL &= " WHERE CustomerId = " & CustomerId.ToString
        sSQL &= " AND Balance >= " & AmountToAdjust.ToString(System.Globalization.CultureInfo.InvariantCulture)
        sSQL &= " AND InvoiceTypeId = 0"
        sSQL &= " ORDER BY Invoice ASC"

        Return Me.GetDataTable(sSQL)

    End Function

#End Region

#Region "Update"
    ''' <summary>
    ''' Sets Status to 1 without checking the current status or the affected row count, so an
    ''' unknown AdjustmentId still returns True.
    ''' </summary>
    Public Function ApproveCreditAndDebitAdjustment(ByVal AdjustmentId As Integer) As Boolean

        Dim sSql As String
        Dim Connection As New SqlConnection(ConnectionString)
        Dim Command As New SqlCommand
        Try

            Connection.Open()


            Command.Connection = Connection
            Command.CommandType = CommandType.Text

            sSql = "UPDATE tblCreditAndDebitAdjustments SET Status = 1"
            sSql &= " WHERE AdjustmentId = " & AdjustmentId.ToString

            Command.CommandText = sSql
            Command.ExecuteNonQuery()


            Return True

        Catch ex As System.Exception
            Return False

        Finally
            Connection.Close()
            Command.Dispose()
            Connection.Dispose()

        End Try

    End Function
    ''' <summary>
    ''' Links the adjustment to an invoice number. As with the approval, only an exception gives
    ''' False.
    ''' </summary>
    Public Function SetInvoiceToCreditDebitAdjustment(ByVal AdjustmentId As Integer, ByVal InvoiceNumber As Integer) As Boolean

        Dim sSql As String
        Dim Connection As New SqlConnection(ConnectionString)
        Dim Command As New SqlCommand
        Try

            Connection.Open()


            Command.Connection = Connection
            Command.CommandType = CommandType.Text

            sSql = "UPDATE tblCreditAndDebitAdjustments SET Invoice = " & InvoiceNumber.ToString
            sSql &= " WHERE AdjustmentId = " & AdjustmentId.ToString

            Command.CommandText = sSql
            Command.ExecuteNonQuery()


            Return True

        Catch ex As System.Exception
            Return False

        Finally
            Connection.Close()
            Command.Dispose()
            Connection.Dispose()

        End Try

    End Function

    ''' <summary>
    ''' Records a credit payment against an invoice and updates the adjustment, all in one
    ''' transaction. The Balance argument is replaced by what GetBalance returns, and the credit is
    ''' capped at it. CreditAmount 10.456 with a balance of 8 is rounded to 10.46 and then lowered
    ''' to 8. When the capped amount is 0 or less nothing is written, yet the empty transaction
    ''' commits and True is returned.
    ''' </summary>
    Public Function ApplyCreditFromEDIAdjustment(ByVal AdjustmentId As Integer, ByVal Invoice As Integer, ByVal InvoiceTypeId As Integer, ByVal CustomerId As Integer,
                                   ByVal RefNumber As String, ByVal CreditAmount As Double,
                                   ByVal Balance As Double, ByVal Comments As String,
                                   ByVal CreditTypeId As Integer) As Boolean

        Dim sSql As String
        Dim Connection As New SqlConnection(ConnectionString)
        Dim Command As New SqlCommand
        Dim TR As SqlTransaction
        Dim PaymentDate As String = Date.Today.ToString("yyyyMMdd HH:mm", System.Globalization.CultureInfo.InvariantCulture)
        Dim strCreditTyepeId As String = "NULL"
        Dim PaymentId As Integer = -1

        ' PaymentDate, RefNumber and Comments go into the INSERT below without quotes added here,
        ' so they are used in whatever form FormatToSQL leaves them.
        FormatToSQL(PaymentDate)
        FormatToSQL(RefNumber)
        FormatToSQL(Comments)

        ' Rounding comes before the balance cap, so both the comparison and the stored amount use
        ' two decimals.
        CreditAmount = Math.Round(CreditAmount, 2)


        Try

            Connection.Open()
            TR = Connection.BeginTransaction()

            Command.Connection = Connection
            Command.Transaction = TR
            Command.CommandType = CommandType.Text


            Balance = GetBalance(Invoice, InvoiceTypeId)
            If Balance < CreditAmount Then
                CreditAmount = Balance
            End If

            If CreditAmount > 0 Then


                ' A negative CreditTypeId leaves SubTypeId NULL; zero or more is written as given.
                If Not CreditTypeId < 0 Then strCreditTyepeId = CreditTypeId

                '_________________________________________
                'Insert New Record

                sSql = "INSERT INTO tblInvoicesAndPayments (InvoiceTypeId, Invoice, PaymentDate, ReferenceNumber, PaymentType, AccountType, Amount, Comments, SubTypeId) VALUES "
                sSql &= "(" & InvoiceTypeId.ToString & "," & Invoice.ToString & "," & PaymentDate & "," & RefNumber
                sSql &= ",0,0," & CreditAmount.ToString(System.Globalization.CultureInfo.InvariantCulture) & "," & Comments & "," & strCreditTyepeId & ")"

                ' The new row's PaymentId is stored on the adjustment, and its status becomes 2.
                Command.CommandText = sSql & "; SELECT CAST(SCOPE_IDENTITY() AS int)"
                ' The INSERT and SCOPE_IDENTITY run as one batch, so the identity comes from this
                ' insert and not from a trigger or another session.
                PaymentId = CInt(Command.ExecuteScalar())

                '========================================
                'update Total Paid on invoices


                sSql = "UPDATE tblInvoices SET "
                ' TotalPaid grows by the same capped amount that was inserted, keeping the invoice
                ' total in step with its payment rows.
                sSql &= " TotalPaid = TotalPaid + " & CreditAmount.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSql &= " WHERE InvoiceTypeId = " & InvoiceTypeId.ToString
                sSql &= " AND Invoice=" & Invoice.ToString
                Command.CommandText = sSql
                Command.ExecuteNonQuery()


                '' change status and save the PaymentId

                sSql = "UPDATE tblCreditAndDebitAdjustments SET Status = 2, PaymentId = " & PaymentId.ToString
                ' This runs only when a payment was inserted, so an adjustment with nothing to
                ' apply keeps its status and PaymentId.
                sSql &= " WHERE AdjustmentId = " & AdjustmentId.ToString
                Command.CommandText = sSql
                Command.ExecuteNonQuery()

            End If

            TR.Commit()
            Return True

        Catch ex As System.Exception
            ' The rollback undoes the payment row, the TotalPaid change and the status change
            ' together.
            If TR IsNot Nothing Then TR.Rollback()
            Return False

        Finally
            Connection.Close()
            If TR IsNot Nothing Then TR.Dispose()
            Command.Dispose()
            Connection.Dispose()

        End Try

    End Function
#End Region
#End Region

    ''' <summary>
    ''' ISNULL turns a null slot into an empty string. A LineId with no row makes ExecuteScalar
    ''' return Nothing, and CStr of Nothing is Nothing, so callers can receive either. Errors are
    ''' rethrown.
    ''' </summary>
    Public Function GetSlotNumber(ByVal LineId As Integer) As String

        Dim sSql As String = ""

        Dim Connection As New SqlClient.SqlConnection(ConnectionString)
        Dim Command As New SqlClient.SqlCommand
        Dim SlotNumber As String = ""

        Try

            sSql = "SELECT ISNULL(Slot,'') FROM tblOrderLines "
            sSql &= " WHERE LineId = " & LineId.ToString

            Command.Connection = Connection
            Command.Connection.Open()
            Command.CommandType = CommandType.Text
            Command.CommandText = sSql
            SlotNumber = CStr(Command.ExecuteScalar())

        Catch ex As System.Exception
            Throw ex

        Finally
            Connection.Close()
            Connection.Dispose()
            Command.Dispose()

        End Try

        Return SlotNumber


    End Function

    ''' <summary>
    ''' Prefix search: the trimmed UPC gets a trailing %, so "0123" finds every UPC starting with
    ''' those digits. A % or _ in the input also acts as a LIKE wildcard. DISTINCT collapses lines
    ''' that repeat the same product data.
    ''' </summary>
    Public Function GetOrderLinesByUPCNumber(ByVal UPCNumber As String) As DataTable

        Dim sSql As String
        sSql = "SELECT DISTINCT Customer, ProductId, RecipeId, Name, PullDate, RetailPrice "
        sSql &= " FROM qryOrderLines WHERE UPC LIKE '" & UPCNumber.Trim.Replace("'", "''") & "%'"

        Return Me.GetDataTable(sSql)

    End Function

    ''' <summary>
    ''' Returns an empty table with no rows and no primary key; its columns and types set the shape
    ''' callers fill.
    ''' </summary>
    Public Shared Function GetOrderLinesAndCustomersDataTable() As DataTable

        Dim DT As New DataTable()

        DT.Columns.Add("Id", GetType(Integer))
        DT.Columns.Add("LineId", GetType(Integer))
        DT.Columns.Add("CustomerId", GetType(Integer))
        DT.Columns.Add("Boxes", GetType(Integer))
        DT.Columns.Add("Price", GetType(Single))
        DT.Columns.Add("DateCreated", GetType(DateTime))
        DT.Columns.Add("DateModified", GetType(DateTime))
        DT.Columns.Add("CreatedBy", GetType(Integer))
        DT.Columns.Add("ModifiedBy", GetType(Integer))


        Return DT

    End Function

    ''' <summary>
    ''' Returns an empty schema only; the two computed columns recalculate whenever their source
    ''' columns change.
    ''' </summary>
    Public Shared Function GetProductLinesDataTable() As DataTable

        Dim DT As New DataTable()

        DT.Columns.Add("Id", GetType(Integer))
        DT.Columns.Add("LineId", GetType(Integer))
        DT.Columns.Add("ProductId", GetType(Integer))
        DT.Columns.Add("RecipeId", GetType(Integer))
        DT.Columns.Add("Name", GetType(String))
        DT.Columns.Add("BoxCode", GetType(String))
        DT.Columns.Add("Slot", GetType(String))
        DT.Columns.Add("UPCName", GetType(String))
        DT.Columns.Add("UPC", GetType(String))
        DT.Columns.Add("PullDate", GetType(String))
        DT.Columns.Add("RetailPrice", GetType(String))
        DT.Columns.Add("Boxes", GetType(Integer))
        DT.Columns.Add("BoxesAssigned", GetType(Integer))
        DT.Columns.Add("Pack", GetType(Integer))
        DT.Columns.Add("PackUnit", GetType(Byte))
        DT.Columns.Add("Price", GetType(Single))
        DT.Columns.Add("IsCombo", GetType(Integer))
        DT.Columns.Add("Stems", GetType(Integer))
        ' An expression column must be added after every column it names, or Add throws. When
        ' PackUnit is 0, Bunches is Pack times Boxes: Pack 10 and Boxes 4 give 40. Otherwise it is
        ' Boxes times Pack over Stems: Boxes 4, Pack 100 and Stems 25 give 16.
        DT.Columns.Add("Bunches", GetType(Integer), "IIF(PackUnit = 0, Pack * Boxes, Boxes * (Pack / Stems))")
        ' SUM(Bunches) runs over every row, so each share is relative to the whole table: rows
        ' with 40 and 10 bunches show 80 and 20.
        DT.Columns.Add("PercentBunches", GetType(Single), "(Bunches / SUM(Bunches)) * 100")
        DT.Columns.Add("Roses", GetType(Integer))
        DT.Columns.Add("QuoteLineId", GetType(Integer))
        DT.Columns.Add("GuesstimateLineId", GetType(Integer))

        Return DT

    End Function

    ''' <summary>
    ''' Checks that a sort column list or sort direction holds only names, commas and spaces
    ''' </summary>
    Private Shared Function IsSafeSortExpression(ByVal Value As String) As Boolean

        ' Nothing is accepted, so a missing SortMode still lets ORDER BY use the column alone. An
        ' empty string passes too, since the loop never runs.
        If Value Is Nothing Then Return True

        For Each C As Char In Value
            ' Letters, digits, underscore, dot, square brackets, comma and space are the only
            ' characters allowed. "[DueDate] DESC, Invoice" passes, while a single semicolon,
            ' quote or parenthesis makes the whole value fail.
            If Not (Char.IsLetterOrDigit(C) OrElse "_.[], ".IndexOf(C) >= 0) Then Return False
        Next

        Return True

    End Function

End Class
