' Reads and writes invoice, sales-budget, credit and payment data for the sales data manager. It
' builds SQL text and runs it either through the inherited GetDataTable or through its own
' SqlConnection and SqlCommand. Invoice line reads come from orders or from store orders, and
' GetInvoiceLines picks the branch from the stored invoice row. Credit, discount and payment
' figures are sums over tblInvoicesAndPayments or qryInvoicesAndPayments, split by AccountType and
' PaymentType and rounded to two places. InsertSalesBudget and ApplyDiscount run their deletes,
' inserts and updates inside one transaction and report failure as False rather than throwing.
' ApplyDiscount reads the invoice balance through GetBalance first.
Imports JalriNo.BusinessEntities
Imports JalriNo.Enums
Imports System.Data.SqlClient
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Common.DataAccess
Imports JalriNo.Inventory.BusinessEntities
Imports JalriNo.SupplyChain.DataAccess
Imports JalriNo.SupplyChain.BusinessEntities
Imports JalriNo.Products.DataAccess
Imports JalriNo.Products.BusinessEntities
Imports JalriNo.Hardgoods.DataAccess
Imports JalriNo.General.BusinessEntities
Imports JalriNo.General
Imports JalriNo.General.DataAccess

Partial Public Class DataManagerSales
    Inherits DataManagerCommon

#Region "Functions"


#Region "Invoice"

    ''' <summary>
    ''' The first SELECT handles orders by OrderId, and the second handles store orders by
    ''' StoreOrderId. Both lists go through ToIdList, and an empty list matches no row.
    ''' </summary>
    Public Function GetInvoiceHeader(OrderIds As String, StoreOrderIds As String) As DataTable

        Dim sQuery As String

        sQuery = " SELECT tblOrders.OrderId, NULL AS StoreOrderId, tblOrders.Invoice, tblOrders.CustomerId, tblOrders.CustomerId AS ShipToId, tblCustomers.SalespersonId, tblOrders.SalesPerson, tblCustomers.AccountNumber, tblOrders.PONumber, "
        sQuery += " tblOrders.CarrierId, tblCarriers.Name AS Carrier, tblOrders.DueDate, tblOrders.SaleTypeId, "
        ' TotalBoxes and TotalAmount come from correlated subqueries over the order's lines, not
        ' from the invoice. For example, lines of 2 boxes × pack 25 × 0.40 and 1 box × pack 10 ×
        ' 1.00 give TotalAmount 30.00.
        sQuery += " (SELECT SUM(Boxes) FROM tblOrderLines WHERE      (OrderId = tblOrders.OrderId)) AS TotalBoxes, "
        sQuery += " (SELECT SUM(Boxes * Pack * Price) FROM tblOrderLines WHERE (OrderId = tblOrders.OrderId)) AS TotalAmount "
        sQuery += " FROM tblCustomers INNER JOIN "
        sQuery += " tblOrders INNER JOIN "
        sQuery += " tblCarriers ON tblOrders.CarrierId = tblCarriers.CarrierId ON tblCustomers.CustomerId = tblOrders.CustomerId INNER JOIN "
        sQuery += " tblUsers ON tblCustomers.SalespersonId = tblUsers.UserId "
        ' For plain orders, ShipToId repeats CustomerId. In the store-order SELECT, the same
        ' position holds StoreId, because UNION matches columns by position.
        sQuery += " WHERE OrderId IN (" & If(ToIdList(OrderIds) = "", "NULL", ToIdList(OrderIds)) & ")"
        sQuery += " AND Invoice IS NOT NULL"
        ' Only rows whose IsMultiStoreOrder is 0 or 1 pass this test, so an order with a NULL flag
        ' is dropped. Only InvoicingMode 0 orders are taken.
        sQuery += " AND (tblOrders.IsMultiStoreOrder = 0 OR tblOrders.IsMultiStoreOrder = 1) "
        sQuery += " AND tblOrders.InvoicingMode = 0 "

        ' UNION, rather than UNION ALL, drops any row that is identical in both halves.
        sQuery += " UNION "


        sQuery += " SELECT OrderId, StoreOrderId, Invoice, CustomerId, StoreId, "
        sQuery += " (SELECT SalespersonId FROM tblCustomers WHERE CustomerId = StoreOrders.CustomerId) AS SalespersonId, "
        sQuery += " (SELECT Salesperson FROM tblOrders WHERE OrderId = StoreOrders.OrderId) AS Salesperson, "
        sQuery += " (SELECT AccountNumber FROM tblCustomers WHERE CustomerId = StoreOrders.CustomerId) AS AccountNumber, "
        sQuery += " PONumber, CarrierId, Carrier, DueDate, SaleTypeId, TotalBoxes, TotalAmount "
        sQuery += " FROM qryStoreOrdersToInvoice AS StoreOrders "
        sQuery += " WHERE StoreOrderId IN (" & If(ToIdList(StoreOrderIds) = "", "NULL", ToIdList(StoreOrderIds)) & ")"
        sQuery += " AND Invoice IS NOT NULL"
        ' This ORDER BY sorts the combined result of both SELECTs. It does not sort only the
        ' second one.
        sQuery += " ORDER BY OrderId"


        Return Me.GetDataTable(sQuery)

    End Function

    ''' <summary>
    ''' Sets the default view's sort to SortBy followed by SortMode, for example "PaymentDate DESC",
    ''' and returns a new table with the rows copied in that order. An unknown column name in SortBy
    ''' makes the Sort assignment throw.
    ''' </summary>
    Private Function SortTable(rView As DataTable, SortBy As String, SortMode As String) As DataTable
        rView.DefaultView.Sort = SortBy & " " & SortMode
        Return rView.DefaultView.ToTable()
    End Function


    ''' <summary>
    ''' A StoreOrderId of -1 selects the plain-order query, and any other value selects the
    ''' store-order query. The result is the DataTable from GetDataTable, returned without a
    ''' declared type.
    ''' </summary>
    Public Function GetInvoiceLinesByOrderId(OrderId As Integer,
                                             StoreOrderId As Integer
                                             )

        Dim rView As New DataTable
        Dim sQuery As String
        If StoreOrderId = -1 Then


            ' Plain orders are linked to their invoice through tblInvoices.OrderId. Quantities and
            ' costs are taken from the matching tblInvoiceLines row, not from the order line.
            sQuery = "SELECT tblOrderLines.LineId, tblOrderLines.Pack,tblOrderLines.Name, tblOrderLines.Price,ISNULL(tblOrderLines.Slot, '') AS Slot, tblInvoiceLInes.Boxes, tblInvoiceLInes.UnitsCost, tblInvoiceLInes.TotalCost, tblInvoices.TotalAmount, tblInvoices.Invoice, " &
             " ISNULL(tblOrderLines.UPCBox, '') AS Upc"
            sQuery += " FROM tblOrderLines "
            sQuery += " INNER JOIN  tblInvoices on tblInvoices.OrderId = tblOrderLines.OrderId "
            sQuery += " INNER JOIN  tblInvoiceLInes on tblInvoiceLInes.Invoice = tblInvoices.Invoice "
            sQuery += " And tblOrderLines.LineId = tblInvoiceLInes.OrderLineId "
            ' Invoice lines with zero or fewer boxes are left out here. The store-order query has
            ' no such filter.
            sQuery += " WHERE tblInvoiceLInes.Boxes > 0 AND tblOrderLines.OrderId =" & OrderId.ToString

        Else


            sQuery = "  SELECT tblOrderLines.LineId, tblOrderLines.ProductId, tblOrderLines.RecipeId, tblOrderLines.Name, ISNULL(tblOrderLines.Slot, '') AS Slot, " &
             " ISNULL(tblOrderLines.VendorCode, '') AS VendorCode, tblOrderLines.BoxCode, tblOrderLines.Pack, tblOrderLines.Stems, tblInvoiceLInes.Boxes, tblOrderLines.CustomerPackUnit, " &
             " tblOrderLines.CustPrice, tblOrderLinesAndCustomers.Price, tblStoreOrders.StoreId, tblInvoiceLInes.Boxes * tblOrderLines.Pack * tblInvoiceLines.UnitsCost AS [Amount] " &
            " ,tblInvoiceLines.Boxes, tblInvoiceLines.UnitsCost, tblInvoiceLines.TotalCost, tblInvoices.TotalAmount, " &
            " ISNULL(tblOrderLines.UPCBox, '') AS Upc "

            sQuery += " FROM tblOrderLines INNER JOIN "
            ' tblOrderLinesAndCustomers holds a per-customer row for each order line. Joining it
            ' on CustomerId = StoreId picks the price for this store only.
            sQuery += " tblOrderLinesAndCustomers On tblOrderLines.LineId = tblOrderLinesAndCustomers.LineId INNER JOIN "
            sQuery += " tblStoreOrders On tblOrderLines.OrderId = tblStoreOrders.OrderId And "
            sQuery += " tblOrderLinesAndCustomers.CustomerId = tblStoreOrders.StoreId "
            sQuery += " inner Join tblInvoices On tblInvoices.StoreOrderId = tblStoreOrders.StoreOrderId "
            ' Amount is computed per line as invoiced boxes × pack × unit cost. For example, 3
            ' boxes × pack 10 × 0.50 gives 15.00.
            sQuery += " inner Join tblInvoiceLines On tblInvoices.Invoice =  tblInvoiceLines.Invoice AND tblInvoiceLines.OrderLineId = tblOrderLines.LineId"

            sQuery += " WHERE tblStoreOrders.StoreOrderId = " & StoreOrderId.ToString

        End If

        rView = Me.GetDataTable(sQuery)

        Return rView

    End Function
    Public Function GetInvoiceLines(InvoiceId As Integer) As DataTable
        Dim rView As New DataTable
        Dim sQuery As String
        Dim cnWFDB As New SqlConnection(SqlConnString)
        Dim cmWFDB As New SqlCommand
        Dim drWFDB As SqlDataReader

        Try

            cnWFDB.Open()
            cmWFDB.Connection = cnWFDB
            cmWFDB.CommandType = CommandType.Text


            ' Only the invoice header row is read here, to learn whether it belongs to a store
            ' order. The lines themselves come from GetInvoiceLinesByOrderId.
            sQuery = "Select * FROM tblInvoices WHERE Invoice = " & InvoiceId.ToString

            cmWFDB.CommandText = sQuery

            drWFDB = cmWFDB.ExecuteReader
            ' When no invoice matches, rView stays the empty DataTable created above.
            If drWFDB.Read Then
                ' A NULL StoreOrderId marks an invoice raised from a plain order.
                If drWFDB.Item("StoreOrderId") Is DBNull.Value Then
                    rView = GetInvoiceLinesByOrderId(drWFDB.Item("OrderId"))
                Else
                    rView = Me.GetInvoiceLinesByOrderId(drWFDB.Item("OrderId"),
                                                        drWFDB.Item("StoreOrderId"))
                End If

            End If

        Catch ex As Exception

            ' Rethrowing with Throw ex resets the exception's stack trace to this line.
            Throw ex

        Finally

            ' The reader is closed before the connection, in the Finally block, so it is released
            ' on both the success path and the error path.
            If drWFDB IsNot Nothing Then
                If Not drWFDB.IsClosed Then
                    drWFDB.Close()
                    drWFDB.Dispose()
                End If
            End If
            cmWFDB.Dispose()
            cnWFDB.Close()
            cnWFDB.Dispose()

        End Try

        Return rView
    End Function
    ''' <summary>
    ''' Returns the Budget value of the first tblSalesBudget row for the customer, year and month,
    ''' or 0 when there is no row.
    ''' </summary>
    Public Function GetBudget(CustomerId As Integer, Year As Integer, Month As Integer) As Single
        Dim Budget As Single = 0
        Dim sQuery As String
        Dim CnWFDB As New SqlConnection(SqlConnString)
        Dim cmWFDB As SqlCommand
        Dim drWFDB As SqlDataReader
        Try
            CnWFDB.Open()
            sQuery = "Select * FROM tblSalesBudget"
            sQuery += " WHERE CustomerId = " & CustomerId.ToString
            sQuery += " And Year = " & Year.ToString
            sQuery += " And Month = " & Month.ToString
            sQuery += " ORDER BY Year, Month ASC"

            cmWFDB = New SqlCommand(sQuery, CnWFDB)
            drWFDB = cmWFDB.ExecuteReader

            If drWFDB.Read Then
                ' The Budget column is converted implicitly to Single. A DBNull value here throws,
                ' and the exception is rethrown below.
                Budget = drWFDB("Budget")
            End If

        Catch ex As Exception

            Throw ex

        Finally

            If drWFDB IsNot Nothing Then
                If Not drWFDB.IsClosed Then
                    drWFDB.Close()
                    drWFDB.Dispose()
                End If
            End If
            CnWFDB.Close()
            If cmWFDB IsNot Nothing Then cmWFDB.Dispose()
            CnWFDB.Dispose()
        End Try

        Return Budget
    End Function
    ''' <summary>
    ''' Writes all twelve months for one customer and year, replacing any rows already there.
    ''' Everything runs in one transaction, so either every month is written or none is.
    ''' </summary>
    Public Function InsertSalesBudget(CustomerId As Integer, Year As Integer, Budgets() As Single) As Boolean
        Dim cnWFDB As New SqlConnection(SqlConnString)
        Dim cmWFDB As New SqlCommand
        Dim sQuery As String
        Dim tran As SqlTransaction
        Try
            cnWFDB.Open()

            tran = cnWFDB.BeginTransaction

            cmWFDB.Connection = cnWFDB
            cmWFDB.Transaction = tran
            cmWFDB.CommandType = CommandType.Text

            ' A Nothing Budgets array skips the loop, but the empty transaction still commits and
            ' the method returns True.
            If Budgets IsNot Nothing Then
                For i As Integer = 0 To 11
                    Dim Budget As Single
                    ' A Budgets array shorter than twelve makes the index throw, and that month is
                    ' written as 0. For example, a 3-element array gives budgets for months 1 to 3
                    ' and zeros for months 4 to 12.
                    Try
                        Budget = Budgets(i)
                    Catch
                        Budget = 0
                    End Try

                    ' The existing row is deleted before the insert, so re-running for the same
                    ' customer and year leaves exactly one row per month.
                    sQuery = "DELETE FROM tblSalesBudget"
                    sQuery += " WHERE CustomerId = " & CustomerId.ToString
                    sQuery += " And Year = " & Year.ToString
                    sQuery += " And Month = " & (i + 1).ToString

                    cmWFDB.CommandText = sQuery
                    cmWFDB.ExecuteNonQuery()

                    sQuery = "INSERT INTO tblSalesBudget (CustomerId, Year, Month, Budget)"
                    sQuery += " VALUES (" & CustomerId.ToString
                    ' The budget is formatted with the invariant culture, so the SQL always gets a
                    ' dot as the decimal separator whatever the machine's locale.
                    sQuery += "," & Year.ToString & "," & (i + 1).ToString & "," & Budget.ToString(System.Globalization.CultureInfo.InvariantCulture)
                    sQuery += ")"
                    cmWFDB.CommandText = sQuery
                    cmWFDB.ExecuteNonQuery()


                Next
            End If

            tran.Commit()

            Return True
        Catch
            ' Any failure rolls back every month's delete and insert and is reported as False. The
            ' exception itself is not passed on.
            If tran IsNot Nothing Then tran.Rollback()
            Return False
        Finally
            cnWFDB.Close()
            If tran IsNot Nothing Then tran.Dispose()
            cmWFDB.Dispose()
            cnWFDB.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns -1 for an empty PONumber, for no match, and for a NULL CustomerId.
    ''' </summary>
    Public Function GetCustomerId(InvoiceTypeId As Integer,
                                  ByVal PONumber As String
                                  ) As Integer


        Dim rView As New DataTable
        Dim sQuery As String

        If PONumber = "" Then Return -1

        ' PONumber is passed by value here. It is spliced into the SQL below exactly as
        ' FormatToSQL leaves it, with no quotes added by this method.
        FormatToSQL(PONumber)

        ' When several invoices match, TOP 1 without an ORDER BY returns whichever matching row
        ' the server yields first.
        sQuery = "Select TOP 1 CustomerId FROM tblInvoices "
        sQuery += " WHERE InvoiceTypeId = " _
               & InvoiceTypeId.ToString _
               & " And PONumber = " & PONumber

        rView = Me.GetDataTable(sQuery)

        If rView.Rows.Count = 0 Then
            GetCustomerId = -1
        ElseIf rView.Rows(0)("CustomerId") Is DBNull.Value Then
            GetCustomerId = -1
        Else
            GetCustomerId = rView.Rows(0)("CustomerId")
        End If
        rView.Dispose()

    End Function

    ''' <summary>
    ''' Overload keyed by invoice number instead of PO number. It uses the same -1 results for no
    ''' row and for a NULL CustomerId.
    ''' </summary>
    Public Function GetCustomerId(InvoiceTypeId As Integer,
                                  ByVal Invoice As Integer
                                  ) As Integer

        Dim rView As New DataTable
        Dim sQuery As String

        sQuery = "Select TOP 1 CustomerId FROM tblInvoices "
        sQuery += " WHERE InvoiceTypeId = " _
               & InvoiceTypeId.ToString _
               & " And Invoice = " & Invoice.ToString

        rView = Me.GetDataTable(sQuery)

        If rView.Rows.Count = 0 Then
            GetCustomerId = -1
        ElseIf rView.Rows(0)("CustomerId") Is DBNull.Value Then
            GetCustomerId = -1
        Else
            GetCustomerId = rView.Rows(0)("CustomerId")
        End If
        rView.Dispose()

    End Function

    ''' <summary>
    ''' Looks up the first customer whose invoice in qryInvoices ships to the given store, using
    ''' ShipToId. It returns -1 when none is found.
    ''' </summary>
    Public Function GetCustomerIdByStoreId(InvoiceTypeId As Integer,
                                  ByVal StoreId As Integer
                                  ) As Integer

        Dim rView As New DataTable
        Dim sQuery As String

        sQuery = "Select TOP 1 CustomerId FROM qryInvoices "
        sQuery += " WHERE InvoiceTypeId = " _
               & InvoiceTypeId.ToString _
               & " And ShipToId = " & StoreId.ToString

        rView = Me.GetDataTable(sQuery)

        If rView.Rows.Count = 0 Then
            GetCustomerIdByStoreId = -1
        ElseIf rView.Rows(0)("CustomerId") Is DBNull.Value Then
            GetCustomerIdByStoreId = -1
        Else
            GetCustomerIdByStoreId = rView.Rows(0)("CustomerId")
        End If
        rView.Dispose()

    End Function

    Public Function GetCustomerIdByAccountNumber(InvoiceTypeId As Integer,
                                  ByVal AccountNumber As String
                                  ) As Integer

        Dim rView As New DataTable
        Dim sQuery As String

        sQuery = "Select TOP 1 CustomerId FROM qryInvoices "
        sQuery += " WHERE InvoiceTypeId = " & InvoiceTypeId.ToString
        ' The account number may match either the bill-to account or the ship-to account. Single
        ' quotes are doubled so they stay inside the SQL string literal.
        sQuery += " And (AccountNumber = '" & Replace(AccountNumber, "'", "''") & "'"
        sQuery += " OR ShipToAccountNumber = '" & Replace(AccountNumber, "'", "''") & "')"

        rView = Me.GetDataTable(sQuery)

        If rView.Rows.Count = 0 Then
            GetCustomerIdByAccountNumber = -1
        ElseIf rView.Rows(0)("CustomerId") Is DBNull.Value Then
            GetCustomerIdByAccountNumber = -1
        Else
            GetCustomerIdByAccountNumber = rView.Rows(0)("CustomerId")
        End If
        rView.Dispose()

    End Function

    ''' <summary>
    ''' Fills three ByRef totals for one invoice from tblInvoicesAndPayments. Credits come from
    ''' AccountType 0, Discounts from AccountType 3 and Payments from AccountType 2.
    ''' </summary>
    Public Sub GetInvoicePaymentSummary(Invoice As Integer,
                                        InvoiceTypeId As Integer,
                                        ByRef Credits As Double,
                                        ByRef Discounts As Double,
                                        ByRef Payments As Double)

        Dim cnWFDB As New SqlConnection(SqlConnString)
        Dim cmWFDB As New SqlCommand
        Dim sQuery As String

        Try

            cnWFDB.Open()
            cmWFDB.Connection = cnWFDB

            'Credits
            sQuery = " SELECT SUM(IsNull(Amount, 0)) FROM tblInvoicesAndPayments WHERE Invoice = " & Invoice.ToString _
                   & " AND InvoiceTypeId = " & InvoiceTypeId.ToString _
                   & " AND AccountType = 0 "

            cmWFDB.CommandText = sQuery

            ' SUM over no rows yields DBNull, which is mapped to 0. The first ExecuteScalar only
            ' tests for that case, and a second ExecuteScalar runs the same query again to read
            ' the value.
            If cmWFDB.ExecuteScalar Is System.DBNull.Value Then
                Credits = 0
            Else
                Credits = cmWFDB.ExecuteScalar
            End If

            'Discounts
            sQuery = " SELECT SUM(IsNull(Amount, 0)) FROM tblInvoicesAndPayments WHERE Invoice = " & Invoice.ToString _
                   & " AND InvoiceTypeId = " & InvoiceTypeId.ToString _
                   & " AND AccountType = 3 "

            cmWFDB.CommandText = sQuery

            If cmWFDB.ExecuteScalar Is System.DBNull.Value Then
                Discounts = 0
            Else
                Discounts = cmWFDB.ExecuteScalar
            End If

            'Payments
            sQuery = " SELECT SUM(IsNull(Amount, 0)) FROM tblInvoicesAndPayments WHERE Invoice = " & Invoice.ToString _
                   & " AND InvoiceTypeId = " & InvoiceTypeId.ToString _
                   & " AND AccountType = 2 "

            cmWFDB.CommandText = sQuery

            If cmWFDB.ExecuteScalar Is System.DBNull.Value Then
                Payments = 0
            Else
                Payments = cmWFDB.ExecuteScalar
            End If


        Catch ex As Exception
            Throw ex

        Finally

            cnWFDB.Close()
            cmWFDB.Dispose()
            cnWFDB.Dispose()

        End Try

    End Sub

    ''' <summary>
    ''' A CustomerGroupId other than -1 sums OpenCredit over every customer in the group, and
    ''' CustomerId is then ignored. With -1, only the single customer's OpenCredit is read.
    ''' </summary>
    Public Function GetOpenCredit(CustomerId As Integer, CustomerGroupId As Integer) As Single
        Dim rView As DataTable
        Dim sQuery As String
        Dim rReturn As Single = 0

        sQuery = "SELECT OpenCredit"
        sQuery += " FROM tblCustomers"
        sQuery += " WHERE"
        If CustomerGroupId <> -1 Then
            sQuery += " CustomerGroupId = " & CustomerGroupId.ToString
        Else
            sQuery += " CustomerId = " & CustomerId.ToString
        End If

        rView = GetDataTable(sQuery)

        ' An empty result makes Rows(0) throw, and Compute returns DBNull, which fails to convert
        ' to Single. Both errors are swallowed, so the method returns 0.
        Try
            If CustomerGroupId <> -1 Then
                rReturn = rView.Compute("Sum(OpenCredit)", "")
            Else
                rReturn = rView.Rows(0)("OpenCredit")
            End If
        Catch

        End Try

        Return System.Math.Round(rReturn, 2)

    End Function

    ''' <summary>
    ''' Sums OpenCredit over each customer billed to BillToId. A customer with no BillToId counts
    ''' under its own CustomerId, so passing a customer's own id also includes that customer.
    ''' </summary>
    Public Function GetOpenCreditByBillToIdOrCustomerId(BillToId As Integer, CustomerGroupId As Integer) As Single
        Dim rView As DataTable
        Dim sQuery As String
        Dim rReturn As Single = 0

        sQuery = "SELECT Sum(OpenCredit) OpenCredit"
        sQuery += " FROM tblCustomers"
        sQuery += " WHERE ISNULL(BillToId,CustomerId) = " & BillToId.ToString


        rView = GetDataTable(sQuery)


        ' SUM over no matching rows gives a DBNull row, which leaves the result at 0.
        If rView.Rows.Count > 0 AndAlso Not rView.Rows(0)(0) Is DBNull.Value Then
            rReturn = rView.Rows(0)(0)
        End If


        Return System.Math.Round(rReturn, 2)

    End Function

    ''' <summary>
    ''' Net credit for one calendar month: the sum of AccountType 1 amounts minus the sum of
    ''' PaymentType 1 amounts, both within the month. For example, 150.00 of credits and 40.25 of
    ''' credit payments give 109.75. An invalid Year or Month makes the DateTime constructor throw
    ''' before any query runs.
    ''' </summary>
    Public Function GetOpenCredit(CustomerId As Integer,
                                   Year As Integer,
                                   Month As Integer
                                   ) As Single
        Dim rView As DataTable
        Dim sQuery As String
        Dim rReturn As Single = 0
        Dim DateFrom As String, DateTo As String


        DateFrom = New DateTime(Year, Month, 1).ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture)
        ' DateTo is the last day of the month. The queries compare PaymentDate against the day
        ' after it, so every time on the last day is included.
        DateTo = New DateTime(Year, Month, DateTime.DaysInMonth(Year, Month)).ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture)

        FormatToSQL(DateFrom)
        FormatToSQL(DateTo)

        sQuery = "SELECT ISNULL(SUM(Amount),0) AS Amount FROM qryInvoicesAndPayments"
        ' DateFrom and DateTo are spliced in exactly as FormatToSQL leaves them. This method adds
        ' no quotes of its own.
        sQuery += " WHERE PaymentDate >= " & DateFrom & " And PaymentDate < DATEADD(day, 1, " & DateTo & ")"
        sQuery += " And CustomerId=" & CustomerId.ToString
        sQuery += " And AccountType=1"

        rView = GetDataTable(sQuery)

        Try
            rReturn = System.Math.Round(CSng(rView.Rows(0)("Amount")), 2)
        Catch
            rReturn = 0
        End Try

        sQuery = " SELECT ISNULL(SUM(Amount),0) AS Amount FROM qryInvoicesAndPayments"
        sQuery += " WHERE PaymentDate >= " & DateFrom & " And PaymentDate < DATEADD(day, 1, " & DateTo & ")"
        sQuery += " And CustomerId=" & CustomerId.ToString
        sQuery += " And PaymentType=1"

        rView = GetDataTable(sQuery)

        Try
            ' A failure in this second query is swallowed and leaves the credit total unreduced.
            rReturn = rReturn - System.Math.Round(CSng(rView.Rows(0)("Amount")), 2)
        Catch

        End Try

        Return System.Math.Round(rReturn, 2)

    End Function

    ''' <summary>
    ''' Running net credit up to and including the whole DateTo day. It takes AccountType 1 totals
    ''' minus PaymentType 1 totals, with no lower date bound.
    ''' </summary>
    Public Function GetOpenCredit(CustomerId As Integer,
                                   DateTo As DateTime
                                   ) As Single
        Dim rView As DataTable
        Dim sQuery As String
        Dim rReturn As Single = 0


        sQuery = "SELECT ISNULL(SUM(Amount),0) AS Amount FROM qryInvoicesAndPayments"
        ' Adding one day and using < includes every time on DateTo, whatever time of day DateTo
        ' itself carries.
        sQuery += " WHERE PaymentDate < '" & DateTo.AddDays(1).ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & "'"
        sQuery += " AND CustomerId=" & CustomerId.ToString
        sQuery += " AND AccountType = 1 "

        rView = GetDataTable(sQuery)

        Try
            rReturn = System.Math.Round(CSng(rView.Rows(0)("Amount")), 2)
        Catch
            rReturn = 0
        End Try

        sQuery = " SELECT ISNULL(SUM(Amount),0) AS Amount FROM qryInvoicesAndPayments"
        sQuery += " WHERE PaymentDate < '" & DateTo.AddDays(1).ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & "'"
        sQuery += " AND CustomerId=" & CustomerId.ToString
        sQuery += " AND PaymentType = 1 "

        rView = GetDataTable(sQuery)

        Try
            rReturn = rReturn - System.Math.Round(CSng(rView.Rows(0)("Amount")), 2)
        Catch

        End Try

        Return System.Math.Round(rReturn, 2)

    End Function

    ''' <summary>
    ''' Same running net credit as the overload above, but it matches by ISNULL(BillToId,
    ''' CustomerId). The credits of all customers billed to the given id are therefore combined with
    ''' those of the id itself.
    ''' </summary>
    Public Function GetOpenCreditByBillToIdOrCustomerId(CustomerId As Integer,
                                   DateTo As DateTime
                                   ) As Single
        Dim rView As DataTable
        Dim sQuery As String
        Dim rReturn As Single = 0


        sQuery = "SELECT ISNULL(SUM(Amount),0) AS Amount FROM qryInvoicesAndPayments"
        sQuery += " WHERE PaymentDate < '" & DateTo.AddDays(1).ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & "'"
        sQuery += " AND ISNULL(BillToId, CustomerId) = " & CustomerId.ToString
        sQuery += " AND AccountType = 1 "

        rView = GetDataTable(sQuery)

        Try
            rReturn = System.Math.Round(CSng(rView.Rows(0)("Amount")), 2)
        Catch
            rReturn = 0
        End Try

        sQuery = " SELECT ISNULL(SUM(Amount),0) AS Amount FROM qryInvoicesAndPayments"
        sQuery += " WHERE PaymentDate < '" & DateTo.AddDays(1).ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & "'"
        sQuery += " AND ISNULL(BillToId, CustomerId) =" & CustomerId.ToString
        sQuery += " AND PaymentType = 1 "

        rView = GetDataTable(sQuery)

        Try
            rReturn = rReturn - System.Math.Round(CSng(rView.Rows(0)("Amount")), 2)
        Catch

        End Try

        Return System.Math.Round(rReturn, 2)

    End Function

    ''' <summary>
    ''' Records a discount against an invoice and raises its TotalPaid. A modification report entry
    ''' is added when the invoice has an order. The Balance argument is overwritten by GetBalance
    ''' before it is used. Any failure rolls back and returns False.
    ''' </summary>
    Public Function ApplyDiscount(Invoice As Integer,
                                  InvoiceTypeId As Integer,
                                  CustomerId As Integer,
                                  RefNumber As String,
                                  DiscountAmount As Double,
                                  Balance As Double,
                                  Comments As String,
                                  DiscountTypeId As Integer,
                                  ReferenceDate As Date,
                                  Optional UserTransaction As String = "NULL") As Boolean


        Dim sQuery As String
        Dim cnWFDB As New SqlConnection(SqlConnString)
        Dim cmWFDB As New SqlCommand
        Dim tran As SqlTransaction
        Dim sDiscountTypeId As String = "NULL"
        ' The reference date is formatted as an ISO-style invariant string, then passed through
        ' FormatToSQL and spliced into the INSERT as FormatToSQL returns it.
        Dim sReferenceDate As String = ReferenceDate.ToString("yyyy-MM-ddTHH:mm:ss", System.Globalization.CultureInfo.InvariantCulture)
        FormatToSQL(sReferenceDate)
        FormatToSQL(RefNumber)
        FormatToSQL(Comments)
        ' The amount is rounded to cents before the cap and the insert, so the stored amount
        ' matches what is added to TotalPaid.
        DiscountAmount = System.Math.Round(DiscountAmount, 2)

        Try
            cnWFDB.Open()
            tran = cnWFDB.BeginTransaction

            cmWFDB.Connection = cnWFDB
            cmWFDB.Transaction = tran
            cmWFDB.CommandType = CommandType.Text

            ' The balance comes from qryInvoices through GetBalance, not from this transaction's
            ' command.
            Balance = GetBalance(Invoice, InvoiceTypeId)

            sQuery = "SELECT OrderId FROM tblInvoices WHERE InvoiceTypeId = " & InvoiceTypeId.ToString
            sQuery += " AND Invoice = " & Invoice.ToString

            cmWFDB.CommandText = sQuery

            Dim OrderIdValue As Object = cmWFDB.ExecuteScalar
            Dim OrderId As Integer?
            ' ExecuteScalar gives DBNull for a NULL OrderId and Nothing when no invoice row
            ' exists. Both leave OrderId without a value, so no report item is written.
            If OrderIdValue Is DBNull.Value Then
                OrderId = Nothing
            Else
                OrderId = CType(OrderIdValue, Integer?)
            End If

            ' The discount is capped at the open balance. For example, a balance of 80.00 and a
            ' discount of 100.00 record 80.00.
            If Balance < DiscountAmount Then DiscountAmount = Balance

            ' A zero or negative amount after the cap writes nothing, yet the transaction still
            ' commits and the method returns True.
            If DiscountAmount > 0 Then

                ' DiscountTypeId is converted implicitly to its digits as text.
                If DiscountTypeId >= 0 Then
                    sDiscountTypeId = DiscountTypeId
                End If

                ' Rows are stored with PaymentType 5 and AccountType 3, and PaymentDate is set to
                ' the server's GetDate().
                sQuery = "INSERT INTO tblInvoicesAndPayments (InvoiceTypeId, Invoice, PaymentDate, ReferenceDate, ReferenceNumber, PaymentType, AccountType, Amount, Comments, SubTypeId, UserTransaction) VALUES "
                sQuery += "(" & InvoiceTypeId.ToString & "," & Invoice.ToString & ",GetDate()," & sReferenceDate & "," & RefNumber
                ' The default UserTransaction "NULL" is stored as a database NULL. A negative
                ' DiscountTypeId leaves SubTypeId as SQL NULL.
                sQuery += ",5,3," & DiscountAmount.ToString(System.Globalization.CultureInfo.InvariantCulture) & "," & Comments & "," & sDiscountTypeId & ", " & If(UserTransaction = "NULL", "NULL", "'" & Replace(UserTransaction, "'", "''") & "'") & ")"

                cmWFDB.CommandText = sQuery
                cmWFDB.ExecuteNonQuery()

                ' TotalPaid is raised by the discount within the same transaction as the insert,
                ' so the two writes commit or roll back together.
                sQuery = "UPDATE tblInvoices SET "
                sQuery += " TotalPaid=TotalPaid+" & DiscountAmount.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sQuery += " WHERE InvoiceTypeId=" & InvoiceTypeId.ToString
                sQuery += " AND Invoice=" & Invoice.ToString
                cmWFDB.CommandText = sQuery
                cmWFDB.ExecuteNonQuery()

                If OrderId.HasValue Then
                    Dim lreports As New List(Of ModificationReportItem)
                    Dim reportItem = New ModificationReportItem With
                                    {.Id = OrderId.Value,
                                    .CreatedBy = UserTransaction,
                                    .FieldName = "Discount",
                                    .NewValue = FormatCurrency(DiscountAmount, 2)}
                    lreports.Add(reportItem)
                    ' The open command, which carries the transaction, is handed to
                    ' SaveModificationReportItems.
                    Dim dbm = New DBManagerSales(SqlConnString)
                    dbm.SaveModificationReportItems(lreports, cmWFDB)
                End If
            End If
            tran.Commit()
            ApplyDiscount = True
        Catch ex As Exception
            ' Rollback undoes the insert and the TotalPaid update together.
            If tran IsNot Nothing Then tran.Rollback()
            ApplyDiscount = False
        Finally
            cnWFDB.Close()
            If tran IsNot Nothing Then tran.Dispose()
            cmWFDB.Dispose()
            cnWFDB.Dispose()
        End Try


    End Function


    ''' <summary>
    ''' Returns the Balance from qryInvoices rounded to two places, or 0 when the invoice is not
    ''' found. A DBNull Balance makes CDbl throw.
    ''' </summary>
    Public Function GetBalance(Invoice As Integer,
                               InvoiceTypeId As Integer) As Double

        Dim sQuery As String
        sQuery = "SELECT Balance FROM qryInvoices WHERE InvoiceTypeId = " & InvoiceTypeId.ToString
        sQuery += " AND Invoice = " & Invoice.ToString

        Dim rView As DataTable = GetDataTable(sQuery)

        If rView.Rows.Count > 0 Then
            GetBalance = System.Math.Round(CDbl(rView.Rows(0)("Balance")), 2)
        Else
            GetBalance = 0
        End If

    End Function


    ''' <summary>
    ''' InvoiceType.All drops the invoice-type filter, so matching invoice numbers of every type are
    ''' returned. The rows are then ordered through SortTable.
    ''' </summary>
    Public Function GetInvoicePaymentsHistory(Invoice As Integer,
                                              InvoiceType As InvoiceType,
                                              SortBy As String,
                                              SortMode As String
                                              ) As DataTable

        Dim rView As DataTable
        Dim sQuery As String

        sQuery = "SELECT * FROM tblInvoicesAndPayments"
        sQuery += " WHERE Invoice = " & Invoice.ToString

        If InvoiceType <> DataManagerSales.InvoiceType.All Then
            sQuery += " AND InvoiceTypeId = " & CType(InvoiceType, Integer).ToString
        End If

        rView = GetDataTable(sQuery)

        Return SortTable(rView, SortBy, SortMode)
    End Function


    ''' <summary>
    ''' FilterBy names the date column to filter on. QuoteIdentifier wraps it as an identifier, so
    ''' it is read as a column name. A value of -1 for CustomerId or AccountTypeId, or
    ''' InvoiceType.All, leaves that filter off.
    ''' </summary>
    Public Function GetPayments(CustomerId As Integer,
                                AccountTypeId As Integer,
                                InvoiceTypeId As InvoiceType,
                                DateFrom As Date,
                                DateTo As Date,
                                FilterBy As String,
                                SortBy As String,
                                SortMode As String
                    ) As DataTable


        Dim rView As DataTable
        Dim sQuery As String = ""

        sQuery = "SELECT * "
        sQuery += " FROM qryInvoicesAndPayments"
        ' The range runs from 00:00 on DateFrom to 23:59 on DateTo, both inclusive under BETWEEN.
        sQuery += " WHERE (" & New SqlCommandBuilder().QuoteIdentifier(FilterBy) & " BETWEEN '" & DateFrom.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 00:00'"
        sQuery += "                             AND '" & DateTo.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 23:59')"

        If InvoiceTypeId <> InvoiceType.All Then
            sQuery += " AND InvoiceTypeId = " & CType(InvoiceTypeId, Integer).ToString
        End If

        If CustomerId <> -1 Then
            sQuery += " AND CustomerId = " & CustomerId.ToString
        End If

        If AccountTypeId <> -1 Then
            sQuery += " AND AccountType = " & AccountTypeId.ToString
        End If

        rView = GetDataTable(sQuery)

        Return SortTable(rView, SortBy, SortMode)

    End Function

    ''' <summary>
    ''' Prefix search on PONumber. For example, "PO12" matches "PO12" and "PO1234". An empty string
    ''' matches every row whose PONumber is not NULL.
    ''' </summary>
    Public Function GetPayments(
                                PONumber As String,
                                SortBy As String,
                                SortMode As String
                    ) As DataTable


        Dim rView As DataTable
        Dim sQuery As String = ""

        sQuery = "SELECT * "
        sQuery += " FROM qryInvoicesAndPayments"
        sQuery += " WHERE PONumber LIKE '" & Replace(PONumber, "'", "''") & "%'"

        rView = GetDataTable(sQuery)

        Return SortTable(rView, SortBy, SortMode)

    End Function


#End Region


#End Region

End Class
