' Serves sales data for trade-negotiation notifications, event logging, paged external order
' searches, order line details and invoice text-file export. Most methods open a new SqlConnection
' from the inherited ConnectionString, run one stored procedure, fill a DataTable and close and
' dispose the connection in Finally, so calls share no connection state. The query-text methods
' instead build SQL and pass it to the inherited GetDataTable. Invoice export takes two calls in
' order: GetInvoicesToGenerateTxtFile loads a DataSet, and GenerateTxtFile feeds its tables into a
' text-file layout read from an XML file.
Imports System.Data.SqlClient


Imports JalriNo.BusinessEntities
Imports JalriNo.Enums
Imports JalriNo.General.BusinessEntities
Imports JalriNo.Inventory.BusinessEntities

Partial Public Class DataManagerSales
    Inherits DataManagerCommon

#Region " Methods "
    ''' <summary>
    ''' Get mail notifications for tradeNegotiation from database.
    ''' </summary>
    Public Function MailNotificationsForTradeNegotiation(ByVal CustomerId As Integer, ByVal QueryType As String) As DataTable

        ' Passes the customer id and query type unchanged to the
        ' MailNotificationsForTradeNegotiation procedure, so the rows and columns returned depend
        ' wholly on that procedure.
        Dim table As New DataTable
        Dim c1 As New SqlConnection(Me.ConnectionString)
        Dim com1 As New SqlCommand

        ' Open runs before the Try, so a failure here leaves the method before Finally. Any
        ' failure after it still reaches Finally, which closes and disposes the connection.
        c1.Open()
        Try
            With com1
                .Connection = c1
                .CommandText = "MailNotificationsForTradeNegotiation"
                .CommandType = CommandType.StoredProcedure
                .Parameters.AddWithValue("@CustomerId", CustomerId)
                .Parameters.AddWithValue("@QueryType", QueryType)
                Dim da As New SqlDataAdapter(com1)
                da.Fill(table)
            End With

        Catch ex As Exception
            Throw ex

        Finally
            c1.Close()
            c1.Dispose()
        End Try

        ' If the procedure returns no rows, the table comes back empty, not Nothing.
        Return table

    End Function
    ''' <summary>
    ''' Obtains a list UserNotifications and its UserGroup 
    ''' </summary>
    Public Function GetUserNotifications() As DataTable
        ' Lists each user of the group named 'Admin Orders' who has a non-empty Email, with that
        ' user's notification flags. The LEFT JOIN matches on both group and user, so a user
        ' without a notification row still appears, with NULL flags. CreatedBy holds the server's
        ' current time from GETDATE(), not a stored value.
        Dim sql As String = " Select  tblUserGroups.name As NameGroup ,tblUsers.name As NameUser," +
                          "tblUsers.UserId,tblUserGroups.UserGroupId,tblUsers.Email,GETDATE() AS CreatedBy,tblNotificationCustomersAndUsers.IdNotificationCustomersAndUsers,tblNotificationCustomersAndUsers.OrderCreation,"

        sql += "tblNotificationCustomersAndUsers.Pending, tblNotificationCustomersAndUsers.Approved, tblNotificationCustomersAndUsers.Confirmed,"

        sql += "tblNotificationCustomersAndUsers.Rejectd, tblNotificationCustomersAndUsers.Day3, tblNotificationCustomersAndUsers.Day2, tblNotificationCustomersAndUsers.Day1, tblNotificationCustomersAndUsers.StartsOrderDay "


        sql += "From tblUserGroups "
        sql += "INNER Join tblUsers ON tblUserGroups.UserGroupId = tblUsers.UserGroupId "
        sql += "Left Join tblNotificationCustomersAndUsers On tblNotificationCustomersAndUsers.UserGroupId=tblUserGroups.UserGroupId And tblNotificationCustomersAndUsers.UserId =tblUsers.UserId "
        sql += " WHERE tblUserGroups.Name = 'Admin Orders' And tblUsers.Email IS NOT NULL  And tblUsers.Email <>'' "

        Return Me.GetDataTable(sql)
    End Function
    'ExcludeANegotiationStatus
    Public Function ExcludeANegotiationStatus() As DataTable
        ' The brackets keep the dotted name as a single table name; without them, SQL Server would
        ' read the part before the dot as a schema.
        Dim sql As String = " SELECT * FROM [Settings.Propagation]"

        Return Me.GetDataTable(sql)
    End Function

    ''' <summary>
    ''' Obtains a list Customers and Its Users 
    ''' </summary>
    Public Function GetUserNotificationsUsers() As DataTable
        ' Lists users linked to customers with IsPropagation=1 and a non-empty Email. The left
        ' join matches on UserId alone, so a user linked to two such customers appears once per
        ' customer. A user with several notification rows also repeats once per row.
        Dim sql As String = "SELECT tblCustomers.name AS NameCustomer,tblUsers.name AS NameUser,tblCustomers.CustomerId,tblUsers.UserId,tblUsers.Email,GETDATE() AS CreatedBy,tblNotificationCustomersAndUsers.IdNotificationCustomersAndUsers,tblNotificationCustomersAndUsers.OrderCreation,"

        sql += "tblNotificationCustomersAndUsers.Pending,tblNotificationCustomersAndUsers.Approved,tblNotificationCustomersAndUsers.Confirmed,"

        sql += "tblNotificationCustomersAndUsers.Rejectd,tblNotificationCustomersAndUsers.Day3,tblNotificationCustomersAndUsers.Day2,tblNotificationCustomersAndUsers.Day1,tblNotificationCustomersAndUsers.StartsOrderDay "

        sql += "FROM tblCustomers "
        sql += "INNER JOIN tblCustomersAndUsers ON tblCustomers.CustomerId = tblCustomersAndUsers.CustomerId "
        sql += "INNER JOIN tblUsers ON tblCustomersAndUsers.UserId =tblUsers.UserId "
        sql += "LEFT JOIN  tblNotificationCustomersAndUsers ON tblNotificationCustomersAndUsers.UserId =tblUsers.UserId "
        sql += "WHERE tblCustomers.IsPropagation=1 And tblUsers.Email IS NOT NULL And tblUsers.Email <>'' "

        Return Me.GetDataTable(sql)
    End Function

    Public Function GetCancelOrderTradeNegotiation() As DataTable


        ' Runs the parameterless CancelOrderTradeNegotiation procedure and returns the result set
        ' it produces. The table is empty if the procedure returns no rows.
        Dim table As New DataTable
        Dim c1 As New SqlConnection(Me.ConnectionString)
        Dim com1 As New SqlCommand

        c1.Open()
        Try
            With com1
                .Connection = c1
                .CommandText = "CancelOrderTradeNegotiation"
                .CommandType = CommandType.StoredProcedure
                Dim da As New SqlDataAdapter(com1)
                da.Fill(table)
            End With

        Catch ex As Exception
            Throw ex

        Finally
            c1.Close()
            c1.Dispose()
        End Try

        Return table


    End Function
#End Region
    ''' <summary>
    ''' Runs GetTradeConsolidatedByCustomer for one customer, with the command timeout raised to 300
    ''' seconds from the default of 30.
    ''' </summary>
    Public Function GetTradeConsolidatedByCustomer(customerId As Integer) As DataTable
        Dim table As New DataTable
        Dim c1 As New SqlConnection(Me.ConnectionString)
        Dim com1 As New SqlCommand

        c1.Open()
        Try
            With com1
                .Connection = c1
                .CommandTimeout = 300
                .CommandText = "GetTradeConsolidatedByCustomer"
                .CommandType = CommandType.StoredProcedure
                .Parameters.AddWithValue("@CustomerId", customerId)
                Dim da As New SqlDataAdapter(com1)
                da.Fill(table)
            End With

        Catch ex As Exception
            Throw ex

        Finally
            c1.Close()
            c1.Dispose()
        End Try

        Return table
    End Function
    ''' <summary>
    ''' Runs the parameterless GetWeekAvailableNewNegotiationMonthly procedure and returns its first
    ''' result set.
    ''' </summary>
    Public Function GetWeekAvailableNewNegotiationMonthly() As DataTable
        Dim table As New DataTable
        Dim c1 As New SqlConnection(Me.ConnectionString)
        Dim com1 As New SqlCommand

        c1.Open()
        Try
            With com1
                .Connection = c1
                .CommandText = "GetWeekAvailableNewNegotiationMonthly"
                .CommandType = CommandType.StoredProcedure
                Dim da As New SqlDataAdapter(com1)
                da.Fill(table)
            End With

        Catch ex As Exception
            Throw ex

        Finally
            c1.Close()
            c1.Dispose()
        End Try

        Return table
    End Function

    ''' <summary>
    ''' Runs the parameterless GetTradeNegotiationPendingApproval procedure and returns its first
    ''' result set.
    ''' </summary>
    Public Function GetTradeNegotiationPendingApproval() As DataTable
        Dim table As New DataTable
        Dim c1 As New SqlConnection(Me.ConnectionString)
        Dim com1 As New SqlCommand

        c1.Open()
        Try
            With com1
                .Connection = c1
                .CommandText = "GetTradeNegotiationPendingApproval"
                .CommandType = CommandType.StoredProcedure
                Dim da As New SqlDataAdapter(com1)
                da.Fill(table)
            End With

        Catch ex As Exception
            Throw ex

        Finally
            c1.Close()
            c1.Dispose()
        End Try

        Return table
    End Function
    ''' <summary>
    ''' save eventlog  
    ''' </summary>
    Public Function SaveEventLog(UserId As String, EventLogRecipient As String, EventType As String, Message As String) As Boolean
        ' Inserts one row into tblEventLogItems and resolves the recipient id, event type id and
        ' user name by subselects on their names. A name that matches no row stores NULL in that
        ' column; a name that matches several rows makes SQL Server raise an error. A failure is
        ' rethrown, so the method returns True or throws and never returns False.
        Dim cn As New SqlConnection(Me.ConnectionString)
        Dim sql As String = ""
        Dim updated As Boolean
        updated = False

        cn.Open()
        Try
            sql = "INSERT INTO [dbo].[tblEventLogItems]([EventLogRecipientId],[EventType],[LogDateTime],[User],[Category],[Source],[Message],[Entity],[Value],[Read],[UserId]) "
            sql &= "VALUES ( "
            sql &= "(SELECT EventLogRecipientId " &
            "FROM tblEventLogRecipients " &
            "WHERE Name = @EventLogRecipient), "
            sql &= "(SELECT EventTypeId " &
            "FROM tblEventTypes " &
            "WHERE Name = @EventType), "
            sql &= "GETDATE()," &
            "(SELECT Name " &
            "FROM tblUsers " &
            "WHERE UserId = @UserId), "
            ' Category gets the recipient name again and Source gets the literal 'Automatic
            ' Generation'. Entity and Value get NULL, Read gets 0, and the raw UserId goes last.
            sql &= "@EventLogRecipient,'Automatic Generation',@Message,NULL,NULL,0,@UserId"
            sql &= ")"

            Dim com1 As New SqlCommand(sql, cn)
            ' Nothing is replaced with an empty string, because a parameter whose value is Nothing
            ' counts as not supplied and the command fails.
            com1.Parameters.AddWithValue("@EventLogRecipient", If(EventLogRecipient, String.Empty))
            com1.Parameters.AddWithValue("@EventType", If(EventType, String.Empty))
            com1.Parameters.AddWithValue("@Message", If(Message, String.Empty))
            com1.Parameters.AddWithValue("@UserId", UserId)
            com1.ExecuteNonQuery()
            updated = True

        Catch ex As Exception
            Throw ex

        Finally
            cn.Close()
            cn.Dispose()
        End Try

        Return updated
    End Function

    ''' <summary>
    ''' Passes all four values to the procedure as strings, including DueDate and OrderLineId.
    ''' Converting them to the procedure's parameter types is left to SQL Server. The timeout is 300
    ''' seconds.
    ''' </summary>
    Public Function GetAdjusmentProductionOrder(PoNumber As String, DueDate As String, Item As String, OrderLineId As String) As DataTable
        Dim table As New DataTable
        Dim c1 As New SqlConnection(Me.ConnectionString)
        Dim com1 As New SqlCommand

        c1.Open()
        Try
            With com1
                .Connection = c1
                .CommandTimeout = 300
                .CommandText = "GetAdjusmentProductionOrder"
                .CommandType = CommandType.StoredProcedure
                .Parameters.AddWithValue("@PoNumber", PoNumber)
                .Parameters.AddWithValue("@DueDate", DueDate)
                .Parameters.AddWithValue("@Item", Item)
                .Parameters.AddWithValue("@OrderLineId", OrderLineId)
                Dim da As New SqlDataAdapter(com1)

                da.Fill(table)
            End With

        Catch ex As Exception
            Throw ex

        Finally
            c1.Close()
            c1.Dispose()
        End Try

        Return table
    End Function
    ''' <summary>
    ''' Perform a orders search by page and a defined item count
    ''' </summary>
    ''' <param name="filters">Class that encapsulate all search criteria</param>
    ''' <returns>Return an paginated orders result</returns>
    Public Function SearchExternalOrders(filters As SearchOrderFilter) As Dictionary(Of String, Object)
        ' Builds one SQL batch. First an aggregated query per order, filtered by the criteria,
        ' fills temp table #EXTERNALORDERS. Then a second SELECT sorts and pages that table. Each
        ' returned row carries the total match count in its first column, which becomes TotalRows,
        ' and Data holds the page rows.
        Dim result As New Dictionary(Of String, Object)

        ' Rows skipped before the page. For example, ItemsPage 25 and PageNumber 3 give 25 * 2 =
        ' 50, so the page starts at the 51st row. PageNumber must be at least 1, because 0 gives a
        ' negative OFFSET, which SQL Server rejects.
        Dim OmittedItems As Integer = filters.ItemsPage * (filters.PageNumber - 1)

        Dim sql As String = ""
        sql += " SELECT * INTO #EXTERNALORDERS FROM( "

        sql += " SELECT tblOrders.AllowLastTimeChanges, tblOrders.PrebookType, tblOrders.OrderId, tblOrders.InvoiceId, tblOrders.CompanyId, tblOrders.CustomerId, "
        sql += " tblOrders.PONumber, tblOrders.DueDate, tblOrders.FulfillmentDate, tblOrders.CarrierId, tblOrders.Comments, tblOrders.CutoffTime, "
        sql += " tblOrders.SalesPerson, tblOrders.DateCreated, tblOrders.CreatedBy, tblOrders.HouseMadeNeedsCreated, tblOrders.BillOfLading, "
        sql += " tblOrders.ShippingComments, tblOrders.PalletsShipped, tblOrders.SalesProgram, tblOrders.PalletExchange, tblOrders.Invoice, tblOrders.Freight, "
        sql += " tblCarriers.ShortName AS Carrier, tblOrders.DeliveryDate, qryCustomers_1.AccountNumber, qryCustomers_1.Name AS Customer, "
        sql += " qryCustomers_1.Address, qryCustomers_1.City, qryCustomers_1.State, qryCustomers_1.ZipCode, qryCustomers_1.GroupId, tblOrders.Released, "
        ' ISNULL turns missing line values into 0 before SUM, so an order with no lines, kept by
        ' the LEFT JOIN, shows totals of 0. If Boxes, Pack or Price is NULL on a line, that line
        ' adds 0 to TotalAmount.
        sql += " SUM(ISNULL(tblOrderLines.Boxes, 0)) AS TotalBoxes, "
        sql += " SUM(ISNULL(tblOrderLines.Boxes * tblOrderLines.Pack * tblOrderLines.Price, 0)) AS TotalAmount, tblOrders.IsMultiStoreOrder, "
        sql += " SUM(ISNULL(tblOrderLines.FullBoxes, 0)) AS TotalFullBoxes, tblOrders.FinalCustomerId, qryCustomers.Name AS FinalCustomer,tblOrders.OrderReference,tblOrders.IsMaster, tblOrders.IsRealOrder "
        sql += " FROM tblOrders LEFT OUTER JOIN"
        sql += " qryCustomers ON tblOrders.FinalCustomerId = qryCustomers.CustomerId LEFT OUTER JOIN"
        sql += " tblOrderLines ON tblOrders.OrderId = tblOrderLines.OrderId LEFT OUTER JOIN"
        sql += " qryCustomers AS qryCustomers_1 ON tblOrders.CustomerId = qryCustomers_1.CustomerId LEFT OUTER JOIN"
        sql += " tblPrebookTypes ON tblOrders.PrebookType = tblPrebookTypes.PrebookTypeId LEFT OUTER JOIN"
        sql += " tblCarriers ON tblOrders.CarrierId = tblCarriers.CarrierId"

        ' CompanyId always starts the WHERE clause, so every later condition can simply be
        ' appended with AND.
        sql += " WHERE tblOrders.CompanyId = " & filters.CompanyId.ToString

        ' SearchText must not be Nothing, because Trim is called on it. The trimmed text is also
        ' written back into the caller's filter object.
        If Not String.IsNullOrEmpty(filters.SearchText.Trim) Then
            filters.SearchText = filters.SearchText.Trim
            ' Text starting with P, O or S, in either case, is an exact OrderReference match. For
            ' example, 'P-120' matches only that reference. Any other text must parse as an
            ' Integer OrderId, so '4512' gives OrderId = 4512.
            Select Case filters.SearchText.Substring(0, 1)
                Case "P", "p", "o", "O", "s", "S"
                    sql += " AND tblOrders.OrderReference = '" & Replace(filters.SearchText.ToString, "'", "''") & "' "
                Case Else
                    sql += " AND ( "
                    Dim number As Integer
                    Try
                        number = Integer.Parse(filters.SearchText)
                        sql += "tblOrders.OrderId = " & number.ToString
                    Catch ex As Exception
                        ' Text that does not parse compares OrderId with ' '. SQL Server converts
                        ' that to 0, so only an order with id 0 could match.
                        sql += "tblOrders.OrderId = ' ' "
                    End Try
                    sql += " ) "
            End Select
        End If

        ' The string "-1" means no customer filter. Any other value is passed through ToIdList
        ' into the IN list. The final customer and location filters use the same rule.
        If filters.Customers <> "-1" Then
            sql += " AND tblOrders.CustomerId IN (" & ToIdList(filters.Customers) & ")"
        End If

        If filters.FinalCustomer <> "-1" Then
            sql += " AND tblOrders.FinalCustomerId IN (" & ToIdList(filters.FinalCustomer) & ")"
        End If

        ' For numeric filters such as group, sales program, carrier and sale type, -1 means the
        ' filter is skipped.
        If filters.CustomerGroupId <> -1 Then
            sql += " AND qryCustomers_1.GroupId = " & filters.CustomerGroupId.ToString
        End If

        If filters.SalesProgramId <> -1 Then
            sql += " AND tblOrders.SalesProgram = " & filters.SalesProgramId.ToString
        End If

        If filters.LocationId <> "-1" Then
            sql += " AND tblOrders.FacilityId IN (" & ToIdList(filters.LocationId.ToString) & ")"
        End If

        If filters.CarrierId <> -1 Then
            sql += " AND tblOrders.CarrierId = " & filters.CarrierId.ToString
        End If

        If filters.SalesPersonId <> -1 Then
            ' With GroupId 2 the salesperson filter is wider. An order matches when its customer's
            ' salesperson is that id, or when its customer or final customer is linked to that
            ' user in tblCustomersAndUsers. Any other group matches only on the customer's
            ' salesperson.
            If filters.GroupId = 2 Then
                sql += " AND (qryCustomers_1.SalesPersonId = " & filters.SalesPersonId.ToString
                sql += " OR  tblOrders.CustomerId IN (SELECT CustomerId FROM tblCustomersAndUsers WHERE UserId = " & filters.SalesPersonId.ToString & ") OR tblOrders.FinalCustomerId IN (SELECT CustomerId FROM tblCustomersAndUsers WHERE UserId = " & filters.SalesPersonId.ToString & "))"
            Else
                sql += " AND qryCustomers_1.SalesPersonId = " & filters.SalesPersonId.ToString
            End If
        End If

        ' DateFrom is always applied, so every search needs a start date. The compared column
        ' comes from DateColumn, and the date goes in as quoted text with single quotes doubled,
        ' so SQL Server converts it.
        sql += " AND tblOrders." & QuoteIdentifier(filters.DateColumn) & " >= '" & Replace(filters.DateFrom, "'", "''") & "'"

        If filters.DateTo <> "" Then
            sql += " AND tblOrders." & QuoteIdentifier(filters.DateColumn) & " <= '" & Replace(filters.DateTo, "'", "''") & "'"
        End If

        If filters.SaleTypeId <> -1 Then
            sql += " AND tblOrders.PrebookType = " & filters.SaleTypeId.ToString
        End If

        ' Each chosen status adds its own AND, so picking two statuses returns only orders that
        ' meet both. Strings that differ from these exact cases add nothing. Bonded tests the
        ' final customer (qryCustomers), so orders with no final customer are excluded by it.
        If filters.OrderStatuses.Count > 0 Then
            For Each status As String In filters.OrderStatuses
                Select Case status
                    Case "Ficticious"
                        sql += " AND tblOrders.IsRealOrder = 0 "

                    Case "Master"
                        sql += " AND tblOrders.IsMaster = 1 "

                    Case "Draf"
                        sql += " AND tblOrders.Released = 0 "

                    Case "Bonded"
                        sql += " AND qryCustomers.IsBonded = 1 "

                    Case "Aut. Renewal"
                        sql += " AND tblOrders.IsAutoRenewal = 1 "
                End Select
            Next
        End If

        ' Tags and References are substring matches: the text is wrapped in % on both sides.
        If Not String.IsNullOrEmpty(filters.Tags.Trim) Then
            sql += " AND ( tblOrders.Tags LIKE '%" & Replace(filters.Tags, "'", "''") & "%' ) "
        End If

        If Not String.IsNullOrEmpty(filters.References.Trim) Then
            sql += " AND ( tblOrders.PONumber LIKE '%" & Replace(filters.References, "'", "''") & "%' ) "
        End If

        ' ShippingDay and WeekDay are parsed as Long with invariant culture before being placed in
        ' the SQL. For example, ' 3 ' becomes 3, while 'Mon' throws FormatException out of the
        ' method.
        If filters.ShippingDay <> "" Then
            sql += " AND tblOrders.ShippingDay = " & Long.Parse(filters.ShippingDay.ToString.Trim, System.Globalization.NumberStyles.Integer, System.Globalization.CultureInfo.InvariantCulture).ToString(System.Globalization.CultureInfo.InvariantCulture)
        End If

        If filters.WeekDay <> "" Then
            sql += " AND tblOrders.WeekDay = " & Long.Parse(filters.WeekDay.ToString.Trim, System.Globalization.NumberStyles.Integer, System.Globalization.CultureInfo.InvariantCulture).ToString(System.Globalization.CultureInfo.InvariantCulture)
        End If

        ' OrdersNotIncluded ids are joined with commas and passed through ToIdList to exclude
        ' those orders.
        If filters.OrdersNotIncluded.Count > 0 Then
            sql += " AND tblOrders.OrderId NOT IN (" & ToIdList(String.Join(",", filters.OrdersNotIncluded)) & ") "
        End If

        ' The GROUP BY must list every column of the select that is not aggregated. A column added
        ' to the select must also be added here, or SQL Server rejects the query.
        sql += " GROUP BY tblOrders.AllowLastTimeChanges, tblOrders.PrebookType, tblOrders.OrderId, tblOrders.InvoiceId, tblOrders.CompanyId, tblOrders.CustomerId, "
        sql += " tblOrders.PONumber, tblOrders.DueDate, tblOrders.FulfillmentDate, tblOrders.CarrierId, tblOrders.Comments, tblOrders.CutoffTime, "
        sql += " tblOrders.SalesPerson, tblOrders.DateCreated, tblOrders.CreatedBy, tblOrders.HouseMadeNeedsCreated, tblOrders.BillOfLading, "
        sql += " tblOrders.ShippingComments, tblOrders.SalesProgram, tblOrders.PalletsShipped, tblOrders.PalletExchange, tblOrders.Invoice, tblOrders.Freight, "
        sql += " tblCarriers.ShortName, tblOrders.DeliveryDate, qryCustomers_1.AccountNumber, qryCustomers_1.Name, qryCustomers_1.GroupId, "
        sql += " qryCustomers_1.Address, qryCustomers_1.City, qryCustomers_1.State, qryCustomers_1.ZipCode, tblOrders.Released, "
        sql += " tblOrders.IsMultiStoreOrder, tblOrders.FinalCustomerId, qryCustomers.Name,tblOrders.OrderReference,tblOrders.IsMaster, tblOrders.IsRealOrder "
        ' SQL Server requires an alias on a derived table used in FROM, even though it is never
        ' referenced.
        sql += " ) as TemTable "

        ' The count subquery covers the whole temp table, so each page row repeats the full match
        ' count before OFFSET/FETCH trims the page.
        sql += "SELECT (SELECT COUNT(1) TotalRows from #EXTERNALORDERS), * FROM #EXTERNALORDERS "
        ' Direction is DESC only when SortMode trims to DESC in any case; Nothing or any other
        ' value gives ASC. SortBy must name a column of the temp table, such as Customer or
        ' TotalAmount, and OFFSET needs this ORDER BY.
        sql += String.Format("ORDER BY {0} {1} ", QuoteIdentifier(filters.SortBy.Trim), If(String.Equals(If(filters.SortMode, String.Empty).Trim, "DESC", StringComparison.OrdinalIgnoreCase), "DESC", "ASC"))
        sql += String.Format("OFFSET {0} ROWS FETCH NEXT {1} ROWS ONLY ", OmittedItems, filters.ItemsPage)

        Dim dt As DataTable = Me.GetDataTable(sql)

        Dim totalRecords As Integer = 0
        ' The total is read from the first returned row. So a page past the last one, for example
        ' page 5 when 60 rows match at 25 per page, returns TotalRows 0.
        If Not dt Is Nothing And dt.Rows.Count > 0 Then
            totalRecords = Convert.ToInt32(dt.Rows(0)(0))
        End If

        result.Add("TotalRows", totalRecords)
        result.Add("Data", dt)

        Return result
    End Function

    ''' <summary>
    ''' Obtains an order details
    ''' </summary>
    ''' <returns>
    ''' Dictionary with Data information
    ''' </returns>
    Public Function GetExternalOrderLines(OrderId As Integer) As Dictionary(Of String, Object)
        ' Loads one order's lines through GetOrderLines. It then builds a parallel list, in the
        ' same row order, of dictionaries holding a ProductCode: the product's category code, a
        ' dash and the recipe id.
        Dim dataProductoManager As New DataManagerProducts(Me.ConnectionString)
        Dim dtOrderLines As DataTable = GetOrderLines(OrderId)
        Dim productAditional As New List(Of Dictionary(Of String, Object))

        For Each dr As DataRow In dtOrderLines.Rows
            Dim product As New Dictionary(Of String, Object)

            ' The original product and recipe are used only when both are present; otherwise the
            ' current ProductId and RecipeId are used. Format with "#00000" pads to five digits,
            ' so 42 becomes 00042 and 123456 stays 123456.
            If dr("OriginalProductId") IsNot DBNull.Value And dr("OriginalRecipeId") IsNot DBNull.Value Then
                product.Add("ProductCode", dataProductoManager.GetProductCategoryCode(CInt(dr("OriginalProductId"))) + "-" + Format(dr("OriginalRecipeId"), "#00000"))
            Else
                product.Add("ProductCode", dataProductoManager.GetProductCategoryCode(CInt(dr("ProductId"))) + "-" + Format(dr("RecipeId"), "#00000"))
            End If

            productAditional.Add(product)
        Next

        Dim result As New Dictionary(Of String, Object)
        result.Add("Data", dtOrderLines)
        result.Add("AditionalData", productAditional)

        Return result
    End Function

    ''' <summary>
    ''' Runs GetInfoInvoices with the invoice id string and file type. Fill on a DataSet makes each
    ''' result set its own table, which GenerateTxtFile then uses. Fill opens the closed connection
    ''' and closes it again, and Using disposes it on return. The timeout is 500 seconds.
    ''' </summary>
    Public Function GetInvoicesToGenerateTxtFile(InvoiceIds As String, TypeFile As Integer) As DataSet
        Dim dta As New DataTable
        Dim dst As New DataSet

        Dim cmm As New SqlCommand

        Using cn As New SqlConnection(Me.ConnectionString)
            cmm.Connection = cn
            cmm.CommandTimeout = 500
            cmm.CommandText = "GetInfoInvoices"
            cmm.CommandType = CommandType.StoredProcedure
            cmm.Parameters.AddWithValue("@InvoiceIds", InvoiceIds)
            cmm.Parameters.AddWithValue("@TipoArchivo", TypeFile)
            Dim da As New SqlDataAdapter(cmm)
            da.Fill(dst)

            Return dst
        End Using

    End Function

    ''' <summary>
    ''' Reads the text-file layout from the XML file at pathConfiguration and binds the DataSet's
    ''' tables as its source. It then builds the file and returns its bytes as the only item in a
    ''' list.
    ''' </summary>
    Public Function GenerateTxtFile(FileName As String, pathConfiguration As String, dtsetInformation As DataSet, TypeFile As Integer) As List(Of Byte())
        Dim tFile As New GalviNor.Core.Text.TextFile
        Dim objectFinal As String = String.Empty
        Dim listTxt As New List(Of Byte())
        Dim serTextFile As New System.Xml.Serialization.XmlSerializer(GetType(GalviNor.Core.Text.TextFile))
        Dim bFormat As New System.Runtime.Serialization.Formatters.Soap.SoapFormatter


        Using reader As New System.IO.StreamReader(pathConfiguration)
            ' The deserialized layout replaces the empty TextFile created above. The reader is
            ' closed as soon as deserialization ends.
            tFile = serTextFile.Deserialize(reader.BaseStream)
        End Using

        tFile.ItemsSource = dtsetInformation.Tables

        ' TypeFile 1 and 2 each keep only sections whose names contain that type's marker text,
        ' matched case-sensitively. Any other value keeps all sections.
        Select Case TypeFile
            Case 1
                tFile.Sections = tFile.Sections.Where(Function(x) x.Name.Contains("ALDI")).ToList
            Case 2
                tFile.Sections = tFile.Sections.Where(Function(x) x.Name.Contains("COTSCO")).ToList
            Case Else

        End Select

        listTxt.Add(tFile.BuldTextFile)

        Return listTxt
    End Function

    ''' <summary>
    ''' Runs GetcustomersUserRule with the stage type and customer. The function declares no return
    ''' type, so it returns Object, and callers must cast the result to DataTable.
    ''' </summary>
    Public Function GetDaysOfValidity(NegotiationStageTypeId As Integer, CustomerId As Integer)
        Dim table As New DataTable
        Dim c1 As New SqlConnection(Me.ConnectionString)
        Dim com1 As New SqlCommand
        c1.Open()
        Try
            With com1
                .Connection = c1
                .CommandTimeout = 300
                .CommandText = "GetcustomersUserRule"
                .CommandType = CommandType.StoredProcedure
                .Parameters.AddWithValue("@type ", NegotiationStageTypeId)
                .Parameters.AddWithValue("@customerId", CustomerId)
                Dim da As New SqlDataAdapter(com1)
                da.Fill(table)
            End With
        Catch ex As Exception
            Throw ex
        Finally
            c1.Close()
            c1.Dispose()
        End Try
        Return table
    End Function

    ''' <summary>
    ''' Runs GetDaysOfValidityParent for one parent id and returns the table as Object, since no
    ''' return type is declared.
    ''' </summary>
    Public Function GetDaysOfValidityParent(parent As Integer)
        Dim table As New DataTable
        Dim c1 As New SqlConnection(Me.ConnectionString)
        Dim com1 As New SqlCommand
        c1.Open()
        Try
            With com1
                .Connection = c1
                .CommandTimeout = 300
                .CommandText = "GetDaysOfValidityParent"
                .CommandType = CommandType.StoredProcedure
                .Parameters.AddWithValue("@parent ", parent)
                Dim da As New SqlDataAdapter(com1)
                da.Fill(table)
            End With
        Catch ex As Exception
            Throw ex
        Finally
            c1.Close()
            c1.Dispose()
        End Try
        Return table
    End Function

    ''' <summary>
    ''' Builds a comma list of flower ids and selects those flowers from qryflowers, with FlowerType
    ''' and primarycolor trimmed. For example, {4, 9, 12} gives '4,9,12' once the trailing comma is
    ''' cut off.
    ''' </summary>
    Public Function GetFlowers(listOfSystemFlowersId As List(Of Integer), listOfSystemColorId As List(Of Integer), listOfSystemTypeId As List(Of Integer)) As DataTable
        Dim stListFlowersId As String = ""

        For Each flower As Integer In listOfSystemFlowersId
            stListFlowersId += flower.ToString + ","
        Next
        ' The id list must hold at least one id. When it is empty, Substring gets length -1 and
        ' throws ArgumentOutOfRangeException.
        stListFlowersId = stListFlowersId.Substring(0, stListFlowersId.Length - 1)
        Dim SQl As String = "SELECT  LTRIM(RTRIM(FlowerType))AS FlowerType,LTRIM(RTRIM(primarycolor))AS primarycolor ,variety,* FROM qryflowers where flowerid IN(" + stListFlowersId + ")"
        Return Me.GetDataTable(SQl)
    End Function
End Class
