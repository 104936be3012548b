Imports System.Data.SqlClient
Imports System.text
Imports System.Math

Partial Public Class DataManagerSales
    Inherits DataManagerCommon

    ''' <summary>
    ''' Runs the stored procedure GetOrderLinesForSalesRemission on its own connection instead of
    ''' going through the shared GetDataTable helpers. The procedure receives the order id as its
    ''' only parameter. An order with no lines gives back an empty table, not Nothing.
    ''' </summary>
    Public Function GetOrderLines(ByVal OrderId As Integer) As DataTable
        Dim dtData As New DataTable
        Using SqlCn As New SqlClient.SqlConnection(ConnectionString)
            Using SqlCm As New SqlClient.SqlCommand("GetOrderLinesForSalesRemission", SqlCn)
                SqlCm.CommandType = CommandType.StoredProcedure
                SqlCm.Parameters.AddWithValue("@OrderId", OrderId)
                ' The connection is opened by hand, so Fill leaves it open. The enclosing Using
                ' blocks are what close and dispose it, even when Fill throws.
                SqlCm.Connection.Open()
                Using SqlDa As New SqlDataAdapter(SqlCm)
                    SqlDa.Fill(dtData)
                End Using
            End Using
        End Using
        Return dtData
    End Function

    ''' <summary>
    ''' Reads the same qryOrderLines rows as the string-built overloads, but passes the order id as
    ''' a typed Int parameter through GetDataTableReader. Rows are sorted by LineId.
    ''' </summary>
    Public Function GetBOLOrderLines(ByVal OrderId As Integer) As DataTable
        Dim params As New List(Of SqlParameter)
        
        params.Add(New SqlClient.SqlParameter() With {.ParameterName = "@OrderId", .SqlDbType = SqlDbType.Int, .Value = OrderId})

        Dim sSQL As String = "SELECT * FROM qryOrderLines WHERE OrderId = @OrderId ORDER BY LineId"
        Return GetDataTableReader(sSQL, params)
    End Function

    ''' <summary>
    ''' Asks the scalar database function dbo.GetIfIsInShipping about one order and PO type. The
    ''' value comes back as the single column IfInShipping, which the code reads by position.
    ''' </summary>
    Public Function GetIfIsInShipping(ByVal OrderId As Integer, ByVal POTypeId As Integer) As Boolean
        Dim params As New List(Of SqlParameter)
        
        params.Add(New SqlClient.SqlParameter() With {.ParameterName = "@OrderId", .SqlDbType = SqlDbType.Int, .Value = OrderId})
        params.Add(New SqlClient.SqlParameter() With {.ParameterName = "@POTypeId", .SqlDbType = SqlDbType.Int, .Value = POTypeId})

        Dim sSQL As String = "SELECT dbo.GetIfIsInShipping(@OrderId, @POTypeId) AS IfInShipping"
        Dim dt As DataTable = GetDataTableReader(sSQL, params)

        ' A SELECT with no FROM returns one row, so the False branch only guards against the
        ' helper returning an empty table.
        If dt.Rows.Count > 0 Then
            Return CBool(dt.Rows(0)(0))
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Returns a one-column table of Code values for a customer and code type. If none are stored,
    ''' the table has no rows.
    ''' </summary>
    Public Function GetCustomerCodes(ByVal CustomerId As Integer, ByVal CodeTypeId As Integer) As DataTable
        Dim params As New List(Of SqlParameter)
        
        params.Add(New SqlClient.SqlParameter() With {.ParameterName = "@CustomerId", .SqlDbType = SqlDbType.Int, .Value = CustomerId})
        params.Add(New SqlClient.SqlParameter() With {.ParameterName = "@CodeTypeId", .SqlDbType = SqlDbType.Int, .Value = CodeTypeId})

        Dim sSQL As String = "SELECT Code FROM tblCustomerCodes WHERE CustomerId = @CustomerId AND CodeTypeId = @CodeTypeId"
        Return GetDataTableReader(sSQL, params)
    End Function

    ''' <summary>
    ''' Same view as GetBOLOrderLines, with a caller-chosen order. SortString goes through
    ''' SortColumns to build the column list after ORDER BY. The integer order id is written
    ''' straight into the text.
    ''' </summary>
    Public Function GetOrderLines(ByVal OrderId As Integer, ByVal SortString As String) As DataTable

        Dim sSql As String = "SELECT * FROM qryOrderLines WHERE OrderId = " & OrderId.ToString
        sSql = sSql & " ORDER BY " & SortColumns(SortString)

        Return GetDataTable(sSql)

    End Function

    ''' <summary>
    ''' LineIds is a delimited id string that IdList turns into the IN list. Sorting by InvoiceId
    ''' and then Name keeps lines of the same invoice next to each other.
    ''' </summary>
    Public Function GetOrderLines(ByVal LineIds As String) As DataTable

        Dim sSql As String = "SELECT * FROM qryOrderLines WHERE LineId IN (" & IdList(LineIds) & ")"
        sSql = sSql & " ORDER BY InvoiceId, Name"

        Return GetDataTable(sSql)

    End Function

    ''' <summary>
    ''' Returns the single products of every recipe used by the given lines. Because the recipes
    ''' come from an IN subquery, a recipe shared by several lines still brings its products back
    ''' once.
    ''' </summary>
    Public Function GetSaleOrderLinesSingleProducts(ByVal LineIds As String) As DataTable

        Dim sSql As String = "SELECT * FROM qrySingleProducts WHERE RecipeId IN (SELECT RecipeId FROM tblOrderLines WHERE LineId IN(" & IdList(LineIds) & "))"
        sSql = sSql & " ORDER BY RecipeId, Name"

        Return GetDataTable(sSql)

    End Function

    ''' <summary>
    ''' Builds a line report joined to its order and customer for one company. A CustomerId of -1
    ''' leaves out the customer filter. DueDateFrom is always applied, and DueDateTo only when it is
    ''' not empty. Single quotes in the date strings are doubled so they stay inside the SQL
    ''' literal.
    ''' </summary>
    Public Function GetOrderLines(ByVal CompanyId As Integer, _
        ByVal CustomerId As Integer, ByVal DueDateFrom As String, _
        ByVal DueDateTo As String, ByVal OnlyPendingProducts As Boolean, ByVal SortBy As String, _
        ByVal SortMode As String) As DataTable

        Dim sSql As String = "SELECT tblOrderLines.LineId, tblOrderLines.ProductId, " & _
        "tblOrderLines.RecipeId, tblOrderLines.Name, tblOrderLines.BoxCode,"
        sSql = sSql & " tblOrderLines.Boxes, tblOrderLines.Pack, tblOrderLines.PackUnit, tblOrderLines.BoxesAssigned, tblOrderLines.IsCombo, tblOrderLines.Stems,"
        sSql = sSql & " tblOrders.InvoiceId, tblOrders.CompanyId,"
        sSql = sSql & " tblOrders.CustomerId, tblOrders.DueDate, qryCustomers.Name AS Customer"
        sSql = sSql & " FROM tblOrderLines INNER JOIN"
        sSql = sSql & " tblOrders ON tblOrderLines.OrderId = tblOrders.OrderId INNER JOIN"
        sSql = sSql & " qryCustomers ON tblOrders.CustomerId = qryCustomers.CustomerId"
        sSql = sSql & " WHERE tblOrders.CompanyId = " & CompanyId.ToString
        If CustomerId <> -1 Then
            sSql = sSql & " AND tblOrders.CustomerId = " & CustomerId.ToString
        End If
        sSql = sSql & " AND tblOrders.DueDate >= '" & Replace(DueDateFrom, "'", "''") & "'"
        If DueDateTo <> "" Then
            sSql = sSql & " AND tblOrders.DueDate <= '" & Replace(DueDateTo, "'", "''") & "'"
        End If
        ' A pending line still has unassigned boxes, and a NULL BoxesAssigned counts as 0. For
        ' example, Boxes 10 with BoxesAssigned NULL gives 10 > 0 and the line is kept. Boxes 4
        ' with BoxesAssigned 4 gives 0 and the line is left out.
        If OnlyPendingProducts Then
            sSql = sSql & " AND tblOrderLines.Boxes - ISNULL(tblOrderLines.BoxesAssigned, 0) > 0"
        End If

        sSql = sSql & OrderByClause(SortBy, SortMode)

        Return GetDataTable(sSql)

    End Function

    ''' <summary>
    ''' Multi-customer form of the report above. CustomerIds is an id list run through IdList, and
    ''' both "-1" and "" mean all customers. BoxPack joins the trimmed BoxCode and Pack with an 'x',
    ''' so BoxCode 'HB' with Pack 25 gives 'HBx25'.
    ''' </summary>
    Public Function GetOrderLines(ByVal CompanyId As Integer, _
    ByVal CustomerIds As String, ByVal DueDateFrom As String, _
    ByVal DueDateTo As String, ByVal OnlyPendingProducts As Boolean, ByVal WithBoxes As Integer, ByVal SortBy As String, _
    ByVal SortMode As String) As DataTable

        Dim sSql As String = "SELECT tblOrderLines.LineId, tblOrderLines.ProductId, " & _
        "tblOrderLines.RecipeId, tblOrderLines.Name, tblOrderLines.BoxCode,"
        sSql = sSql & " tblOrderLines.Boxes, tblOrderLines.Pack, tblOrderLines.PackUnit, tblOrderLines.BoxesAssigned, tblOrderLines.IsCombo, tblOrderLines.Stems,"
        sSql = sSql & " tblOrders.InvoiceId, tblOrders.CompanyId,"
        sSql = sSql & " tblOrders.CustomerId, tblOrders.DueDate, qryCustomers.Name AS Customer, BoxPack = RTRIM(CAST(tblOrderLines.BoxCode AS varchar)) +  'x' + RTRIM(CAST(tblOrderLines.Pack AS varchar))"
        sSql = sSql & " FROM tblOrderLines INNER JOIN"
        sSql = sSql & " tblOrders ON tblOrderLines.OrderId = tblOrders.OrderId INNER JOIN"
        sSql = sSql & " qryCustomers ON tblOrders.CustomerId = qryCustomers.CustomerId"
        sSql = sSql & " WHERE tblOrders.CompanyId = " & CompanyId.ToString
        If CustomerIds <> "-1" AndAlso CustomerIds <> "" Then
            sSql = sSql & " AND tblOrders.CustomerId IN (" & IdList(CustomerIds) & ")"
        End If
        sSql = sSql & " AND tblOrders.DueDate >= '" & Replace(DueDateFrom, "'", "''") & "'"
        If DueDateTo <> "" Then
            sSql = sSql & " AND tblOrders.DueDate <= '" & Replace(DueDateTo, "'", "''") & "'"
        End If
        If OnlyPendingProducts Then
            sSql = sSql & " AND tblOrderLines.Boxes - ISNULL(tblOrderLines.BoxesAssigned, 0) > 0"
        End If

        ' WithBoxes works as a three-way switch: 0 keeps only lines with zero boxes, 1 keeps only
        ' lines with boxes, and any other value adds no box filter.
        If WithBoxes = 0 Then
            sSql = sSql & " AND tblOrderLines.Boxes = 0"
        ElseIf WithBoxes = 1 Then
            sSql = sSql & " AND tblOrderLines.Boxes > 0"
        End If

        sSql = sSql & OrderByClause(SortBy, SortMode)

        Return GetDataTable(sSql)

    End Function

    ''' <summary>
    ''' Finds lines in qryOrderLinesAndQuotes that match a product exactly on recipe, trimmed box
    ''' code, pack and price, within the company, customer and date filters. CustomerId -1 and an
    ''' empty DueDateTo work as in the other overloads.
    ''' </summary>
    Public Function GetOrderLines(ByVal CompanyId As Integer, ByVal CustomerId As Integer, _
    ByVal DueDateFrom As String, ByVal DueDateTo As String, _
    ByVal QuoteLineId As Integer, ByVal RecipeId As Integer, _
    ByVal BoxCode As String, ByVal Pack As Integer, _
    ByVal Price As Single) As DataTable

        Dim sSql As String = "SELECT * "
        sSql = sSql & " FROM qryOrderLinesAndQuotes "
        sSql = sSql & " WHERE CompanyId = " & CompanyId.ToString
        If CustomerId <> -1 Then
            sSql = sSql & " AND CustomerId = " & CustomerId.ToString
        End If
        sSql = sSql & " AND DueDate >= '" & Replace(DueDateFrom, "'", "''") & "'"
        If DueDateTo <> "" Then
            sSql = sSql & " AND DueDate <= '" & Replace(DueDateTo, "'", "''") & "'"
        End If
        sSql = sSql & " AND RecipeId = " & RecipeId.ToString
        sSql = sSql & " AND BoxCode = '" & BoxCode.Trim.Replace("'", "''") & "'"
        sSql = sSql & " AND Pack = " & Pack.ToString
        ' The invariant culture writes the price with a '.' separator, so 12.5 becomes "12.5" and
        ' not "12,5", which would break the SQL text under a comma culture.
        sSql = sSql & " AND Price = " & Price.ToString(System.Globalization.CultureInfo.InvariantCulture)

        ' Here -1 does not mean "any quote". It selects lines that have no quote line at all,
        ' through IS NULL.
        If QuoteLineId <> -1 Then
            sSql = sSql & " AND QuoteLineId = " & QuoteLineId.ToString
        Else
            sSql = sSql & " AND QuoteLineId IS NULL"
        End If

        Return GetDataTable(sSql)

    End Function

    ''' <summary>
    ''' Only lines that carry boxes count as invoice lines. They come back in LineId order.
    ''' </summary>
    Public Function GetInvoiceLinesByOrderId(ByVal OrderId As Integer) As DataTable

        Dim sSql As String = "SELECT * FROM qryOrderLines WHERE OrderId = " & OrderId.ToString
        sSql = sSql & " AND Boxes > 0"
        sSql = sSql & " ORDER BY LineId"

        Return GetDataTable(sSql)

    End Function

    ''' <summary>
    ''' Returns the readable change log of an order. The query shape depends on CompanyTypeId, read
    ''' from the first row of [Settings.General]. Both shapes pass field names and values through
    ''' GetHistoryFieldLabel and GetHistoryFieldValue, and left-join the store and the order line,
    ''' so changes with no store or no line are kept. ChangesOrders is put into the SQL as it
    ''' stands, so it must already be a quoted, comma-separated list such as 'Price','Boxes'.
    ''' </summary>
    Public Function GetOrderHistory(ByVal OrderId As Integer, ByVal ChangesOrders As String) As DataTable
        Dim sSql As New StringBuilder
        Dim dtCompany As DataTable = GetDataTable("SELECT CompanyTypeId FROM [Settings.General]")
        Dim nCompanyTypeId As Integer = CInt(dtCompany.Rows(0)("CompanyTypeId"))
        If nCompanyTypeId = Enums.CompanyType.Comercializadora Then
            ' The leading semicolon ends any earlier statement, which T-SQL requires before a
            ' WITH.
            sSql.AppendLine(";WITH TempOrdersAndChanges AS(")
            sSql.AppendLine("SELECT tblOrdersAndChanges.OrderId, tblOrdersAndChanges.ChangeId, tblOrdersAndChanges.ChangedBy, tblOrdersAndChanges.LogDate,")
            sSql.AppendLine("[dbo].[GetHistoryFieldLabel](tblOrdersAndChanges.FieldName) AS FieldName,")
            sSql.AppendLine("[dbo].[GetHistoryFieldValue](tblOrdersAndChanges.FieldName, tblOrdersAndChanges.OldValue) AS OldValue,")
            sSql.AppendLine("[dbo].[GetHistoryFieldValue](tblOrdersAndChanges.FieldName, tblOrdersAndChanges.NewValue) AS NewValue,")
            sSql.AppendLine("tblOrdersAndChanges.Product, tblOrdersAndChanges.LineId, tblOrdersAndChanges.StoreId, tblOrdersAndChanges.CreationUTCDate,")
            sSql.AppendLine("tblOrdersAndChanges.Offset, tblOrdersAndChanges.Status,")
            sSql.AppendLine("Store = IsNull(tblCustomers.Alias, tblCustomers.Name), tblOrderlines.ExternalSequenceNumber, tblOrderlines.IntegrationCode,")
            ' FieldName and OldValue here are the raw table columns, not the labels built above,
            ' because a SELECT cannot refer to its own aliases. This means filter lists must use
            ' the stored field names. A value that equals the old one once '¦' is stripped counts
            ' as unchanged.
            sSql.AppendLine("CASE WHEN (FieldName IN ('PullDate','RetailPrice','UPC','UPCName')) THEN 0 ELSE 1 END AS ColumnExist,")
            sSql.AppendLine("CASE WHEN (REPLACE(ISNULL(OldValue,''),'¦','') = ISNULL(NewValue,'')) THEN 0 ELSE 1 END AS IsEqualsValue")
            sSql.AppendLine("FROM tblOrdersAndChanges LEFT OUTER JOIN")
            sSql.AppendLine("tblCustomers ON tblOrdersAndChanges.StoreId = tblCustomers.CustomerId")
            sSql.AppendLine("LEFT OUTER JOIN tblOrderlines ON tblOrdersAndChanges.LineId = tblOrderlines.LineId ")
            sSql.AppendFormat("WHERE tblOrdersAndChanges.OrderId = {0} ", OrderId.ToString())
            ' Both branches end with an extra ')' that closes the CTE opened above. Any new branch
            ' has to close it the same way.
            If String.IsNullOrEmpty(ChangesOrders) = False Then
                sSql.AppendFormat(" AND FieldName IN ({0})) ", ChangesOrders)
            Else
                sSql.AppendLine(" AND FieldName NOT IN ('Fullfillment date', 'UPCName')) ")
            End If
            ' A row is dropped only when both flags are 0, meaning one of the four listed fields
            ' whose value did not change. For example, UPC with old '123¦' and new '123' is
            ' dropped, while UPC with new '456' is kept.
            sSql.AppendLine("SELECT * FROM TempOrdersAndChanges WHERE ColumnExist <> 0 OR IsEqualsValue <> 0 ORDER BY LogDate")
        Else
            ' Other company types skip the CTE and the unchanged-value check, and return every
            ' matching row ordered by LogDate.
            sSql.AppendLine("SELECT tblOrdersAndChanges.OrderId, tblOrdersAndChanges.ChangeId, tblOrdersAndChanges.ChangedBy, tblOrdersAndChanges.LogDate,")
            sSql.AppendLine("[dbo].[GetHistoryFieldLabel](tblOrdersAndChanges.FieldName) AS FieldName,")
            sSql.AppendLine("[dbo].[GetHistoryFieldValue](tblOrdersAndChanges.FieldName, tblOrdersAndChanges.OldValue) AS OldValue,")
            sSql.AppendLine("[dbo].[GetHistoryFieldValue](tblOrdersAndChanges.FieldName, tblOrdersAndChanges.NewValue) AS NewValue,")
            sSql.AppendLine("tblOrdersAndChanges.Product, tblOrdersAndChanges.LineId, tblOrdersAndChanges.StoreId, tblOrdersAndChanges.CreationUTCDate,")
            sSql.AppendLine("tblOrdersAndChanges.Offset, tblOrdersAndChanges.Status, Store = IsNull(tblCustomers.Alias, tblCustomers.Name),")
            sSql.AppendLine("tblOrderlines.ExternalSequenceNumber, tblOrderlines.IntegrationCode")
            sSql.AppendLine("FROM tblOrdersAndChanges LEFT OUTER JOIN")
            sSql.AppendLine("tblCustomers ON tblOrdersAndChanges.StoreId = tblCustomers.CustomerId")
            sSql.AppendLine("LEFT OUTER JOIN tblOrderlines ON tblOrdersAndChanges.LineId = tblOrderlines.LineId")
            sSql.AppendFormat("WHERE tblOrdersAndChanges.OrderId = {0} ", OrderId.ToString())

            If String.IsNullOrEmpty(ChangesOrders) = False Then
                ' AppendFormat adds no line break, so ORDER BY follows directly after the closing
                ' parenthesis, which T-SQL accepts.
                sSql.AppendFormat(" AND FieldName IN ({0})", ChangesOrders)
            Else
                sSql.AppendLine(" AND (FieldName NOT IN ('Fullfillment date','UPCName') OR (FieldName IN ('RetailPrice','PullDate') AND LEN(REPLACE(REPLACE(REPLACE(REPLACE(TRIM(OldValue), '¦', ''), '0', ''), '.',''), '$', '')) > 1 AND OldValue <> NewValue ))")
            End If

            sSql.AppendLine("ORDER BY LogDate")
        End If
        Return GetDataTable(sSql.ToString())
    End Function

    ''' <summary>
    ''' Unfiltered history of one order. It returns raw stored field names and values, not the
    ''' labels, plus the store's alias or, failing that, its name.
    ''' </summary>
    Public Function GetOrderHistory(ByVal OrderId As Integer) As DataTable

        Dim sSql As String = " SELECT tblOrdersAndChanges.*, Store = IsNull(tblCustomers.Alias, tblCustomers.Name) "
        sSql = sSql & " FROM tblOrdersAndChanges LEFT OUTER JOIN "
        sSql = sSql & " tblCustomers ON tblOrdersAndChanges.StoreId = tblCustomers.CustomerId"
        sSql = sSql & " WHERE OrderId = " & OrderId.ToString
        sSql = sSql & " ORDER BY LogDate"

        Return GetDataTable(sSql)

    End Function

    ''' <summary>
    ''' Change log of a standing order request. ChangeDate is worked out from the UTC change time by
    ''' dbo.GetDateApplyingOffsetTimeZone. For the Customer field, the stored values are customer
    ''' ids and are swapped for the trimmed account number. The left join keeps header-level
    ''' changes, which have no line, and gives them a NULL ItemNumber.
    ''' </summary>
    Public Function GetRequestHistory(ByVal RequestId As Integer, ByVal ChangesOrders As String) As DataTable

        Dim sSql As String = " SELECT dbo.GetDateApplyingOffsetTimeZone(CH.ChangeUtcDate) ChangeDate,CH.StandingOrderRequestId, CH.StandingOrderRequestLineId, CH.ChangeUtcDate, CH.ChangedBy, CH.FieldName,"
        sSql = sSql & "CASE WHEN CH.FieldName = 'Customer' THEN (SELECT TOP 1 RTRIM(AccountNumber) FROM tblCustomers WHERE CustomerId = CH.NewValue) ELSE CH.NewValue END AS NewValue,"
        sSql = sSql & "CASE WHEN CH.FieldName = 'Customer' THEN (SELECT TOP 1 RTRIM(AccountNumber) FROM tblCustomers WHERE CustomerId = CH.OldValue) ELSE CH.OldValue END AS OldValue,"
        sSql = sSql & "CH.ProductName, CH.Version, RL.ItemNumber"
        sSql = sSql & " FROM tblStandingOrderRequestChanges CH LEFT OUTER JOIN  "
        sSql = sSql & " tblStandingOrderRequestLines RL ON CH.StandingOrderRequestLineId = RL.StandingOrderRequestLineId "
        sSql = sSql & " WHERE CH.StandingOrderRequestId = " & RequestId.ToString
        ' A non-empty ChangesOrders is used as a quoted IN list. Otherwise four field names are
        ' left out by default.
        sSql = sSql + IIf(ChangesOrders.ToString <> "", " AND CH.FieldName IN (" & ChangesOrders.ToString & ")", " AND CH.FieldName NOT IN ('PullDate','RetailPrice','Slot/SKU','UPCName')")
        sSql = sSql & " ORDER BY ChangeUtcDate"

        Return GetDataTable(sSql)

    End Function

    ''' <summary>
    ''' Returns one row holding who voided the order and when. For an unknown order id the table is
    ''' empty.
    ''' </summary>
    Public Function GetVoided(ByVal OrderId As Integer) As DataTable
        Dim sSql As String = "SELECT VoidedBy, DateVoided FROM tblOrders WHERE OrderId = " & OrderId.ToString
        Return GetDataTable(sSql)
    End Function

    ''' <summary>
    ''' Change rows logged at or after ChangedFromDate. It keeps order-level changes to the listed
    ''' fields, where Product is 'N/A' or NULL, and also any Addition row that names a product.
    ''' </summary>
    Public Function GetOrderHistory(ByVal OrderId As Integer, _
    ByVal FieldsChanged As String, ByVal ChangedFromDate As Date) As DataTable
        Dim sSql As String = "SELECT * FROM tblOrdersAndChanges WHERE OrderId = " & OrderId.ToString
        ' The ISO 8601 form with a 'T' is read the same way by SQL Server whatever the session
        ' language. Fractional seconds are dropped, so rows logged earlier in the same second
        ' still match.
        sSql = sSql & " AND LogDate >= '" & ChangedFromDate.ToString("yyyy-MM-ddTHH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "'"
        sSql = sSql & " AND ("
        sSql = sSql & "("
        sSql = sSql & " FieldName IN (" & FieldsChanged & ") AND (Product = 'N/A' OR Product IS NULL) "
        sSql = sSql & ") OR ("
        sSql = sSql & " FieldName IN ('Addition') AND Product IS NOT NULL"
        sSql = sSql & ")"
        sSql = sSql & ")"
        sSql = sSql & " ORDER BY LogDate"

        Return GetDataTable(sSql)

    End Function

    ''' <summary>
    ''' Same history filter, limited to the listed fields of one product by exact name, with single
    ''' quotes doubled.
    ''' </summary>
    Public Function GetOrderHistory(ByVal OrderId As Integer, _
    ByVal FieldsChanged As String, ByVal ChangedFromDate As Date, _
    ByVal Product As String) As DataTable

        Dim sSql As String = "SELECT * FROM tblOrdersAndChanges WHERE OrderId = " & OrderId.ToString
        sSql = sSql & " AND FieldName IN (" & FieldsChanged & ")"
        sSql = sSql & " AND LogDate >= '" & ChangedFromDate.ToString("yyyy-MM-ddTHH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "'"
        sSql = sSql & " AND Product = '" & Product.Replace("'", "''") & "'"
        sSql = sSql & " ORDER BY LogDate"

        Return GetDataTable(sSql)

    End Function

    ''' <summary>
    ''' Adds up sold boxes per product for a company and a due-date range, which is inclusive at
    ''' both ends through BETWEEN. A value of -1 turns off the final customer, customer or
    ''' salesperson filter. MAX(LineId) stands for each group. For example, two matching lines with
    ''' 3 and 5 boxes become one row with Boxes 8 and the larger LineId.
    ''' </summary>
    Public Function GetProductsSold(ByVal CompanyId As Integer, _
    ByVal CustomerId As Integer, ByVal FinalCustomerId As Integer, ByVal SalesPersonId As Integer, ByVal DueDateFrom As String, _
    ByVal DueDateTo As String, ByVal SortBy As String, _
    ByVal SortMode As String) As DataTable
        'Cambio para que muestre el RecipeId del producto original
        Dim sSql As String = "SELECT MAX(LineId) AS LineId, ProductId, ISNULL(OriginalRecipeId, RecipeId) AS RecipeId , Name, BoxCode, Slot, UPCName, UPC, RetailPrice, VendorCode, IntegrationCode,"
        sSql &= "Pack, Price, Stems, ISNULL(OriginalRecipeIsCombo, IsCombo) AS IsCombo, FinalCustomer, SUM(Boxes) AS Boxes, PackUnit, CostUnit, UPCBox, RetailPriceBox FROM qryOrderLines WHERE"
        sSql = sSql & " CompanyId = " & CompanyId.ToString
        sSql += IIf(FinalCustomerId <> -1, " AND FinalCustomerId = " & FinalCustomerId.ToString, "") '[Req: Jira-1017]
        sSql = sSql & " AND Boxes > 0"
        sSql = sSql & " AND DueDate BETWEEN '" & Replace(DueDateFrom, "'", "''") & "' AND '" & Replace(DueDateTo, "'", "''") & "'"

        If CustomerId <> -1 Then
            sSql = sSql & " AND CustomerId = " & CustomerId.ToString
        End If

        If SalesPersonId <> -1 Then
            sSql = sSql & " AND SalesPersonId = " & SalesPersonId.ToString
        End If

        ' The GROUP BY must repeat every non-aggregated SELECT expression, including both ISNULL
        ' expressions. A column added to one list has to be added to the other, or the query
        ' fails.
        sSql &= " GROUP BY ProductId, ISNULL(OriginalRecipeId, RecipeId) , Name, BoxCode, Slot, UPCName, UPC, RetailPrice, VendorCode, IntegrationCode, Pack, Price, Stems, ISNULL(OriginalRecipeIsCombo, IsCombo), FinalCustomer, PackUnit, CostUnit, UPCBox, RetailPriceBox "
        sSql = sSql & OrderByClause(SortBy, SortMode)

        ' Unlike the other queries here, this one passes 360 as a second argument to GetDataTable.
        Return GetDataTable(sSql, 360)

    End Function

    ''' <summary>
    ''' A recipe counts as sold once any line has both a positive price and positive boxes. TOP 1
    ''' stops the scan at the first match.
    ''' </summary>
    Public Function ProductWasSold(ByVal RecipeId As Integer) As Boolean

        Dim sSql As String = "SELECT TOP 1 RecipeId FROM tblOrderLines WHERE RecipeId = " & RecipeId.ToString
        sSql = sSql & " AND Price > 0 AND Boxes > 0"

        Dim dt As DataTable = GetDataTable(sSql)
        If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Turns a database value into trimmed text, with DBNull giving an empty string.
    ''' </summary>
    Private Function FormatValue(ByVal Value As Object) As String
        If Value IsNot System.DBNull.Value Then
            Return CStr(Value).Trim
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Adds one change to the caller's array, which is passed ByRef so it can be replaced. For an
    ''' array of length 2, ReDim Preserve to upper bound 2 gives 3 slots, and the new entry goes at
    ''' index 2. A Nothing array starts as a single slot at index 0.
    ''' </summary>
    Private Sub AddOrderChange(ByVal FieldName As String, ByVal OldValue As String, ByVal NewValue As String, ByVal Product As String, _
    ByRef arrOrderChanges() As DataManagerProcurement.OrderChanges)

        Dim nCnt As Integer = 0
        If arrOrderChanges Is Nothing = False Then
            nCnt = arrOrderChanges.Length
        End If
        ReDim Preserve arrOrderChanges(nCnt)
        arrOrderChanges(nCnt).FieldName = FieldName
        arrOrderChanges(nCnt).OldValue = OldValue
        arrOrderChanges(nCnt).NewValue = NewValue
        arrOrderChanges(nCnt).Product = Product

    End Sub

#Region " Order Charges "

    ''' <summary>
    ''' Returns every charge defined for a company. SortMode defaults to ascending.
    ''' </summary>
    Public Function GetCharges(ByVal CompanyId As Integer, _
    ByVal SortBy As String, _
    Optional ByVal SortMode As String = "ASC") As DataTable

        Dim sSql As String = "SELECT * FROM tblCharges"
        sSql = sSql & " WHERE CompanyId=" & CompanyId.ToString
        sSql = sSql & OrderByClause(SortBy, SortMode)
        Return GetDataTable(sSql)

    End Function
    ''' <summary>
    ''' Fills in the dtCharges rows passed in and returns that same table, running one query per
    ''' charge. The table must already have ChargeId, DefaultValue, ValueType, ChargeAmount and
    ''' AmountType columns. If the table is Nothing, Nothing is returned.
    ''' </summary>
    Public Function GetOrderCharges(ByVal OrderId As Integer, ByVal dtCharges As DataTable) As DataTable
        Dim sSql As String
        Dim dtData As DataTable
        Dim drRow As DataRow
        Dim nChargeId As Integer
        If Not dtCharges Is Nothing Then
            For Each drRow In dtCharges.Rows
                nChargeId = CInt(drRow("ChargeId"))
                sSql = "SELECT ChargeAmount, AmountType FROM tblOrdersAndCharges"
                sSql = sSql & " WHERE OrderId=" & OrderId.ToString
                sSql = sSql & " AND ChargeId=" & nChargeId.ToString
                dtData = GetDataTable(sSql)
                ' When the order has no stored charge, the charge's own defaults are used. For
                ' example, DefaultValue 2.5 with ValueType 1 gives ChargeAmount 2.5 and AmountType
                ' 1.
                If dtData.Rows.Count = 0 Then
                    drRow("ChargeAmount") = CSng(drRow("DefaultValue"))
                    drRow("AmountType") = CInt(drRow("ValueType"))
                Else
                    drRow("ChargeAmount") = CSng(dtData.Rows(0)("ChargeAmount"))
                    drRow("AmountType") = CInt(dtData.Rows(0)("AmountType"))
                End If

            Next
        End If


        Return dtCharges

    End Function
    ''' <summary>
    ''' Saves all charges in a single transaction. Each (OrderId, ChargeId) is deleted and then
    ''' inserted again, so saving twice replaces the charge instead of adding a duplicate. A Nothing
    ''' or empty array commits an empty transaction and returns True.
    ''' </summary>
    Public Function InsertOrderCharges(ByVal Charges() As DataManagerSales.OrderCharges) As Boolean

        Dim sSql As String
        Dim nCharge As Integer
        Dim nCharges As Integer
        Dim bResult As Boolean

        ' Instantiate the connection and command objects.
        Dim cn As New SqlConnection(ConnectionString)
        Dim cmd As New SqlCommand
        Dim tr As SqlTransaction = Nothing

        Try
            ' Open the connection and begin the transaction.
            cn.Open()
            ' The transaction is created only after the connection opens. If Open fails, tr stays
            ' Nothing and the rollback is skipped.
            tr = cn.BeginTransaction

            ' Setup the command object and point it to the transaction.
            With cmd
                .Connection = cn
                .CommandType = CommandType.Text
                .Transaction = tr

                If Not Charges Is Nothing Then
                    nCharges = Charges.Length
                    If nCharges > 0 Then
                        For nCharge = 0 To nCharges - 1

                            ' Replace the existing charge of the order.
                            sSql = "DELETE FROM tblOrdersAndCharges"
                            sSql = sSql & " WHERE OrderId=" & Charges(nCharge).OrderId.ToString & " AND ChargeId=" & Charges(nCharge).ChargeId.ToString
                            .CommandText = sSql
                            .ExecuteNonQuery()

                            sSql = "INSERT INTO tblOrdersAndCharges (OrderId, ChargeId, ChargeAmount, AmountType) VALUES "
                            sSql = sSql & "(" & Charges(nCharge).OrderId.ToString & "," & Charges(nCharge).ChargeId.ToString
                            ' The amount uses invariant formatting so its decimal point stays '.'
                            ' inside the VALUES list.
                            sSql = sSql & "," & Charges(nCharge).ChargeAmount.ToString(System.Globalization.CultureInfo.InvariantCulture) & "," & Charges(nCharge).AmounType.ToString & ")"
                            .CommandText = sSql
                            .ExecuteNonQuery()
                        Next
                    End If
                End If

            End With

            ' Commit the transaction.
            tr.Commit()
            bResult = True

        Catch ex As Exception
            ' Rollback the transaction.
            If tr IsNot Nothing Then tr.Rollback()

            ' Any failure rolls back every charge written so far. The exception is not rethrown,
            ' and the caller sees only False.
            bResult = False

        Finally
            ' Close the connection.
            cn.Close()
            ' The transaction is disposed after its commit or rollback, and then the command and
            ' the connection are disposed.
            If tr IsNot Nothing Then tr.Dispose()
            cmd.Dispose()
            cn.Dispose()

        End Try

        Return bResult

    End Function

    ''' <summary>
    ''' A charge applies when it is linked to this customer or to CustomerId -1, which acts as a row
    ''' for every customer.
    ''' </summary>
    Public Function FindCharge(ByVal ChargeId As Integer, ByVal CustomerId As Integer) As Boolean

        Dim sSql As String = "SELECT * FROM tblChargesAndCustomers"
        sSql = sSql & " WHERE ChargeId = " & ChargeId.ToString
        sSql = sSql & " AND (CustomerId = -1 OR CustomerId =" & CustomerId.ToString & ")"
        Dim dt As DataTable = GetDataTable(sSql)
        If dt.Rows.Count = 0 Then
            Return False
        Else
            Return True
        End If

    End Function

#End Region

End Class
