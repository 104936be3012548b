' Builds and runs the two order-search queries of the sales data manager as SQL text, one row per
' order with box and amount totals summed over its order lines. SearchOrders and NewSearchOrders
' each start from a fixed SELECT with joins, append one AND condition for each filter argument
' that is not at its "no filter" value (mostly -1, "-1" or empty), and close with a GROUP BY and
' an ORDER BY. Both rely on the two shared helpers below to reduce caller text for id lists and
' sort clauses to a fixed form. Date column names go through SqlColumnName, and the finished text
' is handed to GetDataTable, whose table is returned.
Imports JalriNo.Enums
Imports JalriNo.BusinessEntities
Imports System.Data.SqlClient
Imports Newtonsoft.Json
Imports JalriNo.Edi.BusinessEntities
Imports JalriNo.SupplyChain.BusinessEntities
Imports System.Text
Imports GenCode128
Imports JalriNo.General.BusinessEntities
Imports System.Text.RegularExpressions
Imports JalriNo.SupplyChain.DataAccess
Imports Newtonsoft
Imports JalriNo.General.DataAccess
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Inventory.BusinessEntities
Imports JalriNo.Integration.Core
Imports JalriNo.Edi.DataAccess
Imports JalriNo.Common.DataAccess
Imports JalriNo.Flowers.DataAccess
Imports JalriNo.GS1.Controller
Imports JalriNo.Products.DataAccess
Imports JalriNo.Products.BusinessEntities
Imports JalriNo.Tools
Imports JalriNo.DataAccess

Partial Public Class DataManagerSales
    Inherits DataManagerCommon

    ''' <summary>
    ''' Turns a comma-separated id list into a normalized list by parsing each item as a Long with
    ''' the invariant culture and writing it back, so " 12, 7" becomes "12,7". Any item that is not
    ''' an integer, including an empty item from "" or a trailing comma, makes Long.Parse throw
    ''' instead of returning text.
    ''' </summary>
    Private Shared Function SqlIdList(ByVal ids As String) As String
        Dim parts As String() = If(ids, "").Split(","c)
        For i As Integer = 0 To parts.Length - 1
            parts(i) = Long.Parse(parts(i).Trim(), Globalization.CultureInfo.InvariantCulture).ToString(Globalization.CultureInfo.InvariantCulture)
        Next
        Return String.Join(",", parts)
    End Function

    ''' <summary>
    ''' Builds the text placed after ORDER BY, so " ORDER BY " plus ("tblOrders.DueDate", "desc")
    ''' yields "tblOrders.DueDate desc".
    ''' </summary>
    Private Shared Function SqlOrderBy(ByVal sortBy As String, ByVal sortMode As String) As String
        ' The sort expression may hold only word characters, dots, square brackets, commas and
        ' spaces, which allows "tblOrders.DueDate, [Customer]"; a null or non-matching value
        ' throws ArgumentException.
        If sortBy Is Nothing OrElse Not Regex.IsMatch(sortBy, "\A[\w\.\[\], ]+\z") Then
            Throw New ArgumentException("Invalid sort expression.", "SortBy")
        End If
        ' A null direction is accepted; otherwise it must be blank or ASC/DESC in any case with
        ' optional surrounding whitespace.
        If sortMode IsNot Nothing AndAlso Not Regex.IsMatch(sortMode, "\A\s*(?i:ASC|DESC)?\s*\z") Then
            Throw New ArgumentException("Invalid sort direction.", "SortMode")
        End If
        Return sortBy & " " & sortMode
    End Function

    ''' <summary>
    ''' Older order search: -1 for CustomerIds ("-1"), CustomerGroupId, salesProgramId and
    ''' SalesPersonId means no filter, SaleTypeId filters only when it is zero or more, ReleasedId
    ''' filters only for 0 or 1, and GroupId 2 widens the salesperson filter. Results are ordered by
    ''' SortBy/SortMode.
    ''' </summary>
    Public Function SearchOrders(ByVal CompanyId As Integer, ByVal CustomerIds As String, ByVal SalesPersonId As Integer,
                                      ByVal DateColumn As String, ByVal DateFrom As String, ByVal DateTo As String,
                                      ByVal SaleTypeId As Integer, ByVal ReleasedId As Integer, ByVal OrderStructureType As OrderStructureType,
                                      ByVal SortBy As String, ByVal SortMode As String, ByVal SearchText As String, ByVal CustomerGroupId As Integer, ByVal salesProgramId As Integer, Optional ByVal GroupId As Integer = -1) As DataTable
        Dim sb As StringBuilder = New StringBuilder("")
        sb.Append("SELECT tblOrders.AllowLastTimeChanges, tblOrders.SaleTypeId, tblOrders.OrderId, tblOrders.InvoiceId, tblOrders.CompanyId, tblOrders.CustomerId, ")
        sb.Append(" tblOrders.PONumber, tblOrders.DueDate, tblOrders.FulfillmentDate, tblOrders.CarrierId, tblOrders.Comments, tblOrders.CutoffTime, ")
        sb.Append(" tblOrders.SalesPerson, tblOrders.DateCreated, tblOrders.CreatedBy, tblOrders.HouseMadeNeedsCreated, tblOrders.BillOfLading, ")
        sb.Append(" tblOrders.ShippingComments, tblOrders.PalletsShipped, tblOrders.SalesProgram, tblOrders.PalletExchange, tblOrders.Invoice, tblOrders.Freight, ")
        sb.Append(" tblCarriers.ShortName AS Carrier, tblOrders.DeliveryDate, qryCustomers_1.AccountNumber, qryCustomers_1.Name AS Customer, ")
        sb.Append(" qryCustomers_1.Address, qryCustomers_1.City, qryCustomers_1.State, qryCustomers_1.ZipCode, qryCustomers_1.GroupId, tblOrders.Released, ")
        ' The totals are aggregates over the left-joined order lines; ISNULL turns an order
        ' without lines into 0 boxes and 0 amount, while TotalFullBoxes has no ISNULL and stays
        ' NULL for such orders.
        sb.Append(" tblSaleTypes.Name AS SaleType, ISNULL(SUM(tblOrderLines.Boxes), 0) AS TotalBoxes, ")
        sb.Append(" ISNULL(SUM(tblOrderLines.Boxes * tblOrderLines.Pack * tblOrderLines.Price), 0) AS TotalAmount, tblOrders.IsMultiStoreOrder, ")
        sb.Append(" SUM(tblOrderLines.FullBoxes) AS TotalFullBoxes, tblOrders.FinalCustomerId, qryCustomers.Name AS FinalCustomer,tblOrders.OrderReference,tblOrders.IsMaster, tblOrders.IsRealOrder, Outputs.OutputId, tblOrders.isAnnuled ")
        sb.Append(" FROM tblOrders LEFT OUTER JOIN")
        sb.Append(" qryCustomers ON tblOrders.FinalCustomerId = qryCustomers.CustomerId LEFT OUTER JOIN")
        sb.Append(" tblOrderLines On tblOrders.OrderId = tblOrderLines.OrderId LEFT OUTER JOIN")
        sb.Append(" qryCustomers As qryCustomers_1 On tblOrders.CustomerId = qryCustomers_1.CustomerId LEFT OUTER JOIN")
        sb.Append(" tblSaleTypes On tblOrders.SaleTypeId = tblSaleTypes.SaleTypeId LEFT OUTER JOIN")
        sb.Append(" tblCarriers On tblOrders.CarrierId = tblCarriers.CarrierId")
        ' Harvest outputs are joined only when their OutputType is 1 or NULL, since ISNULL treats
        ' a missing type as 1.
        sb.Append(" LEFT OUTER JOIN tblFarmHarvestOutputs As Outputs On tblOrders.OrderId = Outputs.OrderId And ISNULL(Outputs.OutputType, 1) = 1 ")
        ' The company filter is always present, so every later condition can start with AND.
        sb.Append(" WHERE tblOrders.CompanyId = " & CompanyId.ToString)
        If CustomerIds <> "-1" Then
            sb.Append(" And tblOrders.CustomerId In (" & SqlIdList(CustomerIds) & ")")
        End If
        If CustomerGroupId <> -1 Then
            sb.Append(" And qryCustomers_1.GroupId = " & CustomerGroupId.ToString() & "")
        End If
        If salesProgramId <> -1 Then
            sb.Append(" And tblOrders.SalesProgram = " & salesProgramId.ToString() & "")
        End If
        '--- Mode Column ---
        If OrderStructureType <> OrderStructureType.All Then
            ' The enum value is written as its integer; this assumes the non-All members map to
            ' the 0/1 values stored in IsMultiStoreOrder.
            sb.Append(" And tblOrders.IsMultiStoreOrder = " & CInt(OrderStructureType).ToString)
        End If

        'Primary Sales person
        If SalesPersonId <> -1 Then
            ' With GroupId 2 an order also matches when the user is linked to its customer or to
            ' its final customer through tblCustomersAndUsers; the outer parentheses keep the ORs
            ' from escaping the AND chain.
            If GroupId = 2 Then
                'Secondary Sales person extra condition
                sb.Append(" And (qryCustomers_1.SalesPersonId = " & SalesPersonId.ToString)
                sb.Append(" Or  tblOrders.CustomerId In (Select CustomerId " &
                      "FROM tblCustomersAndUsers WHERE UserId = " & SalesPersonId.ToString & ") " &
                      "Or tblOrders.FinalCustomerId In (Select CustomerId " &
                      "FROM tblCustomersAndUsers WHERE UserId = " & SalesPersonId.ToString & "))")
            Else
                'Salesperson normal condition
                sb.Append(" And qryCustomers_1.SalesPersonId = " & SalesPersonId.ToString)
            End If
        End If

        '----DateColum----
        'Orders FromDate
        sb.Append(" And tblOrders." & SqlColumnName(DateColumn) & " >= '" & If(DateFrom, "").Replace("'", "''") & "'")
        'Orders ToDate
        If DateTo <> "" Then
            ' The lower date bound is always appended, while the upper bound is added only for a
            ' non-empty DateTo; single quotes are doubled so the value stays inside the SQL string
            ' literal.
            sb.Append(" AND tblOrders." & SqlColumnName(DateColumn) & " <= '" & DateTo.Replace("'", "''") & "'")
        End If
        'Order Type
        If SaleTypeId >= 0 Then
            ' SaleTypeId here filters on tblOrders.SaleTypeId, unlike NewSearchOrders where the
            ' same argument filters PrebookType.
            sb.Append(" AND tblOrders.SaleTypeId = " & SaleTypeId.ToString)
        End If
        'Release
        If ReleasedId = 0 Then
            ' ReleasedId 0 keeps only unreleased orders and 1 only released ones; any other value,
            ' such as -1, adds no release condition.
            sb.Append(" AND tblOrders.Released = 0")
        ElseIf ReleasedId = 1 Then
            sb.Append(" AND tblOrders.Released = 1")
        End If
        'Search
        If Not String.IsNullOrEmpty(SearchText.Trim) Then
            ' The trimmed text with quotes doubled is reused in every LIKE below.
            SearchText = SearchText.Trim().Replace("'", "''")
            sb.Append(" AND ( ")
            Try
                ' Only text that parses as an Integer adds the InvoiceId match; for "4512" the
                ' group begins with InvoiceId = 4512 OR, while for "ABC" the parse throws, the
                ' empty Catch skips it, and the group holds only the LIKE conditions.
                Dim num As Integer = Integer.Parse(SearchText)
                sb.Append(" tblOrders.InvoiceId = " & num.ToString & " OR ")
            Catch ex As Exception

            End Try
            ' Each LIKE wraps the text in % so it matches anywhere in the PO number, creator,
            ' order reference, carrier short name, customer name or final customer name.
            sb.Append(" tblOrders.PONumber LIKE '%" & SearchText & "%' OR ")
            sb.Append(" tblOrders.CreatedBy LIKE '%" & SearchText & "%' OR ")
            sb.Append(" tblOrders.OrderReference LIKE '%" & SearchText & "%' OR ")
            sb.Append(" tblCarriers.ShortName LIKE '%" & SearchText & "%' OR ")
            sb.Append(" qryCustomers_1.Name LIKE '%" & SearchText & "%' OR")
            sb.Append(" qryCustomers.Name LIKE '%" & SearchText & "%'")
            sb.Append(" ) ")
        End If
        ' The GROUP BY must list every non-aggregated column of the SELECT; adding a column to the
        ' SELECT without adding it here makes the query fail.
        sb.Append(" GROUP BY tblOrders.AllowLastTimeChanges, tblOrders.SaleTypeId, tblOrders.OrderId, tblOrders.InvoiceId, tblOrders.CompanyId, tblOrders.CustomerId, ")
        sb.Append(" tblOrders.PONumber, tblOrders.DueDate, tblOrders.FulfillmentDate, tblOrders.CarrierId, tblOrders.Comments, tblOrders.CutoffTime, ")
        sb.Append(" tblOrders.SalesPerson, tblOrders.DateCreated, tblOrders.CreatedBy, tblOrders.HouseMadeNeedsCreated, tblOrders.BillOfLading, ")
        sb.Append(" tblOrders.ShippingComments, tblOrders.SalesProgram, tblOrders.PalletsShipped, tblOrders.PalletExchange, tblOrders.Invoice, tblOrders.Freight, ")
        sb.Append(" tblCarriers.ShortName, tblOrders.DeliveryDate, qryCustomers_1.AccountNumber, qryCustomers_1.Name, qryCustomers_1.GroupId, ")
        sb.Append(" qryCustomers_1.Address, qryCustomers_1.City, qryCustomers_1.State, qryCustomers_1.ZipCode, tblOrders.Released, tblSaleTypes.Name, ")
        sb.Append(" tblOrders.IsMultiStoreOrder, tblOrders.FinalCustomerId, qryCustomers.Name,tblOrders.OrderReference,tblOrders.IsMaster, tblOrders.IsRealOrder, Outputs.OutputId, tblOrders.isAnnuled ")
        sb.Append(" ORDER BY " & SqlOrderBy(SortBy, SortMode))

        ' The finished text is run by GetDataTable and its table is the result.
        Return GetDataTable(sb.ToString)
    End Function
    ''' <summary>
    ''' Newer order search with more filters: CarrierId, SaleTypeId (matched to PrebookType),
    ''' OrderBehavior (matched to sale type) and the id arguments use -1 or "-1" for no filter, Tags
    ''' and References add substring matches, ShippinDay and WeekDay must be integer text when not
    ''' empty, and OrderStatuses picks status flags. CompanyTypeId changes how SearchText is
    ''' matched.
    ''' </summary>
    Public Function NewSearchOrders(
                                        ByVal CompanyId As Integer, ByVal CustomerIds As String, ByVal SalesPersonId As Integer, ByVal CarrierId As Integer,
                                      ByVal DateColumn As String, ByVal DateFrom As String, ByVal DateTo As String,
                                      ByVal SaleTypeId As Integer, ByVal LocationId As String, ByVal Tags As String, ByVal References As String, ByVal ShippinDay As String,
                                      ByVal WeekDay As String, ByVal OrderStatuses As List(Of String),
                                      ByVal SortBy As String, ByVal SortMode As String, ByVal SearchText As String, ByVal CustomerGroupId As Integer, ByVal salesProgramId As Integer, ByVal OrderStructureType As OrderStructureType, ByVal CompanyTypeId As Integer, Optional ByVal GroupId As Integer = -1, Optional ByVal OrderBehavior As Integer = -1) As DataTable

        Dim clausulaSQL As String = "SELECT tblOrders.AllowLastTimeChanges, tblOrders.PrebookType, tblOrders.OrderId, tblOrders.Consecutive, tblOrders.InvoiceId, tblOrders.CompanyId, tblOrders.CustomerId, "
        clausulaSQL &= " tblOrders.PONumber, tblOrders.DueDate, tblOrders.FulfillmentDate, tblOrders.CarrierId, tblOrders.Comments, tblOrders.CutoffTime, tblOrders.StartDate, tblOrders.EndDate, "
        clausulaSQL &= " tblOrders.SalesPerson, tblOrders.DateCreated, tblOrders.CreatedBy, tblOrders.HouseMadeNeedsCreated, tblOrders.BillOfLading, "
        clausulaSQL &= " tblOrders.ShippingComments, tblOrders.PalletsShipped, tblOrders.SalesProgram, tblOrders.PalletExchange, tblOrders.Invoice, tblOrders.Freight, "
        clausulaSQL &= " tblCarriers.ShortName AS Carrier, tblOrders.DeliveryDate, qryCustomers_1.AccountNumber, qryCustomers_1.Name AS Customer, "
        clausulaSQL &= " qryCustomers_1.Address, qryCustomers_1.City, qryCustomers_1.State, qryCustomers_1.ZipCode, qryCustomers_1.GroupId, tblOrders.Released, "
        clausulaSQL &= " ISNULL(SUM(tblOrderLines.Boxes), 0) AS TotalBoxes, "
        clausulaSQL &= " ISNULL(SUM(tblOrderLines.Boxes * tblOrderLines.Pack * tblOrderLines.Price), 0) AS TotalAmount, tblOrders.IsMultiStoreOrder, "
        clausulaSQL &= " SUM(tblOrderLines.FullBoxes) AS TotalFullBoxes, tblOrders.FinalCustomerId, qryCustomers.Name AS FinalCustomer,tblOrders.OrderReference,tblOrders.IsMaster, tblOrders.IsRealOrder, "
        ' isAnnuled is returned as a 0/1 flag telling only whether the column has a value.
        clausulaSQL &= " CASE WHEN tblOrders.isAnnuled IS NULL THEN 0 ELSE 1 END AS isAnnuled"
        clausulaSQL &= " ,tblOrders.CreationUTCDate, tblOrders.ModificationUTCDate,tblOrdersPrinted.PrintedDate"
        ' isNewModification is 1 when the order was changed after it was created.
        clausulaSQL &= " ,CASE WHEN  tblOrders.ModificationUTCDate > tblOrders.CreationUTCDate THEN 1  ELSE 0 END  isNewModification"
        ' When the order has no printed row, PrintedDate is NULL, the comparison is not true and
        ' the flag falls to 0.
        clausulaSQL &= " ,CASE WHEN  tblOrders.ModificationUTCDate > tblOrdersPrinted.PrintedDate THEN 1  ELSE 0 END  isNewModificationNotPrinted"
        clausulaSQL &= " FROM tblOrders LEFT OUTER JOIN"
        clausulaSQL &= " qryCustomers ON tblOrders.FinalCustomerId = qryCustomers.CustomerId LEFT OUTER JOIN"
        clausulaSQL &= " tblOrderLines ON tblOrders.OrderId = tblOrderLines.OrderId LEFT OUTER JOIN"
        clausulaSQL &= " qryCustomers AS qryCustomers_1 ON tblOrders.CustomerId = qryCustomers_1.CustomerId LEFT OUTER JOIN"
        clausulaSQL &= " tblPrebookTypes ON tblOrders.PrebookType = tblPrebookTypes.PrebookTypeId LEFT OUTER JOIN"
        clausulaSQL &= " tblCarriers ON tblOrders.CarrierId = tblCarriers.CarrierId"
        clausulaSQL &= " LEFT OUTER JOIN tblSaleTypes ON tblOrders.SaleTypeId = tblSaleTypes.SaleTypeId "
        clausulaSQL &= " LEFT OUTER JOIN tblOrdersPrinted ON tblOrders.OrderId=tblOrdersPrinted.OrderId "
        ' The company filter is always present, so every later condition can start with AND.
        clausulaSQL &= " WHERE tblOrders.CompanyId = " & CompanyId.ToString

        If Not String.IsNullOrEmpty(SearchText.Trim) Then
            SearchText = SearchText.Trim.Replace("'", "''")
            ' For this company type the search is exact: a reference lookup or an order id lookup,
            ' never the LIKE matching of the other branch.
            If (CompanyTypeId = CompanyType.Comercializadora) Then
                ' The trim check above leaves at least one character, so taking the first
                ' character is always possible.
                Dim orderReferencePreFix As String = SearchText.Substring(0, 1)
                If (orderReferencePreFix = "P" Or orderReferencePreFix = "p" Or
                    orderReferencePreFix = "o" Or orderReferencePreFix = "O" Or
                    orderReferencePreFix = "s" Or orderReferencePreFix = "S") Then
                    ' Text starting with P, O or S in either case is compared whole to
                    ' OrderReference, so "p1203" matches only that exact reference.
                    clausulaSQL &= " AND tblOrders.OrderReference = '" & SearchText.ToString() & "' "
                Else
                    clausulaSQL &= " AND ( "
                    Try
                        ' Any other text is parsed as an order id, so "5531" adds OrderId = 5531.
                        Dim orderId As Integer = Integer.Parse(SearchText)
                        clausulaSQL &= "tblOrders.OrderId = " & orderId.ToString
                    Catch ex As Exception
                        clausulaSQL &= "tblOrders.OrderId = ' ' "
                    End Try
                    clausulaSQL &= " ) "
                End If
            Else
                clausulaSQL &= " AND ( "
                Try
                    Dim num As Integer = Integer.Parse(SearchText)
                    clausulaSQL &= " tblOrders.InvoiceId = " & num.ToString & " OR "
                Catch ex As Exception
                End Try
                clausulaSQL &= " tblOrders.PONumber LIKE '%" & SearchText & "%' OR "
                clausulaSQL &= " tblOrders.CreatedBy LIKE '%" & SearchText & "%' OR "
                clausulaSQL &= " tblOrders.OrderReference LIKE '%" & SearchText & "%' OR "
                clausulaSQL &= " tblCarriers.ShortName LIKE '%" & SearchText & "%' OR "
                clausulaSQL &= " qryCustomers_1.Name LIKE '%" & SearchText & "%' OR"
                clausulaSQL &= " qryCustomers.Name LIKE '%" & SearchText & "%'"
                clausulaSQL &= " ) "
            End If
        End If

        ' CustomerIds and LocationId are comma lists normalized by SqlIdList, which throws when an
        ' item is not an integer.
        If CustomerIds <> "-1" Then
            clausulaSQL &= " AND tblOrders.CustomerId IN (" & SqlIdList(CustomerIds) & ")"
        End If

        If CustomerGroupId <> -1 Then
            clausulaSQL &= " AND qryCustomers_1.GroupId = " & CustomerGroupId.ToString()
        End If
        If salesProgramId <> -1 Then
            clausulaSQL &= " AND tblOrders.SalesProgram = " & salesProgramId.ToString()
        End If
        'Locations
        If LocationId <> "-1" Then
            ' Locations are matched against tblOrders.FacilityId.
            clausulaSQL &= " AND tblOrders.FacilityId IN (" & SqlIdList(LocationId) & ")"
        End If

        'Carrier
        If CarrierId <> -1 Then
            clausulaSQL &= " AND tblOrders.CarrierId = " & CarrierId.ToString()
        End If

        If SalesPersonId <> -1 Then
            ' With GroupId 2 the salesperson also sees orders whose customer or final customer is
            ' linked to them in tblCustomersAndUsers.
            If (GroupId = 2) Then
                'Secondary Sales person extra condition
                clausulaSQL &= " AND (qryCustomers_1.SalesPersonId = " & SalesPersonId.ToString
                clausulaSQL &= " OR  tblOrders.CustomerId IN (SELECT CustomerId " &
                               "FROM tblCustomersAndUsers WHERE UserId = " & SalesPersonId.ToString & ") " &
                               "OR tblOrders.FinalCustomerId IN (SELECT CustomerId " &
                               "FROM tblCustomersAndUsers WHERE UserId = " & SalesPersonId.ToString & "))"
            Else
                'Salesperson normal condition
                clausulaSQL &= " AND qryCustomers_1.SalesPersonId = " & SalesPersonId.ToString
            End If
        End If

        ' For StartDate the search keeps orders whose period covers the requested range: StartDate
        ' <= DateFrom and, when DateTo is given, EndDate >= DateTo. An order running from the 1st
        ' to the 30th matches a search of the 5th to the 20th but not of the 5th to the 40th.
        If DateColumn = "StartDate" Then
            clausulaSQL &= " AND tblOrders." & SqlColumnName(DateColumn) & " <= '" & If(DateFrom, "").Replace("'", "''") & "'"
            If DateTo <> "" Then
                clausulaSQL &= " AND tblOrders.EndDate >= '" & DateTo.Replace("'", "''") & "'"
            End If
        Else
            ' Any other date column is a plain range: the lower bound is always appended and the
            ' upper bound only for a non-empty DateTo.
            clausulaSQL &= " AND tblOrders." & SqlColumnName(DateColumn) & " >= '" & If(DateFrom, "").Replace("'", "''") & "'"
            If DateTo <> "" Then
                clausulaSQL &= " AND tblOrders." & SqlColumnName(DateColumn) & " <= '" & DateTo.Replace("'", "''") & "'"
            End If
        End If

        ' SaleTypeId is matched to PrebookType here; sale type itself is filtered by OrderBehavior
        ' further down.
        If SaleTypeId <> -1 Then
            clausulaSQL &= " AND tblOrders.PrebookType = " & SaleTypeId.ToString
        End If
        Dim sentenciaStatuses As String
        ' Statuses are OR-ed together; each known status adds a leading OR, and unknown names add
        ' nothing.
        If OrderStatuses.Count > 0 Then
            sentenciaStatuses = " AND ("
            For Each Status As String In OrderStatuses
                ' The names compared here ("Ficticious", "Master", "Draft", "Bonded", "Aut.
                ' Renewal") must match the caller's strings exactly, including case.
                If Status = "Ficticious" Then
                    sentenciaStatuses &= " OR tblOrders.IsRealOrder = 0 "
                ElseIf Status = "Master" Then
                    sentenciaStatuses &= " OR tblOrders.IsMaster = 1 "
                ElseIf Status = "Draft" Then
                    sentenciaStatuses &= " OR tblOrders.Released = 0 "
                ElseIf Status = "Bonded" Then
                    sentenciaStatuses &= " OR qryCustomers.IsBonded = 1 "
                ElseIf Status = "Aut. Renewal" Then
                    sentenciaStatuses &= " OR tblOrders.IsAutoRenewal = 1 "
                End If
            Next
            sentenciaStatuses &= " )"
            ' Removes the first leading OR. With Master and Draft the text " AND ( OR
            ' tblOrders.IsMaster = 1  OR tblOrders.Released = 0  )" becomes " AND (
            ' tblOrders.IsMaster = 1  OR tblOrders.Released = 0  )".
            If sentenciaStatuses.Contains(" AND ( OR") Then
                sentenciaStatuses = sentenciaStatuses.Replace(" AND ( OR", " AND (")
            End If
            ' When every status was unknown the text is " AND ( )", which would be invalid SQL, so
            ' it is dropped.
            If sentenciaStatuses <> " AND ( )" Then
                clausulaSQL &= sentenciaStatuses
            End If
        End If

        If Not String.IsNullOrEmpty(Tags.Trim) Then
            ' Tags is checked after trimming but used untrimmed, with quotes doubled, as a
            ' substring match.
            clausulaSQL &= " AND ( tblOrders.Tags LIKE '%" & Tags.Replace("'", "''") & "%' ) "
        End If

        If Not String.IsNullOrEmpty(References.Trim) Then
            ' References searches only the PO number, unlike the free-text search, which also
            ' covers other fields.
            clausulaSQL &= " AND ( tblOrders.PONumber LIKE '%" & References.Replace("'", "''") & "%' ) "
        End If

        If ShippinDay <> "" Then
            ' The day is parsed as an Integer and written back, so " 3" becomes 3; non-numeric
            ' text throws a FormatException.
            clausulaSQL &= " AND tblOrders.ShippingDay = " & Integer.Parse(ShippinDay.Trim(), Globalization.CultureInfo.InvariantCulture).ToString(Globalization.CultureInfo.InvariantCulture)
        End If

        If WeekDay <> "" Then
            ' WeekDay is parsed the same way as ShippinDay and throws on non-numeric text.
            clausulaSQL &= " AND tblOrders.WeekDay = " & Integer.Parse(WeekDay.Trim(), Globalization.CultureInfo.InvariantCulture).ToString(Globalization.CultureInfo.InvariantCulture)
        End If

        If OrderBehavior <> -1 Then
            ' OrderBehavior filters on the joined sale type's id.
            clausulaSQL &= " AND tblSaleTypes.SaleTypeId  = " & OrderBehavior.ToString
        End If

        If OrderStructureType <> OrderStructureType.All Then
            ' The enum value is written as its integer and compared to IsMultiStoreOrder.
            clausulaSQL &= " AND tblOrders.IsMultiStoreOrder = " & CInt(OrderStructureType).ToString
        End If

        ' Every non-aggregated column of the SELECT must appear here, including the order dates
        ' and PrintedDate used by the computed flags; isAnnuled is grouped by its raw value.
        clausulaSQL &= " GROUP BY tblOrders.AllowLastTimeChanges, tblOrders.PrebookType, tblOrders.OrderId, tblOrders.Consecutive, tblOrders.InvoiceId, tblOrders.CompanyId, tblOrders.CustomerId, "
        clausulaSQL &= " tblOrders.PONumber, tblOrders.DueDate, tblOrders.FulfillmentDate, tblOrders.CarrierId, tblOrders.Comments, tblOrders.CutoffTime, tblOrders.StartDate, tblOrders.EndDate, "
        clausulaSQL &= " tblOrders.SalesPerson, tblOrders.DateCreated, tblOrders.CreatedBy, tblOrders.HouseMadeNeedsCreated, tblOrders.BillOfLading, "
        clausulaSQL &= " tblOrders.ShippingComments, tblOrders.SalesProgram, tblOrders.PalletsShipped, tblOrders.PalletExchange, tblOrders.Invoice, tblOrders.Freight, "
        clausulaSQL &= " tblCarriers.ShortName, tblOrders.DeliveryDate, qryCustomers_1.AccountNumber, qryCustomers_1.Name, qryCustomers_1.GroupId, "
        clausulaSQL &= " qryCustomers_1.Address, qryCustomers_1.City, qryCustomers_1.State, qryCustomers_1.ZipCode, tblOrders.Released, "
        clausulaSQL &= " tblOrders.IsMultiStoreOrder, tblOrders.FinalCustomerId, qryCustomers.Name,tblOrders.OrderReference,tblOrders.IsMaster, tblOrders.IsRealOrder, tblOrders.isAnnuled  "
        clausulaSQL &= " ,tblOrders.CreationUTCDate, tblOrders.ModificationUTCDate, tblOrdersPrinted.PrintedDate  "
        ' The sort text comes from SqlOrderBy, which throws ArgumentException before any query
        ' runs when it does not match the allowed pattern.
        clausulaSQL &= " ORDER BY " & SqlOrderBy(SortBy, SortMode)
        ' The finished text is run by GetDataTable and its table is the result.
        Return GetDataTable(clausulaSQL)
    End Function
End Class
