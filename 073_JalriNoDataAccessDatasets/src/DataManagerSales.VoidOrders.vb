' Builds and runs order queries for a sales data manager: two read methods assemble SQL text with
' optional filters and return the rows from GetDataTable, and VoidOrders marks a batch of orders
' as voided. Both search methods use the same conventions. A value of -1 (or "-1" for the customer
' list) switches a filter off, and every order's lines are aggregated into box and amount totals.
' VoidOrders runs on its own connection built from Config. Every read and write shares one
' SqlCommand and one transaction, so a batch is committed whole or rolled back whole.
Imports JalriNo.DataAccess
Imports System.Text.RegularExpressions
Imports JalriNo.General.DataAccess
Imports JalriNo.BusinessEntities
Imports JalriNo.Integration.Core
Imports JalriNo.Common.DataAccess
Imports iTextSharp.text.pdf
Imports Newtonsoft.Json
Imports JalriNo.Tools
Imports JalriNo.SupplyChain.DataAccess
Imports JalriNo.General.BusinessEntities
Imports JalriNo.SupplyChain.BusinessEntities
Imports JalriNo.Inventory.BusinessEntities
Imports JalriNo.Flowers.DataAccess
Imports JalriNo.Hardgoods.DataAccess
Imports System.Math
Imports GenCode128
Imports JalriNo.GS1.Controller
Imports GalviNor.Azure.EventGridV4
Imports GalviNor.Core.Services
Imports JalriNo.Enums
Imports System.Transactions
Imports JalriNo.General.DataAccess.Datasets
Imports JalriNo.Products.DataAccess
Imports GalviNor.Core.Text

Partial Public Class DataManagerSales
    Inherits DataManagerCommon

    ''' <summary>
    ''' Returns one row per order of the company, with line totals, filtered for a voiding screen.
    ''' CustomerIds "-1", SalesPersonId -1, CustomerGroupId -1, salesProgramId -1 and isRealOrder -1
    ''' each mean no filter. A negative SaleTypeId means any sale type. A ReleasedId other than 0 or
    ''' 1 returns released and unreleased orders alike. SearchText must not be Nothing, because it
    ''' is trimmed before it is checked.
    ''' </summary>
    Public Function SearchOrdersForVoiding(ByVal CompanyId As Integer, ByVal isRealOrder As Integer, ByVal CustomerIds As String, ByVal SalesPersonId As Integer, ByVal DueDateFrom As String, ByVal DueDateTo As String, ByVal SaleTypeId As Integer, ByVal ReleasedId As Integer, ByVal OrderStructureType As DataManagerSales.OrderStructureType, ByVal SortBy As String, ByVal SortMode As String, ByVal SearchText As String, ByVal CustomerGroupId As Integer, ByVal salesProgramId As Integer) As DataTable
        Dim Sql As String = "SELECT tblOrders.AllowLastTimeChanges, tblOrders.SaleTypeId, tblOrders.OrderId, tblOrders.InvoiceId, tblOrders.CompanyId, tblOrders.CustomerId, tblOrders.PONumber, tblOrders.DueDate,tblOrders.FulfillmentDate, "

        Sql += " tblOrders.CarrierId, tblOrders.Comments, tblOrders.CutoffTime, tblOrders.SalesPerson, tblOrders.DateCreated, tblOrders.CreatedBy,"
        Sql += " tblOrders.HouseMadeNeedsCreated, tblOrders.BillOfLading, tblOrders.ShippingComments, tblOrders.PalletsShipped, tblOrders.SalesProgram, "
        Sql += " tblOrders.PalletExchange, tblOrders.Invoice, tblOrders.Freight, tblCarriers.ShortName AS Carrier, tblOrders.DeliveryDate,"
        Sql += " qryCustomers.AccountNumber, qryCustomers.Name AS Customer, qryCustomers.Address, qryCustomers.City, qryCustomers.State, qryCustomers.ZipCode, qryCustomers.GroupId, tblOrders.Released, tblSaleTypes.Name AS SaleType,"
        ' TotalAmount multiplies boxes, pack and price on each line and then sums the results. For
        ' example, lines of 10×12×0.5 and 5×10×1 give 60 + 50 = 110. ISNULL turns an order with no
        ' lines into 0, but the FullBoxes, BoxesProduced and BoxesAssigned sums stay NULL for such
        ' an order.
        Sql += " ISNULL(SUM(tblOrderLines.Boxes),0) AS TotalBoxes, ISNULL(SUM(tblOrderLines.Boxes * tblOrderLines.Pack * tblOrderLines.Price),0) AS TotalAmount,"
        Sql += " tblOrders.IsMultiStoreOrder, SUM(tblOrderLines.FullBoxes) AS TotalFullBoxes, SUM(tblOrderLines.BoxesProduced) AS BoxesProduced, SUM(tblOrderLines.BoxesAssigned) AS BoxesAssigned,  tblOrders.VoidedBy, tblOrders.IsRealOrder "
        ' Outer joins keep an order in the result even when it has no lines, or no matching
        ' customer, sale type or carrier.
        Sql += " FROM tblOrders LEFT OUTER JOIN"
        Sql += " tblOrderLines ON tblOrders.OrderId = tblOrderLines.OrderId LEFT OUTER JOIN"
        Sql += " qryCustomers ON tblOrders.CustomerId = qryCustomers.CustomerId LEFT OUTER JOIN"
        Sql += " tblSaleTypes ON tblOrders.SaleTypeId = tblSaleTypes.SaleTypeId LEFT OUTER JOIN"
        Sql += " tblCarriers ON tblOrders.CarrierId = tblCarriers.CarrierId"
        Sql += " WHERE tblOrders.CompanyId = " & CompanyId.ToString
        ' The list is pasted into an IN clause, so only digits, whitespace, commas and hyphens are
        ' accepted. "12, 15,40" passes. Any other character throws ArgumentException before the
        ' query is run.
        If CustomerIds <> "-1" AndAlso Not Regex.IsMatch(If(CustomerIds, ""), "^[\d\s,-]*$") Then Throw New ArgumentException("Invalid customer list.", "CustomerIds")
        If CustomerIds <> "-1" Then Sql += " AND tblOrders.CustomerId IN (" & CustomerIds & ")"
        If CustomerGroupId <> -1 Then Sql += " AND qryCustomers.GroupId = " & CustomerGroupId.ToString
        If salesProgramId <> -1 Then Sql += " AND tblOrders.SalesProgram = " & salesProgramId.ToString

        ' The enum's integer value is compared directly with IsMultiStoreOrder, and the All member
        ' skips this filter.
        If OrderStructureType <> DataManagerSales.OrderStructureType.All Then Sql += " AND tblOrders.IsMultiStoreOrder = " & CType(OrderStructureType, Integer).ToString
        ' The salesperson filter matches customers assigned to that salesperson, and also
        ' customers linked to the same id as a user in tblCustomersAndUsers.
        If SalesPersonId <> -1 Then
            Sql += " AND (qryCustomers.SalesPersonId = " & SalesPersonId.ToString
            Sql += " OR tblOrders.CustomerId IN (SELECT CustomerId FROM tblCustomersAndUsers WHERE UserId = " & SalesPersonId.ToString & "))"
        End If
        ' The lower due-date bound is always applied. Single quotes are doubled so the text stays
        ' inside its SQL string literal, and SQL Server converts the string to a date.
        Sql += " AND tblOrders.DueDate >= '" & Replace(DueDateFrom, "'", "''") & "'"
        If DueDateTo <> "" Then Sql += " AND tblOrders.DueDate <= '" & Replace(DueDateTo, "'", "''") & "'"
        If SaleTypeId >= 0 Then Sql += " AND tblOrders.SaleTypeId = " & SaleTypeId.ToString
        ' Only 0 and 1 add a Released condition, so any other value leaves both states in the
        ' result.
        If ReleasedId = 0 Then
            Sql += " AND tblOrders.Released = 0"
        ElseIf ReleasedId = 1 Then
            Sql += " AND tblOrders.Released = 1"
        End If
        If isRealOrder <> -1 Then Sql += " AND tblOrders.IsRealOrder = " & isRealOrder.ToString
        ' The search text is matched as a substring against PO number, creator, carrier and
        ' customer name. When it also parses as an integer, an exact InvoiceId match is tried
        ' first. "1234" adds InvoiceId = 1234 OR ahead of the LIKE terms. "PO-7" fails to parse,
        ' the exception is swallowed, and only the LIKE terms are used.
        If Not String.IsNullOrEmpty(SearchText.Trim) Then
            SearchText = Replace(SearchText.Trim, "'", "''")
            Sql += " AND ( "
            Try
                Dim n As Integer = Int32.Parse(SearchText)
                Sql += " tblOrders.InvoiceId = " & n.ToString & " OR "
            Catch ex As Exception
                ' no hace nada
            End Try
            ' The InvoiceId fragment ends in OR, so the LIKE chain follows it the same way whether
            ' or not the number was parsed.
            Sql += " tblOrders.PONumber LIKE '%" & SearchText & "%' OR "
            Sql += " tblOrders.CreatedBy LIKE '%" & SearchText & "%' OR "
            Sql += " tblCarriers.ShortName LIKE '%" & SearchText & "%' OR "
            Sql += " qryCustomers.Name LIKE '%" & SearchText & "%'"
            Sql += " ) "
        End If
        ' Every non-aggregated column in the SELECT must appear in this GROUP BY. A column added
        ' above has to be added here too, or SQL Server rejects the query.
        Sql += " GROUP BY tblOrders.AllowLastTimeChanges, tblOrders.SaleTypeId, tblOrders.OrderId, tblOrders.InvoiceId, tblOrders.CompanyId, tblOrders.CustomerId, tblOrders.PONumber,"
        Sql += " tblOrders.DueDate, tblOrders.FulfillmentDate, tblOrders.CarrierId, tblOrders.Comments, tblOrders.CutoffTime, tblOrders.SalesPerson, tblOrders.DateCreated,"
        Sql += " tblOrders.CreatedBy, tblOrders.HouseMadeNeedsCreated, tblOrders.BillOfLading, tblOrders.ShippingComments, tblOrders.SalesProgram, "
        Sql += " tblOrders.PalletsShipped, tblOrders.PalletExchange, tblOrders.Invoice, tblOrders.Freight, tblCarriers.ShortName, tblOrders.DeliveryDate,"
        Sql += " qryCustomers.AccountNumber, qryCustomers.Name, qryCustomers.GroupId, qryCustomers.Address, qryCustomers.City, qryCustomers.State, qryCustomers.ZipCode, tblOrders.Released, tblSaleTypes.Name,"
        Sql += " tblOrders.IsMultiStoreOrder,  tblOrders.VoidedBy, tblOrders.IsRealOrder"
        ' SortBy is pasted as raw text, so it is limited to word characters, dots, brackets,
        ' whitespace and commas (for example "tblOrders.DueDate, Customer"). SortMode may only be
        ' ASC, DESC or blank, in any letter case.
        If Not Regex.IsMatch(If(SortBy, ""), "^[\w\.\[\]\s,]*$") Then Throw New ArgumentException("Invalid sort column.", "SortBy")
        If Not Regex.IsMatch(If(SortMode, ""), "^\s*(ASC|DESC)?\s*$", RegexOptions.IgnoreCase) Then Throw New ArgumentException("Invalid sort mode.", "SortMode")
        Sql += " ORDER BY " & SortBy & " " & SortMode
        Return GetDataTable(Sql)
    End Function


    ''' <summary>
    ''' Works like SearchOrdersForVoiding, with three differences. It has no IsRealOrder filter. It
    ''' adds the final customer's name, address and account, plus AgreementDueDate. SearchDate
    ''' chooses which date column the DateFrom/DateTo range applies to.
    ''' </summary>
    Public Function SearchOrdersForDate(ByVal CompanyId As Integer, ByVal CustomerIds As String, ByVal SalesPersonId As Integer, ByVal DateFrom As String, ByVal DateTo As String, ByVal SaleTypeId As Integer, ByVal ReleasedId As Integer, ByVal OrderStructureType As DataManagerSales.OrderStructureType, ByVal SortBy As String, ByVal SortMode As String, ByVal SearchText As String, ByVal CustomerGroupId As Integer, ByVal salesProgramId As Integer, ByVal SearchDate As Integer) As DataTable
        Dim Sql As String = " SELECT     tblOrders.AllowLastTimeChanges, tblOrders.SaleTypeId, tblOrders.OrderId, tblOrders.InvoiceId, tblOrders.CompanyId, tblOrders.CustomerId, "
        Sql += " tblOrders.PONumber, tblOrders.DueDate, tblOrders.FulfillmentDate, tblOrders.CarrierId, tblOrders.Comments, tblOrders.CutoffTime, "
        Sql += " tblOrders.SalesPerson, tblOrders.DateCreated, tblOrders.CreatedBy, tblOrders.HouseMadeNeedsCreated, tblOrders.BillOfLading, "
        Sql += " tblOrders.ShippingComments, tblOrders.PalletsShipped, tblOrders.SalesProgram, tblOrders.PalletExchange, tblOrders.Invoice, tblOrders.Freight, "
        Sql += " tblCarriers.ShortName AS Carrier, tblOrders.DeliveryDate, qryCustomers.AccountNumber, qryCustomers.Name AS Customer, qryCustomers.Address, "
        Sql += " qryCustomers.City, qryCustomers.State, qryCustomers.ZipCode, qryCustomers.GroupId, tblOrders.Released, tblSaleTypes.Name AS SaleType, "
        Sql += " ISNULL(SUM(tblOrderLines.Boxes), 0) AS TotalBoxes, ISNULL(SUM(tblOrderLines.Boxes * tblOrderLines.Pack * tblOrderLines.Price), 0) "
        Sql += " AS TotalAmount, tblOrders.IsMultiStoreOrder, SUM(tblOrderLines.FullBoxes) AS TotalFullBoxes, SUM(tblOrderLines.BoxesProduced) "
        Sql += " AS BoxesProduced, SUM(tblOrderLines.BoxesAssigned) AS BoxesAssigned, tblOrders.VoidedBy, tblOrders.IsRealOrder, "
        Sql += " qryFinalCustomer.Name AS FinalCustomer, qryFinalCustomer.ZipCode AS FinalCustomerZipCode, qryFinalCustomer.City AS FinalCustomerCity, "
        Sql += " qryFinalCustomer.Address AS FinalCustomerAddress, qryFinalCustomer.AccountNumber AS FinalCustomerAccountNumber, tblOrders.AgreementDueDate "
        Sql += " FROM         tblOrders LEFT OUTER JOIN "
        ' qryCustomers is joined twice. The qryFinalCustomer alias follows FinalCustomerId, while
        ' the qryCustomers alias follows the ordering CustomerId. The group, salesperson and name
        ' filters below all refer to the ordering customer.
        Sql += " qryCustomers AS qryFinalCustomer ON tblOrders.FinalCustomerId = qryFinalCustomer.CustomerId LEFT OUTER JOIN "
        Sql += " tblOrderLines ON tblOrders.OrderId = tblOrderLines.OrderId LEFT OUTER JOIN "
        Sql += " qryCustomers AS qryCustomers ON tblOrders.CustomerId = qryCustomers.CustomerId LEFT OUTER JOIN "
        Sql += " tblSaleTypes ON tblOrders.SaleTypeId = tblSaleTypes.SaleTypeId LEFT OUTER JOIN "
        Sql += " tblCarriers ON tblOrders.CarrierId = tblCarriers.CarrierId "
        Sql += " WHERE tblOrders.CompanyId = " & CompanyId.ToString
        If CustomerIds <> "-1" AndAlso Not Regex.IsMatch(If(CustomerIds, ""), "^[\d\s,-]*$") Then Throw New ArgumentException("Invalid customer list.", "CustomerIds")
        If CustomerIds <> "-1" Then Sql += " AND tblOrders.CustomerId IN (" & CustomerIds & ")"
        If CustomerGroupId <> -1 Then Sql += " AND qryCustomers.GroupId = " & CustomerGroupId.ToString
        If salesProgramId <> -1 Then Sql += " AND tblOrders.SalesProgram = " & salesProgramId.ToString
        If OrderStructureType <> DataManagerSales.OrderStructureType.All Then Sql += " AND tblOrders.IsMultiStoreOrder = " & CType(OrderStructureType, Integer).ToString
        If SalesPersonId <> -1 Then
            Sql += " AND (qryCustomers.SalesPersonId = " & SalesPersonId.ToString
            Sql += " OR tblOrders.CustomerId IN (SELECT CustomerId FROM tblCustomersAndUsers WHERE UserId = " & SalesPersonId.ToString & "))"
        End If

        ' SearchDate 1 filters DueDate and 2 filters FulfillmentDate. Any other value, such as 0
        ' or 3, falls through to AgreementDueDate. The lower bound is always applied, and the
        ' upper bound only when DateTo is not empty.
        If SearchDate = 1 Then
            Sql += " AND tblOrders.DueDate >= '" & Replace(DateFrom, "'", "''") & "'"
            If DateTo <> "" Then Sql += " AND tblOrders.DueDate <= '" & Replace(DateTo, "'", "''") & "'"
        ElseIf SearchDate = 2 Then
            Sql += " AND tblOrders.FulfillmentDate >= '" & Replace(DateFrom, "'", "''") & "'"
            If DateTo <> "" Then Sql += " AND tblOrders.FulfillmentDate <= '" & Replace(DateTo, "'", "''") & "'"
        Else
            Sql += " AND tblOrders.AgreementDueDate >= '" & Replace(DateFrom, "'", "''") & "'"
            If DateTo <> "" Then Sql += " AND tblOrders.AgreementDueDate <= '" & Replace(DateTo, "'", "''") & "'"
        End If

        If SaleTypeId >= 0 Then Sql += " AND tblOrders.SaleTypeId = " & SaleTypeId.ToString
        If ReleasedId = 0 Then
            Sql += " AND tblOrders.Released = 0"
        ElseIf ReleasedId = 1 Then
            Sql += " AND tblOrders.Released = 1"
        End If
        If Not String.IsNullOrEmpty(SearchText.Trim) Then
            SearchText = Replace(SearchText.Trim, "'", "''")
            Sql += " AND ( "
            Try
                Dim n As Integer = Int32.Parse(SearchText)
                Sql += " tblOrders.InvoiceId = " & n.ToString & " OR "
            Catch ex As Exception
                ' no hace nada
            End Try
            Sql += " tblOrders.PONumber LIKE '%" & SearchText & "%' OR "
            Sql += " tblOrders.CreatedBy LIKE '%" & SearchText & "%' OR "
            Sql += " tblCarriers.ShortName LIKE '%" & SearchText & "%' OR "
            Sql += " qryCustomers.Name LIKE '%" & SearchText & "%'"
            Sql += " ) "
        End If
        ' This GROUP BY mirrors the extended SELECT, including the final customer columns and
        ' AgreementDueDate. Both lists must change together.
        Sql += " GROUP BY tblOrders.AllowLastTimeChanges, tblOrders.SaleTypeId, tblOrders.OrderId, tblOrders.InvoiceId, tblOrders.CompanyId, tblOrders.CustomerId, "
        Sql += " tblOrders.PONumber, tblOrders.DueDate, tblOrders.FulfillmentDate, tblOrders.CarrierId, tblOrders.Comments, tblOrders.CutoffTime, "
        Sql += " tblOrders.SalesPerson, tblOrders.DateCreated, tblOrders.CreatedBy, tblOrders.HouseMadeNeedsCreated, tblOrders.BillOfLading, "
        Sql += " tblOrders.ShippingComments, tblOrders.SalesProgram, tblOrders.PalletsShipped, tblOrders.PalletExchange, tblOrders.Invoice, tblOrders.Freight, "
        Sql += " tblCarriers.ShortName, tblOrders.DeliveryDate, qryCustomers.AccountNumber, qryCustomers.Name, qryCustomers.GroupId, qryCustomers.Address, "
        Sql += " qryCustomers.City, qryCustomers.State, qryCustomers.ZipCode, tblOrders.Released, tblSaleTypes.Name, tblOrders.IsMultiStoreOrder, "
        Sql += " tblOrders.VoidedBy, tblOrders.IsRealOrder, qryFinalCustomer.Name, qryFinalCustomer.ZipCode, qryFinalCustomer.City, qryFinalCustomer.Address, "
        Sql += " qryFinalCustomer.AccountNumber, tblOrders.AgreementDueDate"
        If Not Regex.IsMatch(If(SortBy, ""), "^[\w\.\[\]\s,]*$") Then Throw New ArgumentException("Invalid sort column.", "SortBy")
        If Not Regex.IsMatch(If(SortMode, ""), "^\s*(ASC|DESC)?\s*$", RegexOptions.IgnoreCase) Then Throw New ArgumentException("Invalid sort mode.", "SortMode")
        Sql += " ORDER BY " & SortBy & " " & SortMode
        Return GetDataTable(Sql)
    End Function


    ''' <summary>
    ''' Voids each listed order: it stamps DateVoided and VoidedBy, sets the boxes on its lines and
    ''' their customer allocations to 0, and writes an audit row for each change. It returns True
    ''' only after the commit. An empty list commits an empty transaction and returns True.
    ''' </summary>
    Public Function VoidOrders(ByVal OrderIds As List(Of Integer), ByVal CreatedBy As String) As Boolean
        Dim result As Boolean = False
        Dim Sql As String
        Dim cn As New SqlClient.SqlConnection(Config)
        Dim cmd As New SqlClient.SqlCommand
        Dim Tn As SqlClient.SqlTransaction = Nothing
        ' The user name is quote-doubled once here and reused in every statement below, in the
        ' VoidedBy column, in ChangedBy and in the log's NewValue.
        CreatedBy = Replace(CreatedBy, "'", "''")
        Try
            cn.Open()
            ' Attaching the transaction to the shared command puts every read and write below into
            ' one unit. A failure on any order undoes the whole batch.
            Tn = cn.BeginTransaction
            cmd.Connection = cn
            cmd.Transaction = Tn
            ' actualiza ordenes y lineas de orden
            For Each OrderId As Integer In OrderIds
                'Get data
                Sql = "SELECT LineId, Boxes, ProductCode FROM tblOrderLines WHERE OrderId = " & OrderId.ToString
                ' The lines are read before any update so that the audit rows below can record the
                ' original box counts. Reading them after the Boxes reset would log 0 as the old
                ' value.
                Dim dt As DataTable = GetDataTable(Sql, cmd)
                ' update table tblOrders
                Sql = "UPDATE tblOrders SET  DateVoided = GETDATE(), " & _
                " VoidedBy ='" & CreatedBy & "' WHERE OrderId=" & OrderId.ToString
                ' The order header keeps its row. Voiding only sets DateVoided to the server time
                ' and VoidedBy to the user.
                cmd.CommandText = Sql
                cmd.ExecuteNonQuery()
                'insert into tblOrdersAndChanges (Header)
                Sql = "INSERT INTO tblOrdersAndChanges (OrderId, ChangedBy, FieldName, OldValue, NewValue, Product," & _
                "LineId, LogDate) VALUES (" & OrderId.ToString & ",'" & CreatedBy & "','Voided By','-','" & CreatedBy & "','N/A',NULL,GETDATE())"
                ' Two header audit rows are written, "Voided By" and "Date Voided". Each has "-"
                ' as the old value, N/A as the product and no LineId.
                cmd.CommandText = Sql
                cmd.ExecuteNonQuery()
                'insert into tblOrdersAndChanges (Voided Date)
                Sql = "INSERT INTO tblOrdersAndChanges (OrderId, ChangedBy, FieldName, OldValue, NewValue, Product," & _
                "LineId, LogDate) VALUES (" & OrderId.ToString & ",'" & CreatedBy & "','Date Voided','-',GETDATE(),'N/A',NULL,GETDATE())"
                cmd.CommandText = Sql
                cmd.ExecuteNonQuery()
                ' Solo actualiza el campo Boxes; no coloca en 0 BoxesProduced ni las cajas cambiadas
                Sql = "UPDATE tblOrderLines SET Boxes = 0 WHERE OrderId =" & OrderId.ToString
                cmd.CommandText = Sql
                cmd.ExecuteNonQuery()
                'Insert into tblOrderLinesAndCustomers and tblOrdersAndChanges
                For Each Dr As DataRow In dt.Rows
                    ' For each line in the snapshot taken before the reset, the customer
                    ' allocations are also set to 0 by LineId.
                    Sql = "UPDATE tblOrderLinesAndCustomers " & _
                                " SET Boxes = 0" & _
                                " WHERE LineId = " + Dr("LineId").ToString
                    cmd.CommandText = Sql
                    cmd.ExecuteNonQuery()
                    'Insert
                    'Boxes
                    Sql = "INSERT INTO tblOrdersAndChanges (OrderId, ChangedBy, FieldName, OldValue, NewValue, Product," & _
                          "LineId, LogDate) " & _
                          "VALUES (" + OrderId.ToString & ",'" & CreatedBy & "'" & ",'Boxes','" & Dr("Boxes").ToString() & "','0','" +
                                         Replace(Dr("ProductCode").ToString(), "'", "''") & "'," + Dr("LineId").ToString + ",GETDATE())"
                    cmd.CommandText = Sql
                    cmd.ExecuteNonQuery()
                Next



            Next
            ' result is set before Commit. If Commit itself throws, the Catch block resets it to
            ' False and attempts a rollback.
            result = True
            'commit transaction
            Tn.Commit()
        Catch ex As Exception
            ' Attempt to roll back the transaction.
            If Tn IsNot Nothing Then Tn.Rollback()
            ' The exception is not rethrown, so the caller learns only that the batch failed, not
            ' why.
            result = False
        Finally
            ' The Finally block closes and disposes the connection and command on both the success
            ' path and the failure path.
            cn.Close()
            cmd.Dispose()
            cn.Dispose()
        End Try
        Return result
    End Function

End Class
