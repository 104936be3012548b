' Builds SQL text for reading orders, freight rows, order transfers and per-order mode settings,
' runs it, and returns a DataTable or fills ByRef arguments. Most filters are optional and use a
' sentinel for "no filter": -1 for integer ids, "-1" or an empty string for id lists, and an empty
' DueDateTo for an open-ended range. Comma-separated id lists always pass through IdList, which
' re-emits each element as a parsed number. Date strings are wrapped in single quotes with any
' embedded quote doubled. Sorting text is produced by OrderByClause, and SortColumns checks a sort
' expression against an allowed column-list shape.
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions

Partial Public Class DataManagerSales
    Inherits DataManagerCommon

    ''' <summary>
    ''' Returns one row per order for a company, with boxes, amount and assigned boxes summed over
    ''' the order's lines. The integer filters LocalProduction, LocalPurchasing, LocalInvoicing and
    ''' Released are tri-state: 0 or 1 adds an equality test, and any other value, such as -1, adds
    ''' nothing.
    ''' </summary>
    Public Function GetOrders(ByVal CompanyId As Integer, ByVal CustomerId As Integer, ByVal SalesPersonId As Integer, ByVal DueDateFrom As String, ByVal DueDateTo As String, ByVal LocalProduction As Integer, ByVal LocalPurchasing As Integer, ByVal LocalInvoicing As Integer, ByVal Released As Integer, ByVal SortBy As String, ByVal SortMode As String, ByVal CustomerGroupId As Integer) As DataTable
        Dim SQL As String
        SQL = "SELECT tblOrders.AllowLastTimeChanges, tblOrders.SaleTypeId, tblOrders.OrderId, tblOrders.InvoiceId, tblOrders.CompanyId, tblOrders.CustomerId, tblOrders.PONumber, tblOrders.DueDate,"
        SQL += " tblOrders.CarrierId, tblOrders.Comments, tblOrders.CutoffTime, tblOrders.SalesPerson, tblOrders.DateCreated, tblOrders.CreatedBy,"
        SQL += " tblOrders.HouseMadeNeedsCreated, tblOrders.BillOfLading, tblOrders.ShippingComments, tblOrders.PalletsShipped,"
        SQL += " tblOrders.PalletExchange, tblOrders.Invoice, tblOrders.Freight, tblCarriers.ShortName AS Carrier,"
        SQL += " qryCustomers.AccountNumber, qryCustomers.Name AS Customer, qryCustomers.Address, qryCustomers.City, qryCustomers.State, qryCustomers.ZipCode, tblOrders.Released, tblSaleTypes.Name AS SaleType,"
        ' TotalAmount multiplies each line's Boxes by Pack by Price before summing; lines of
        ' 10×12×0.5 and 5×6×1 give 60 + 30 = 90. ISNULL turns a sum over no matching lines into 0
        ' instead of NULL.
        SQL += " ISNULL(SUM(tblOrderLines.Boxes),0) AS TotalBoxes, ISNULL(SUM(tblOrderLines.Boxes * tblOrderLines.Pack * tblOrderLines.Price),0) AS TotalAmount,"
        SQL += " ISNULL(SUM(tblOrderLines.BoxesAssigned),0) AS BoxesAssigned, tblOrders.IsMultiStoreOrder, qryCustomers.CustomerGroupId, qryCustomers.CustomerGroup"
        SQL += " FROM tblOrders LEFT OUTER JOIN"
        SQL += " tblOrderLines ON tblOrders.OrderId = tblOrderLines.OrderId LEFT OUTER JOIN"
        SQL += " qryCustomers ON tblOrders.CustomerId = qryCustomers.CustomerId LEFT OUTER JOIN"
        SQL += " tblSaleTypes ON tblOrders.SaleTypeId = tblSaleTypes.SaleTypeId LEFT OUTER JOIN"
        SQL += " tblCarriers ON tblOrders.CarrierId = tblCarriers.CarrierId"
        SQL += " LEFT OUTER JOIN tblCombos ON tblOrderLines.RecipeId = tblCombos.ComboId "
        SQL += " LEFT OUTER JOIN tblComboPropertyValues ON tblCombos.ComboId = tblComboPropertyValues.ComboId "
        ' This join is INNER, and the WHERE clause below tests the combo property name and value.
        ' Together they keep only order lines whose recipe has a 'Default Manufacture' property
        ' with value '1', and drop orders with no such line. Only those lines feed the three sums.
        SQL += " INNER JOIN  tblComboProperties ON tblComboProperties.ComboPropertyId = tblComboPropertyValues.ComboPropertyId"
        SQL += " WHERE tblOrders.CompanyId = " & CompanyId.ToString
        SQL += " And tblComboProperties.Name = 'Default Manufacture'"
        SQL += " And tblComboPropertyValues.Value = '1'"
        ' CustomerId, SalesPersonId and CustomerGroupId use -1 to mean no filter; any other value
        ' is appended as a number, so it cannot change the SQL shape.
        If CustomerId <> -1 Then
            SQL += " AND tblOrders.CustomerId = " & CustomerId.ToString
        End If
        ' A sales person matches an order in two ways: the customer's own SalesPersonId equals the
        ' id, or the customer is linked to that id as a UserId in qryCustomersAndUsers. The
        ' parentheses keep the OR from escaping the surrounding AND chain.
        If SalesPersonId <> -1 Then
            SQL += " AND (qryCustomers.SalesPersonId = " & SalesPersonId.ToString
            SQL += " OR tblOrders.CustomerId IN (SELECT CustomerId FROM qryCustomersAndUsers WHERE UserId = " & SalesPersonId.ToString & "))"
        End If
        ' The lower due-date bound is always added, and the upper bound only when DueDateTo is not
        ' empty. Doubling each single quote keeps a quote in the input inside the string literal,
        ' so O'Brien is sent as 'O''Brien'.
        SQL += " AND tblOrders.DueDate >= '" & Replace(DueDateFrom, "'", "''") & "'"
        If DueDateTo <> "" Then
            SQL += " AND tblOrders.DueDate <= '" & Replace(DueDateTo, "'", "''") & "'"
        End If
        ' Each pair of branches tests the same flag for 0 and then 1. A value of 2 matches neither
        ' branch and leaves the sale types unfiltered.
        If LocalProduction = 0 Then
            SQL += " AND tblSaleTypes.LocalProduction = 0"
        ElseIf LocalProduction = 1 Then
            SQL += " AND tblSaleTypes.LocalProduction = 1"
        End If
        If LocalPurchasing = 0 Then
            SQL += " AND tblSaleTypes.LocalPurchasing = 0"
        ElseIf LocalPurchasing = 1 Then
            SQL += " AND tblSaleTypes.LocalPurchasing = 1"
        End If
        If LocalInvoicing = 0 Then
            SQL += " AND tblSaleTypes.LocalInvoicing = 0"
        ElseIf LocalInvoicing = 1 Then
            SQL += " AND tblSaleTypes.LocalInvoicing = 1"
        End If
        If Released = 0 Then
            SQL += " AND tblOrders.Released = 0"
        ElseIf Released = 1 Then
            SQL += " AND tblOrders.Released = 1"
        End If
        If CustomerGroupId <> -1 Then
            SQL += " AND qryCustomers.CustomerGroupId = " & CustomerGroupId.ToString
        End If
        ' Every non-aggregated column in the SELECT list must also appear here. Adding a column to
        ' the SELECT without adding it to this list makes SQL Server reject the query.
        SQL += " GROUP BY tblOrders.AllowLastTimeChanges, tblOrders.SaleTypeId, tblOrders.OrderId, tblOrders.InvoiceId, tblOrders.CompanyId, tblOrders.CustomerId, tblOrders.PONumber,"
        SQL += " tblOrders.DueDate, tblOrders.CarrierId, tblOrders.Comments, tblOrders.CutoffTime, tblOrders.SalesPerson, tblOrders.DateCreated,"
        SQL += " tblOrders.CreatedBy, tblOrders.HouseMadeNeedsCreated, tblOrders.BillOfLading, tblOrders.ShippingComments,"
        SQL += " tblOrders.PalletsShipped, tblOrders.PalletExchange, tblOrders.Invoice, tblOrders.Freight, tblCarriers.ShortName,"
        SQL += " qryCustomers.AccountNumber, qryCustomers.Name, qryCustomers.Address, qryCustomers.City, qryCustomers.State, qryCustomers.ZipCode, tblOrders.Released, tblSaleTypes.Name,"
        SQL += " tblOrders.IsMultiStoreOrder, qryCustomers.CustomerGroupId, qryCustomers.CustomerGroup"
        SQL += OrderByClause(SortBy, SortMode)
        Return GetDataTable(SQL)
    End Function

    ''' <summary>
    ''' Returns the orders of one company whose InvoiceId is in a comma-separated list, with the
    ''' same sums as above plus the customer's production plant and the sale type's LocalProduction
    ''' flag. All order lines count here, because there is no combo filter.
    ''' </summary>
    Public Function GetOrders(ByVal CompanyId As Integer, ByVal InvoiceIds As String, ByVal SortBy As String, ByVal SortMode As String) As DataTable
        Dim SQL As String
        SQL = "SELECT tblOrders.AllowLastTimeChanges, tblOrders.SaleTypeId, tblOrders.OrderId, tblOrders.InvoiceId, tblOrders.CompanyId, tblOrders.CustomerId, tblOrders.PONumber, tblOrders.DueDate,"
        SQL += " tblOrders.CarrierId, tblOrders.Comments, tblOrders.CutoffTime, tblOrders.SalesPerson, tblOrders.DateCreated, tblOrders.CreatedBy,"
        SQL += " tblOrders.HouseMadeNeedsCreated, tblOrders.BillOfLading, tblOrders.ShippingComments, tblOrders.PalletsShipped,"
        SQL += " tblOrders.PalletExchange, tblOrders.Invoice, tblOrders.Freight, tblCarriers.ShortName AS Carrier,"
        SQL += " qryCustomers.AccountNumber, qryCustomers.Name AS Customer, qryCustomers.Address, qryCustomers.City, qryCustomers.State, qryCustomers.ZipCode, tblOrders.Released, tblSaleTypes.Name AS SaleType,"
        SQL += " ISNULL(SUM(tblOrderLines.Boxes),0) AS TotalBoxes, ISNULL(SUM(tblOrderLines.Boxes * tblOrderLines.Pack * tblOrderLines.Price),0) AS TotalAmount,"
        SQL += " ISNULL(SUM(tblOrderLines.BoxesAssigned),0) AS BoxesAssigned, tblSaleTypes.LocalProduction, qryCustomers.ProductionPlant, qryCustomers.ProductionPlantAlias, qryCustomers.ProductionPlantId,"
        SQL += " tblOrders.IsMultiStoreOrder"
        SQL += " FROM tblOrders LEFT OUTER JOIN"
        SQL += " tblOrderLines ON tblOrders.OrderId = tblOrderLines.OrderId LEFT OUTER JOIN"
        SQL += " qryCustomers ON tblOrders.CustomerId = qryCustomers.CustomerId LEFT OUTER JOIN"
        SQL += " tblSaleTypes ON tblOrders.SaleTypeId = tblSaleTypes.SaleTypeId LEFT OUTER JOIN"
        SQL += " tblCarriers ON tblOrders.CarrierId = tblCarriers.CarrierId"
        SQL += " WHERE tblOrders.CompanyId = " & CompanyId.ToString
        ' The list is required. An empty or non-numeric InvoiceIds makes IdList throw before any
        ' SQL runs.
        SQL += " AND tblOrders.InvoiceId IN (" & IdList(InvoiceIds) & ")"
        SQL += " GROUP BY tblOrders.AllowLastTimeChanges, tblOrders.SaleTypeId, tblOrders.OrderId, tblOrders.InvoiceId, tblOrders.CompanyId, tblOrders.CustomerId, tblOrders.PONumber,"
        SQL += " tblOrders.DueDate, tblOrders.CarrierId, tblOrders.Comments, tblOrders.CutoffTime, tblOrders.SalesPerson, tblOrders.DateCreated,"
        SQL += " tblOrders.CreatedBy, tblOrders.HouseMadeNeedsCreated, tblOrders.BillOfLading, tblOrders.ShippingComments,"
        SQL += " tblOrders.PalletsShipped, tblOrders.PalletExchange, tblOrders.Invoice, tblOrders.Freight, tblCarriers.ShortName,"
        SQL += " qryCustomers.AccountNumber, qryCustomers.Name, qryCustomers.Address, qryCustomers.City, qryCustomers.State, qryCustomers.ZipCode, tblOrders.Released, tblSaleTypes.Name,"
        SQL += " tblSaleTypes.LocalProduction, qryCustomers.ProductionPlant, qryCustomers.ProductionPlantAlias, qryCustomers.ProductionPlantId,"
        SQL += " tblOrders.IsMultiStoreOrder"
        SQL += OrderByClause(SortBy, SortMode)
        Return GetDataTable(SQL)
    End Function

    ''' <summary>
    ''' Selects company orders either by invoice numbers or by a due-date range, never both. The
    ''' column list matches the invoice-only overload.
    ''' </summary>
    Public Function GetOrders(ByVal CompanyId As Integer, ByVal InvoiceIds As String, ByVal DueDateFrom As String, ByVal DueDateTo As String, ByVal SortBy As String, ByVal SortMode As String) As DataTable
        Dim SQL As String
        SQL = "SELECT tblOrders.AllowLastTimeChanges, tblOrders.SaleTypeId, tblOrders.OrderId, tblOrders.InvoiceId, tblOrders.CompanyId, tblOrders.CustomerId, tblOrders.PONumber, tblOrders.DueDate,"
        SQL += " tblOrders.CarrierId, tblOrders.Comments, tblOrders.CutoffTime, tblOrders.SalesPerson, tblOrders.DateCreated, tblOrders.CreatedBy,"
        SQL += " tblOrders.HouseMadeNeedsCreated, tblOrders.BillOfLading, tblOrders.ShippingComments, tblOrders.PalletsShipped,"
        SQL += " tblOrders.PalletExchange, tblOrders.Invoice, tblOrders.Freight, tblCarriers.ShortName AS Carrier,"
        SQL += " qryCustomers.AccountNumber, qryCustomers.Name AS Customer, qryCustomers.Address, qryCustomers.City, qryCustomers.State, qryCustomers.ZipCode, tblOrders.Released, tblSaleTypes.Name AS SaleType,"
        SQL += " ISNULL(SUM(tblOrderLines.Boxes),0) AS TotalBoxes, ISNULL(SUM(tblOrderLines.Boxes * tblOrderLines.Pack * tblOrderLines.Price),0) AS TotalAmount,"
        SQL += " ISNULL(SUM(tblOrderLines.BoxesAssigned),0) AS BoxesAssigned, tblSaleTypes.LocalProduction, qryCustomers.ProductionPlant, qryCustomers.ProductionPlantAlias, qryCustomers.ProductionPlantId,"
        SQL += " tblOrders.IsMultiStoreOrder"
        SQL += " FROM tblOrders LEFT OUTER JOIN"
        SQL += " tblOrderLines ON tblOrders.OrderId = tblOrderLines.OrderId LEFT OUTER JOIN"
        SQL += " qryCustomers ON tblOrders.CustomerId = qryCustomers.CustomerId LEFT OUTER JOIN"
        SQL += " tblSaleTypes ON tblOrders.SaleTypeId = tblSaleTypes.SaleTypeId LEFT OUTER JOIN"
        SQL += " tblCarriers ON tblOrders.CarrierId = tblCarriers.CarrierId"
        SQL += " WHERE tblOrders.CompanyId = " & CompanyId.ToString
        ' A non-empty InvoiceIds takes precedence, and both date arguments are then ignored. Only
        ' when it is empty do both date bounds apply, and then DueDateTo must be given.
        If InvoiceIds <> "" Then
            SQL += " AND tblOrders.InvoiceId IN (" & IdList(InvoiceIds) & ")"
        Else
            ' Appending " 00:00" and " 23:59" makes the range cover whole days: a DueDateFrom of D
            ' becomes 'D 00:00' and a DueDateTo of E becomes 'E 23:59'. Times after 23:59 on the
            ' last day, up to the second, fall outside the range.
            SQL += " AND tblOrders.DueDate >= '" & Replace(DueDateFrom, "'", "''") & " 00:00' AND tblOrders.DueDate <='" & Replace(DueDateTo, "'", "''") & " 23:59' "
        End If

        SQL += " GROUP BY tblOrders.AllowLastTimeChanges, tblOrders.SaleTypeId, tblOrders.OrderId, tblOrders.InvoiceId, tblOrders.CompanyId, tblOrders.CustomerId, tblOrders.PONumber,"
        SQL += " tblOrders.DueDate, tblOrders.CarrierId, tblOrders.Comments, tblOrders.CutoffTime, tblOrders.SalesPerson, tblOrders.DateCreated,"
        SQL += " tblOrders.CreatedBy, tblOrders.HouseMadeNeedsCreated, tblOrders.BillOfLading, tblOrders.ShippingComments,"
        SQL += " tblOrders.PalletsShipped, tblOrders.PalletExchange, tblOrders.Invoice, tblOrders.Freight, tblCarriers.ShortName,"
        SQL += " qryCustomers.AccountNumber, qryCustomers.Name, qryCustomers.Address, qryCustomers.City, qryCustomers.State, qryCustomers.ZipCode, tblOrders.Released, tblSaleTypes.Name,"
        SQL += " tblSaleTypes.LocalProduction, qryCustomers.ProductionPlant, qryCustomers.ProductionPlantAlias, qryCustomers.ProductionPlantId,"
        SQL += " tblOrders.IsMultiStoreOrder"
        SQL += OrderByClause(SortBy, SortMode)
        Return GetDataTable(SQL)
    End Function

    ''' <summary>
    ''' Reads released orders with their freight from the qryOrdersAndFreightsByCarrier view for one
    ''' company and a due-date window. CustomerIds and CarrierId are comma-separated lists.
    ''' SaleTypeId and CustomerGroupId use -1 to mean no filter.
    ''' </summary>
    Public Function GetOrdersAndFreight(ByVal CompanyId As Integer, ByVal CustomerGroupId As Integer, ByVal CustomerIds As String, ByVal SaleTypeId As Integer, ByVal CarrierId As String, ByVal DueDateFrom As String, ByVal DueDateTo As String, ByVal BOLPendingOnly As Boolean, ByVal ViewWarnings As Boolean, ByVal SortBy As String, ByVal SortMode As String) As DataTable
        Dim SQL As String
        SQL = "SELECT * FROM qryOrdersAndFreightsByCarrier"
        SQL += " WHERE CompanyId = " & CompanyId.ToString
        SQL += " AND DueDate >= '" & Replace(DueDateFrom, "'", "''") & " 00:00'"
        ' Only released orders are ever returned here, whatever other filters are passed.
        SQL += " AND Released = 1"
        If SaleTypeId <> -1 Then
            SQL += " AND SaleTypeId = " & SaleTypeId.ToString
        End If
        If DueDateTo <> "" Then
            SQL += " AND DueDate <= '" & Replace(DueDateTo, "'", "''") & " 23:59'"
        End If
        ' BOLPendingOnly keeps rows that have no AccountPayableId yet.
        If BOLPendingOnly Then
            SQL += " AND AccountPayableId Is NULL "
        End If
        If CustomerGroupId <> -1 Then
            SQL += " AND GroupId = " & CustomerGroupId.ToString
        End If
        ' The list sentinel is the string "-1", so "-1,5" is not treated as "all" and goes through
        ' IdList as the two ids -1 and 5. CarrierId also treats an empty string as "all", but
        ' CustomerIds does not, and an empty CustomerIds makes IdList throw.
        If CustomerIds <> "-1" Then
            SQL += " AND CustomerId IN (" & IdList(CustomerIds) & ")"
        End If
        If CarrierId <> "-1" AndAlso CarrierId <> "" Then
            SQL += " AND CarrierId IN (" & IdList(CarrierId) & ")"
        End If
        ' Rows with a NULL TotalBoxes are always excluded. ViewWarnings then narrows the result to
        ' rows whose box count or freight is exactly zero, and the parentheses keep that OR
        ' grouped.
        SQL += " AND TotalBoxes IS NOT NULL"
        If ViewWarnings Then
            SQL += " AND (TotalBoxes = 0"
            SQL += " OR Freight = 0)"
        End If
        SQL += OrderByClause(SortBy, SortMode)
        Return GetDataTable(SQL)
    End Function

    ''' <summary>
    ''' Reports whether any product order line for the recipe has both a positive Cost and a
    ''' positive Boxes. TOP 1 stops the query after the first match, so the answer depends only on
    ''' whether a row exists.
    ''' </summary>
    Public Function ProductWasBought(ByVal RecipeId As Integer) As Boolean
        Dim SQL As String
        Dim dt As DataTable
        SQL = "SELECT TOP 1 RecipeId FROM tblProductOrderLines WHERE recipeId = " & RecipeId.ToString
        SQL += " AND Cost > 0 AND Boxes > 0"
        dt = GetDataTable(SQL)
        ' A Nothing table from GetDataTable counts as "not bought", the same as an empty result.
        If Not dt Is Nothing Then
            If dt.Rows.Count > 0 Then
                Return True
            Else
                Return False
            End If
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Lists the id, invoice number and customer of each company order due today or later, ordered
    ''' by invoice number.
    ''' </summary>
    Public Function GetOrdersList(ByVal CompanyId As Integer) As DataTable
        Dim SQL As String
        ' The yyyyMMdd form with the invariant culture yields an unseparated date string that SQL
        ' Server reads the same way under any language or date-format setting. The comparison
        ' starts at midnight of today's date.
        Dim Today As String = DateTime.Today.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture)

        SQL = "SELECT OrderId, InvoiceId, CustomerId FROM tblOrders"
        SQL += " WHERE DueDate >= '" & Today & "'"
        SQL += " AND CompanyId = " & CompanyId.ToString
        SQL += " ORDER BY InvoiceId"
        Return GetDataTable(SQL)
    End Function

    ''' <summary>
    ''' Returns orders across all companies, because no CompanyId test is made. The result adds the
    ''' transfer columns RelatedOrderId, SenttoCompanyId, SentByCompanyId, DateTransferred, SentBy
    ''' and SentTo to the usual sums.
    ''' </summary>
    Public Function GetOrders(ByVal OrderIds As String, ByVal CustomerIds As String, ByVal ProductionPlantIds As String, ByVal DueDateFrom As String, ByVal DueDateTo As String) As DataTable
        Dim SQL As String
        SQL = "SELECT tblOrders.AllowLastTimeChanges, tblOrders.SaleTypeId, tblOrders.OrderId, tblOrders.InvoiceId, tblOrders.CompanyId, tblOrders.CustomerId, tblOrders.PONumber, tblOrders.DueDate,"
        SQL += " tblOrders.CarrierId, tblOrders.Comments, tblOrders.CutoffTime, tblOrders.SalesPerson, tblOrders.DateCreated, tblOrders.CreatedBy,"
        SQL += " tblOrders.HouseMadeNeedsCreated, tblOrders.BillOfLading, tblOrders.ShippingComments, tblOrders.PalletsShipped,"
        SQL += " tblOrders.PalletExchange, tblOrders.Invoice, tblOrders.Freight, tblCarriers.ShortName AS Carrier,"
        SQL += " qryCustomers.AccountNumber, qryCustomers.Name AS Customer, qryCustomers.Address, qryCustomers.City, qryCustomers.State, qryCustomers.ZipCode, tblOrders.Released, tblSaleTypes.Name AS SaleType,"
        SQL += " ISNULL(SUM(tblOrderLines.Boxes),0) AS TotalBoxes, ISNULL(SUM(tblOrderLines.Boxes * tblOrderLines.Pack * tblOrderLines.Price),0) AS TotalAmount,"
        SQL += " ISNULL(SUM(tblOrderLines.BoxesAssigned),0) AS BoxesAssigned, tblSaleTypes.LocalProduction, qryCustomers.ProductionPlant, qryCustomers.ProductionPlantAlias, qryCustomers.ProductionPlantId,"
        SQL += " tblOrders.IsMultiStoreOrder, tblOrders.RelatedOrderId, tblOrders.SenttoCompanyId, tblOrders.SentByCompanyId, tblOrders.DateTransferred , tblOrders.SentBy, tblOrders.SentTo "
        SQL += " FROM tblOrders LEFT OUTER JOIN"
        SQL += " tblOrderLines ON tblOrders.OrderId = tblOrderLines.OrderId LEFT OUTER JOIN"
        SQL += " qryCustomers ON tblOrders.CustomerId = qryCustomers.CustomerId LEFT OUTER JOIN"
        SQL += " tblSaleTypes ON tblOrders.SaleTypeId = tblSaleTypes.SaleTypeId LEFT OUTER JOIN"
        SQL += " tblCarriers ON tblOrders.CarrierId = tblCarriers.CarrierId"
        SQL += " WHERE tblOrders.InvoiceId IS NOT NULL"
        ' The OrderIds values are compared with tblOrders.InvoiceId, so callers pass invoice
        ' numbers here. An empty string skips this filter.
        If OrderIds <> "" Then
            SQL += " AND tblOrders.InvoiceId IN (" & IdList(OrderIds) & ")"
        End If
        If CustomerIds <> "-1" Then
            SQL += " AND tblOrders.CustomerId IN (" & IdList(CustomerIds) & ")"
        End If
        If ProductionPlantIds <> -1 Then
            SQL += " AND ProductionPlantId IN (" & IdList(ProductionPlantIds) & ")"
        End If
        ' The same whole-day expansion as above applies, with DueDateFrom required and DueDateTo
        ' optional.
        SQL += " AND tblOrders.DueDate >= '" & Replace(DueDateFrom, "'", "''") & " 00:00' "
        If DueDateTo <> "" Then
            SQL += "  AND tblOrders.DueDate <='" & Replace(DueDateTo, "'", "''") & " 23:59' "
        End If

        SQL += " GROUP BY tblOrders.AllowLastTimeChanges, tblOrders.SaleTypeId, tblOrders.OrderId, tblOrders.InvoiceId, tblOrders.CompanyId, tblOrders.CustomerId, tblOrders.PONumber,"
        SQL += " tblOrders.DueDate, tblOrders.CarrierId, tblOrders.Comments, tblOrders.CutoffTime, tblOrders.SalesPerson, tblOrders.DateCreated,"
        SQL += " tblOrders.CreatedBy, tblOrders.HouseMadeNeedsCreated, tblOrders.BillOfLading, tblOrders.ShippingComments,"
        SQL += " tblOrders.PalletsShipped, tblOrders.PalletExchange, tblOrders.Invoice, tblOrders.Freight, tblCarriers.ShortName,"
        SQL += " qryCustomers.AccountNumber, qryCustomers.Name, qryCustomers.Address, qryCustomers.City, qryCustomers.State, qryCustomers.ZipCode, tblOrders.Released, tblSaleTypes.Name,"
        SQL += " tblSaleTypes.LocalProduction, qryCustomers.ProductionPlant, qryCustomers.ProductionPlantAlias, qryCustomers.ProductionPlantId,"
        SQL += " tblOrders.IsMultiStoreOrder, tblOrders.RelatedOrderId, tblOrders.SenttoCompanyId, tblOrders.SentByCompanyId, tblOrders.DateTransferred , tblOrders.SentBy, tblOrders.SentTo "

        ' The query has no ORDER BY, so the row order is whatever SQL Server returns.
        Return GetDataTable(SQL)
    End Function

    ''' <summary>
    ''' Same filters as the previous overload, but restricted to orders that carry a RelatedOrderId.
    ''' Also returns Delivery, the rack counts and a sum of ExternalBoxesProduced over the lines.
    ''' </summary>
    Public Function GetOrdersTransferred(ByVal OrderIds As String, ByVal CustomerIds As String, ByVal ProductionPlantIds As String, ByVal DueDateFrom As String, ByVal DueDateTo As String) As DataTable
        Dim SQL As String
        SQL = "SELECT tblOrders.AllowLastTimeChanges, tblOrders.SaleTypeId, tblOrders.OrderId, tblOrders.InvoiceId, tblOrders.CompanyId, tblOrders.CustomerId, tblOrders.PONumber, tblOrders.DueDate,"
        SQL += " tblOrders.CarrierId, tblOrders.Comments, tblOrders.CutoffTime, tblOrders.SalesPerson, tblOrders.DateCreated, tblOrders.CreatedBy,"
        SQL += " tblOrders.HouseMadeNeedsCreated, tblOrders.BillOfLading, tblOrders.ShippingComments, tblOrders.PalletsShipped,"
        SQL += " tblOrders.PalletExchange, tblOrders.Invoice, tblOrders.Freight, tblCarriers.ShortName AS Carrier, tblOrders.Delivery, "
        SQL += " tblOrders.RacksShipped, tblOrders.RacksExchange, "
        SQL += " qryCustomers.AccountNumber, qryCustomers.Name AS Customer, qryCustomers.Address, qryCustomers.City, qryCustomers.State, qryCustomers.ZipCode, tblOrders.Released, tblSaleTypes.Name AS SaleType,"
        SQL += " ISNULL(SUM(tblOrderLines.Boxes),0) AS TotalBoxes, ISNULL(SUM(tblOrderLines.Boxes * tblOrderLines.Pack * tblOrderLines.Price),0) AS TotalAmount,"
        SQL += " ISNULL(SUM(tblOrderLines.ExternalBoxesProduced),0) AS TotalExternalBoxesShipped,ISNULL(SUM(tblOrderLines.ExternalBoxesProduced),0) AS TotalExternalBoxesProduced,"
        SQL += " ISNULL(SUM(tblOrderLines.BoxesAssigned),0) AS BoxesAssigned, tblSaleTypes.LocalProduction, qryCustomers.ProductionPlant, qryCustomers.ProductionPlantAlias, qryCustomers.ProductionPlantId,"
        SQL += " tblOrders.IsMultiStoreOrder, tblOrders.RelatedOrderId, tblOrders.SenttoCompanyId, tblOrders.SentByCompanyId, tblOrders.DateTransferred , tblOrders.SentBy, tblOrders.SentTo "
        SQL += " FROM tblOrders LEFT OUTER JOIN"
        SQL += " tblOrderLines ON tblOrders.OrderId = tblOrderLines.OrderId LEFT OUTER JOIN"
        SQL += " qryCustomers ON tblOrders.CustomerId = qryCustomers.CustomerId LEFT OUTER JOIN"
        SQL += " tblSaleTypes ON tblOrders.SaleTypeId = tblSaleTypes.SaleTypeId LEFT OUTER JOIN"
        SQL += " tblCarriers ON tblOrders.CarrierId = tblCarriers.CarrierId"
        SQL += " WHERE tblOrders.RelatedOrderId IS NOT NULL "
        If OrderIds <> "" Then
            SQL += " AND tblOrders.InvoiceId IN (" & IdList(OrderIds) & ")"
        End If
        If CustomerIds <> "-1" Then
            SQL += " AND tblOrders.CustomerId IN (" & IdList(CustomerIds) & ")"
        End If
        If ProductionPlantIds <> -1 Then
            SQL += " AND ProductionPlantId IN (" & IdList(ProductionPlantIds) & ")"
        End If
        SQL += " AND tblOrders.DueDate >= '" & Replace(DueDateFrom, "'", "''") & " 00:00' "
        If DueDateTo <> "" Then
            SQL += "  AND tblOrders.DueDate <='" & Replace(DueDateTo, "'", "''") & " 23:59' "
        End If

        ' Delivery, RacksShipped and RacksExchange are selected without aggregation, so they are
        ' repeated at the end of this list.
        SQL += " GROUP BY tblOrders.AllowLastTimeChanges, tblOrders.SaleTypeId, tblOrders.OrderId, tblOrders.InvoiceId, tblOrders.CompanyId, tblOrders.CustomerId, tblOrders.PONumber,"
        SQL += " tblOrders.DueDate, tblOrders.CarrierId, tblOrders.Comments, tblOrders.CutoffTime, tblOrders.SalesPerson, tblOrders.DateCreated,"
        SQL += " tblOrders.CreatedBy, tblOrders.HouseMadeNeedsCreated, tblOrders.BillOfLading, tblOrders.ShippingComments,"
        SQL += " tblOrders.PalletsShipped, tblOrders.PalletExchange, tblOrders.Invoice, tblOrders.Freight, tblCarriers.ShortName,"
        SQL += " qryCustomers.AccountNumber, qryCustomers.Name, qryCustomers.Address, qryCustomers.City, qryCustomers.State, qryCustomers.ZipCode, tblOrders.Released, tblSaleTypes.Name,"
        SQL += " tblSaleTypes.LocalProduction, qryCustomers.ProductionPlant, qryCustomers.ProductionPlantAlias, qryCustomers.ProductionPlantId,"
        SQL += " tblOrders.IsMultiStoreOrder, tblOrders.RelatedOrderId, tblOrders.SenttoCompanyId, tblOrders.SentByCompanyId, tblOrders.DateTransferred , tblOrders.SentBy, tblOrders.SentTo, tblOrders.Delivery, "
        SQL += " tblOrders.RacksShipped, tblOrders.RacksExchange "

        Return GetDataTable(SQL)
    End Function


    ''' <summary>
    ''' Finds the orders that point back to RelatedOrderId and were sent by the given company. The
    ''' result can hold zero, one or several rows.
    ''' </summary>
    Public Function GetOrderByRelatedOrderId(ByVal RelatedOrderId As Integer, ByVal SentByCompanyId As Integer) As DataTable
        Dim Query As String
        Query = " SELECT * FROM tblOrders WHERE RelatedOrderId = " & RelatedOrderId.ToString
        Query += " AND SentByCompanyId = " & SentByCompanyId.ToString
        Return GetDataTable(Query)
    End Function

    ''' <summary>
    ''' Reads the shipping, invoicing and label-printing modes of one order and returns them through
    ''' the ByRef arguments. The order must exist, because the result of Read is not checked. With
    ''' no matching row, reading the columns throws and the arguments keep their previous values.
    ''' </summary>
    Public Sub GetOrderModes(ByVal OrderId As Integer, ByRef ShippingMode As Enums.ShippingMode, ByRef InvoicingMode As Enums.InvoicingMode, ByRef LabelPrintingMode As Enums.LabelPrintingMode)

        Dim conn As New SqlConnection(connectionString)
        Dim cmd As New SqlCommand
        Dim dr As SqlDataReader = Nothing

        Try
            conn.Open()
            cmd.Connection = conn
            cmd.CommandText = "SELECT * FROM tblOrders WHERE OrderId = " & OrderId.ToString
            ' CloseConnection ties the connection's lifetime to the reader, so closing the reader
            ' in Finally also closes the connection.
            dr = cmd.ExecuteReader(System.Data.CommandBehavior.CloseConnection)

            dr.Read()
            ' Each column value is cast straight to its enum. A NULL or non-numeric column value
            ' therefore raises an InvalidCastException.
            ShippingMode = CType(dr("ShippingMode"), Enums.ShippingMode)
            InvoicingMode = CType(dr("InvoicingMode"), Enums.InvoicingMode)
            LabelPrintingMode = CType(dr("LabelPrintingMode"), Enums.LabelPrintingMode)


        Catch ex As Exception
            Throw ex
        Finally
            ' The reader is closed only if it was created and is still open. The explicit Close
            ' and Dispose calls on the connection and command then release them even when the
            ' query failed before the reader existed.
            If Not (dr Is Nothing) Then
                If Not dr.IsClosed Then
                    dr.Close()
                    dr.Dispose()
                End If
            End If

            conn.Close()
            cmd.Dispose()
            conn.Dispose()
        End Try

    End Sub


    ''' <summary>
    ''' Same as GetOrderModes, but finds the order through one of its lines. If the subquery matches
    ''' more than one order, only the first row read sets the modes.
    ''' </summary>
    Public Sub GetOrderModesByLineId(ByVal LineId As Integer, ByRef ShippingMode As Enums.ShippingMode, ByRef InvoicingMode As Enums.InvoicingMode, ByRef LabelPrintingMode As Enums.LabelPrintingMode)

        Dim conn As New SqlConnection(connectionString)
        Dim cmd As New SqlCommand
        Dim dr As SqlDataReader = Nothing

        Try
            conn.Open()
            cmd.Connection = conn
            cmd.CommandText = "SELECT * FROM tblOrders WHERE OrderId IN (SELECT OrderId FROM tblOrderLines WHERE LineId = " & LineId.ToString & ")"
            dr = cmd.ExecuteReader(System.Data.CommandBehavior.CloseConnection)

            dr.Read()
            ShippingMode = CType(dr("ShippingMode"), Enums.ShippingMode)
            InvoicingMode = CType(dr("InvoicingMode"), Enums.InvoicingMode)
            LabelPrintingMode = CType(dr("LabelPrintingMode"), Enums.LabelPrintingMode)


        Catch ex As Exception
            Throw ex
        Finally
            If Not (dr Is Nothing) Then
                If Not dr.IsClosed Then
                    dr.Close()
                    dr.Dispose()
                End If
            End If

            conn.Close()
            cmd.Dispose()
            conn.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Normalizes a comma-separated id list by parsing each trimmed element as a Long and joining
    ''' the results, so " 12, 7 ,003" becomes "12,7,3". An empty string, an empty element as in
    ''' "1,,2", or a non-numeric element throws FormatException. A value beyond the Long range
    ''' throws OverflowException. Either exception stops the query from being built.
    ''' </summary>
    Private Shared Function IdList(ByVal Ids As String) As String
        Dim Parts As String() = Ids.Split(","c)
        For i As Integer = 0 To Parts.Length - 1
            Parts(i) = Long.Parse(Parts(i).Trim()).ToString()
        Next
        Return String.Join(",", Parts)
    End Function

    ''' <summary>
    ''' Accepts a sort expression only if it is a comma-separated list of column names. Each name
    ''' may be dotted and may be followed by ASC or DESC. The text is returned unchanged, and
    ''' anything else throws ArgumentException.
    ''' </summary>
    Private Shared Function SortColumns(ByVal SortBy As String) As String
        ' A name is either a bracketed identifier with no closing bracket inside, or a letter or
        ' underscore followed by letters, digits or underscores. So [Due Date] and
        ' tblOrders.DueDate pass, while a name starting with a digit does not.
        Dim Name As String = "(\[[^\]]+\]|[A-Za-z_][A-Za-z0-9_]*)"
        Dim Item As String = Name & "(\." & Name & ")*(\s+(ASC|DESC))?"
        ' The ^ and $ anchors force the whole string to match, so "DueDate DESC, Customer" passes
        ' while "DueDate + 1" or a trailing semicolon fails. IgnoreCase also lets asc and desc
        ' through.
        If Not Regex.IsMatch(SortBy, "^\s*" & Item & "(\s*,\s*" & Item & ")*\s*$", RegexOptions.IgnoreCase) Then
            Throw New ArgumentException("Invalid sort column.", "SortBy")
        End If
        Return SortBy
    End Function


End Class
