' Builds and runs the SQL behind month-end closing and adjustment work: flower returns per vendor,
' closing periods, stored inventory totals, credit and debit adjustments, invoice lookups and
' freight invoice uploads. Most reads concatenate their arguments into SQL text and pass it to the
' inherited GetDataTable or GetScalar. The ones that open their own SqlConnection close it in a
' Finally block. The writes serialize a caller's DataTable to XML with every column mapped as an
' attribute and send that XML string to a stored procedure. SaveAccountPayableFromPO looks up an
' existing payable first and then chooses between update and insert.
Imports System.Data.SqlClient
Imports JalriNo.Tools.Excel
Imports JalriNo.Enums
Imports JalriNo.BusinessEntities
Imports JalriNo.SupplyChain.BusinessEntities
Imports JalriNo.Inventory.BusinessEntities
Imports JalriNo.Common.BusinessEntities

Partial Public Class DataManagerAccounting
    Inherits DataManagerCommon

    ''' <summary>
    ''' Returns one vendor's flower order lines that have returns, sorted by type, year, month and
    ''' line. It is the UNION of two selects: lines received in the given month, and older lines
    ''' received before InitialDate that still have stems pending return. UNION drops duplicate
    ''' rows, so a line that fits both halves appears only once.
    ''' </summary>
    Public Function GetFlowerReturnsDetail(ByVal VendorId As Integer, ByVal Month As Integer, ByVal Year As Integer, ByVal InitialDate As Date) As DataTable
        ' Returns By DateReceived
        Dim SQLString As String
        ' StemsReceived is BoxesReceived times Stems times Pack, so 2 boxes of 25 stems with a
        ' pack of 4 gives 200. StemsSales, RealValue and TotalValue are taken from the returns
        ' row, with ISNULL turning a missing value into 0.
        SQLString = " SELECT dbo.tblFlowerOrders.Reference, dbo.tblFlowerOrderLines.POLineId, tblFlowerOrderLines.TypeId, tblFlowerOrderLines.GradeId, dbo.tblFlowerOrders.VendorId, "
        SQLString = SQLString & " tblFlowerOrderLines.ColorId, tblFlowerOrderLines.VarietyId,"
        SQLString = SQLString & " YEAR(dbo.tblFlowerOrders.DateReceived) AS Year, MONTH(dbo.tblFlowerOrders.DateReceived) AS Month, "
        SQLString = SQLString & " ISNULL(dbo.tblFlowerOrderLinesReturns.Stems, 0) AS StemsSales, (dbo.tblFlowerOrderLines.BoxesReceived * dbo.tblFlowerOrderLines.Stems *  dbo.tblFlowerOrderLines.Pack) AS StemsReceived, "
        SQLString = SQLString & " ISNULL(tblFlowerOrderLinesReturns.StemCost,0) As RealValue, ISNULL(tblFlowerOrderLinesReturns.ToPay,0) as TotalValue,"
        SQLString = SQLString & " dbo.tblFlowerOrderLines.TypeId,  dbo.tblFlowerOrderLines.StemsPendingForReturning "
        SQLString = SQLString & " FROM dbo.tblFlowerOrders INNER JOIN "
        SQLString = SQLString & " dbo.tblFlowerOrderLines ON dbo.tblFlowerOrders.FlowerOrderId = dbo.tblFlowerOrderLines.FlowerOrderId LEFT OUTER JOIN "
        SQLString = SQLString & " dbo.tblFlowerOrderLinesReturns ON dbo.tblFlowerOrderLines.POLineId = dbo.tblFlowerOrderLinesReturns.FlowerOrderLineId "
        ' Year and month are compared through YEAR() and MONTH() of DateReceived, so the whole
        ' calendar month matches whatever the time of day. A Month outside 1 to 12 matches
        ' nothing.
        SQLString = SQLString & " WHERE (dbo.tblFlowerOrders.VendorId = " & VendorId.ToString & ") AND (YEAR(dbo.tblFlowerOrders.DateReceived) = " & Year.ToString & ") AND (MONTH(dbo.tblFlowerOrders.DateReceived) = " & Month.ToString & ")"
        ' The filter on tblFlowerOrderLinesReturns.Stems > 0 rejects the NULLs the left join gives
        ' a line with no return row. Only lines with a return of positive stems reach the result,
        ' and lines that received zero stems are left out too.
        SQLString = SQLString & " AND (tblFlowerOrderLines.BoxesReceived * tblFlowerOrderLines.Stems * tblFlowerOrderLines.Pack > 0) AND (tblFlowerOrderLinesReturns.Stems > 0)"
        SQLString = SQLString & " UNION "
        ' This select must keep the same column list and order as the first one, or the UNION will
        ' not line up.
        SQLString = SQLString & " SELECT dbo.tblFlowerOrders.Reference, dbo.tblFlowerOrderLines.POLineId, tblFlowerOrderLines.TypeId, tblFlowerOrderLines.GradeId, dbo.tblFlowerOrders.VendorId,"
        SQLString = SQLString & " tblFlowerOrderLines.ColorId, tblFlowerOrderLines.VarietyId,"
        SQLString = SQLString & " YEAR(dbo.tblFlowerOrders.DateReceived) AS Year, MONTH(dbo.tblFlowerOrders.DateReceived) AS Month, "
        SQLString = SQLString & " ISNULL(dbo.tblFlowerOrderLinesReturns.Stems, 0) AS StemsSales, (dbo.tblFlowerOrderLines.BoxesReceived * dbo.tblFlowerOrderLines.Stems *  dbo.tblFlowerOrderLines.Pack) AS StemsReceived, "
        SQLString = SQLString & " ISNULL(tblFlowerOrderLinesReturns.StemCost,0) As RealValue, ISNULL(tblFlowerOrderLinesReturns.ToPay,0) as TotalValue, "
        SQLString = SQLString & " dbo.tblFlowerOrderLines.TypeId,  dbo.tblFlowerOrderLines.StemsPendingForReturning "
        SQLString = SQLString & " FROM dbo.tblFlowerOrders INNER JOIN "
        SQLString = SQLString & " dbo.tblFlowerOrderLines ON dbo.tblFlowerOrders.FlowerOrderId = dbo.tblFlowerOrderLines.FlowerOrderId LEFT OUTER JOIN "
        SQLString = SQLString & " dbo.tblFlowerOrderLinesReturns ON dbo.tblFlowerOrderLines.POLineId = dbo.tblFlowerOrderLinesReturns.FlowerOrderLineId "
        ' This half adds older lines: anything received before InitialDate that still has stems
        ' pending return, whatever its month. InitialDate is written inside quotes in the
        ' unseparated year-month-day format, which SQL Server reads the same way under any
        ' language or date format setting.
        SQLString = SQLString & " WHERE (dbo.tblFlowerOrders.VendorId = " & VendorId.ToString & ") AND (dbo.tblFlowerOrders.DateReceived < '" & InitialDate.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "')"
        ' Only older lines with StemsPendingForReturning above zero are carried forward, and they
        ' too need a return row with positive stems.
        SQLString = SQLString & " AND (dbo.tblFlowerOrderLines.StemsPendingForReturning > 0) AND (tblFlowerOrderLines.BoxesReceived * tblFlowerOrderLines.Stems * tblFlowerOrderLines.Pack > 0) AND (tblFlowerOrderLinesReturns.Stems > 0)"
        ' The ORDER BY applies to the whole union. Year and Month refer to the aliases computed in
        ' the select list.
        SQLString = SQLString & " ORDER BY dbo.tblFlowerOrderLines.TypeId, Year, Month, POLineId ASC"
        Return GetDataTable(SQLString, 900)
    End Function

    ''' <summary>
    ''' Does the same two-part query for a single flower type, and can narrow it further by grade,
    ''' color and variety. Unlike the overload without these filters, it does not require a return
    ''' row. Lines without returns come back with StemsSales, RealValue and TotalValue set to 0
    ''' through ISNULL.
    ''' </summary>
    Public Function GetFlowerReturnsDetail(ByVal VendorId As Integer, ByVal Month As Integer, ByVal Year As Integer, ByVal InitialDate As Date, ByVal FlowerTypeId As Integer, ByVal FlowerGradeId As Nullable(Of Integer), ByVal FlowerColorId As Nullable(Of Integer), ByVal FlowerVarietyId As Nullable(Of Integer)) As DataTable
        ' Returns By DateReceived
        Dim SQLString As String
        SQLString = " SELECT dbo.tblFlowerOrders.Reference, dbo.tblFlowerOrderLines.POLineId, tblFlowerOrderLines.TypeId, tblFlowerOrderLines.GradeId, dbo.tblFlowerOrders.VendorId, "
        SQLString = SQLString & " tblFlowerOrderLines.ColorId, tblFlowerOrderLines.VarietyId,"
        SQLString = SQLString & " YEAR(dbo.tblFlowerOrders.DateReceived) AS Year, MONTH(dbo.tblFlowerOrders.DateReceived) AS Month, "
        SQLString = SQLString & " ISNULL(dbo.tblFlowerOrderLinesReturns.Stems, 0) AS StemsSales, (dbo.tblFlowerOrderLines.BoxesReceived * dbo.tblFlowerOrderLines.Stems *  dbo.tblFlowerOrderLines.Pack) AS StemsReceived, "
        SQLString = SQLString & " ISNULL(tblFlowerOrderLinesReturns.StemCost,0) As RealValue, ISNULL(tblFlowerOrderLinesReturns.ToPay,0) as TotalValue,"
        SQLString = SQLString & " dbo.tblFlowerOrderLines.TypeId,  dbo.tblFlowerOrderLines.StemsPendingForReturning "
        SQLString = SQLString & " FROM dbo.tblFlowerOrders INNER JOIN "
        SQLString = SQLString & " dbo.tblFlowerOrderLines ON dbo.tblFlowerOrders.FlowerOrderId = dbo.tblFlowerOrderLines.FlowerOrderId LEFT OUTER JOIN "
        SQLString = SQLString & " dbo.tblFlowerOrderLinesReturns ON dbo.tblFlowerOrderLines.POLineId = dbo.tblFlowerOrderLinesReturns.FlowerOrderLineId "
        SQLString = SQLString & " WHERE (dbo.tblFlowerOrders.VendorId = " & VendorId.ToString & ") AND (YEAR(dbo.tblFlowerOrders.DateReceived) = " & Year.ToString & ") AND (MONTH(dbo.tblFlowerOrders.DateReceived) = " & Month.ToString & ")"
        SQLString = SQLString & " AND (tblFlowerOrderLines.BoxesReceived * tblFlowerOrderLines.Stems * tblFlowerOrderLines.Pack > 0)"
        ' The type filter is always applied. Each optional id adds its condition only when it has
        ' a value, so passing Nothing for grade, color or variety leaves that attribute
        ' unfiltered.
        SQLString = SQLString & " AND tblFlowerOrderLines.TypeId = " & FlowerTypeId.ToString
        If FlowerGradeId.HasValue Then
            SQLString = SQLString & " AND tblFlowerOrderLines.GradeId = " & FlowerGradeId.ToString
        End If
        If FlowerColorId.HasValue Then
            SQLString = SQLString & " AND tblFlowerOrderLines.ColorId = " & FlowerColorId.ToString
        End If
        If FlowerVarietyId.HasValue Then
            SQLString = SQLString & " AND tblFlowerOrderLines.VarietyId = " & FlowerVarietyId.ToString
        End If
        ' The type, grade, color and variety conditions are repeated below in the second half.
        ' This keeps both halves of the union limited to the same lines.
        SQLString = SQLString & " UNION "
        SQLString = SQLString & " SELECT dbo.tblFlowerOrders.Reference, dbo.tblFlowerOrderLines.POLineId, tblFlowerOrderLines.TypeId, tblFlowerOrderLines.GradeId, dbo.tblFlowerOrders.VendorId,"
        SQLString = SQLString & " tblFlowerOrderLines.ColorId, tblFlowerOrderLines.VarietyId,"
        SQLString = SQLString & " YEAR(dbo.tblFlowerOrders.DateReceived) AS Year, MONTH(dbo.tblFlowerOrders.DateReceived) AS Month, "
        SQLString = SQLString & " ISNULL(dbo.tblFlowerOrderLinesReturns.Stems, 0) AS StemsSales, (dbo.tblFlowerOrderLines.BoxesReceived * dbo.tblFlowerOrderLines.Stems *  dbo.tblFlowerOrderLines.Pack) AS StemsReceived, "
        SQLString = SQLString & " ISNULL(tblFlowerOrderLinesReturns.StemCost,0) As RealValue, ISNULL(tblFlowerOrderLinesReturns.ToPay,0) as TotalValue, "
        SQLString = SQLString & " dbo.tblFlowerOrderLines.TypeId,  dbo.tblFlowerOrderLines.StemsPendingForReturning "
        SQLString = SQLString & " FROM dbo.tblFlowerOrders INNER JOIN "
        SQLString = SQLString & " dbo.tblFlowerOrderLines ON dbo.tblFlowerOrders.FlowerOrderId = dbo.tblFlowerOrderLines.FlowerOrderId LEFT OUTER JOIN "
        SQLString = SQLString & " dbo.tblFlowerOrderLinesReturns ON dbo.tblFlowerOrderLines.POLineId = dbo.tblFlowerOrderLinesReturns.FlowerOrderLineId "
        SQLString = SQLString & " WHERE (dbo.tblFlowerOrders.VendorId = " & VendorId.ToString & ") AND (dbo.tblFlowerOrders.DateReceived < '" & InitialDate.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "')"
        ' Older lines are still limited to those with stems pending return and a positive received
        ' count, but not to those with a return row.
        SQLString = SQLString & " AND (dbo.tblFlowerOrderLines.StemsPendingForReturning > 0) AND (tblFlowerOrderLines.BoxesReceived * tblFlowerOrderLines.Stems * tblFlowerOrderLines.Pack > 0)"
        SQLString = SQLString & " AND tblFlowerOrderLines.TypeId = " & FlowerTypeId.ToString
        If FlowerGradeId.HasValue Then
            SQLString = SQLString & " AND tblFlowerOrderLines.GradeId = " & FlowerGradeId.ToString
        End If
        If FlowerColorId.HasValue Then
            SQLString = SQLString & " AND tblFlowerOrderLines.ColorId = " & FlowerColorId.ToString
        End If
        If FlowerVarietyId.HasValue Then
            SQLString = SQLString & " AND tblFlowerOrderLines.VarietyId = " & FlowerVarietyId.ToString
        End If
        ' Within a type, higher grade, color and variety ids come first, and each group is then
        ' ordered by year, month and line.
        SQLString = SQLString & " ORDER BY dbo.tblFlowerOrderLines.TypeId ASC, tblFlowerOrderLines.GradeId DESC, tblFlowerOrderLines.ColorId DESC, tblFlowerOrderLines.VarietyId DESC,Year, Month, POLineId ASC"
        Return GetDataTable(SQLString, 900)
    End Function

    ''' <summary>
    ''' Lists every closing period, newest first. Each row holds its id and a display label built
    ''' from Year and Month.
    ''' </summary>
    Public Function GetExistingAccountingMonthEndClosing() As DataTable

        Dim SQLString As String
        ' REPLICATE pads Month with zeros to two characters. Month 3 becomes '03' and Month 11
        ' gets no padding, so the label reads the year, ' - ' and the two-digit month.
        SQLString = "SELECT AccountingMonthEndClosingId, (CAST(Year AS varchar) + ' - ' + replicate('0', 2 - len(CAST([Month] AS varchar))) + CAST([Month] AS varchar)) AS YearMonth "
        SQLString &= " FROM tblAccountingMonthEndClosing "
        SQLString &= " ORDER BY Year DESC, Month DESC"

        Return GetDataTable(SQLString)

    End Function

    ''' <summary>
    ''' Treats a period as closed when its ClosedBy value reads as a non-empty string. Every other
    ''' outcome returns False, including a failed query.
    ''' </summary>
    Public Function IsClosedAccountingMonthEndClosing(ByVal AccountingMonthEndClosingId As Integer) As Boolean
        Dim objConnection As New SqlConnection(_ConnectionString)
        Dim objCommand As New SqlCommand
        Dim result As String = ""
        Dim isClosed As Boolean = False
        Try
            objConnection.Open()
            objCommand.Connection = objConnection
            objCommand.CommandText = " SELECT ClosedBy FROM tblAccountingMonthEndClosing WHERE AccountingMonthEndClosingId = " & AccountingMonthEndClosingId.ToString
            ' When no row matches, ExecuteScalar gives Nothing and calling ToString on it throws,
            ' which sends control to the catch. A NULL ClosedBy comes back as DBNull, and its
            ' ToString is empty.
            result = objCommand.ExecuteScalar().ToString()
        Catch ex As Exception
            ' Any failure, including a connection error, is swallowed here and reported as not
            ' closed.
            result = ""
        Finally
            objConnection.Close()
            objCommand.Dispose()
            objConnection.Dispose()
        End Try
        If result <> "" Then
            isClosed = True
        Else
            isClosed = False
        End If
        Return isClosed
    End Function

    ''' <summary>
    ''' Finds the closing id for one year and month and returns an empty Nullable when there is
    ''' none.
    ''' </summary>
    Public Function GetAccountingMonthEndClosingId(ByVal Year As Integer, ByVal Month As Integer) As Nullable(Of Integer)
        Dim objConnection As New SqlConnection(_ConnectionString)
        Dim objCommand As New SqlCommand
        Dim result As Nullable(Of Integer)

        Try
            objConnection.Open()
            objCommand.Connection = objConnection
            objCommand.CommandText = " SELECT AccountingMonthEndClosingId FROM tblAccountingMonthEndClosing WHERE Year = " & Year.ToString & " AND Month = " & Month.ToString
            ' If no row matches, the scalar is Nothing and Integer.Parse fails. The catch then
            ' turns that, and any other error, into an empty result.
            result = Integer.Parse(CStr(objCommand.ExecuteScalar()))
        Catch ex As Exception
            result = Nothing
        Finally
            objConnection.Close()
            objCommand.Dispose()
            objConnection.Dispose()
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Adds up the stems stored in a closing period's flower inventory for one flower type and
    ''' inventory type. The header table is joined to its flower lines through
    ''' AccountingOrderLinesCustomerInventoryId.
    ''' </summary>
    Public Function GetTotalStemsFlowersInventory(ByVal AccountingMonthEndClosingId As Nullable(Of Integer), ByVal FlowerTypeId As Integer, ByVal InventoryTypeId As Integer) As Integer
        Dim objConnection As New SqlConnection(_ConnectionString)
        Dim objCommand As New SqlCommand
        Dim result As Integer
        Try
            objConnection.Open()
            objCommand.Connection = objConnection
            objCommand.CommandText = " SELECT ISNULL(SUM(tblAccountingOrderLinesCustomerFlowersInventory.Stems), 0) AS Stems " &
                                     " FROM tblAccountingOrderLinesCustomerInventory INNER JOIN "
            objCommand.CommandText &= " tblAccountingOrderLinesCustomerFlowersInventory ON "
            objCommand.CommandText &= " tblAccountingOrderLinesCustomerInventory.AccountingOrderLinesCustomerInventoryId = tblAccountingOrderLinesCustomerFlowersInventory.AccountingOrderLinesCustomerInventoryId "
            ' If AccountingMonthEndClosingId has no value, its ToString is empty and leaves
            ' nothing after the equals sign. The query then fails and the catch returns 0.
            objCommand.CommandText &= " WHERE tblAccountingOrderLinesCustomerInventory.AccountingMonthEndClosingId = " & AccountingMonthEndClosingId.ToString & " AND "
            objCommand.CommandText &= " tblAccountingOrderLinesCustomerFlowersInventory.FlowerTypeId = " & FlowerTypeId.ToString & " AND tblAccountingOrderLinesCustomerInventory.InventoryTypeId = " & InventoryTypeId.ToString
            ' ISNULL(SUM(...), 0) makes a period with no matching lines return 0 rather than NULL.
            result = Integer.Parse(CStr(objCommand.ExecuteScalar()))
        Catch ex As Exception
            ' A zero from this catch looks the same as a real total of zero.
            result = 0
        Finally
            objConnection.Close()
            objCommand.Dispose()
            objConnection.Dispose()
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Gives the stored inventory stems of a closing period for one inventory type, with one row
    ''' for each combination of type, grade, color and variety. The ids are renamed TypeId, GradeId,
    ''' ColorId and VarietyId, the same names GetFlowerReturnsDetail uses.
    ''' </summary>
    Public Function GetTotalFlowersInventory(ByVal AccountingMonthEndClosingId As Nullable(Of Integer), ByVal InventoryTypeId As Integer) As DataTable
        Dim SQLString As String = " SELECT tblAccountingOrderLinesCustomerFlowersInventory.FlowerTypeId AS TypeId, tblAccountingOrderLinesCustomerFlowersInventory.FlowerGradeId AS GradeId, " &
                                  " tblAccountingOrderLinesCustomerFlowersInventory.FlowerColorId AS ColorId, tblAccountingOrderLinesCustomerFlowersInventory.FlowerVarietyId AS VarietyId, "
        SQLString &= " ISNULL(SUM(tblAccountingOrderLinesCustomerFlowersInventory.Stems), 0) AS Stems "
        SQLString &= " FROM tblAccountingOrderLinesCustomerInventory INNER JOIN "
        SQLString &= " tblAccountingOrderLinesCustomerFlowersInventory ON "
        SQLString &= " tblAccountingOrderLinesCustomerInventory.AccountingOrderLinesCustomerInventoryId = tblAccountingOrderLinesCustomerFlowersInventory.AccountingOrderLinesCustomerInventoryId "
        SQLString &= " WHERE tblAccountingOrderLinesCustomerInventory.AccountingMonthEndClosingId = " & AccountingMonthEndClosingId.ToString & " AND tblAccountingOrderLinesCustomerInventory.InventoryTypeId = " & InventoryTypeId.ToString
        ' Grouping on all four ids sums lines that share them, so two lines of 100 and 50 stems
        ' with the same type, grade, color and variety become one row of 150.
        SQLString &= " GROUP BY tblAccountingOrderLinesCustomerFlowersInventory.FlowerTypeId, tblAccountingOrderLinesCustomerFlowersInventory.FlowerGradeId, "
        SQLString &= " tblAccountingOrderLinesCustomerFlowersInventory.FlowerColorId, tblAccountingOrderLinesCustomerFlowersInventory.FlowerVarietyId "

        Return Me.GetDataTable(SQLString)

    End Function

    ''' <summary>
    ''' Sends a whole table of adjustments to the SaveCreditAndDebitAdjustments stored procedure as
    ''' one XML string. The caller's table is changed in place: its columns are remapped and its
    ''' TableName is overwritten.
    ''' </summary>
    Public Sub SaveCreditAndDebitAdjustments(ByRef dtCreditAndDebitAdjustments As DataTable)
        Dim objConnection As New SqlConnection(_ConnectionString)
        Dim objCommand As New SqlCommand

        Try

            ' With every column mapped as an attribute, WriteXml writes each row as a single
            ' element that carries its values as attributes.
            For Each oColumn As DataColumn In dtCreditAndDebitAdjustments.Columns
                oColumn.ColumnMapping = MappingType.Attribute
            Next
            objConnection.Open()
            objCommand.Connection = objConnection

            If dtCreditAndDebitAdjustments IsNot Nothing Then
                objCommand.Parameters.Clear()
                objCommand.CommandType = CommandType.StoredProcedure
                objCommand.CommandText = "SaveCreditAndDebitAdjustments"
                objCommand.CommandTimeout = 360
                ' WriteXml takes the row element name from TableName, so changing this name
                ' changes the XML the procedure receives.
                dtCreditAndDebitAdjustments.TableName = "dtCreditAndDebitAdjustments"

                Dim xmlString As New Text.StringBuilder("")
                Dim xmlDetails As New System.IO.StringWriter(xmlString)
                ' WriteSchema puts an inline schema ahead of the data in the same string.
                dtCreditAndDebitAdjustments.WriteXml(xmlDetails, XmlWriteMode.WriteSchema)

                ' The timeout of 360 seconds set above covers this one call, and any error from it
                ' goes to the catch below.
                objCommand.Parameters.AddWithValue("@NewDataSet", xmlString.ToString())
                objCommand.ExecuteNonQuery()
                objCommand.Parameters.Clear()
                objCommand.CommandText = ""
            End If

        Catch ex As Exception
            ' The error is passed on to the caller after the Finally block has closed and disposed
            ' the connection.
            Throw ex
        Finally
            objConnection.Close()
            objCommand.Dispose()
            objConnection.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Finds an adjustment by customer, claim number, EDI transaction number, claim day and item
    ''' code. It returns an empty Nullable when nothing matches.
    ''' </summary>
    Public Function GetCreditAndDebitAdjustmentId(ByVal CustomerId As Integer,
                                                  ByVal ClaimNumber As String,
                                                  ByVal EDITranno As String,
                                                  ByVal ClaimDate As Date,
                                                  ByVal ItemCode As String) As Nullable(Of Integer)

        Dim SQLString As String
        ' CONVERT(date, ClaimDate) drops the stored time, so any time on the given day matches.
        ' When several rows match, the descending order puts the highest AdjustmentId in the first
        ' row.
        SQLString = " SELECT AdjustmentId FROM tblCreditAndDebitAdjustments  WHERE CustomerId = " & FormatSQLString(CustomerId) & " AND ClaimNumber = " & FormatSQLString(ClaimNumber) &
            " AND EDITranno = " & FormatSQLString(EDITranno) & " AND CONVERT(date, ClaimDate) = " & FormatSQLString(ClaimDate) &
            " AND ItemCode = " & FormatSQLString(ItemCode) &
            "ORDER BY AdjustmentId DESC"

        Dim ResultScalar As Object = GetScalar(SQLString)
        ' Both no row (Nothing) and a NULL id (DBNull) count as not found.
        If ResultScalar IsNot Nothing AndAlso ResultScalar IsNot DBNull.Value Then
            Return Integer.Parse(CStr(ResultScalar))
        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Totals the adjustments that have no Invoice yet for one claim day, with one row per customer
    ''' and claim number.
    ''' </summary>
    Public Function GetPendingToInvoiceAdjustmentsSummary(ByVal ClaimDate As Date) As DataTable

        Dim SQLString As String
        SQLString = "  SELECT  tblCreditAndDebitAdjustments.CustomerId, YEAR(ClaimDate) Year, MONTH(ClaimDate) Month, DAY(ClaimDate) Day, SUM(Amount) AS TotalAmount, ClaimNumber "
        ' The inner join to tblCustomers leaves out adjustments whose CustomerId has no customer
        ' row.
        SQLString &= " FROM tblCreditAndDebitAdjustments INNER JOIN tblCustomers ON tblCustomers.CustomerId = tblCreditAndDebitAdjustments.CustomerId "
        SQLString &= " WHERE Invoice IS NULL "
        ' Only the date part of ClaimDate is used, matched on year, month and day, so the time is
        ' ignored on both sides.
        SQLString &= " AND YEAR(ClaimDate) = " & ClaimDate.Year.ToString & " AND MONTH(ClaimDate) = " & ClaimDate.Month.ToString & " AND DAY(ClaimDate) = " & ClaimDate.Day.ToString
        SQLString &= " GROUP BY tblCreditAndDebitAdjustments.CustomerId, YEAR(ClaimDate) , MONTH(ClaimDate) , DAY(ClaimDate), ClaimNumber "

        Return GetDataTable(SQLString)


    End Function

    ''' <summary>
    ''' Returns every column of qryCreditAndDebitAdjustments for one customer group and one claim
    ''' day, with the time ignored.
    ''' </summary>
    Public Function GetCreditAndDebitAdjustmentsByClaimDateAndCustomerGroup(ByVal ClaimDate As Date, ByVal CustomerGroupId As Integer) As DataTable

        Dim SQLString As String
        SQLString = "  SELECT  * FROM qryCreditAndDebitAdjustments "
        SQLString &= " WHERE "
        SQLString &= " CustomerGroupId = " & FormatSQLString(CustomerGroupId)
        SQLString &= " AND YEAR(ClaimDate) =" & ClaimDate.Year.ToString & " AND MONTH(ClaimDate) = " & ClaimDate.Month.ToString & " AND  DAY(ClaimDate)=" & ClaimDate.Day.ToString

        Return GetDataTable(SQLString)

    End Function

    ''' <summary>
    ''' Returns the tblInvoices rows of one invoice type and customer whose DueDate falls on the
    ''' given calendar day.
    ''' </summary>
    Public Function GetInvoiceDataTable(ByVal InvoiceTypeId As Integer, ByVal DueDate As Date, ByVal Customerid As Integer) As DataTable

        Dim SQLString As String
        SQLString = " SELECT * FROM tblInvoices "
        SQLString &= " WHERE "
        SQLString &= " InvoiceTypeId = " & FormatSQLString(InvoiceTypeId) & " AND "
        SQLString &= " YEAR(DueDate) =" & DueDate.Year.ToString & " AND MONTH(DueDate) = " & DueDate.Month.ToString & " AND  DAY(DueDate)=" & DueDate.Day.ToString & " AND "
        SQLString &= " CustomerId = " & FormatSQLString(Customerid)

        Return GetDataTable(SQLString)

    End Function
    ''' <summary>
    ''' Searches invoice lines by text across importer, customer, PO number and product code.
    ''' Columns are renamed for display, so Customer comes back as Importer and FinalCustomer as
    ''' Customer.
    ''' </summary>
    Public Function GetInvoiceLines(ByVal Search As String) As DataTable
        If Search IsNot Nothing Then
            ' Single quotes are doubled so that a search term containing an apostrophe stays
            ' inside the string literal.
            Search = Search.Replace("'", "''")
        End If
        Dim SQLString As String = ""
        SQLString &= " SELECT Customer As Importer, FinalCustomer As Customer, PONumber, TotalCost As Amount, YEAR(DueDate) As YearInvoiced, VendorCode As Product "
        SQLString &= " FROM qryInvoiceLines "
        SQLString &= " WHERE ( "
        ' A Nothing search adds empty text and becomes '%%', which matches every row where the
        ' column is not NULL. A row is returned if any one of the four columns contains the text.
        SQLString &= "     Customer LIKE '%" & Search & "%' OR "
        SQLString &= "     FinalCustomer LIKE '%" & Search & "%' OR "
        SQLString &= "     PONumber LIKE '%" & Search & "%' OR "
        SQLString &= "     VendorCode LIKE '%" & Search & "%' "
        SQLString &= " ) "

        Return GetDataTable(SQLString)
    End Function

    ''' <summary>
    ''' Uploads freight invoice rows, read from a spreadsheet into dtFile, to the
    ''' GS_SaveInvoicesExcel procedure. It returns the affected-row count from ExecuteNonQuery and
    ''' passes the status text back through Message. It returns 0 when nothing was sent or the call
    ''' failed.
    ''' </summary>
    Public Function GetInvoicesFreightsFromExcel(ByVal dtFile As DataTable, ByVal Username As String, ByVal CarrierIds As String, ByVal DateFrom As String, ByVal DateTo As String, ByRef Message As String) As Integer

        Dim xManager As New ExcelManager
        Dim Result As Integer
        Dim objCommand As New SqlCommand
        Dim objConnection As New SqlConnection(_ConnectionString)
        Dim Adapter As New SqlDataAdapter
        'Chequeo que la conexXn est, abierta, si no la abro
        objConnection.Open()
        ' The connection is opened before the Try, so a failure to open it reaches the caller
        ' directly and leaves Message unset.
        objCommand.Connection = objConnection
        objCommand.CommandTimeout = 1000

        'Pongo el nombre de la tabla con la que desserializa el Xml
        dtFile.TableName = "FreightsInvoices"
        'Agrego el mapeo para que lo lea como atributo el XMl, para cada columna del datatable
        For Each oColumn As DataColumn In dtFile.Columns
            ' Attribute mapping and the FreightsInvoices table name together decide the element
            ' and attribute names in the XML passed as @dataset.
            oColumn.ColumnMapping = MappingType.Attribute
        Next
        Try

            ' Contains is a substring test, so any id list holding the text -1, such as '5,-12',
            ' is also rejected here. Rejection ends in the catch with the error message.
            If CarrierIds.Contains("-1") Then
                Throw New Exception
            End If

            'Valido si hay data para guardar
            If dtFile.Rows.Count > 0 Then
                ' With no rows in dtFile the procedure is not called, Result stays 0, and Message
                ' still reports success.
                objCommand.Parameters.Clear()
                Dim FileDataSet As New Text.StringBuilder("")
                Dim FileDetails As New System.IO.StringWriter(FileDataSet)
                ' IgnoreSchema sends only the row data, without the inline schema.
                dtFile.WriteXml(FileDetails, XmlWriteMode.IgnoreSchema)

                objCommand.CommandType = CommandType.StoredProcedure
                objCommand.CommandText = "GS_SaveInvoicesExcel"

                'Agrego las distintas columnas
                objCommand.Parameters.AddWithValue("@dataset", FileDataSet.ToString()) ' Datatable en formato xml
                objCommand.Parameters.AddWithValue("@UserName", Username)
                objCommand.Parameters.AddWithValue("@CarrierIds", CarrierIds)
                objCommand.Parameters.AddWithValue("@DateFrom", DateFrom)
                objCommand.Parameters.AddWithValue("@DateTo", DateTo)

                'Ejecuto el insert para cada registro y obtengo el resultado
                Result = objCommand.ExecuteNonQuery()
            End If
            ' This success text is set only if nothing above threw.
            Message = "Upload Successful"
        Catch ex As Exception
            ' The exception text is added after the generic notice on a new line.
            Message = "Error Uploading info, please try again later" & vbNewLine
            Message &= ex.Message
        Finally
            ' The connection is closed here on every path. The command is disposed, but the
            ' connection itself is only closed.
            objConnection.Close()
            objCommand.Dispose()
        End Try

        'Retorno el resultado
        Return Result

    End Function

    ''' <summary>
    ''' Sends the same FreightsInvoices XML to GS_ListInvoicesErrorsExcel and returns whatever rows
    ''' the procedure selects. Its table name and attribute mapping must stay the same as in
    ''' GetInvoicesFreightsFromExcel.
    ''' </summary>
    Public Function GetListInvoicesErrorsFromExcel(ByVal dtFile As DataTable, ByVal CarrierIds As String, ByVal DateFrom As String, ByVal DateTo As String) As DataTable

        Dim xManager As New ExcelManager
        Dim ResultTable As New DataTable
        Dim objCommand As New SqlCommand
        Dim objConnection As New SqlConnection(_ConnectionString)
        Dim Adapter As New SqlDataAdapter
        'Chequeo que la conexXn est, abierta, si no la abro
        objConnection.Open()
        objCommand.Connection = objConnection
        objCommand.CommandTimeout = 1000

        'Pongo el nombre de la tabla con la que desserializa el Xml
        dtFile.TableName = "FreightsInvoices"
        'Agrego el mapeo para que lo lea como atributo el XMl, para cada columna del datatable
        For Each oColumn As DataColumn In dtFile.Columns
            oColumn.ColumnMapping = MappingType.Attribute
        Next
        Try

            'Valido si hay data para guardar
            If dtFile.Rows.Count > 0 Then
                ' An empty dtFile skips the call and returns the empty new DataTable, which has no
                ' columns.
                objCommand.Parameters.Clear()
                Dim FileDataSet As New Text.StringBuilder("")
                Dim FileDetails As New System.IO.StringWriter(FileDataSet)
                dtFile.WriteXml(FileDetails, XmlWriteMode.IgnoreSchema)

                objCommand.CommandType = CommandType.StoredProcedure
                ' Unlike the save procedure, this one gets no @UserName.
                objCommand.CommandText = "GS_ListInvoicesErrorsExcel"

                'Agrego las distintas columnas
                objCommand.Parameters.AddWithValue("@dataset", FileDataSet.ToString()) ' Datatable en formato xml
                objCommand.Parameters.AddWithValue("@CarrierIds", CarrierIds)
                objCommand.Parameters.AddWithValue("@DateFrom", DateFrom)
                objCommand.Parameters.AddWithValue("@DateTo", DateTo)

                Adapter.SelectCommand = objCommand
                ' Fill runs the stored procedure through the adapter and loads every result row
                ' into ResultTable.
                Adapter.Fill(ResultTable)
            End If
        Catch ex As Exception
            ' Nothing marks a failed call, while an empty table means no rows were sent.
            ResultTable = Nothing
        Finally
            objConnection.Close()
            objCommand.Dispose()
        End Try

        'Retorno el resultado
        Return ResultTable

    End Function

    Public Sub New(ByVal ConnectionString As String)
        ' Hands the connection string to DataManagerCommon with an empty second argument, and the
        ' base class keeps _ConnectionString for the methods above.
        MyBase.New(ConnectionString, "")
    End Sub

    ''' <summary>
    ''' Creates or refreshes the payable linked to a purchase order and returns the success flag
    ''' from whichever path runs.
    ''' </summary>
    Public Function SaveAccountPayableFromPO(ByRef AccountPayableId As Integer, ByVal PurchaseOrderId As Integer, ByVal POType As POTypes, ByVal CreatedBy As String) As Boolean
        Dim Result As Boolean = False
        ' The caller's incoming AccountPayableId is always overwritten by this lookup before
        ' either branch runs.
        AccountPayableId = GetAccountPayableId(PurchaseOrderId, POType)
        ' -1 is the value taken to mean no payable exists yet for this order and PO type, which
        ' sends it to the insert. Any other id is updated in place.
        If AccountPayableId <> -1 Then
            Result = UpdateAccountPayableFromPO(AccountPayableId, PurchaseOrderId, POType, CreatedBy)
        Else
            Result = InsertAccountPayableFromPO(AccountPayableId, PurchaseOrderId, POType, CreatedBy)
        End If
        Return Result
    End Function

End Class
