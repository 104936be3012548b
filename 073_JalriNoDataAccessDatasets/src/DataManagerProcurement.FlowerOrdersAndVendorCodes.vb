Imports System.Data.SqlClient
Imports System.Text
Imports System.Web
Imports JalriNo.General.DataAccess
Imports JalriNo.General.BusinessEntities
Imports JalriNo.Tools.FTP

Partial Public Class DataManagerProcurement
    Inherits DataManagerCommon

    ''' <summary>
    ''' Records differences between a stored farm order and edited values by appending entries to
    ''' arrOrderChanges. It first compares three header fields, then compares each line by position
    ''' against dtProducts. Stored values are trimmed but the new header values are not. A new
    ''' Reference of "A1 " against a stored "A1" is therefore recorded as a change.
    ''' </summary>
    Private Sub FillFarmOrderChanges(ByVal OrderId As Integer, ByVal VendorId As Integer, ByVal SequenceNumber As Integer?, ByVal Reference As String, ByVal ImporterCode As String, ByVal OrderReference As String, ByVal dtProducts As DataTable, ByRef arrOrderChanges As OrderChanges())
        'Fill Order Id and VendorId
        Dim strSQL As String = "SELECT ISNULL(Reference, '') AS Reference, ISNULL(OrderReference, '') AS OrderReference, ISNULL(ImporterCode, '') AS ImporterCode FROM tblFarmOrders WHERE OrderId = " & OrderId.ToString()
        ' The order is identified by OrderId, VendorId and SequenceNumber together, so all three
        ' must match the row being edited.
        strSQL &= " AND VendorId = " & VendorId.ToString()
        If SequenceNumber.HasValue Then
            strSQL &= " AND SequenceNumber = " & SequenceNumber.Value.ToString()
        Else
            ' SQL's "= NULL" never matches, so an absent sequence number needs IS NULL to find the
            ' row that was saved without one.
            strSQL &= " AND SequenceNumber Is NULL "
        End If

        Dim dt As DataTable = GetDataTable(strSQL)

        Dim i As Integer
        Dim sOldValue As String, sNewValue As String

        ' If the query returns no row, Rows(0) throws and the empty Catch skips every header
        ' comparison silently. Line comparisons still run below.
        Try
            'Reference #
            sOldValue = CType(dt.Rows(0)("Reference"), String).Trim()
            sNewValue = Reference
            If sOldValue <> sNewValue Then
                AddOrderChange("Reference #", sOldValue, sNewValue, "", arrOrderChanges)
            End If

            'Order Reference#
            sOldValue = CType(dt.Rows(0)("OrderReference"), String).Trim()
            sNewValue = OrderReference
            If sOldValue <> sNewValue Then
                AddOrderChange("Order Reference #", sOldValue, sNewValue, "", arrOrderChanges)
            End If

            'Importer Reference
            sOldValue = CType(dt.Rows(0)("ImporterCode"), String).Trim()
            sNewValue = ImporterCode
            If sOldValue <> sNewValue Then
                AddOrderChange("Importer Code #", sOldValue, sNewValue, "", arrOrderChanges)
            End If
        Catch
        End Try

        'Get farm order lines
        dt = GetFarmOrderLines(OrderId, VendorId, SequenceNumber, False)

        ' Lines are paired purely by index. dtProducts row i must be in the same order as the row
        ' GetFarmOrderLines returns at position i, and it must have at least as many rows, or the
        ' indexing throws.
        Dim Product As String

        'Get information from Lines
        For i = 0 To dt.Rows.Count - 1
            'Product
            If Not dt.Rows(i)("ComponentId") Is DBNull.Value Then
                ' A line that is a component of a recipe is labelled with the component's name;
                ' otherwise the line's own product name is used. This label goes into every change
                ' recorded for the line.
                Product = CType(dt.Rows(i)("ComponentName"), String).Trim()
            Else
                Product = CType(dt.Rows(i)("Name"), String).Trim()
            End If

            'BoxCode
            sOldValue = CType(dt.Rows(i)("BoxCode"), String).Trim()
            sNewValue = CType(dtProducts.Rows(i)("BoxCode"), String).Trim()
            If sOldValue <> sNewValue Then
                AddOrderChange("Box", sOldValue, sNewValue, Product, arrOrderChanges)
            End If

            'Boxes
            sOldValue = CType(dt.Rows(i)("Boxes"), String)
            sNewValue = CType(dtProducts.Rows(i)("Boxes"), String)
            If sOldValue <> sNewValue Then
                AddOrderChange("Boxes", sOldValue, sNewValue, Product, arrOrderChanges)
            End If

            'Pack
            sOldValue = CType(dt.Rows(i)("Pack"), String)
            sNewValue = CType(dtProducts.Rows(i)("Pack"), String)
            If sOldValue <> sNewValue Then
                AddOrderChange("Pack", sOldValue, sNewValue, Product, arrOrderChanges)
            End If

            'Item
            sOldValue = dt.Rows(i)("Item").ToString()
            sNewValue = dtProducts.Rows(i)("Item").ToString()
            If sOldValue <> sNewValue Then
                AddOrderChange("Item", sOldValue, sNewValue, Product, arrOrderChanges)
            End If
        Next

        dt.Dispose()

  End Sub

    ''' <summary>
    ''' Compares a stored flower order's vendor, due date, reference and time with edited values,
    ''' then compares each order line positionally against dtProducts. Differences are appended to
    ''' arrOrderChanges through AddOrderChange.
    ''' </summary>
    Private Sub FillFlowerOrderChanges(ByVal FlowerOrderId As Integer, ByVal VendorId As Integer, ByVal DueDate As String, ByVal Reference As String, ByVal Time As String, ByVal Vendor As String, ByVal dtProducts As DataTable, ByRef arrOrderChanges As OrderChanges())

        'Fill Order Id and VendorId
        Dim strSQL As String = "SELECT * FROM qryFlowerOrders WHERE FlowerOrderId = " & FlowerOrderId.ToString()
        Dim dt As DataTable = GetDataTable(strSQL)

        ' The vendor change is detected by Id, but it is recorded using names: the stored Vendor
        ' name and the caller-supplied Vendor text.
        Dim OldVendorId As Integer = dt.Rows(0)("VendorId")         'Current Vendor Id
        Dim OldVendor As String = CType(dt.Rows(0)("Vendor"), String).Trim()

        Dim OldReference As String
        If dt.Rows(0)("Reference") IsNot DBNull.Value Then
            OldReference = CType(dt.Rows(0)("Reference"), String).Trim()
        Else
            ' A null stored reference is shown as "-". Clearing an already null reference to "" is
            ' therefore still recorded, as "-" changed to "".
            OldReference = "-"
        End If

        ' The date is turned into a short date string and then implicitly back into a Date. This
        ' drops the time part, so the comparison below is by calendar day only.
        Dim OldDueDate As Date = CType(dt.Rows(0)("DueDate"), Date).ToShortDateString()

        Dim OldTime As String
        If dt.Rows(0)("TimeRequired") IsNot DBNull.Value Then
            OldTime = CType(dt.Rows(0)("TimeRequired"), String).Trim()
        Else
            OldTime = ""
        End If

        ' DueDate is parsed with the current culture's date rules, so it must be in a format that
        ' culture accepts, or CType throws.
        Dim NewDueDate As Date = CType(DueDate, Date).ToShortDateString()

        'Check if vendor has been changed
        If OldVendorId <> VendorId Then
            AddOrderChange("Vendor", OldVendor, Vendor, "", arrOrderChanges)
        End If

        'Check if Due Date has been changed
        If OldDueDate <> NewDueDate Then
            AddOrderChange("Due Date", OldDueDate.ToShortDateString, NewDueDate.ToShortDateString, "", arrOrderChanges)
        End If

        'Reference#
        If OldReference <> Reference Then
            AddOrderChange("P.O#", OldReference, Reference, "", arrOrderChanges)
        End If

        'Time
        If OldTime <> Time Then
            AddOrderChange("Time", OldTime, Time, "", arrOrderChanges)
        End If

        ' The header row is no longer needed, and dt is then reused for the order lines.
        dt.Clear()

        dt = GetFlowerOrderLines(FlowerOrderId)

        Dim OldValue, NewValue, Product As String

        ' As with farm orders, dtProducts must list lines in the same order as GetFlowerOrderLines
        ' and contain at least as many rows.
        For n = 0 To dt.Rows.Count - 1

            Product = CType(dt.Rows(n)("Name"), String).Trim()

            'Boxes
            OldValue = CType(dt.Rows(n)("Boxes"), String)
            NewValue = CType(dtProducts.Rows(n)("Boxes"), String)
            If OldValue <> NewValue Then
                AddOrderChange("Boxes", OldValue, NewValue, Product, arrOrderChanges)
            End If

            'Pack
            OldValue = CType(dt.Rows(n)("Pack"), String)
            NewValue = CType(dtProducts.Rows(n)("Pack"), String)
            If OldValue <> NewValue Then
                AddOrderChange("Pack", OldValue, NewValue, Product, arrOrderChanges)
            End If

            'Stems
            OldValue = CType(dt.Rows(n)("Stems"), String)
            NewValue = CType(dtProducts.Rows(n)("Stems"), String)
            If OldValue <> NewValue Then
                AddOrderChange("Stems", OldValue, NewValue, Product, arrOrderChanges)
            End If

            'Cost
            OldValue = "$" & Format(dt.Rows(n)("Cost"), "0.00")
            NewValue = "$" & Format(dtProducts.Rows(n)("Cost"), "0.00")
            If OldValue <> NewValue Then
                AddOrderChange("Cost", OldValue, NewValue, Product, arrOrderChanges)
            End If

        Next

      dt.Dispose()
    End Sub

  ''' <summary>
  ''' Turns a database value into text for display: DBNull becomes an empty string, and any other
  ''' value is converted and trimmed.
  ''' </summary>
  Private Function FormatValue(ByVal Value As Object) As String
    If Value IsNot DBNull.Value Then
      Return CType(Value, String).Trim()
    End If

    Return ""
  End Function

  ''' <summary>
  ''' Doubles single quotes so the value can sit inside a quoted SQL string literal; for example
  ''' it's becomes it''s. Nothing passes through unchanged.
  ''' </summary>
  Private Function SqlText(ByVal Value As String) As String
    If Value Is Nothing Then Return Value
    Return Value.Replace("'", "''")
  End Function

  ''' <summary>
  ''' Accepts only letters, digits, underscore, dot, square brackets, comma and space, which is
  ''' enough for column lists and ASC or DESC. "Vendor DESC" passes, while text containing a
  ''' semicolon, quote or dash throws ArgumentException. An empty string matches and is returned as
  ''' is.
  ''' </summary>
  Private Function SqlOrderPart(ByVal Value As String) As String
    If Value Is Nothing Then Return Value
    If Not System.Text.RegularExpressions.Regex.IsMatch(Value, "^[A-Za-z0-9_\.\[\], ]*$") Then
      Throw New ArgumentException("Invalid sort expression.")
    End If
    Return Value
  End Function

  ''' <summary>
  ''' Requires one or more dot-separated names, each either bare or wrapped in square brackets. This
  ''' allows the result to be spliced into SQL as a column name without quotes. "DueDate" and
  ''' "[q].[DateLoadedVendor]" pass, while "Due Date" fails. Unlike the other checks, Nothing throws
  ''' here.
  ''' </summary>
  Private Function SqlIdentifier(ByVal Value As String) As String
    If Value Is Nothing OrElse Not System.Text.RegularExpressions.Regex.IsMatch(Value, "^(\[[A-Za-z0-9_]+\]|[A-Za-z0-9_]+)(\.(\[[A-Za-z0-9_]+\]|[A-Za-z0-9_]+))*$") Then
      Throw New ArgumentException("Invalid column name.")
    End If
    Return Value
  End Function

  ''' <summary>
  ''' Every comma-separated piece must parse as a Long, so "3,5,7" and the "-1" used by callers as
  ''' "no filter" pass. An empty string splits into one empty piece and throws. The original text is
  ''' returned, not a rebuilt list.
  ''' </summary>
  Private Function SqlIdList(ByVal Value As String) As String
    If Value Is Nothing Then Return Value
    For Each Id As String In Value.Split(","c)
      Dim n As Long
      If Not Long.TryParse(Id, n) Then
        Throw New ArgumentException("Invalid id list.")
      End If
    Next
    Return Value
  End Function

  ''' <summary>
  ''' Grows the array by exactly one slot per call and fills it. A Nothing array becomes a
  ''' one-element array. ReDim Preserve copies the whole array each time, so the array is rebuilt
  ''' once for every change recorded.
  ''' </summary>
  Private Sub AddOrderChange(ByVal FieldName As String, ByVal OldValue As String, ByVal NewValue As String, ByVal Product As String, ByRef arrOrderChanges As OrderChanges())
    'Register order changes
    Dim i As Integer = 0
    If Not arrOrderChanges Is Nothing Then
      i = arrOrderChanges.Length
    End If

    ReDim Preserve arrOrderChanges(i)

    ' The new slot is filled in place through the array index, so the caller's array, passed
    ' ByRef, carries the entry back.
    arrOrderChanges(i).FieldName = FieldName
    arrOrderChanges(i).OldValue = OldValue
    arrOrderChanges(i).NewValue = NewValue
    arrOrderChanges(i).Product = Product
  End Sub

  'Get Orders by a PO Number (Flower Orders and Farm Orders)
    Public Function GetFlowerOrders(ByVal PONumber As Integer, ByVal SortBy As String, ByVal SortMode As String, Optional ByVal ExcludeRequests As Boolean = False) As DataTable
        ' Sort text is checked before it reaches OrderByClause, so an unexpected character fails
        ' with ArgumentException instead of reaching the SQL.
        SortBy = SqlOrderPart(SortBy)
        SortMode = SqlOrderPart(SortMode)
        Dim strSQL As String = "  SELECT * FROM qryFlowerOrders "
        'Add where clause
        strSQL &= " WHERE POId = " & PONumber.ToString()
        'Exclude requests
        If ExcludeRequests Then
            ' IsRequest = 0 keeps only orders not flagged as requests.
            strSQL &= " AND IsRequest = 0 "
        End If

        'Sort
        strSQL &= OrderByClause(SortBy, SortMode)

    Return GetDataTable(strSQL)

  End Function

    'Get All Flower Orders
    Public Function GetFlowerOrders(ByVal CompanyId As Integer, ByVal VendorId As Integer, ByVal CountryId As Integer, ByVal DueDateFrom As String, ByVal DueDateTo As String, ByVal StatusId As Integer, POType As Enums.POTypes, ByVal SortBy As String, ByVal SortMode As String, Optional ByVal ExcludeRequests As Boolean = False) As DataTable
        ' Dates are embedded as quoted literals, so their quotes are doubled first. Their format
        ' must still be one that SQL Server can read as a date.
        SortBy = SqlOrderPart(SortBy)
        SortMode = SqlOrderPart(SortMode)
        DueDateFrom = SqlText(DueDateFrom)
        DueDateTo = SqlText(DueDateTo)
        Dim strSQL As String = "SELECT * FROM qryFlowerOrders"

        'Add where clause
        If StatusId = 0 Then
            ' Appending 00:00 and 23:59 makes the range cover whole days. An order due at 18:30 on
            ' the DueDateTo day is included. An empty DueDateTo leaves the range open-ended.
            strSQL &= " WHERE DueDate >= '" & DueDateFrom & " 00:00'"
            If DueDateTo <> "" Then
                strSQL &= " AND DueDate <= '" & DueDateTo & " 23:59'"
            End If
            strSQL &= " AND (DateReceived IS NOT NULL AND DateClosed IS NOT NULL) "

        ElseIf StatusId = 1 Then
            strSQL &= " WHERE DueDate >= '" & DueDateFrom & " 00:00'"
            If DueDateTo <> "" Then
                strSQL &= " AND DueDate <= '" & DueDateTo & " 23:59'"
            End If
            strSQL &= " AND (DateReceived IS NULL OR DateClosed IS NULL) "
        ElseIf StatusId = 2 Then
            'Pending to Receive
            strSQL &= " WHERE (DateReceived IS NULL OR DateClosed IS NULL) "
        End If

        ' POType values other than Request and Procurement add no POType filter.
        If POType = Enums.POTypes.Request Then
            strSQL &= " AND POType = 0"
        ElseIf POType = Enums.POTypes.Procurement Then
            strSQL &= " AND POType = 1"
        End If

        'Vendor
        If VendorId <> -1 Then
            strSQL &= " AND VendorId = " & VendorId.ToString()
        End If
        'Country
        If CountryId <> -1 Then
            strSQL &= " AND CountryId = " & CountryId.ToString()
        End If

        'Check if ExcludeRequests or not
        If ExcludeRequests Then
            strSQL &= " AND IsRequest = 0 "
        End If

        'Company
        strSQL &= " AND CompanyId = " & CompanyId.ToString()

        'Sort
        strSQL &= OrderByClause(SortBy, SortMode)

        Return GetDataTable(strSQL)
    End Function

    ''' <summary>
    ''' Same date, type, vendor, country and company filters as the plain listing. In addition, it
    ''' can be narrowed to vendor statuses 1 or 2 and to one city.
    ''' </summary>
    Public Function GetApproveFlowerOrders(ByVal CompanyId As Integer, ByVal VendorId As Integer, ByVal CountryId As Integer, ByVal DueDateFrom As String, ByVal DueDateTo As String, POType As Enums.POTypes, ApproveFlowerOrder As Boolean, CityId As Integer, ByVal SortBy As String, ByVal SortMode As String) As DataTable
        SortBy = SqlOrderPart(SortBy)
        SortMode = SqlOrderPart(SortMode)
        DueDateFrom = SqlText(DueDateFrom)
        DueDateTo = SqlText(DueDateTo)
        Dim strSQL As String = "SELECT * FROM qryFlowerOrders"

        'Add where clause

        strSQL &= " WHERE DueDate >= '" & DueDateFrom & " 00:00'"
        If DueDateTo <> "" Then
            strSQL &= " AND DueDate <= '" & DueDateTo & " 23:59'"
        End If

        If POType = Enums.POTypes.Request Then
            strSQL &= " AND POType = 0"
        ElseIf POType = Enums.POTypes.Procurement Then
            strSQL &= " AND POType = 1"
        End If

        'Vendor
        If VendorId <> -1 Then
            strSQL &= " AND VendorId = " & VendorId.ToString()
        End If
        'Country
        If CountryId <> -1 Then
            strSQL &= " AND CountryId = " & CountryId.ToString()
        End If
        ' When ApproveFlowerOrder is False, orders of every vendor status are returned.
        If ApproveFlowerOrder = True Then
            strSQL &= " AND (VendorStatusId = 1 OR VendorStatusId = 2)"
        End If
        'Company
        strSQL &= " AND CompanyId = " & CompanyId.ToString()

        If CityId <> -1 Then
            strSQL &= " AND CityId =" + FormatSQLString(CityId)
        End If


        'Sort
        strSQL &= OrderByClause(SortBy, SortMode)



        Return GetDataTable(strSQL)
    End Function

    ''' <summary>
    ''' Free-text search across seven order columns combined with OR, then narrowed by approval
    ''' status, due date range and city. The whole OR group is in parentheses so the AND conditions
    ''' apply to every match.
    ''' </summary>
    Public Function GetApproveFlowerOrders(SearchText As String, ApproveFlowerOrder As Boolean, DueDateFrom As String, DueDateTo As String, CityId As Integer, ByVal SortBy As String, ByVal SortMode As String) As DataTable
        SortBy = SqlOrderPart(SortBy)
        SortMode = SqlOrderPart(SortMode)
        DueDateFrom = SqlText(DueDateFrom)
        DueDateTo = SqlText(DueDateTo)
        Dim strSQL As String = "  SELECT * FROM qryFlowerOrders WHERE"

        ' A Nothing search text is concatenated as an empty string, giving LIKE '%%', which
        ' matches every non-null value.
        If SearchText IsNot Nothing Then SearchText = SearchText.Replace("'", "''")

        'Add where
        strSQL &= "("
        strSQL &= "CONVERT(nvarchar(20), POId) LIKE '%" & SearchText & "%' OR "
        strSQL &= "Vendor LIKE '%" & SearchText & "%' OR "
        strSQL &= "Reference LIKE '%" & SearchText & "%' OR "
        strSQL &= "CreatedBy LIKE '%" & SearchText & "%' OR "
        strSQL &= "InvoiceNumber LIKE '%" & SearchText & "%' OR "
        strSQL &= "AWBNumber LIKE '%" & SearchText & "%' OR "
        strSQL &= "Carrier LIKE '%" & SearchText & "%'"

        strSQL &= ")"
        If ApproveFlowerOrder = True Then
            strSQL &= " AND (VendorStatusId = 1 OR VendorStatusId = 2)"
        End If
        strSQL &= " AND DueDate >= '" & DueDateFrom & " 00:00'"

        If DueDateTo <> "" Then
            strSQL &= " AND DueDate <= '" & DueDateTo & " 23:59'"
        End If

        If CityId <> -1 Then
            strSQL &= " AND CityId =" + FormatSQLString(CityId)
        End If


        'Sort
        strSQL &= OrderByClause(SortBy, SortMode)

        Return GetDataTable(strSQL)
    End Function
    ''' <summary>
    ''' Same filters as the status-based GetFlowerOrders but with no status condition, so open and
    ''' finished orders are both returned and requests are not excluded.
    ''' </summary>
    Public Function GetFlowerOrders(ByVal CompanyId As Integer, ByVal VendorId As Integer, ByVal CountryId As Integer, ByVal DueDateFrom As String, ByVal DueDateTo As String, POType As Enums.POTypes, ByVal SortBy As String, ByVal SortMode As String) As DataTable
        SortBy = SqlOrderPart(SortBy)
        SortMode = SqlOrderPart(SortMode)
        DueDateFrom = SqlText(DueDateFrom)
        DueDateTo = SqlText(DueDateTo)
        Dim strSQL As String = "SELECT * FROM qryFlowerOrders"

        'Add where clause
        strSQL &= " WHERE DueDate >= '" & DueDateFrom & " 00:00'"
        If DueDateTo <> "" Then
            strSQL &= " AND DueDate <= '" & DueDateTo & " 23:59'"
        End If

        If POType = Enums.POTypes.Request Then
            strSQL &= " AND POType = 0"
        ElseIf POType = Enums.POTypes.Procurement Then
            strSQL &= " AND POType = 1"
        End If

        'Vendor
        If VendorId <> -1 Then
            strSQL &= " AND VendorId = " & VendorId.ToString()
        End If
        'Country
        If CountryId <> -1 Then
            strSQL &= " AND CountryId = " & CountryId.ToString()
        End If
        'Company
        strSQL &= " AND CompanyId = " & CompanyId.ToString()


        'Sort
        strSQL &= OrderByClause(SortBy, SortMode)

        Return GetDataTable(strSQL)
    End Function

    ' '' Get FLOWER orders SpecifyingDateColumn 
    ' by @DateLoadedVendor
    Public Function GetFlowerOrdersSpecifyingDateColumn(ByVal CompanyId As Integer, ByVal VendorId As Integer, ByVal CountryId As Integer, DateColumn As String, ByVal DateFrom As String, ByVal DateTo As String, POType As Enums.POTypes, ByVal VendorStatusIds As String, ByVal SortBy As String, ByVal SortMode As String, Optional UserId As String = Nothing, Optional ByVal IsRequest As Integer = -1, Optional ByVal cityId As Integer = -1) As DataTable
        ' Filters on a caller-chosen date column, with optional vendor, city, country,
        ' vendor-status, user and request filters. The view queried depends on POType. DateColumn
        ' is validated as an identifier because it is inserted unquoted. The date values are
        ' escaped because they are quoted.
        SortBy = SqlOrderPart(SortBy)
        SortMode = SqlOrderPart(SortMode)
        DateColumn = SqlIdentifier(DateColumn)
        DateFrom = SqlText(DateFrom)
        DateTo = SqlText(DateTo)
        VendorStatusIds = SqlIdList(VendorStatusIds)


        Dim strSQL As String
        ' Request orders come from qryFlowerOrders and procurement orders from
        ' qryProductPurchaseOrders, so the chosen DateColumn must exist in that view.
        If POType = Enums.POTypes.Request Then
            strSQL = "SELECT * FROM qryFlowerOrders "
        ElseIf POType = Enums.POTypes.Procurement Then
            strSQL = "SELECT * FROM qryProductPurchaseOrders "
        End If

        'Add where clause
        strSQL += " WHERE " & DateColumn & " >= '" & DateFrom & " 00:00'"
        If DateTo <> "" Then
            strSQL &= " AND " & DateColumn & "  <= '" & DateTo & " 23:59'"
        End If

        If POType = Enums.POTypes.Request Then
            strSQL &= " AND POType = 0"
        ElseIf POType = Enums.POTypes.Procurement Then
            strSQL &= " AND POType = 1"
        End If


        'Vendor
        If cityId <> -1 Then
            If VendorId = -1 Then
                strSQL &= " AND cityId = " + cityId.ToString()
            Else
                strSQL &= " AND VendorId = " & VendorId.ToString()
            End If
        Else
            If VendorId <> -1 Then
                strSQL &= " AND VendorId = " & VendorId.ToString()
            ElseIf CountryId <> -1 Then
                'Country
                strSQL &= " AND CountryId = " & CountryId.ToString()
            End If
        End If

        ' "-1" means all vendor statuses; otherwise the validated id list is used as an IN list,
        ' for example "1,2" gives IN (1,2).
        If VendorStatusIds <> "-1" Then
            strSQL &= "AND VendorStatusId IN (" & VendorStatusIds & ")"
        End If

        'Company
        strSQL &= " AND CompanyId = " & CompanyId.ToString()
        ' Limits results to vendors linked to the given user in TblVendorsUsers. Quotes in the id
        ' are doubled because it is placed in a string literal.
        If UserId IsNot Nothing Then
            strSQL &= " AND VendorId IN (SELECT VendorId FROM TblVendorsUsers where UserId='" & UserId.Replace("'", "''") & "') "
        End If


        ' IsRequest -1 means no request filter; 0 or 1 selects that flag value.
        If Not IsRequest = -1 Then
            strSQL &= " AND IsRequest = " + IsRequest.ToString()
        End If

        'Sort
        strSQL &= OrderByClause(SortBy, SortMode)

        Return GetDataTable(strSQL, 60)
    End Function

    ' '' Get All  FLOWER orders
    Public Function GetFlowerOrders(ByVal SearchText As String, POType As Enums.POTypes, ByVal SortBy As String, ByVal SortMode As String, Optional UserID As String = Nothing) As DataTable
        ' Searches nine text columns, including the numeric PO id converted to text, so typing
        ' part of a PO number matches it. Optionally restricted by PO type and by the vendors
        ' linked to a user.
        SortBy = SqlOrderPart(SortBy)
        SortMode = SqlOrderPart(SortMode)
        Dim strSQL As String = "SELECT * FROM qryFlowerOrders WHERE "

        ' Doubling quotes keeps the search text inside each LIKE literal.
        If SearchText IsNot Nothing Then SearchText = SearchText.Replace("'", "''")

        'Add where
        strSQL &= "("
        strSQL &= "CONVERT(nvarchar(20), POId) LIKE '%" & SearchText & "%' OR "
        strSQL &= "Vendor LIKE '%" & SearchText & "%' OR "
        strSQL &= "Reference LIKE '%" & SearchText & "%' OR "
        strSQL &= "CreatedBy LIKE '%" & SearchText & "%' OR "
        strSQL &= "InvoiceNumber LIKE '%" & SearchText & "%' OR "
        strSQL &= "AWBNumber LIKE '%" & SearchText & "%' OR "
        strSQL &= "Carrier LIKE '%" & SearchText & "%' OR "
        strSQL &= "Country LIKE '%" & SearchText & "%' OR "
        strSQL &= "CountryCode LIKE '%" & SearchText & "%'"

        strSQL &= ")"
        If POType = Enums.POTypes.Request Then
            strSQL &= " AND POType = 0"
        ElseIf POType = Enums.POTypes.Procurement Then
            strSQL &= " AND POType = 1"
        End If
        If UserID IsNot Nothing Then
            strSQL &= " AND VendorId IN (SELECT VendorId FROM TblVendorsUsers where UserId='" & UserID.Replace("'", "''") & "') "
        End If

        'Sort
        strSQL &= OrderByClause(SortBy, SortMode)

        Return GetDataTable(strSQL)
    End Function


    Public Function GetFlowerOrdersBySearchText(ByVal SearchText As String, POType As Enums.POTypes, ByVal DateColumn As String, ByVal DueDateFrom As String, ByVal DueDateTo As String, VendorStatusIds As String, ByVal SortBy As String, ByVal SortMode As String, Optional UserID As String = Nothing) As DataTable
        ' Combines a five-column text search with a date range on a caller-named column, a
        ' vendor-status list and an optional user restriction. The source view depends on POType,
        ' as in GetFlowerOrdersSpecifyingDateColumn.
        SortBy = SqlOrderPart(SortBy)
        SortMode = SqlOrderPart(SortMode)
        DateColumn = SqlIdentifier(DateColumn)
        DueDateFrom = SqlText(DueDateFrom)
        DueDateTo = SqlText(DueDateTo)
        VendorStatusIds = SqlIdList(VendorStatusIds)
        Dim strSQL As String

        If POType = Enums.POTypes.Request Then
            strSQL = "SELECT * FROM qryFlowerOrders WHERE "
        ElseIf POType = Enums.POTypes.Procurement Then
            strSQL = "SELECT * FROM qryProductPurchaseOrders WHERE "
        End If

        If SearchText IsNot Nothing Then SearchText = SearchText.Replace("'", "''")

        'Add where
        strSQL &= "("
        strSQL &= "CONVERT(nvarchar(20), POId) LIKE '%" & SearchText & "%' OR "
        strSQL &= "CreatedBy LIKE '%" & SearchText & "%' OR "
        strSQL &= "InvoiceNumber LIKE '%" & SearchText & "%' OR "
        strSQL &= "Reference LIKE '%" & SearchText & "%' OR "

        strSQL &= "CountryCode LIKE '%" & SearchText & "%'"
        strSQL &= ")"

        If POType = Enums.POTypes.Request Then
            strSQL &= " AND POType = 0"
        ElseIf POType = Enums.POTypes.Procurement Then
            strSQL &= " AND POType = 1"
        End If

        ' "-1" skips the status filter; any other value has already passed SqlIdList.
        If VendorStatusIds <> "-1" Then
            strSQL &= "AND VendorStatusId IN (" & VendorStatusIds & ")"
        End If
        'DueDate
        strSQL &= " AND " & DateColumn & " >= '" & DueDateFrom & " 00:00'"
        If DueDateTo <> "" Then
            strSQL &= " AND " & DateColumn & "  <= '" & DueDateTo & " 23:59'"
        End If
        If UserID IsNot Nothing Then
            strSQL &= " AND VendorId IN (SELECT VendorId FROM TblVendorsUsers where UserId='" & UserID.Replace("'", "''") & "') "
        End If
        'Sort
        strSQL &= OrderByClause(SortBy, SortMode)

        Return GetDataTable(strSQL, 60)
    End Function


    'Get Changes of a Farm Order
    Public Function GetFarmOrderHistory(ByVal OrderId As Integer) As DataTable
        ' Returns the logged changes of one farm order, oldest first by LogDate.
        Dim strSQL As String = "SELECT * FROM tblFarmOrdersAndChanges WHERE OrderId = " & OrderId.ToString()
        strSQL &= " ORDER BY LogDate"

        Return GetDataTable(strSQL)
    End Function

    'Get Changes of a Flower Order
    Public Function GetFlowerOrderHistory(ByVal OrderId As Integer) As DataTable
        ' Returns a flower order's change log with an extra CreationDate column in the local time
        ' zone stored for company 0.
        Dim query As New StringBuilder()

        query.Append("SELECT *")
        ' The first AT TIME ZONE marks the stored value as UTC. The second converts it to the
        ' named zone. The cast to SMALLDATETIME leaves a plain local time at minute precision.
        query.Append(",CAST(CreationUTCDate AT TIME ZONE 'UTC' AT TIME ZONE (SELECT CurrentTimeZoneName FROM tblCompanies WHERE CompanyId = 0) AS SMALLDATETIME) AS CreationDate")
        query.Append(" FROM tblFlowerOrdersAndChanges")
        ' The round trip through ToString and CInt yields the same integer, so only a number is
        ' placed in the query.
        query.AppendFormat(" WHERE FlowerOrderId = {0}", CInt(OrderId.ToString))
        ' Sorting on the UTC column keeps true chronological order even where local times repeat
        ' or jump.
        query.Append(" ORDER BY CreationUTCDate")

        Return GetDataTable(query.ToString)
    End Function

    'Get last vendor cost of a given product
    Public Function GetVendorProductCost(ByVal CustomerId As Integer, ByVal RecipeId As Integer) As Single
        ' Finds the most recent line, by highest SubLineId, in which the product appears as either
        ' the recipe or a component. It returns that line's cost. Despite the function name, there
        ' is no vendor filter, only customer and product.
        Dim dt As New DataTable
        Dim strSQL As String

        strSQL = "SELECT TOP 1 SubLineId, Cost FROM qryFarmOrderLines"
        strSQL &= " WHERE (RecipeId = " & RecipeId.ToString() & " OR ComponentId = " & RecipeId.ToString() & ")"
        strSQL &= " AND CustomerId = " & CustomerId.ToString()
        strSQL &= " ORDER BY SubLineId DESC"

        dt = GetDataTable(strSQL)

        Dim Cost As Single

        If dt.Rows.Count > 0 Then
            If dt.Rows(0)("Cost") IsNot DBNull.Value Then
                ' The cost is read as text and implicitly converted to Single, so the conversion
                ' follows the current culture's number format. No row or a null cost leaves the
                ' result at 0.
                Cost = CType(dt.Rows(0)("Cost"), String).Trim()
            End If

            dt.Dispose()
        End If

        Return Cost

    End Function

    'Get last vendor product code of a given product
    Public Function GetVendorProductCode(ByVal VendorId As Integer, ByVal CustomerId As Integer, ByVal RecipeId As Integer) As String
        ' Returns the product code from the customer's most recent farm line with this vendor,
        ' where the product is either a plain recipe with no component or a component. Returns ""
        ' if none is found.
        Dim dt As New DataTable
        Dim strSQL As String
        Dim ProductCode As String = ""

        ' The batch fills a session temp table, selects its newest row by SubLineId and drops it.
        ' Because the table is dropped at the end, the same session can run the batch again
        ' without a name clash.
        strSQL = "CREATE TABLE #Table (SubLineId int NOT NULL, RecipeId int NOT NULL, ProductCode char(10) NULL) "
        strSQL &= "INSERT INTO #Table (SubLineId, RecipeId, ProductCode) "
        strSQL &= "SELECT SubLineId, RecipeId, ProductCode "
        ' The tab characters are only whitespace inside the SQL text. The condition accepts
        ' RecipeId matches only for lines without a component, so a recipe's component lines do
        ' not count as the recipe itself.
        strSQL &= "FROM qryFarmOrderLines WHERE VendorId = " & VendorId.ToString() & " AND CustomerId = " & CustomerId.ToString() & " AND " & vbTab & vbTab & "    ProductCode IS NOT NULL AND ((RecipeId = " & RecipeId.ToString() & " AND ComponentId IS NULL) OR ComponentId = " & RecipeId.ToString() & ")"

        strSQL &= " SELECT TOP 1  SubLineId, RecipeId, ProductCode "
        strSQL &= " FROM #Table "
        strSQL &= " Order by SubLineId DESC"
        strSQL &= " DROP TABLE #Table"

        dt = GetDataTable(strSQL, 900)

        If dt.Rows.Count > 0 Then
            If dt.Rows(0)("ProductCode") IsNot DBNull.Value Then
                ' ProductCode is held as char(10), so the code comes back blank-padded to ten
                ' characters, which is why it is trimmed.
                ProductCode = CType(dt.Rows(0)("ProductCode"), String).Trim()
            End If

            dt.Dispose()
        End If

        Return ProductCode
    End Function

    'Get last vendor sleeve code of a given product
    Public Function GetVendorSleeveCode(ByVal VendorId As Integer, ByVal CustomerId As Integer, ByVal RecipeId As Integer) As String
        ' Uses the same temp-table pattern and matching rule as GetVendorProductCode, applied to
        ' the vendor's most recent non-null sleeve code.
        Dim dt As New DataTable
        Dim strSQL As String
        Dim strSleeveCode As String = ""

        strSQL = "CREATE TABLE #Table (SubLineId int NOT NULL, RecipeId int NOT NULL, SleeveCode char(10) NULL) "
        strSQL &= "INSERT INTO #Table (SubLineId, RecipeId, SleeveCode) "
        strSQL &= "SELECT SubLineId, RecipeId, SleeveCode "
        strSQL &= "FROM qryFarmOrderLines WHERE VendorId = " & VendorId.ToString() & " AND CustomerId = " & CustomerId.ToString() & " AND SleeveCode IS NOT NULL  AND ((RecipeId = " & RecipeId.ToString() & " AND ComponentId IS NULL) OR ComponentId = " & RecipeId.ToString() & ")"
        strSQL &= " SELECT TOP 1  SubLineId, RecipeId, SleeveCode "
        strSQL &= " FROM #Table "
        strSQL &= " Order by SubLineId DESC"
        strSQL &= " DROP TABLE #Table"

        dt = GetDataTable(strSQL, 900)

        If dt.Rows.Count > 0 Then
            If dt.Rows(0)("SleeveCode") IsNot DBNull.Value Then
                ' Char(10) padding is removed here as well; no matching line gives an empty
                ' string.
                strSleeveCode = CType(dt.Rows(0)("SleeveCode"), String).Trim()
            End If

            dt.Dispose()
        End If

        Return strSleeveCode
    End Function
    'Get last vendor LabelType of a given product
    Public Function GetVendorLabelType(ByVal VendorId As Integer, ByVal CustomerId As Integer, ByVal RecipeId As Integer) As String
        ' Uses the same pattern again for LabelType. Unlike the two previous lookups, GetDataTable
        ' is called without the extra 900 argument.
        Dim dt As New DataTable
        Dim strSQL As String
        Dim strLabelType As String = ""

        strSQL = "CREATE TABLE #Table (SubLineId int NOT NULL, RecipeId int NOT NULL, LabelType char(10) NULL) "
        strSQL &= "INSERT INTO #Table (SubLineId, RecipeId, LabelType) "
        strSQL &= "SELECT SubLineId, RecipeId, LabelType "
        strSQL &= "FROM qryFarmOrderLines WHERE VendorId = " & VendorId.ToString() & " AND CustomerId = " & CustomerId.ToString() & " AND LabelType IS NOT NULL  AND ((RecipeId = " & RecipeId.ToString() & " AND ComponentId IS NULL) OR ComponentId = " & RecipeId.ToString() & ")"
        strSQL &= " SELECT TOP 1  SubLineId, RecipeId, LabelType "
        strSQL &= " FROM #Table"
        strSQL &= " Order by SubLineId DESC"
        strSQL &= " DROP TABLE #Table"

        dt = GetDataTable(strSQL)

        If dt.Rows.Count > 0 Then
            If dt.Rows(0)("LabelType") IsNot DBNull.Value Then
                strLabelType = CType(dt.Rows(0)("LabelType"), String).Trim()
            End If

            dt.Dispose()
        End If

        Return strLabelType
    End Function
    'Get List VendorIds By PODileveryIds
    Public Function GetListVendorIdsByPOIds(ByVal POIds As String) As DataTable
        ' For a comma-separated list of FlowerOrderIds, returns each order's vendor, PO id, vendor
        ' code and purchase-order document format name.
        Dim strSQL As String
        Dim strLabelType As String = ""

        ' ISNULL falls back to the default format from Settings.Procurement when the vendor has
        ' none. That subquery must return at most one row, or SQL Server raises an error.
        strSQL = "SELECT qryProductPurchaseOrders.VendorId, POId,FlowerOrderId, VendorCode, ISNULL(tblDocumentFormats.Name,"
        strSQL &= vbTab & vbTab & "(SELECT Name FROM [Settings.Procurement]"
        strSQL &= vbTab & vbTab & " INNER JOIN tblDocumentFormats ON [Settings.Procurement].PODefaultDocumentFormatId = tblDocumentFormats.DocumentFormatId"
        strSQL &= vbTab & vbTab & ")) AS PODocumentFormat FROM"
        strSQL &= " qryProductPurchaseOrders INNER JOIN tblVendors ON qryProductPurchaseOrders.VendorId = tblVendors.VendorId"
        ' The LEFT JOIN keeps vendors with no document format of their own, so they reach the
        ' ISNULL fallback instead of being dropped.
        strSQL &= " LEFT JOIN tblDocumentFormats ON tblVendors.PODocumentFormatId = tblDocumentFormats.DocumentFormatId"
        ' The id list is validated as numbers before being placed inside IN; an empty list throws
        ' ArgumentException.
        strSQL &= " WHERE FlowerOrderId IN (" & SqlIdList(POIds) & ")"

        Return GetDataTable(strSQL)
    End Function

    'Get last vendor FoodType of a given product
    Public Function GetVendorFoodType(ByVal VendorId As Integer, ByVal CustomerId As Integer, ByVal RecipeId As Integer) As String
        ' Reads tblFarmLines directly and finds the recipe of each line through its LineId in
        ' tblorderLines. It then returns the most recent non-null FoodType for this vendor,
        ' customer and product.
        Dim dt As New DataTable
        Dim strSQL As String
        Dim strFoodType As String = ""


        strSQL = " SELECT TOP 1 SubLineId, (SELECT RecipeId FROM tblorderLines where tblorderLines.Lineid = tblFarmLines.Lineid) as RecipeId, FoodType FROM tblFarmLines "
        strSQL &= " WHERE VendorId = " & VendorId.ToString() & " AND CustomerId = " & CustomerId.ToString() & " AND FoodType IS NOT NULL  AND "
        ' The same recipe-or-component rule as the other vendor lookups applies: a recipe match
        ' counts only when ComponentId is null.
        strSQL &= "(((SELECT RecipeId FROM tblorderLines WHERE tblorderLines.Lineid = tblFarmLines.Lineid) = " & RecipeId.ToString() & " AND ComponentId IS NULL) OR ComponentId = " & RecipeId.ToString() & ") "

        strSQL &= " ORDER BY SubLineId DESC"

        dt = GetDataTable(strSQL)

        If dt.Rows.Count > 0 Then
            If dt.Rows(0)("FoodType") IsNot DBNull.Value Then
                strFoodType = CType(dt.Rows(0)("FoodType"), String).Trim()
            End If

            dt.Dispose()
        End If

        Return strFoodType
    End Function
    ' ''Get Flower Needs

    Public Function GetFlowerNeeds(ByVal CompanyId As Integer, ByVal Flowers As String, ByVal DueDateFrom As String, ByVal DueDateTo As String, ByVal SortBy As String, ByVal SortMode As String) As DataTable
        ' Lists the distinct flower type, grade, color and variety combinations still needed by a
        ' company within a due date range, from both the single and the combo need views.
        SortBy = SqlOrderPart(SortBy)
        SortMode = SqlOrderPart(SortMode)
        Flowers = SqlIdList(Flowers)
        DueDateFrom = SqlText(DueDateFrom)
        DueDateTo = SqlText(DueDateTo)
        Dim strSQL As String

        'Get required flower info
        strSQL = "SELECT TypeId, GradeId, ColorId, VarietyId, Flower, Grade, Color, Variety"
        strSQL &= " FROM qryFlowerNeeds WHERE CompanyId = " & CompanyId.ToString()

        ' "-1" means every flower type; otherwise Flowers is a validated list of TypeIds.
        If Flowers <> "-1" Then
            strSQL &= " AND TypeId IN (" & Flowers & ")"
        End If

        ' Unlike the order listings, no time is appended to the dates here. An upper bound given
        ' as a date alone therefore stops at the very start of that day.
        strSQL &= " AND DueDate >= '" & DueDateFrom & "'"
        strSQL &= " AND DueDate <= '" & DueDateTo & "'"
        strSQL &= " AND TotalStems > 0"
        ' UNION removes combinations that appear in both views, so each combination is listed
        ' once.
        strSQL &= " UNION "
        strSQL &= "SELECT TypeId, GradeId, ColorId, VarietyId, Flower, Grade, Color, Variety"
        strSQL &= " FROM qryComboFlowerNeeds WHERE CompanyId = " & CompanyId.ToString()

        If Flowers <> "-1" Then
            strSQL &= " AND TypeId IN (" & Flowers & ")"
        End If

        strSQL &= " AND DueDate >= '" & DueDateFrom & "'"
        strSQL &= " AND DueDate <= '" & DueDateTo & "'"
        strSQL &= " AND TotalStems > 0"

        ' The sort applies to the combined result, so SortBy must name one of the eight selected
        ' columns.
        strSQL &= OrderByClause(SortBy, SortMode)

        Return GetDataTable(strSQL)
    End Function

End Class
