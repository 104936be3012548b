Imports JalriNo.DataAccess
Imports JalriNo.Enums
Imports System.Data.SqlClient

Partial Public Class DataManagerProcurement
    Inherits DataManagerCommon

#Region "Public Functions"

#Region "From Line 1920"

    ''' <summary>
    ''' Reads and updates procurement data for flower and hardgood orders by building SQL text and
    ''' running it through GetDataTable or a local connection. The stem queries total the flower
    ''' needs and the open ordered stems for one company, due date and flower grade, color and
    ''' variety. The Open methods reopen an order and write its history row in one transaction. The
    ''' listing methods filter and sort hardgood orders. The private Fill methods load an order's
    ''' stored header and lines, compare them with edited values and pass each difference to
    ''' AddOrderChange through the shared arrOrderChanges array.
    ''' </summary>
    Public Function GetStemsNeeded(ByVal CompanyId As Integer, ByVal DueDate As String, ByVal FlowerId As String, ByVal GradeId As Integer, ByVal ColorId As Integer, ByVal VarietyId As Integer) As Integer
        Dim SQL As String

        Dim Stems As Integer = 0

        ' ISNULL around SUM makes the query return 0 rather than NULL when no rows match, so the
        ' CInt below never meets DBNull. Only rows with a positive StemsNeeded add to the total.
        SQL = "SELECT ISNULL(SUM(StemsNeeded), 0) AS Stems"
        SQL += " FROM qryFlowerNeeds WHERE CompanyId = " + CompanyId.ToString
        ' Single quotes are doubled so the value stays inside its SQL string literal.
        SQL += " AND DueDate = '" + Replace(DueDate, "'", "''") + "'"
        SQL += " AND TypeId = '" + Replace(FlowerId, "'", "''") + "'"
        SQL += " AND GradeId = " + GradeId.ToString
        SQL += " AND ColorId = " + ColorId.ToString
        SQL += " AND VarietyId = " + VarietyId.ToString
        SQL += " AND StemsNeeded > 0"

        Dim dt As DataTable = GetDataTable(SQL)
        Stems = 0

        ' When GetDataTable returns Nothing, this view adds nothing and Stems stays 0.
        If Not dt Is Nothing Then
            If dt.Rows.Count > 0 Then Stems = CInt(dt.Rows(0).Item("Stems"))
            dt.Dispose()
        End If

        ' The combo view is summed with the same filters and added on. For example, 120 needed
        ' stems in qryFlowerNeeds and 30 in qryComboFlowerNeeds give 150.
        SQL = "SELECT ISNULL(SUM(StemsNeeded), 0) AS Stems"
        SQL += " FROM qryComboFlowerNeeds WHERE CompanyId = " + CompanyId.ToString
        SQL += " AND DueDate = '" + Replace(DueDate, "'", "''") + "'"
        SQL += " AND TypeId = '" + Replace(FlowerId, "'", "''") + "'"
        SQL += " AND GradeId = " + GradeId.ToString
        SQL += " AND ColorId = " + ColorId.ToString
        SQL += " AND VarietyId = " + VarietyId.ToString
        SQL += " AND StemsNeeded > 0"

        dt = GetDataTable(SQL)

        If Not dt Is Nothing Then
            If dt.Rows.Count > 0 Then Stems += dt.Rows(0).Item("Stems")
            dt.Dispose()
        End If

        Return Stems

    End Function

    Public Function GetStemsOrdered(ByVal CompanyId As Integer, ByVal DueDate As String, ByVal FlowerId As Integer, ByVal GradeId As Integer, ByVal ColorId As Integer, ByVal VarietyId As Integer) As Integer
        Dim SQL As String

        Dim Stems As Integer = 0

        ' Each line contributes Boxes * Pack * Stems, so 3 boxes with Pack 10 and Stems 25 give
        ' 750. Only lines with no DateReceived count, so received stock drops out of the total.
        SQL = "SELECT ISNULL(SUM(Boxes * Pack * Stems), 0) AS Stems FROM qryFlowerOrderLines"
        SQL += " WHERE CompanyId = " + CompanyId.ToString
        SQL += " AND DateReceived IS NULL"
        SQL += " AND DueDate = '" + Replace(DueDate, "'", "''") + "'"
        SQL += " AND TypeId = " + FlowerId.ToString
        SQL += " AND GradeId = " + GradeId.ToString
        SQL += " AND ColorId = " + ColorId.ToString
        SQL += " AND VarietyId = " + VarietyId.ToString

        Dim dt As DataTable = GetDataTable(SQL)

        If Not dt Is Nothing Then
            If dt.Rows.Count > 0 Then Stems = CInt(dt.Rows(0).Item("Stems"))
            dt.Dispose()
        End If

        Return Stems

    End Function

    Public Function OpenFlowerOrder(ByVal CompanyId As Short, ByVal OrderId As Integer, ByVal UserName As String) As Boolean
        Dim SQL As String
        Dim OrderOpened As Boolean

        Dim Cn As New SqlConnection(ConnectionString)
        Dim Cm As New SqlCommand
        Dim Tr As SqlTransaction = Nothing

        ' Both statements share one transaction, so the order is reopened only if its history row
        ' is also written.
        Try

            Cn.Open()
            Tr = Cn.BeginTransaction

            With Cm
                .Connection = Cn
                .CommandType = CommandType.Text
                .Transaction = Tr
            End With

            ' Clearing DateClosed is what marks the order open again.
            SQL = "UPDATE tblFlowerOrders SET DateClosed = NULL "
            SQL += " WHERE CompanyId = " + CompanyId.ToString
            SQL += " AND FlowerOrderId = " + OrderId.ToString

            Cm.CommandText = SQL
            Cm.ExecuteNonQuery()

            ' The history row records the change from 'Received' to 'Opened' with a NULL product.
            ' LogDate comes from the database function applied to the server's UTC time.
            SQL = "INSERT INTO tblFlowerOrdersAndChanges (FlowerOrderId, ChangedBy, "
            SQL += "FieldName, OldValue, NewValue, Product, LogDate) VALUES ("
            SQL += OrderId.ToString + ","
            SQL += "@ChangedBy,"
            SQL += "'Order Opened',"
            SQL += "'Received',"
            SQL += "'Opened',"
            SQL += "NULL,"
            SQL += "dbo.GetDateApplyingOffsetTimeZone(GETUTCDATE())"
            SQL += ")"

            Cm.CommandText = SQL
            ' Only the user name is passed as a parameter. The ids are written into the text as
            ' numbers.
            Cm.Parameters.AddWithValue("@ChangedBy", UserName)
            Cm.ExecuteNonQuery()

            Tr.Commit()
            OrderOpened = True

        Catch

            ' Tr is still Nothing if opening the connection failed. Any exception from either
            ' statement rolls back both, and the method returns False instead of throwing.
            If Not Tr Is Nothing Then Tr.Rollback()
            OrderOpened = False

        Finally

            ' The connection, command and transaction are closed and disposed whether or not the
            ' commit succeeded.
            Cn.Close()

            If Not Tr Is Nothing Then Tr.Dispose()
            Cm.Dispose()
            Cn.Dispose()

        End Try

        Return OrderOpened

    End Function

#End Region

#End Region

#Region "Hardgood Orders"

#Region "Public Functions"

    ''' <summary>
    ''' Returns the view's columns for one HardgoodOrderId.
    ''' </summary>
    Public Function GetHardgoodOrder(ByVal OrderId As Integer) As DataTable
        Dim SQL As String = "SELECT * FROM qryHardgoodOrders WHERE HardgoodOrderId = " + OrderId.ToString

        Return GetDataTable(SQL)
    End Function

    ''' <summary>
    ''' Runs the same query as the one-argument overload, but hands the caller's SqlCommand to
    ''' GetDataTable. Rows come back in POLineId order.
    ''' </summary>
    Public Function GetHardgoodOrderLines(ByVal HardgoodOrderId As Integer, ByVal Command As System.Data.SqlClient.SqlCommand) As DataTable
        Dim SQL As String = "SELECT * FROM qryHardgoodOrderLines"

        SQL += " WHERE HardgoodOrderId = " + HardgoodOrderId.ToString
        SQL += " ORDER BY POLineId"

        Return GetDataTable(SQL, Command)


    End Function

    ''' <summary>
    ''' Reads the lines through the GetHardgoodOrderLines stored procedure instead of the
    ''' qryHardgoodOrderLines view. The connection is opened before Fill and closed when the Using
    ''' blocks end. The first FillHardgoodOrderChanges overload pairs these rows with dtProducts by
    ''' position.
    ''' </summary>
    Public Function GetHardgoodOrderLinesNewCustomer(ByVal HardgoodOrderId As Integer) As DataTable

        Using cn As New SqlConnection(ConnectionString)
            Using ad As New SqlDataAdapter
                Using cm As New SqlCommand("GetHardgoodOrderLines", cn)
                    Using dt As New DataTable
                        cm.CommandType = CommandType.StoredProcedure
                        cm.Parameters.AddWithValue("@HardgoodOrderId", HardgoodOrderId)
                        cm.Connection.Open()
                        ad.SelectCommand = cm
                        ad.Fill(dt)
                        Return dt
                    End Using
                End Using
            End Using
        End Using


    End Function


    ''' <summary>
    ''' Lines are sorted by POLineId. The second FillHardgoodOrderChanges overload relies on that
    ''' order when it pairs them with dtProducts by index.
    ''' </summary>
    Public Function GetHardgoodOrderLines(ByVal HardgoodOrderId As Integer) As DataTable
        Dim SQL As String = "SELECT * FROM qryHardgoodOrderLines"

        SQL += " WHERE HardgoodOrderId = " + HardgoodOrderId.ToString
        SQL += " ORDER BY POLineId"

        Return GetDataTable(SQL)

    End Function


    ''' <summary>
    ''' Works like OpenFlowerOrder, but on tblHardgoodOrders and tblHardgoodOrdersAndChanges.
    ''' Clearing DateClosed and writing the 'Received' to 'Opened' history row commit together or
    ''' not at all, and any exception returns False.
    ''' </summary>
    Public Function OpenHardgoodOrder(ByVal CompanyId As Short, ByVal OrderId As Integer, ByVal UserName As String) As Boolean
        Dim SQL As String
        Dim OrderOpened As Boolean

        Dim Cn As New SqlConnection(ConnectionString)
        Dim Cm As New SqlCommand
        Dim Tr As SqlTransaction = Nothing

        Try

            Cn.Open()
            Tr = Cn.BeginTransaction

            With Cm
                .Connection = Cn
                .CommandType = CommandType.Text
                .Transaction = Tr
            End With

            SQL = "UPDATE tblHardgoodOrders SET DateClosed = NULL "
            SQL += " WHERE CompanyId = " + CompanyId.ToString
            SQL += " AND HardgoodOrderId = " + OrderId.ToString

            Cm.CommandText = SQL
            Cm.ExecuteNonQuery()

            SQL = "INSERT INTO tblHardgoodOrdersAndChanges (HardgoodOrderId, ChangedBy, "
            SQL += "FieldName, OldValue, NewValue, Product, LogDate) VALUES ("
            SQL += OrderId.ToString + ","
            SQL += "@ChangedBy,"
            SQL += "'Order Opened',"
            SQL += "'Received',"
            SQL += "'Opened',"
            SQL += "NULL,"
            SQL += "dbo.GetDateApplyingOffsetTimeZone(GETUTCDATE())"
            SQL += ")"

            Cm.CommandText = SQL
            Cm.Parameters.AddWithValue("@ChangedBy", UserName)
            Cm.ExecuteNonQuery()

            Tr.Commit()
            OrderOpened = True

        Catch

            If Not Tr Is Nothing Then Tr.Rollback()
            OrderOpened = False

        Finally

            Cn.Close()

            If Not Tr Is Nothing Then Tr.Dispose()
            Cm.Dispose()
            Cn.Dispose()

        End Try

        Return OrderOpened

    End Function

    ''' <summary>
    ''' Lists hardgood orders for one company that are due from DueDateFrom onward. A value of -1
    ''' for VendorId, CountryId or IsRequest, an empty DueDateTo and a Nothing UserId each leave
    ''' their condition out.
    ''' </summary>
    Public Function GetHardgoodOrders(ByVal CompanyId As Integer, ByVal VendorId As Integer, ByVal CountryId As Integer, ByVal DueDateFrom As String, ByVal DueDateTo As String, ByVal SortBy As String, ByVal SortMode As String, Optional ByVal UserId As String = Nothing, Optional ByVal IsRequest As Integer = -1) As DataTable
        Dim SQL As String = "SELECT * FROM qryHardgoodOrders"

        ' The from date gets 00:00 appended and the to date 23:59, so orders due at any time on
        ' either boundary day are included.
        SQL = SQL + " WHERE DueDate >= '" + Replace(DueDateFrom, "'", "''") + " 00:00'"

        If DueDateTo <> "" Then SQL = SQL + " AND DueDate <= '" + Replace(DueDateTo, "'", "''") + " 23:59'"
        If VendorId <> -1 Then SQL = SQL + " AND VendorId = " + VendorId.ToString
        If CountryId <> -1 Then SQL = SQL + " AND CountryId = " + CountryId.ToString

        SQL += " AND CompanyId = " + CompanyId.ToString
        ' A user id limits the list to vendors linked to that user in TblVendorsUsers.
        If Not UserId Is Nothing Then
            SQL += " AND VendorId IN (SELECT VendorId FROM TblVendorsUsers where UserId='" + Replace(UserId, "'", "''") + "') "
        End If
        If Not IsRequest = -1 Then
            SQL += " AND IsRequest = " + DataManagerCommon.FormatSQLString(IsRequest)
        End If

        ' BuildOrderByClause turns SortBy and SortMode into the trailing clause, so it must be
        ' appended after every WHERE condition.
        SQL += BuildOrderByClause(SortBy, SortMode)

        Return GetDataTable(SQL)


    End Function

    ''' <summary>
    ''' Searches all hardgood orders, with no company or date filter, for SearchText anywhere in six
    ''' columns. POId is converted to text first, so a search for 12 also matches POId 3120.
    ''' </summary>
    Public Function GetHardgoodOrders(ByVal SearchText As String, ByVal SortBy As String, ByVal SortMode As String, Optional ByVal UserId As String = Nothing, Optional ByVal Isrequest As Integer = -1) As DataTable
        Dim SQL As String = "SELECT * FROM qryHardgoodOrders WHERE "
        Dim SafeSearchText As String = Replace(SearchText, "'", "''")

        SQL += "("
        SQL += "CONVERT(nvarchar(20), POId) LIKE '%" + SafeSearchText + "%' OR "
        SQL += "Vendor LIKE '%" + SafeSearchText + "%' OR "
        SQL += "Reference LIKE '%" + SafeSearchText + "%' OR "
        SQL += "CreatedBy LIKE '%" + SafeSearchText + "%' OR "
        SQL += "Country LIKE '%" + SafeSearchText + "%' OR "
        SQL += "CountryCode LIKE '%" + SafeSearchText + "%' "
        SQL += ")"
        If Not UserId Is Nothing Then
            SQL += " AND VendorId IN (SELECT VendorId FROM TblVendorsUsers where UserId='" + Replace(UserId, "'", "''") + "') "
        End If
        ' A value of -1 means no request filter. Any other value is formatted by FormatSQLString
        ' and compared with isRequest.
        If Not Isrequest = -1 Then
            SQL += " AND isRequest = " + DataManagerCommon.FormatSQLString(Isrequest)
        End If

        SQL += BuildOrderByClause(SortBy, SortMode)

        Return GetDataTable(SQL)

    End Function

    ''' <summary>
    ''' Chooses the base WHERE clause by StatusId, then adds the same vendor, country, company and
    ''' request filters as the first overload.
    ''' </summary>
    Public Function GetHardgoodOrders(ByVal CompanyId As Integer, ByVal VendorId As Integer, ByVal CountryId As Integer, ByVal DueDateFrom As String, ByVal DueDateTo As String, ByVal StatusId As Integer, ByVal SortBy As String, ByVal SortMode As String, Optional ByVal IsRequest As Integer = -1) As DataTable

        Dim SQL As String = "SELECT * FROM qryHardgoodOrders"

        ' Status 0 keeps orders in the date range that are both received and closed.
        If StatusId = 0 Then

            SQL = SQL + " WHERE DueDate >= '" + Replace(DueDateFrom, "'", "''") + " 00:00'"
            If DueDateTo <> "" Then SQL = SQL + " AND DueDate <= '" + Replace(DueDateTo, "'", "''") + " 23:59'"
            SQL += " AND (DateReceived IS NOT NULL AND DateClosed IS NOT NULL) "

        ElseIf StatusId = 1 Then

            ' Status 1 is the complement within the range: orders that are not yet received or not
            ' yet closed.
            SQL = SQL + " WHERE DueDate >= '" + Replace(DueDateFrom, "'", "''") + " 00:00'"
            If DueDateTo <> "" Then SQL = SQL + " AND DueDate <= '" + Replace(DueDateTo, "'", "''") + " 23:59'"
            SQL += " AND (DateReceived IS NULL OR DateClosed IS NULL) "

        ElseIf StatusId = 2 Then

            ' Status 2 lists every order that is not received or not closed, with no date limits.
            SQL += " WHERE (DateReceived IS NULL OR DateClosed IS NULL) "

        ElseIf StatusId = 3 Then

            ' Status 3 keeps orders in the date range that have a CostingSystemAcceptanceDate.
            SQL = SQL + " WHERE DueDate >= '" + Replace(DueDateFrom, "'", "''") + " 00:00'"
            If DueDateTo <> "" Then SQL = SQL + " AND DueDate <= '" + Replace(DueDateTo, "'", "''") + " 23:59'"
            SQL += " AND (CostingSystemAcceptanceDate IS NOT NULL) "

        End If

        ' These filters start with AND, so they rely on one of the status branches above having
        ' opened the WHERE clause.
        If VendorId <> -1 Then SQL = SQL + " AND VendorId = " + VendorId.ToString
        If CountryId <> -1 Then SQL = SQL + " AND CountryId = " + CountryId.ToString
        SQL += " AND CompanyId = " + CompanyId.ToString
        If Not IsRequest = -1 Then
            SQL += " AND Isrequest = " + DataManagerCommon.FormatSQLString(IsRequest)
        End If
        SQL += BuildOrderByClause(SortBy, SortMode)

        Return GetDataTable(SQL)

    End Function

    ''' <summary>
    ''' History rows come back ordered by LogDate, oldest first.
    ''' </summary>
    Public Function GetHardgoodOrderHistory(ByVal OrderId As Integer) As DataTable
        Dim SQL As String = "SELECT * FROM tblHardgoodOrdersAndChanges WHERE HardgoodOrderId = " + OrderId.ToString

        SQL += " ORDER BY LogDate"

        Return GetDataTable(SQL)

    End Function

#End Region

#Region "Private Functions"

    ''' <summary>
    ''' Compares a hardgood order's stored header and lines with edited values and appends one entry
    ''' per difference to arrOrderChanges through AddOrderChange. The order must exist, because row
    ''' 0 is read without a check.
    ''' </summary>
    Private Sub FillHardgoodOrderChanges(ByVal HardgoodOrderId As Integer, ByVal VendorId As Integer, ByVal DueDate As String, _
    ByVal Reference As String, ByVal Time As String, ByVal Vendor As String, ByVal dtProducts As DataTable, _
    ByRef arrOrderChanges() As OrderChanges)

        Dim holdVendorId As Integer
        Dim holdVendor As String
        Dim holdReference As String
        Dim holdDueDate As Date
        Dim holdTime As String
        Dim SQL As String

        SQL = "SELECT * FROM qryHardgoodOrders WHERE HardgoodOrderId = " + HardgoodOrderId.ToString

        Dim dt As DataTable = GetDataTable(SQL)

        holdVendorId = dt.Rows(0).Item("VendorId")
        holdVendor = CStr(dt.Rows(0).Item("Vendor")).Trim
        If Not dt.Rows(0).Item("Reference") Is System.DBNull.Value Then
            holdReference = CStr(dt.Rows(0).Item("Reference")).Trim
        Else
            ' A null stored Reference or TimeRequired is compared as an empty string, so passing
            ' "" for it records no change.
            holdReference = ""
        End If
        ' Both dates go through ToShortDateString and back, which drops the time of day. Only
        ' calendar dates are compared, so 14:30 and midnight on the same day count as unchanged.
        holdDueDate = CDate(CDate(dt.Rows(0).Item("DueDate")).ToShortDateString)
        If Not dt.Rows(0).Item("TimeRequired") Is System.DBNull.Value Then
            holdTime = CStr(dt.Rows(0).Item("TimeRequired")).Trim
        Else
            holdTime = ""
        End If

        Dim chkDueDate As Date = CDate(CDate(DueDate).ToShortDateString)

        'Vendor
        If holdVendorId <> VendorId Then
            ' The vendor change is detected by id but logged by name, so Vendor must be the name
            ' that matches VendorId.
            AddOrderChange("Vendor", holdVendor, Vendor, "", arrOrderChanges)
        End If
        'Due Date
        If holdDueDate <> chkDueDate Then
            AddOrderChange("Due Date", holdDueDate.ToShortDateString, chkDueDate.ToShortDateString, "", arrOrderChanges)
        End If
        'Reference
        If holdReference <> Reference Then
            AddOrderChange("P.O#", holdReference, Reference, "", arrOrderChanges)
        End If
        'Time
        If holdTime <> Time Then
            AddOrderChange("Time", holdTime, Time, "", arrOrderChanges)
        End If

        dt.Clear()
        ' dt.Clear empties the header table before dt is replaced with the line rows from the
        ' stored procedure.
        dt = GetHardgoodOrderLinesNewCustomer(HardgoodOrderId)

        Dim idx As Integer
        Dim holdValue As String
        Dim newValue As String
        Dim label As String

        ' Stored lines and dtProducts rows are paired by index. dtProducts must list the same
        ' lines in the same order and have at least as many rows.
        For idx = 0 To dt.Rows.Count - 1
            label = CStr(dt.Rows(idx).Item("Type")).Trim & " - " & CStr(dt.Rows(idx).Item("Name")).Trim
            holdValue = dt.Rows(idx).Item("Boxes")
            newValue = dtProducts.Rows(idx).Item("Boxes")
            If holdValue <> newValue Then
                AddOrderChange("Boxes", holdValue, newValue, label, arrOrderChanges)
            End If
            holdValue = dt.Rows(idx).Item("Pack")
            newValue = dtProducts.Rows(idx).Item("Pack")
            If holdValue <> newValue Then
                AddOrderChange("Pack", holdValue, newValue, label, arrOrderChanges)
            End If
            ' Costs are compared as "$" plus two decimals, so 3 and 3.001 both read "$3.00" and
            ' record no change.
            holdValue = "$" + Format(dt.Rows(idx).Item("Cost"), "0.00")
            newValue = "$" + Format(dtProducts.Rows(idx).Item("Cost"), "0.00")
            If holdValue <> newValue Then
                AddOrderChange("Cost", holdValue, newValue, label, arrOrderChanges)
            End If
        Next idx


        dt.Dispose()

    End Sub
    ''' <summary>
    ''' Follows the first overload, but loads lines from the qryHardgoodOrderLines view in POLineId
    ''' order and compares GrossCost instead of Cost. The same index pairing with dtProducts
    ''' applies.
    ''' </summary>
    Private Sub FillHardgoodOrderChanges(ByVal HardgoodOrderId As Integer, ByVal VendorId As Integer, ByVal DueDate As String, _
    ByVal Reference As String, ByVal Time As String, ByVal Vendor As String, ByVal dtProducts As DataTable, ByVal dtAdjustments As DataTable, ByVal AdjustmentCost As Double, _
    ByRef arrOrderChanges() As OrderChanges)

        Dim holdVendorId As Integer
        Dim holdVendor As String
        Dim holdReference As String
        Dim holdDueDate As Date
        Dim holdTime As String
        Dim SQL As String

        SQL = "SELECT * FROM qryHardgoodOrders WHERE HardgoodOrderId = " + HardgoodOrderId.ToString

        Dim dt As DataTable = GetDataTable(SQL)

        holdVendorId = dt.Rows(0).Item("VendorId")
        holdVendor = CStr(dt.Rows(0).Item("Vendor")).Trim
        If Not dt.Rows(0).Item("Reference") Is System.DBNull.Value Then
            holdReference = CStr(dt.Rows(0).Item("Reference")).Trim
        Else
            holdReference = ""
        End If
        holdDueDate = CDate(CDate(dt.Rows(0).Item("DueDate")).ToShortDateString)
        If Not dt.Rows(0).Item("TimeRequired") Is System.DBNull.Value Then
            holdTime = CStr(dt.Rows(0).Item("TimeRequired")).Trim
        Else
            holdTime = ""
        End If

        Dim chkDueDate As Date = CDate(CDate(DueDate).ToShortDateString)

        'Vendor
        If holdVendorId <> VendorId Then
            AddOrderChange("Vendor", holdVendor, Vendor, "", arrOrderChanges)
        End If
        'Due Date
        If holdDueDate <> chkDueDate Then
            AddOrderChange("Due Date", holdDueDate.ToShortDateString, chkDueDate.ToShortDateString, "", arrOrderChanges)
        End If
        'Reference
        If holdReference <> Reference Then
            AddOrderChange("P.O#", holdReference, Reference, "", arrOrderChanges)
        End If
        'Time
        If holdTime <> Time Then
            AddOrderChange("Time", holdTime, Time, "", arrOrderChanges)
        End If

        dt.Clear()
        dt = GetHardgoodOrderLines(HardgoodOrderId)

        Dim idx As Integer
        Dim holdValue As String
        Dim newValue As String
        Dim label As String

        For idx = 0 To dt.Rows.Count - 1
            label = CStr(dt.Rows(idx).Item("Type")).Trim & " - " & CStr(dt.Rows(idx).Item("Name")).Trim
            holdValue = dt.Rows(idx).Item("Boxes")
            newValue = dtProducts.Rows(idx).Item("Boxes")
            If holdValue <> newValue Then
                AddOrderChange("Boxes", holdValue, newValue, label, arrOrderChanges)
            End If
            holdValue = dt.Rows(idx).Item("Pack")
            newValue = dtProducts.Rows(idx).Item("Pack")
            If holdValue <> newValue Then
                AddOrderChange("Pack", holdValue, newValue, label, arrOrderChanges)
            End If
            ' GrossCost is rounded to cents before comparing, and the change is logged under the
            ' field name GrossCost.
            holdValue = "$" + Format(dt.Rows(idx).Item("GrossCost"), "0.00")
            newValue = "$" + Format(dtProducts.Rows(idx).Item("GrossCost"), "0.00")
            If holdValue <> newValue Then
                AddOrderChange("GrossCost", holdValue, newValue, label, arrOrderChanges)
            End If

        Next idx


        dt.Dispose()

    End Sub

    ''' <summary>
    ''' Does the same comparison for a flower order read from qryFlowerOrders, and also checks the
    ''' ship-to location and each line's box code.
    ''' </summary>
    Private Sub FillProductOrderChanges(ByVal FlowerOrderId As Integer, ByVal VendorId As Integer, ByVal DueDate As String, _
    ByVal Reference As String, ByVal Time As String, ByVal Vendor As String, ByVal ShipToId As Integer, ByVal dtProducts As DataTable, _
    ByRef arrOrderChanges() As OrderChanges)

        Dim holdVendorId As Integer
        Dim holdShipToId As Integer
        Dim holdVendor As String
        Dim holdReference As String
        Dim holdDueDate As Date
        Dim holdTime As String
        Dim SQL As String

        SQL = "SELECT * FROM qryFlowerOrders WHERE FlowerOrderId = " + FlowerOrderId.ToString

        Dim dt As DataTable = GetDataTable(SQL)

        holdVendorId = dt.Rows(0).Item("VendorId")
        holdVendor = CStr(dt.Rows(0).Item("Vendor")).Trim
        If Not dt.Rows(0).Item("Reference") Is System.DBNull.Value Then
            holdReference = CStr(dt.Rows(0).Item("Reference")).Trim
        Else
            ' A null stored Reference becomes "-" here, not "", so a new Reference of "-" is the
            ' only value that counts as unchanged.
            holdReference = "-"
        End If
        holdDueDate = CDate(CDate(dt.Rows(0).Item("DueDate")).ToShortDateString)
        If Not dt.Rows(0).Item("TimeRequired") Is System.DBNull.Value Then
            holdTime = CStr(dt.Rows(0).Item("TimeRequired")).Trim
        Else
            holdTime = ""
        End If
        Dim chkDueDate As Date = CDate(CDate(DueDate).ToShortDateString)
        If Not dt.Rows(0).Item("ShipToId") Is System.DBNull.Value Then
            holdShipToId = dt.Rows(0).Item("ShipToId")
        Else
            ' A null ShipToId is compared as -1. The change is logged with the ids as text, such
            ' as "-1" to "7".
            holdShipToId = -1
        End If

        'Vendor
        If holdVendorId <> VendorId Then
            AddOrderChange("Vendor", holdVendor, Vendor, "", arrOrderChanges)
        End If
        'Due Date
        If holdDueDate <> chkDueDate Then
            AddOrderChange("Due Date", holdDueDate.ToShortDateString, chkDueDate.ToShortDateString, "", arrOrderChanges)
        End If
        'Reference
        If holdReference <> Reference Then
            AddOrderChange("P.O#", holdReference, Reference, "", arrOrderChanges)
        End If
        'Time
        If holdTime <> Time Then
            AddOrderChange("Time", holdTime, Time, "", arrOrderChanges)
        End If
        'Ship To
        If holdShipToId <> ShipToId Then
            AddOrderChange("Ship To", CStr(holdShipToId), CStr(ShipToId), "", arrOrderChanges)
        End If

        dt.Clear()
        ' GetProductOrderLines supplies the stored lines. As in the hardgood versions, they are
        ' paired with dtProducts by row index.
        dt = GetProductOrderLines(FlowerOrderId)

        Dim idx As Integer
        Dim holdValue As String
        Dim newValue As String
        Dim label As String

        For idx = 0 To dt.Rows.Count - 1
            label = CStr(dt.Rows(idx).Item("Name")).Trim
            ' Both box codes pass through FormatValue before the comparison, so stored and edited
            ' values are compared in the same form.
            holdValue = FormatValue(dt.Rows(idx).Item("BoxCode"))
            newValue = FormatValue(dtProducts.Rows(idx).Item("BoxCode"))
            If holdValue <> newValue Then
                AddOrderChange("Box", holdValue, newValue, label, arrOrderChanges)
            End If
            holdValue = dt.Rows(idx).Item("Boxes")
            newValue = dtProducts.Rows(idx).Item("Boxes")
            If holdValue <> newValue Then
                AddOrderChange("Boxes", holdValue, newValue, label, arrOrderChanges)
            End If
            holdValue = dt.Rows(idx).Item("Pack")
            newValue = dtProducts.Rows(idx).Item("Pack")
            If holdValue <> newValue Then
                AddOrderChange("Pack", holdValue, newValue, label, arrOrderChanges)
            End If
            ' Cost goes through Single before becoming text, so 2.5 and 2.50 both read "2.5" and
            ' compare equal.
            holdValue = CSng(dt.Rows(idx).Item("Cost"))
            newValue = CSng(dtProducts.Rows(idx).Item("Cost"))
            If holdValue <> newValue Then
                AddOrderChange("Cost", holdValue, newValue, label, arrOrderChanges)
            End If
        Next idx

        dt.Dispose()

    End Sub

#End Region

#End Region

End Class
