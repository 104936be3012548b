Imports System.Data.SqlClient
Imports JalriNo.Enums

Partial Public Class DataManagerSales
    Inherits DataManagerCommon

#Region "Declarations"

#End Region

#Region "Methods"
    ''' <summary>
    ''' Builds one ad hoc SELECT over orders, their lines, both customer roles, carrier, sale type
    ''' and print log, then appends one AND clause per active filter and hands the text and its
    ''' parameter list to FillSearchTable. Integer and string arguments of -1 mean "no filter".
    ''' SearchText, Tags and References are trimmed before the Nothing check, and OrderStatuses is
    ''' counted, so none of them may be Nothing; pass empty strings or an empty list instead.
    ''' </summary>
    Public Function NewSearchOrders(CompanyId As Integer, UserId As Integer, CustomerIds As String, SalesPersonIds As String, CarrierId As Integer, DateColumn As String, DateFrom As String, DateTo As String, SaleTypeId As Integer, LocationId As String, Tags As String, References As String, ShippinDay As String, WeekDay As String, OrderStatuses As List(Of String), SortBy As String, SortMode As String, SearchText As String, CustomerGroupId As Integer, salesProgramId As Integer, OrderStructureType As OrderStructureType, CompanyTypeId As Integer, Optional GroupId As Integer = -1, Optional OrderBehavior As Integer = -1) As DataTable
        ' These three parameters are added on every call because the salesperson clause and the
        ' DateFrom comparison are always emitted. @DateTo is only referenced when DateTo is not
        ' empty, and an unused parameter does no harm.
        Dim parameters As New List(Of SqlParameter)
        parameters.Add(CreateTextParameter("@DateFrom", DateFrom))
        parameters.Add(CreateTextParameter("@DateTo", DateTo))
        parameters.Add(CreateTextParameter("@SalesPersonIds", SalesPersonIds))

        ' The CTE keeps one row per order that has at least one line whose recipe is a combo with
        ' WithAssortmentFlex = 1. DISTINCT matters: without it, an order with three such lines
        ' would join three times below and triple every SUM.
        Dim strCommand = ";WITH cte_AssortmentFlex AS ( SELECT DISTINCT tblOrders.OrderId, tblCombos.WithAssortmentFlex "
        strCommand = strCommand + " FROM tblOrders INNER JOIN tblOrderLines ON tblOrders.OrderId = tblOrderLines.OrderId INNER JOIN "
        strCommand = strCommand + "tblCombos ON  tblOrderLines.RecipeId = tblCombos.ComboId WHERE "
        strCommand = strCommand + " tblOrders.CompanyId = " & CompanyId.ToString & " AND tblCombos.WithAssortmentFlex = 1) "

        ' Every plain column listed here must also appear in the GROUP BY further down, because
        ' the query aggregates order lines per order.
        strCommand += " SELECT tblOrders.AllowLastTimeChanges, tblOrders.PrebookType, tblOrders.OrderId, tblOrders.Consecutive, tblOrders.InvoiceId, tblOrders.CompanyId, tblOrders.CustomerId, "
        strCommand += " tblOrders.PONumber, tblOrders.DueDate, tblOrders.FulfillmentDate, tblOrders.CarrierId, tblOrders.Comments, tblOrders.CutoffTime, tblOrders.StartDate, tblOrders.EndDate, "
        strCommand += " tblOrders.SalesPerson, tblOrders.DateCreated, tblOrders.CreatedBy, tblOrders.HouseMadeNeedsCreated, tblOrders.BillOfLading, "
        strCommand += " tblOrders.ShippingComments, tblOrders.PalletsShipped, tblOrders.SalesProgram, tblOrders.PalletExchange, tblOrders.Invoice, tblOrders.Freight, "
        strCommand += " tblCarriers.ShortName AS Carrier, tblOrders.DeliveryDate, qryCustomers_1.AccountNumber, qryCustomers_1.Name AS Customer, "
        strCommand += " qryCustomers_1.Address, qryCustomers_1.City, qryCustomers_1.State, qryCustomers_1.ZipCode, qryCustomers_1.GroupId, tblOrders.Released, "
        ' Orders without lines still appear through the LEFT JOIN and get 0 from ISNULL. For
        ' example, lines of 10 boxes × pack 12 × 0.5 and 5 × 10 × 1.0 give TotalBoxes 15 and
        ' TotalAmount 60 + 50 = 110.
        strCommand += " ISNULL(SUM(tblOrderLines.Boxes), 0) AS TotalBoxes, "
        strCommand += " ISNULL(SUM(tblOrderLines.Boxes * tblOrderLines.Pack * tblOrderLines.Price), 0) AS TotalAmount, tblOrders.IsMultiStoreOrder, "
        ' TotalFullBoxes has no ISNULL, so it comes back as DBNull for an order with no lines.
        strCommand += " SUM(tblOrderLines.FullBoxes) AS TotalFullBoxes, tblOrders.FinalCustomerId, qryCustomers.Name AS FinalCustomer,tblOrders.OrderReference,tblOrders.IsMaster, tblOrders.IsRealOrder, "
        ' Any non-null isAnnuled value, including 0, is reported as 1; only NULL reads as 0.
        strCommand += " CASE WHEN tblOrders.isAnnuled IS NULL THEN 0 ELSE 1 END AS isAnnuled"
        strCommand += " ,tblOrders.CreationUTCDate, tblOrders.ModificationUTCDate,tblOrdersPrinted.PrintedDate"
        ' When PrintedDate is NULL (never printed), the comparison is unknown and the flag falls
        ' to the ELSE branch, giving 0.
        strCommand += " ,CASE WHEN  tblOrders.ModificationUTCDate > tblOrders.CreationUTCDate THEN 1  ELSE 0 END  isNewModification"
        strCommand += " ,CASE WHEN  tblOrders.ModificationUTCDate > tblOrdersPrinted.PrintedDate THEN 1  ELSE 0 END  isNewModificationNotPrinted "
        ' The correlated subquery counts non-nullified harvest outputs of type 4 per order. It
        ' sits outside the aggregation, so it needs no GROUP BY entry.
        strCommand += " ,ISNULL((SELECT COUNT (*) from tblFarmHarvestOutputs where OrderId = tblOrders.OrderId and Nullify = 0 and OutputType = 4 ),0) ReturnsCount, ISNULL(cte_AssortmentFlex.WithAssortmentFlex, 0) AS WithAssortmentFlex"
        strCommand += " FROM tblOrders LEFT OUTER JOIN"
        ' qryCustomers is joined twice. The bare alias is the final customer (FinalCustomerId),
        ' and qryCustomers_1 is the ordering customer (CustomerId). Filters further down depend on
        ' which alias they use.
        strCommand += " qryCustomers ON tblOrders.FinalCustomerId = qryCustomers.CustomerId LEFT OUTER JOIN"
        strCommand += " tblOrderLines ON tblOrders.OrderId = tblOrderLines.OrderId LEFT OUTER JOIN"
        ' A LEFT JOIN is used so orders without flex lines are kept; their WithAssortmentFlex
        ' comes out 0 via ISNULL.
        strCommand += " cte_AssortmentFlex ON cte_AssortmentFlex.OrderId = tblOrders.OrderId LEFT OUTER JOIN"
        strCommand += " qryCustomers AS qryCustomers_1 ON tblOrders.CustomerId = qryCustomers_1.CustomerId LEFT OUTER JOIN"
        strCommand += " tblPrebookTypes ON tblOrders.PrebookType = tblPrebookTypes.PrebookTypeId LEFT OUTER JOIN"
        strCommand += " tblCarriers ON tblOrders.CarrierId = tblCarriers.CarrierId"
        strCommand += " LEFT OUTER JOIN tblSaleTypes ON tblOrders.SaleTypeId = tblSaleTypes.SaleTypeId "
        strCommand += " LEFT OUTER JOIN tblOrdersPrinted ON tblOrders.OrderId=tblOrdersPrinted.OrderId "
        ' CompanyId is the only condition that is always applied; every later clause starts with
        ' AND so it can be chained onto this one.
        strCommand += " WHERE tblOrders.CompanyId = " & CompanyId.ToString

        ' Trim is called before the emptiness check, so text made only of spaces adds no search
        ' condition.
        If Not String.IsNullOrEmpty(SearchText.Trim) Then
            ' Single quotes are doubled because SearchText is embedded inside quoted literals
            ' below; a name like O'Neil becomes O''Neil.
            SearchText = SearchText.Trim.Replace("'", "''")
            ' For this company type, text starting with P, O or S (either case) is treated as an
            ' exact order reference, for example "P1234". Any other text is treated as an order
            ' number. The text is non-empty here, so Substring(0, 1) cannot fail.
            If CompanyTypeId = CompanyType.Comercializadora Then
                Dim strTag As String = SearchText.Substring(0, 1)
                If (strTag = "P" Or strTag = "p" Or strTag = "o" Or strTag = "O" Or strTag = "s" Or strTag = "S") Then
                    strCommand &= " AND tblOrders.OrderReference = '" & SearchText.ToString & "' "
                Else
                    strCommand &= " AND ( "
                    Try
                        ' "1234" yields tblOrders.OrderId = 1234. Text that is not a whole number,
                        ' or that overflows Integer such as "99999999999", raises an exception and
                        ' goes to the Catch branch.
                        Dim dfOrderId As Integer = Integer.Parse(SearchText)
                        strCommand &= "tblOrders.OrderId = " & dfOrderId.ToString
                    Catch ex As Exception
                        ' The Catch branch still writes a complete comparison, so the parentheses
                        ' opened above are always closed.
                        strCommand &= "tblOrders.OrderId = ' ' "
                    End Try
                    strCommand &= " ) "
                End If
            Else
                ' For other company types, one OR group matches the text against several columns
                ' at once. The invoice number is compared only when the text parses as an Integer;
                ' otherwise the group starts directly with the PONumber test.
                strCommand &= " AND ( "
                Try
                    Dim InvoiceId As Integer = Integer.Parse(SearchText)
                    strCommand &= " tblOrders.InvoiceId = " & InvoiceId.ToString & " OR "
                Catch ex As Exception
                End Try
                ' Each LIKE uses %text% on both sides, so "ACME" also matches "The ACME Farm". The
                ' last test has no trailing OR, which keeps the group well formed.
                strCommand &= " tblOrders.PONumber LIKE '%" & SearchText & "%' OR "
                strCommand &= " tblOrders.CreatedBy LIKE '%" & SearchText & "%' OR "
                strCommand &= " tblOrders.OrderReference LIKE '%" & SearchText & "%' OR "
                strCommand &= " tblCarriers.ShortName LIKE '%" & SearchText & "%' OR "
                strCommand &= " qryCustomers_1.Name LIKE '%" & SearchText & "%' OR"
                strCommand &= " qryCustomers.Name LIKE '%" & SearchText & "%'"
                strCommand &= " ) "
            End If
        End If


        ' CustomerIds is a comma-separated list such as "12,40,57" and is split on the server by
        ' STRING_SPLIT. The literal "-1" disables the filter.
        If CustomerIds <> "-1" Then
            strCommand &= " AND tblOrders.CustomerId IN (SELECT Value FROM STRING_SPLIT(@CustomerIds, ','))"
            parameters.Add(CreateTextParameter("@CustomerIds", CustomerIds))
        End If

        ' GroupId and SalesProgram come straight from Integer arguments. -1 skips each of them.
        If CustomerGroupId <> -1 Then
            strCommand &= " AND qryCustomers_1.GroupId = " & CustomerGroupId.ToString
        End If

        If salesProgramId <> -1 Then
            strCommand &= " AND tblOrders.SalesProgram = " & salesProgramId.ToString
        End If

        ' LocationId follows the same "-1 or comma list" convention as CustomerIds and filters on
        ' FacilityId.
        If LocationId <> "-1" Then
            strCommand &= " AND tblOrders.FacilityId IN (SELECT Value FROM STRING_SPLIT(@LocationId, ','))"
            parameters.Add(CreateTextParameter("@LocationId", LocationId))
        End If

        If CarrierId <> -1 Then
            strCommand &= " AND tblOrders.CarrierId = " & CarrierId.ToString
        End If

        ' With GroupId = 2, an order qualifies through any of three salesperson links: the
        ' customer's own salesperson, a user link on the ordering customer, or a user link on the
        ' final customer. The OR group is wrapped in parentheses so it binds before the AND that
        ' follows.
        If GroupId = 2 Then
            strCommand &= " AND (qryCustomers_1.SalesPersonId IN (SELECT Value FROM STRING_SPLIT(@SalesPersonIds, ','))"
            strCommand &= " OR tblOrders.CustomerId IN (SELECT CustomerId FROM tblCustomersAndUsers WHERE UserId IN (SELECT Value FROM STRING_SPLIT(@SalesPersonIds, ','))) OR tblOrders.FinalCustomerId IN (SELECT CustomerId FROM tblCustomersAndUsers WHERE UserId IN (SELECT Value FROM STRING_SPLIT(@SalesPersonIds, ',')))"
            strCommand &= " OR tblOrders.CustomerId IN (SELECT CustomerId FROM tblCustomers WHERE SalespersonId IN (SELECT Value FROM STRING_SPLIT(@SalesPersonIds, ','))))"
            ' This is ANDed with the group above, so in this mode the ordering customer must also
            ' be linked to UserId in tblCustomersAndUsers.
            strCommand &= " AND tblOrders.CustomerId IN (SELECT CustomerId FROM tblCustomersAndUsers WHERE UserId = " & UserId.ToString & ")"
        Else
            ' In every other mode this clause is always added, so SalesPersonIds must list the
            ' salesperson ids to include. There is no "-1" shortcut here.
            strCommand &= " AND qryCustomers_1.SalesPersonId IN (SELECT Value FROM STRING_SPLIT(@SalesPersonIds, ','))"
        End If


        ' For "StartDate" the search finds orders whose StartDate–EndDate span covers the
        ' requested window. For example, DateFrom 2 and DateTo 9 keep an order running from 1 to
        ' 10, but drop one running from 3 to 10.
        If DateColumn = "StartDate" Then
            ' DateColumn is bracket-quoted by QuoteIdentifier, so it must name a real tblOrders
            ' column.
            strCommand &= " AND tblOrders." & QuoteIdentifier(DateColumn) & " <= @DateFrom"

            If DateTo <> "" Then
                strCommand &= " AND tblOrders.EndDate >= @DateTo"
            End If
        Else
            ' Any other column is treated as a plain range, from DateFrom inclusive up to DateTo
            ' inclusive. An empty DateTo leaves the upper end open.
            strCommand &= " AND tblOrders." & QuoteIdentifier(DateColumn) & " >= @DateFrom"

            If DateTo <> "" Then
                strCommand &= " AND tblOrders." & QuoteIdentifier(DateColumn) & " <= @DateTo"
            End If
        End If

        ' SaleTypeId is compared with tblOrders.PrebookType, not with tblOrders.SaleTypeId. The
        ' sale-type table is filtered separately by OrderBehavior below.
        If SaleTypeId <> -1 Then
            strCommand &= " AND tblOrders.PrebookType = " & SaleTypeId.ToString
        End If

        ' Each recognised status contributes an OR term, so the statuses widen the match: an order
        ' passes if it meets any selected status. Unrecognised strings are silently ignored.
        If OrderStatuses.Count > 0 Then
            Dim strStatusesQuery As String = " AND ("

            For Each status As String In OrderStatuses
                If status = "Ficticious" Then
                    strStatusesQuery &= " OR tblOrders.IsRealOrder = 0 "
                ElseIf status = "Master" Then
                    strStatusesQuery &= " OR tblOrders.IsMaster = 1 "
                ElseIf status = "Draft" Then
                    strStatusesQuery &= " OR tblOrders.Released = 0 "
                ElseIf status = "Bonded" Then
                    ' Bonded checks the final customer alias (qryCustomers), not the ordering
                    ' customer.
                    strStatusesQuery &= " OR qryCustomers.IsBonded = 1 "
                ElseIf status = "Aut. Renewal" Then
                    strStatusesQuery &= " OR tblOrders.IsAutoRenewal = 1 "
                End If
            Next
            strStatusesQuery &= " )"

            ' Every term starts with " OR", so the first one leaves " AND ( OR". For
            ' {"Master","Draft"} the clause " AND ( OR tblOrders.IsMaster = 1  OR
            ' tblOrders.Released = 0  )" becomes " AND ( tblOrders.IsMaster = 1  OR
            ' tblOrders.Released = 0  )".
            If (strStatusesQuery.Contains(" AND ( OR")) Then
                strStatusesQuery = strStatusesQuery.Replace(" AND ( OR", " AND (")
            End If

            ' If no status was recognised, only " AND ( )" remains. It is dropped so that no empty
            ' parentheses reach SQL Server.
            If strStatusesQuery <> " AND ( )" Then
                strCommand &= strStatusesQuery
            End If
        End If

        ' Tags and References are escaped for quotes only when appended, and only after the trim
        ' test. They are matched as substrings of Tags and PONumber respectively.
        If Not String.IsNullOrEmpty(Tags.Trim) Then
            strCommand &= " AND ( tblOrders.Tags LIKE '%" & Tags.Replace("'", "''") & "%' ) "
        End If

        If Not String.IsNullOrEmpty(References.Trim) Then
            strCommand &= " AND ( tblOrders.PONumber LIKE '%" & References.Replace("'", "''") & "%' ) "
        End If

        ' ShippingDay and WeekDay go in as NVarChar parameters and are compared for equality. An
        ' empty string means no filter.
        If ShippinDay <> "" Then
            strCommand &= " AND tblOrders.ShippingDay = @ShippingDay"
            parameters.Add(CreateTextParameter("@ShippingDay", ShippinDay))
        End If

        If WeekDay <> "" Then
            strCommand &= " AND tblOrders.WeekDay = @WeekDay"
            parameters.Add(CreateTextParameter("@WeekDay", WeekDay))
        End If

        ' OrderBehavior filters through the joined tblSaleTypes row, which is reached via
        ' tblOrders.SaleTypeId.
        If OrderBehavior <> -1 Then
            strCommand &= " AND tblSaleTypes.SaleTypeId  = " & OrderBehavior.ToString
        End If

        ' The enum's numeric value is written as the expected IsMultiStoreOrder value. Every
        ' member other than All must therefore carry the number stored in that column.
        If OrderStructureType <> OrderStructureType.All Then
            strCommand &= " AND tblOrders.IsMultiStoreOrder = " & CInt(OrderStructureType).ToString
        End If

        ' The GROUP BY mirrors the SELECT list. A column added to or removed from the SELECT must
        ' be changed here too, or SQL Server rejects the query. isAnnuled is grouped raw because
        ' the CASE is computed from it.
        strCommand &= " GROUP BY tblOrders.AllowLastTimeChanges, tblOrders.PrebookType, tblOrders.OrderId, tblOrders.Consecutive, tblOrders.InvoiceId, tblOrders.CompanyId, tblOrders.CustomerId, "
        strCommand &= " tblOrders.PONumber, tblOrders.DueDate, tblOrders.FulfillmentDate, tblOrders.CarrierId, tblOrders.Comments, tblOrders.CutoffTime, tblOrders.StartDate, tblOrders.EndDate, "
        strCommand &= " tblOrders.SalesPerson, tblOrders.DateCreated, tblOrders.CreatedBy, tblOrders.HouseMadeNeedsCreated, tblOrders.BillOfLading, "
        strCommand &= " tblOrders.ShippingComments, tblOrders.SalesProgram, tblOrders.PalletsShipped, tblOrders.PalletExchange, tblOrders.Invoice, tblOrders.Freight, "
        strCommand &= " tblCarriers.ShortName, tblOrders.DeliveryDate, qryCustomers_1.AccountNumber, qryCustomers_1.Name, qryCustomers_1.GroupId, "
        strCommand &= " qryCustomers_1.Address, qryCustomers_1.City, qryCustomers_1.State, qryCustomers_1.ZipCode, tblOrders.Released, "
        strCommand &= " tblOrders.IsMultiStoreOrder, tblOrders.FinalCustomerId, qryCustomers.Name,tblOrders.OrderReference,tblOrders.IsMaster, tblOrders.IsRealOrder, tblOrders.isAnnuled  "
        strCommand &= " ,tblOrders.CreationUTCDate, tblOrders.ModificationUTCDate, tblOrdersPrinted.PrintedDate, cte_AssortmentFlex.WithAssortmentFlex"
        ' SortBy is bracket-quoted, so it must be a column or output alias name, for example
        ' "DueDate" → [DueDate]. Any SortMode other than "desc" sorts ascending.
        strCommand &= " ORDER BY " & QuoteIdentifier(SortBy) & " " & SortDirection(SortMode)

        Return FillSearchTable(strCommand, parameters)
    End Function
    ''' <summary>
    ''' Passes every filter to the stored procedure GetStandingOrderRequest and returns its first
    ''' result set. Each value except DateFrom and DateTo is converted with ToString before being
    ''' sent, so those arguments must not be Nothing. Filtering, sorting and the meaning of sentinel
    ''' values are left to the procedure.
    ''' </summary>
    Public Function SearchStandingOrderRequests(CompanyId As Integer, CustomerIds As String, CustomerGroupId As Integer, SalesPersonId As String, DateColumn As String, ApprovalStatusId As String, DateFrom As String, DateTo As String, Tags As String, Comments As String, ShippinDay As String, DueDay As String, SortBy As String, SortMode As String, SearchText As String, UserId As String, Optional GroupId As Integer = -1) As DataTable
        Dim dtOrders As New DataTable
        Dim objCommand As New SqlCommand
        objCommand.Connection = New SqlConnection(Me.ConnectionString)
        ' With CommandType.StoredProcedure, CommandText is only the procedure name. The parameter
        ' names below must match the procedure's declared parameters.
        objCommand.CommandType = CommandType.StoredProcedure
        objCommand.CommandText = "GetStandingOrderRequest"

        Dim CompanyIdParameter As New SqlParameter
        CompanyIdParameter.ParameterName = "@CompanyId"
        CompanyIdParameter.Direction = ParameterDirection.Input
        ' No SqlDbType is set on these parameters, so ADO.NET infers the type from the value.
        ' Integers become strings here, and the procedure receives text.
        CompanyIdParameter.Value = CompanyId.ToString
        objCommand.Parameters.Add(CompanyIdParameter)

        Dim CustomerIdsParameter As New SqlParameter
        CustomerIdsParameter.ParameterName = "@CustomerIds"
        CustomerIdsParameter.Direction = ParameterDirection.Input
        CustomerIdsParameter.Value = CustomerIds.ToString
        objCommand.Parameters.Add(CustomerIdsParameter)

        Dim CustomerGroupIdParameter As New SqlParameter
        CustomerGroupIdParameter.ParameterName = "@CustomerGroupId"
        CustomerGroupIdParameter.Direction = ParameterDirection.Input
        CustomerGroupIdParameter.Value = CustomerGroupId.ToString
        objCommand.Parameters.Add(CustomerGroupIdParameter)

        Dim SalesPersonIdParameter As New SqlParameter
        SalesPersonIdParameter.ParameterName = "@SalesPersonId"
        SalesPersonIdParameter.Direction = ParameterDirection.Input
        SalesPersonIdParameter.Value = SalesPersonId.ToString
        objCommand.Parameters.Add(SalesPersonIdParameter)

        Dim DateColumnParameter As New SqlParameter
        DateColumnParameter.ParameterName = "@DateColumn"
        DateColumnParameter.Direction = ParameterDirection.Input
        DateColumnParameter.Value = DateColumn.ToString
        objCommand.Parameters.Add(DateColumnParameter)

        Dim ApprovalStatusIdParameter As New SqlParameter
        ApprovalStatusIdParameter.ParameterName = "@ApprovalStatusId"
        ApprovalStatusIdParameter.Direction = ParameterDirection.Input
        ApprovalStatusIdParameter.Value = ApprovalStatusId.ToString
        objCommand.Parameters.Add(ApprovalStatusIdParameter)

        Dim DateFromParameter As New SqlParameter
        DateFromParameter.ParameterName = "@DateFrom"
        DateFromParameter.Direction = ParameterDirection.Input
        ' DateFrom and DateTo are assigned without ToString, so they are sent exactly as passed
        ' in.
        DateFromParameter.Value = DateFrom
        objCommand.Parameters.Add(DateFromParameter)

        Dim DateToParameter As New SqlParameter
        DateToParameter.ParameterName = "@DateTo"
        DateToParameter.Direction = ParameterDirection.Input
        DateToParameter.Value = DateTo
        objCommand.Parameters.Add(DateToParameter)

        Dim TagsParameter As New SqlParameter
        TagsParameter.ParameterName = "@Tags"
        TagsParameter.Direction = ParameterDirection.Input
        TagsParameter.Value = Tags.ToString
        objCommand.Parameters.Add(TagsParameter)

        Dim CommentsParameter As New SqlParameter
        CommentsParameter.ParameterName = "@Comments"
        CommentsParameter.Direction = ParameterDirection.Input
        CommentsParameter.Value = Comments.ToString
        objCommand.Parameters.Add(CommentsParameter)

        Dim ShipDayParameter As New SqlParameter
        ShipDayParameter.ParameterName = "@ShipDay"
        ShipDayParameter.Direction = ParameterDirection.Input
        ShipDayParameter.Value = ShippinDay.ToString
        objCommand.Parameters.Add(ShipDayParameter)

        Dim DueDayParameter As New SqlParameter
        DueDayParameter.ParameterName = "@DueDay"
        DueDayParameter.Direction = ParameterDirection.Input
        DueDayParameter.Value = DueDay.ToString
        objCommand.Parameters.Add(DueDayParameter)

        Dim SortByParameter As New SqlParameter
        SortByParameter.ParameterName = "@SortBy"
        SortByParameter.Direction = ParameterDirection.Input
        SortByParameter.Value = SortBy.ToString
        objCommand.Parameters.Add(SortByParameter)

        Dim SortModeParameter As New SqlParameter
        SortModeParameter.ParameterName = "@SortMode"
        SortModeParameter.Direction = ParameterDirection.Input
        SortModeParameter.Value = SortMode.ToString
        objCommand.Parameters.Add(SortModeParameter)

        Dim SearchTextParameter As New SqlParameter
        SearchTextParameter.ParameterName = "@SearchText"
        SearchTextParameter.Direction = ParameterDirection.Input
        SearchTextParameter.Value = SearchText.ToString
        objCommand.Parameters.Add(SearchTextParameter)

        Dim GroupIdParameter As New SqlParameter
        GroupIdParameter.ParameterName = "@GroupId"
        GroupIdParameter.Direction = ParameterDirection.Input
        GroupIdParameter.Value = GroupId.ToString
        objCommand.Parameters.Add(GroupIdParameter)

        Dim UserIdParameter As New SqlParameter
        UserIdParameter.ParameterName = "@UserId"
        UserIdParameter.Direction = ParameterDirection.Input
        UserIdParameter.Value = UserId.ToString
        objCommand.Parameters.Add(UserIdParameter)

        ' Fill opens the connection when it finds it closed and closes it again afterwards.
        Dim adpOrders As New SqlDataAdapter(objCommand)
        Try
            ' Disposal of the command in Finally runs whether Fill succeeds or throws.
            adpOrders.Fill(dtOrders)
        Catch ex As Exception
            Throw ex
        Finally
            objCommand.Dispose()
        End Try

        Return dtOrders
    End Function
    ''' <summary>
    ''' Inserts one product row for an order line, using the caller's command. The caller's
    ''' connection, and any transaction on it, therefore applies to this insert. UPCName, UPC,
    ''' PullDate, RetailPrice and Slot are appended verbatim between commas, so the caller must pass
    ''' each one already written as a SQL literal: quoted text, a number or NULL.
    ''' </summary>
    Public Function InsertOrderLinesProducts(ByVal OrderLineId As Integer, ByVal RecipeId As Integer, ByVal ComboId As Integer, ByVal Quantity As Integer, ByVal UPCName As String, ByVal UPC As String, ByVal PullDate As String, ByVal RetailPrice As String, ByVal Slot As String, ByVal Comments As String, ByRef Command As System.Data.SqlClient.SqlCommand)
        Try
            ' Insert detail
            Dim strCommand As String
            strCommand = "INSERT INTO tblOrderLinesProducts "
            strCommand += "(LineId, RecipeId, ComboId, Quantity, UPCName"
            strCommand += ", UPCNumber, PullDate, RetailPrice, SlotNumber, Comments) VALUES "
            strCommand = strCommand & "(" & OrderLineId.ToString
            strCommand = strCommand & "," & RecipeId.ToString
            strCommand = strCommand & "," & ComboId.ToString
            strCommand = strCommand & "," & FormatSQLString(Quantity.ToString)
            strCommand = strCommand & "," & UPCName
            strCommand = strCommand & "," & UPC
            strCommand = strCommand & "," & PullDate
            strCommand = strCommand & "," & RetailPrice
            strCommand = strCommand & "," & Slot
            ' The Comments column is always written as NULL.
            strCommand = strCommand & ",NULL"
            strCommand = strCommand & ")"
            Command.CommandText = strCommand
            Command.ExecuteNonQuery()
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' This overload has no combo or UPC name: ComboId is stored as NULL, and the same UPC value
    ''' fills both UPCName and UPCNumber. The same literal-formatting rules for the string arguments
    ''' apply as in the other overload.
    ''' </summary>
    Public Function InsertOrderLinesProducts(ByVal OrderLineId As Integer, ByVal RecipeId As Integer, ByVal Quantity As Integer, ByVal UPC As String, ByVal PullDate As String, ByVal RetailPrice As String, ByVal Slot As String, ByVal Comments As String, ByRef Command As System.Data.SqlClient.SqlCommand)
        Try
            ' Insert detail
            Dim strCommand As String
            strCommand = "INSERT INTO tblOrderLinesProducts "
            strCommand += "(LineId, RecipeId, ComboId, Quantity, UPCName"
            strCommand += ", UPCNumber, PullDate, RetailPrice, SlotNumber, Comments) VALUES "
            strCommand = strCommand & "(" & OrderLineId.ToString
            strCommand = strCommand & "," & RecipeId.ToString
            strCommand = strCommand & ",NULL"

            strCommand = strCommand & "," & FormatSQLString(Quantity.ToString)
            ' UPC is appended twice on purpose, once for UPCName and once for UPCNumber, keeping
            ' the value count equal to the ten listed columns.
            strCommand = strCommand & "," & UPC
            strCommand = strCommand & "," & UPC
            strCommand = strCommand & "," & PullDate
            strCommand = strCommand & "," & RetailPrice
            strCommand = strCommand & "," & Slot
            strCommand = strCommand & ",NULL"
            strCommand = strCommand & ")"
            Command.CommandText = strCommand
            Command.ExecuteNonQuery()
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Removes every product row attached to one order line, through the caller's command and
    ''' therefore within its connection and transaction. Deleting a line that has no product rows
    ''' affects nothing and does not fail.
    ''' </summary>
    Public Function deleteOrderLinesProducts(ByVal OrderLineId As Integer, ByRef Command As System.Data.SqlClient.SqlCommand)
        Try
            ' delete detail
            Dim strCommand As String
            strCommand = "DELETE FROM tblOrderLinesProducts WHERE LineId = "
            strCommand = strCommand & OrderLineId.ToString & ""
            Command.CommandText = strCommand
            Command.ExecuteNonQuery()
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Builds a search over orders in the same way as NewSearchOrders, but with a single customer
    ''' alias and sums of BoxesProduced and BoxesAssigned. It also returns VoidedBy. The result is
    ''' run through FillSearchTable. The -1 sentinels apply to CustomerId, SalesPersonId and
    ''' isRealOrder.
    ''' </summary>
    Public Function SearchOrdersVoid(ByVal CompanyId As Integer, ByVal isRealOrder As Integer, ByVal CustomerId As Integer, ByVal SalesPersonId As Integer, ByVal DueDateFrom As String, ByVal DueDateTo As String, ByVal SaleTypeId As Integer, ReleasedId As Integer, ByVal OrderStructureType As DataManagerSales.OrderStructureType, ByVal SortBy As String, ByVal SortMode As String, ByVal SearchText As String) As DataTable
        Dim parameters As New List(Of SqlParameter)
        Dim strCommand As String
        strCommand = "Select tblOrders.AllowLastTimeChanges, tblOrders.SaleTypeId, tblOrders.OrderId, tblOrders.InvoiceId, tblOrders.CompanyId, tblOrders.CustomerId, tblOrders.PONumber, tblOrders.DueDate,"
        strCommand &= " tblOrders.CarrierId, tblOrders.Comments, tblOrders.CutoffTime, tblOrders.SalesPerson, tblOrders.DateCreated, tblOrders.CreatedBy,"
        strCommand &= " tblOrders.HouseMadeNeedsCreated, tblOrders.BillOfLading, tblOrders.ShippingComments, tblOrders.PalletsShipped,"
        strCommand &= " tblOrders.PalletExchange, tblOrders.Invoice, tblOrders.Freight, tblCarriers.ShortName As Carrier, tblOrders.DeliveryDate,"
        strCommand &= " qryCustomers.AccountNumber, qryCustomers.Name As Customer, qryCustomers.Address, qryCustomers.City, qryCustomers.State, qryCustomers.ZipCode, tblOrders.Released, tblSaleTypes.Name As SaleType,"
        strCommand &= " ISNULL(SUM(tblOrderLines.Boxes),0) As TotalBoxes, ISNULL(SUM(tblOrderLines.Boxes * tblOrderLines.Pack * tblOrderLines.Price),0) As TotalAmount,"
        strCommand &= " tblOrders.IsMultiStoreOrder, SUM(tblOrderLines.FullBoxes) As TotalFullBoxes, SUM(tblOrderLines.BoxesProduced) As BoxesProduced, SUM(tblOrderLines.BoxesAssigned) As BoxesAssigned, tblOrders.VoidedBy "
        strCommand &= " FROM tblOrders LEFT OUTER JOIN"
        strCommand &= " tblOrderLines On tblOrders.OrderId = tblOrderLines.OrderId LEFT OUTER JOIN"
        strCommand &= " qryCustomers On tblOrders.CustomerId = qryCustomers.CustomerId LEFT OUTER JOIN"
        strCommand &= " tblSaleTypes On tblOrders.SaleTypeId = tblSaleTypes.SaleTypeId LEFT OUTER JOIN"
        strCommand &= " tblCarriers On tblOrders.CarrierId = tblCarriers.CarrierId"
        ' Only CompanyId and the DueDate lower bound are always applied. DueDateFrom is therefore
        ' always compared, even when it is empty.
        strCommand &= " WHERE tblOrders.CompanyId = " & CompanyId.ToString
        If CustomerId <> -1 Then
            strCommand &= " And tblOrders.CustomerId = " & CustomerId.ToString
        End If
        If OrderStructureType <> OrderStructureType.All Then
            strCommand &= " And tblOrders.IsMultiStoreOrder = " & CInt(OrderStructureType).ToString
        End If
        ' A salesperson matches either as the customer's assigned salesperson or as a user linked
        ' to the customer in tblCustomersAndUsers.
        If SalesPersonId <> -1 Then
            strCommand &= " And (qryCustomers.SalesPersonId = " & SalesPersonId.ToString
            strCommand &= " Or tblOrders.CustomerId In (Select CustomerId FROM tblCustomersAndUsers WHERE UserId = " & SalesPersonId.ToString & "))"
        End If
        strCommand &= " And tblOrders.DueDate >= @DueDateFrom"
        parameters.Add(CreateTextParameter("@DueDateFrom", DueDateFrom))

        If DueDateTo <> "" Then
            strCommand &= " AND tblOrders.DueDate <= @DueDateTo"
            parameters.Add(CreateTextParameter("@DueDateTo", DueDateTo))
        End If

        ' Here any negative SaleTypeId disables the filter, not only -1, and the comparison is
        ' against tblOrders.SaleTypeId.
        If SaleTypeId >= 0 Then
            strCommand &= " AND tblOrders.SaleTypeId = " & SaleTypeId.ToString
        End If

        ' ReleasedId 0 keeps drafts and 1 keeps released orders. Any other value, such as -1,
        ' keeps both.
        If ReleasedId = 0 Then
            strCommand &= " AND tblOrders.Released = 0"
        ElseIf ReleasedId = 1 Then
            strCommand &= " AND tblOrders.Released = 1"
        End If

        If isRealOrder <> -1 Then
            strCommand &= " AND tblOrders.IsRealOrder = " & isRealOrder.ToString
        End If

        ' SearchText must not be Nothing because Trim is called on it. Quotes are doubled before
        ' the text is placed inside the LIKE literals.
        If Not String.IsNullOrEmpty(SearchText.Trim) Then
            SearchText = SearchText.Trim.Replace("'", "''")
            strCommand &= " AND ( "
            Try
                ' Numeric text adds an invoice-number match in front of the LIKE tests.
                ' Non-numeric or overflowing text just skips it.
                Dim InvoiceId As Integer = Integer.Parse(SearchText)
                strCommand &= " tblOrders.InvoiceId = " & InvoiceId.ToString & " OR "
            Catch ex As Exception
            End Try
            strCommand &= " tblOrders.PONumber LIKE '%" & SearchText & "%' OR "
            strCommand &= " tblOrders.CreatedBy LIKE '%" & SearchText & "%' OR "
            strCommand &= " tblCarriers.ShortName LIKE '%" & SearchText & "%' OR "
            strCommand &= " qryCustomers.Name LIKE '%" & SearchText & "%'"
            strCommand &= " ) "
        End If
        ' As in NewSearchOrders, this list must stay in step with the SELECT list above.
        strCommand &= " GROUP BY tblOrders.AllowLastTimeChanges, tblOrders.SaleTypeId, tblOrders.OrderId, tblOrders.InvoiceId, tblOrders.CompanyId, tblOrders.CustomerId, tblOrders.PONumber,"
        strCommand &= " tblOrders.DueDate, tblOrders.CarrierId, tblOrders.Comments, tblOrders.CutoffTime, tblOrders.SalesPerson, tblOrders.DateCreated,"
        strCommand &= " tblOrders.CreatedBy, tblOrders.HouseMadeNeedsCreated, tblOrders.BillOfLading, tblOrders.ShippingComments,"
        strCommand &= " tblOrders.PalletsShipped, tblOrders.PalletExchange, tblOrders.Invoice, tblOrders.Freight, tblCarriers.ShortName, tblOrders.DeliveryDate,"
        strCommand &= " qryCustomers.AccountNumber, qryCustomers.Name, qryCustomers.Address, qryCustomers.City, qryCustomers.State, qryCustomers.ZipCode, tblOrders.Released, tblSaleTypes.Name,"
        strCommand &= " tblOrders.IsMultiStoreOrder,  tblOrders.VoidedBy"
        strCommand &= " ORDER BY " & QuoteIdentifier(SortBy) & " " & SortDirection(SortMode)

        Return FillSearchTable(strCommand, parameters)
    End Function

    ''' <summary>
    ''' Runs a text command with its parameters and returns the filled table. The Using blocks
    ''' dispose the adapter, command and connection even when Fill throws, and Fill opens the
    ''' connection itself.
    ''' </summary>
    Private Function FillSearchTable(commandText As String, parameters As List(Of SqlParameter)) As DataTable
        Dim dtResult As New DataTable
        Using objConnection As New SqlConnection(Me.ConnectionString)
            Using objCommand As New SqlCommand(commandText, objConnection)
                ' A SqlParameter can belong to only one command's collection. Each search
                ' therefore builds a fresh list, and the same list must not be passed here twice.
                objCommand.Parameters.AddRange(parameters.ToArray())
                Using adpResult As New SqlDataAdapter(objCommand)
                    adpResult.Fill(dtResult)
                End Using
            End Using
        End Using
        Return dtResult
    End Function

    ''' <summary>
    ''' Always types the parameter as NVarChar. A Nothing value becomes an empty string, so the
    ''' parameter is always sent with a value rather than being left unset.
    ''' </summary>
    Private Shared Function CreateTextParameter(name As String, value As String) As SqlParameter
        Dim parameter As New SqlParameter(name, SqlDbType.NVarChar)
        parameter.Value = If(value, String.Empty)
        Return parameter
    End Function

    ''' <summary>
    ''' Wraps each dot-separated part in brackets so the result can only be read as an identifier.
    ''' "tblOrders.DueDate" becomes "[tblOrders].[DueDate]", "[Customer]" stays "[Customer]", and
    ''' Nothing gives "[]".
    ''' </summary>
    Private Shared Function QuoteIdentifier(name As String) As String
        Dim parts() As String = If(name, String.Empty).Split("."c)
        For i As Integer = 0 To parts.Length - 1
            Dim part As String = parts(i).Trim()
            ' An existing pair of enclosing brackets is stripped first, so already-quoted input is
            ' not double-wrapped.
            If part.Length >= 2 AndAlso part.StartsWith("[") AndAlso part.EndsWith("]") Then
                part = part.Substring(1, part.Length - 2)
            End If
            ' Closing brackets inside a name are doubled, following SQL Server's escaping rule.
            ' For example, "a]b" becomes "[a]]b]".
            parts(i) = "[" & part.Replace("]", "]]") & "]"
        Next
        Return String.Join(".", parts)
    End Function

    ''' <summary>
    ''' Reduces the caller's sort mode to one of two keywords. Only "DESC" in any case, ignoring
    ''' surrounding spaces, gives descending order; everything else, including Nothing or "down",
    ''' gives "ASC".
    ''' </summary>
    Private Shared Function SortDirection(mode As String) As String
        If String.Equals(If(mode, String.Empty).Trim(), "DESC", StringComparison.OrdinalIgnoreCase) Then
            Return "DESC"
        End If
        Return "ASC"
    End Function

#End Region

End Class
