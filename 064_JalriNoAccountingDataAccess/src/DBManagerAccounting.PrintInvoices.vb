' Invoices a comma-separated batch of sale orders and returns printable HTML for them. The first
' phase, in one transaction, gives each order of the batch that has no invoice yet the next
' consecutive invoice number, logs the change, saves an Invoice built from the loaded SaleOrder
' and recounts the order's invoices; any failure rolls back and returns an HTML error block
' instead of pages. The second phase reads every order of the batch that now has a number,
' including ones invoiced earlier, and renders each as 8in by 11in absolutely positioned pages of
' at most 30 lines, with banner, bill-to, ship-to, terms footer and totals. FormatToSQL quotes a
' string for literal SQL.
Imports JalriNo.BusinessEntities
Imports JalriNo.Hardgoods.BusinessEntities
Imports JalriNo.Accounting.BusinessEntities
Imports System.Data.SqlTypes
Imports System.Data.SqlClient
Imports JalriNo.General.DataAccess
Imports System.IO
Imports JalriNo.Common.DataAccess
Imports JalriNo.DataAccess
Imports JalriNo.Enums
Imports JalriNo.DataAccess.Datasets
Imports System.Drawing
Imports System.Configuration
Imports System.Net

Partial Public Class DBManagerAccounting
    Inherits DBManagerCommon

    ''' <summary>
    ''' OrderIds is a comma-separated list of order ids; PageTopMargin is the vertical step in
    ''' inches between stacked pages, and LogosFolder is prefixed directly to the company's logo
    ''' file name, so it must end with a path separator.
    ''' </summary>
    Public Function PrintInvoices(CompanyId As Integer, OrderIds As String, InvoicedBy As String, PageTopMargin As Single, LogosFolder As String) As String
        Dim dr, orderDr As DataRow
        Dim dt, orderDt, linesDt As DataTable
        Dim totalRows As Integer
        Dim index As Integer
        Dim html As String
        Dim sqlCommand As String

        Dim companyDm As New DataManagerCompanies(ConnString)
        Dim customerDm As New DataManagerCustomers(ConnString)
        Dim salesDbm As New DBManagerSales(ConnString)
        Dim accountingSettingsDbm As New DBManagerSettings(connectionString)
        Dim shipToCompanyName, shipToAddress, shipToCity, shipToState, shipToZip, billToName, billToAddress, billToCity, billToState, billToZip As String
        Dim Comments As String
        Dim customerId, orderId As Integer
        Dim paymentCondition As PaymentConditions
        Dim currencySymbol As String
        Dim bt As Single
        Dim transaction As SqlTransaction = Nothing
        Dim invoiceNumber, invoicedCount, totalPages, rowId, f As Integer
        Dim newW, newH As Long
        Dim reader As StreamReader
        Dim newInvoice As Invoice
        Dim order As SaleOrder
        Dim saleOrders As List(Of SaleOrder)
        Dim ids As String()
        Dim idIndex As Integer
        Dim orderIdList As String = ""

        '//=== Getting the payment condition ===============================================================================================================
        Dim paymentConditionNames As String() = {"Cash", "Certified Check", "Wire Transfer", "FOB - NET 10", "FOB - NET 15", "FOB - NET 30", "FOB - NET 45", "FOB - NET 60"}

        totalRows = 0

        Dim faxNumber, phoneNumber, tollFreeNumber, companyAddress, companyCity, companyState, companyZip, companyLogo, printedDate, sql As String

        ' Invariant culture keeps the literal in a fixed ISO-like form for the change log, and the
        ' seconds are always written as 00, so log times are to the minute.
        printedDate = DateTime.Now.ToString("yyyy-MM-ddTHH:mm:00", System.Globalization.CultureInfo.InvariantCulture)

        Dim connection As New SqlConnection(ConnString)
        Dim command As New SqlCommand

        saleOrders = New List(Of SaleOrder)
        ' Split always returns at least one element, so an empty OrderIds reaches CInt as an empty
        ' string, throws, and ends in the error HTML below.
        ids = OrderIds.Split(","c)

        Try
            If ids.Length > 0 Then
                For idIndex = 1 To ids.Length
                    ' Each SaleOrder is loaded before any number is given, and a bad or
                    ' non-numeric id fails here, before a transaction exists.
                    saleOrders.Add(salesDbm.GetSaleOrder(CInt(ids(idIndex - 1))))
                    If orderIdList <> "" Then orderIdList = orderIdList & ","
                    ' The list is rebuilt from the CInt values, so only integers reach the IN
                    ' clauses at the two queries that use it; " 12, 7" becomes "12,7".
                    orderIdList = orderIdList & CInt(ids(idIndex - 1)).ToString()
                Next
            End If

            'Getting the currency code for the respective symbol.
            currencySymbol = CStr(accountingSettingsDbm.GetAccountingSettings(Nothing).Item("CurrencyCode"))

            connection.Open()
            command.Connection = connection
            command.CommandType = CommandType.Text

            ' Only orders still without an invoice are numbered; orders invoiced earlier are
            ' skipped here but still printed in the second phase.
            sql = "SELECT OrderId FROM tblOrders WHERE OrderId IN (" & orderIdList & ")"
            sql = sql & " AND Invoice IS NULL"
            dt = GetDataTable(sql)

            invoicedCount = 0

            For Each dr In dt.Rows
                ' The transaction opens with the first row only. If every order is already
                ' invoiced, nothing is begun and nothing is committed. The next number is read
                ' once, inside it, and its lock makes a second batch wait here until this one
                ' commits. Each order updated below takes the current value, and the value then
                ' goes up by one, so a batch gets consecutive numbers in the order of the rows in dt.
                If transaction Is Nothing Then
                    transaction = connection.BeginTransaction()
                    command.Transaction = transaction
                    ' The number is read with UPDLOCK and HOLDLOCK through the command that
                    ' carries the new transaction, which is what holds the lock described above
                    ' until Commit or Rollback.
                    invoiceNumber = CInt(GetNextID("tblInvoices WITH (UPDLOCK, HOLDLOCK)", "Invoice", "InvoiceTypeId", "0", command))
                End If

                orderId = CInt(dr("OrderId"))

                sql = "UPDATE tblOrders SET Invoice = " & invoiceNumber.ToString()
                ' Set to 1 for now; the recount after SaveInvoice replaces it with the real number
                ' of tblInvoices rows for the order.
                sql = sql & ", NumberOfInvoices= 1"
                sql = sql & " WHERE OrderId = " & orderId.ToString() & " AND Invoice IS NULL"
                command.CommandText = sql
                ' An order that another batch numbered after dt was read is left as it is.
                If command.ExecuteNonQuery() = 0 Then Continue For

                sql = "INSERT INTO tblOrdersAndChanges (OrderId, ChangedBy, "
                sql = sql & "FieldName, OldValue, NewValue, Product, LogDate) VALUES ("
                sql = sql & orderId.ToString() & ","
                sql = sql & "@ChangedBy,"
                sql = sql & "'Invoice',"
                sql = sql & "'-',"
                ' The new value is logged zero-padded to six digits, so invoice 42 is recorded as
                ' '000042'.
                sql = sql & "'" & Format(invoiceNumber, "#000000") & "',"
                sql = sql & "'N/A',"
                sql = sql & "'" & printedDate.ToString() & "'"
                sql = sql & ")"
                command.CommandText = sql
                ' Only ChangedBy is a parameter; the parameters are cleared after the insert
                ' because the same command object is reused for every following statement.
                command.Parameters.AddWithValue("@ChangedBy", InvoicedBy)
                command.ExecuteNonQuery()
                command.Parameters.Clear()

                ' The SaleOrder loaded at the start is matched by id; if none matches, no Invoice
                ' row is saved and the recount below can give 0.
                For Each order In saleOrders
                    If order.Id = orderId Then
                        newInvoice = New Invoice
                        ' Both calls receive the command that carries the open transaction, so
                        ' their work runs on this connection inside the batch.
                        FillInvoiceFromOrder(newInvoice, order, command, InvoicedBy)
                        SaveInvoice(newInvoice, command)
                        Exit For
                    End If
                Next

                ' Recounts from tblInvoices so NumberOfInvoices reflects the rows actually saved,
                ' not the fixed 1 written above.
                sql = " UPDATE tblOrders SET NumberOfInvoices = (SELECT COUNT(*) AS NumberOfInvoices "
                sql = sql & " FROM tblInvoices WHERE OrderId = " & orderId.ToString() & ")"
                sql = sql & " WHERE OrderId = " & orderId.ToString()
                command.CommandText = sql
                command.ExecuteNonQuery()

                ' Only reached when the update numbered the order, so a skipped order does not use
                ' up a number and the batch stays consecutive.
                invoiceNumber += 1
                invoicedCount += 1
            Next

            ' Nothing to commit when every order in dt was already invoiced, because the
            ' transaction is begun only on the first row.
            If transaction IsNot Nothing Then
                transaction.Commit()
                transaction.Dispose()
            End If

        Catch ex As Exception
            ' Rollback undoes every number, log row and invoice of the batch, so a failed batch
            ' leaves no partly invoiced orders.
            If transaction IsNot Nothing Then
                transaction.Rollback()
                transaction.Dispose()
            End If

            ' Message and source are HTML-encoded because they are shown in the page; the printing
            ' phase is never reached on failure.
            html = "<div style='font-family:verdana;font-size:11px;'><b>Error:</b><br>" & WebUtility.HtmlEncode(ex.Message) & _
                           "<br>" & WebUtility.HtmlEncode(ex.Source) & "</div>"
            Return html
        Finally
            ' Runs on both the normal path and the early return, so the connection is closed
            ' before any printing starts.
            connection.Close()
            command.Dispose()
            connection.Dispose()
        End Try

        Try
            ' A missing key gives Nothing, and Trim on Nothing throws, which drops to the fixed
            ' terms below; each "|" in the setting becomes a line break.
            Comments = ConfigurationSettings.AppSettings("InvoiceComments").Trim.Replace("|", "<br>")
        Catch ex As Exception
            Comments = "DELIVERY: All sales are F.O.B. Miami. The buyer takes of ownership when product is delivered to the designated carrier.<br>"
            Comments = Comments & "CREDIT AGREEMENT: A service charge of 1.5% per month (18% annum) will be charged to all past due accounts. ALL INVOICE/STATEMENTS ARE DUE IN FULL WITHIN PAYMENT TERMS PRINTED ABOVE.<br>"
            Comments = Comments & "CLAIMS: All quality problems must be reported by phone within 24 hours of receipt of flowers. No adjustments will be made without timely telephone notice followed by written request with designated control number and box identification number. Please examine your flowers carefully upon receipt. We are not reponsible for carrier related problems.<br>"
            Comments = Comments & "COLLECTIONS: In the event it shall become necessary to collect the herein above described sum or any part, the purchaser agrees to pay reasonable attorney's fees, and or collection fees. All legal actions or dispute shall be governed by Florida law and venue shall be exclusively in Dade County, Florida.<br>"
            Comments = Comments & "ACCEPTANCE OF THIS SHIPMENT CONSTITUTES AGREEMENT TO ALL OF THE ABOVE TERMS AND CONDITIONS OF SALE."
        End Try

        '//=== Getting the company info from the selected company ============================================
        dt = companyDm.GetCompanyInfo(CompanyId)

        ' The company must exist: an empty table throws here, outside any Try, so the exception
        ' reaches the caller.
        dr = dt.Rows(0)
        companyAddress = CType(dr("Address"), String).Trim
        companyCity = CType(dr("City"), String).Trim
        companyState = CType(dr("State"), String).Trim

        ' Only the toll-free number may be null; the other company columns are cast straight to
        ' String and must hold values.
        If Not dr("TollFreeNumber") Is DBNull.Value Then
            tollFreeNumber = CType(dr("TollFreeNumber"), String).Trim
        Else
            tollFreeNumber = ""
        End If

        phoneNumber = CType(dr("PhoneNumber"), String).Trim
        faxNumber = CType(dr("Fax"), String).Trim
        companyZip = CType(dr("ZipCode"), String).Trim
        companyLogo = CType(dr("Logo"), String).Trim

        html = ""
        ' Box and amount totals are computed in SQL with the same Boxes * Pack * Price formula
        ' used for each printed line.
        sql = " SELECT tblOrders.OrderId, tblOrders.Invoice, tblOrders.CustomerId, tblCustomers.SalespersonId, tblOrders.SalesPerson, tblCustomers.AccountNumber, tblOrders.PONumber, "
        sql = sql & " tblOrders.CarrierId, tblCarriers.Name AS Carrier, tblOrders.DueDate, "
        sql = sql & " (SELECT SUM(Boxes) FROM tblOrderLines WHERE (OrderId = tblOrders.OrderId)) AS TotalBoxes, "
        sql = sql & " (SELECT SUM(Boxes * Pack * Price) FROM tblOrderLines WHERE (OrderId = tblOrders.OrderId)) AS TotalAmount "
        sql = sql & " FROM tblCustomers INNER JOIN "
        sql = sql & " tblOrders INNER JOIN "
        sql = sql & " tblCarriers ON tblOrders.CarrierId = tblCarriers.CarrierId ON tblCustomers.CustomerId = tblOrders.CustomerId INNER JOIN "
        ' Inner joins mean an order whose customer has no carrier, salesperson user or customer
        ' row matching is not printed and not counted.
        sql = sql & " tblUsers ON tblCustomers.SalespersonId = tblUsers.UserId "
        sql = sql & " WHERE OrderId IN (" & orderIdList & ")"
        ' Orders that failed to get a number are left out; ordering by OrderId fixes the page
        ' order, which can differ from the order of the ids given.
        sql = sql & " AND Invoice IS NOT NULL ORDER BY OrderId"
        orderDt = GetDataTable(sql)


        '//=== We put 30 items per page ============================================================================================================================
        bt = 0
        invoicedCount = 0
        totalRows = 0

        For Each orderDr In orderDt.Rows
            ' Counts printed orders; the count is written into the hidden field at the end of the
            ' HTML.
            totalRows += 1
            orderId = CInt(orderDr("OrderId"))
            customerId = CInt(orderDr("CustomerId"))
            '//=== Getting bill to, if any ==========================================================================================================================
            'We need the customer id
            dt = customerDm.GetCustomer(customerId)
            dr = dt.Rows(0)

            ' Read before the bill-to switch, so the terms always come from the ordering customer,
            ' not the bill-to customer.
            paymentCondition = CType(dr("PaymentConditionId"), PaymentConditions)

            ' Each column is read in its own Try so a null value, which cannot be cast to String,
            ' becomes an empty field instead of stopping the print.
            Try
                shipToCompanyName = CType(dr("Name"), String).Trim
            Catch Ex As Exception
                shipToCompanyName = ""
            End Try

            Try
                shipToAddress = CType(dr("Address"), String).Trim
            Catch Ex As Exception
                shipToAddress = ""
            End Try

            Try
                shipToCity = CType(dr("City"), String).Trim
            Catch Ex As Exception
                shipToCity = ""
            End Try

            Try
                shipToState = CType(dr("State"), String).Trim
            Catch Ex As Exception
                shipToState = ""
            End Try

            Try
                shipToZip = CType(dr("ZipCode"), String).Trim
            Catch ex As Exception
                shipToZip = ""
            End Try

            ' With a BillToId the bill-to name falls back to the referenced customer's Name, and
            ' dr is switched to that customer, so the Bill address columns below come from the
            ' bill-to customer.
            If Not dr("BillToId") Is DBNull.Value Then

                Try
                    billToName = CType(dr("BillName"), String).Trim
                Catch ex As Exception
                    billToName = ""
                End Try

                customerId = CType(dr("BillToId"), Integer)
                dt = customerDm.GetCustomer(customerId)
                dr = dt.Rows(0)

                If billToName = "" Then billToName = CType(dr("Name"), String).Trim

            Else
                ' Without a BillToId the customer's own BillName is used, falling back to its
                ' Name, and its own Bill columns give the address.
                Try
                    billToName = CType(dr("BillName"), String).Trim
                Catch ex As Exception
                    billToName = CType(dr("Name"), String).Trim
                End Try

            End If

            Try
                billToAddress = CType(dr("BillAddress"), String).Trim
            Catch ex As Exception
                billToAddress = ""
            End Try

            Try
                billToCity = CType(dr("BillCity"), String).Trim
            Catch ex As Exception
                billToCity = ""
            End Try

            Try
                billToState = CType(dr("BillState"), String).Trim
            Catch ex As Exception
                billToState = ""
            End Try

            Try
                billToZip = CType(dr("BillZipCode"), String).Trim
            Catch ex As Exception
                billToZip = ""
            End Try

            sqlCommand = "SELECT Slot, Name, Boxes, Pack, Price FROM tblOrderLines WHERE OrderId = " & orderId.ToString()
            linesDt = GetDataTable(sqlCommand)

            ' Thirty lines per page, rounded up: 65 lines give 3 pages of 30, 30 and 5. An order
            ' with no lines gets no page but is still counted in totalRows.
            totalPages = CInt(Math.Ceiling(linesDt.Rows.Count / 30))
            rowId = 0

            '//=== Now let's process the lines =====================================================================================================================
            For index = 1 To totalPages

                ' The logo file is opened for every page only to measure it; its bounded size in
                ' newW and newH sets the img width and height.
                reader = New StreamReader(LogosFolder & companyLogo)
                Try
                    Using logoImage As Image = Image.FromStream(reader.BaseStream)
                        DataManagerGeneral.GetBestImageBounding(logoImage, 160, 160, newW, newH)
                    End Using
                Finally
                    reader.Close()
                End Try

                ' Every page of every order is stacked in one document, each placed at bt inches
                ' from the top, which grows by PageTopMargin per page: a margin of 11 puts pages
                ' at 0, 11, 22.
                html = html & "<div style='position:absolute;width:8in;height:11in;top:" & bt.ToString() & "in'>"
                html = html & "<br>"
                html = html & "<br>"

                '//=== Company Banner ============================================================
                html = html & "<table border='0' cellspacing='0' width='100%'>"
                html = html & "<tr>"
                html = html & "<td rowspan='6' style='width:160px;height:160px'><img style='width: " & newW.ToString() & "px; height:" & newH.ToString() & "px' src='../../Images/Logos/" & WebUtility.HtmlEncode(companyLogo) & "' /></td>"
                html = html & "<td align='center'>" & WebUtility.HtmlEncode(companyAddress) & "</td>"
                ' The invoice number stored by the first phase, zero-padded to six digits like the
                ' log entry.
                html = html & "<td width='100' style='font-weight:bold;'>INVOICE No.</td><td width='120' style='font-weight:bold;'>" & Format(orderDr("Invoice"), "#000000") & "</td>"
                html = html & "</tr>"

                html = html & "<tr>"
                html = html & "<td align='center'>" & WebUtility.HtmlEncode(companyCity) & ", " & WebUtility.HtmlEncode(companyState) & " " & WebUtility.HtmlEncode(companyZip) & "</td>"
                html = html & "<td><b>Account</b></td><td>" & WebUtility.HtmlEncode(CType(orderDr("AccountNumber"), String).Trim) & "</td>"
                html = html & "</tr>"

                html = html & "<tr>"
                html = html & "<td></td>"
                html = html & "<td><b>Page No.</b></td><td>" & index.ToString & " of " & totalPages.ToString & "</td>"
                html = html & "</tr>"

                html = html & "<tr>"
                html = html & "<td align='center'>Phone " & WebUtility.HtmlEncode(phoneNumber) & "</td>"
                html = html & "<td><b>P.O #</b></td><td>" & WebUtility.HtmlEncode(CType(orderDr("PONumber"), String).Trim) & "</td>"
                html = html & "</tr>"


                html = html & "<tr>"
                html = html & "<td align='center'>Fax " & WebUtility.HtmlEncode(faxNumber) & "</td>"
                html = html & "<td></td><td></td>"
                html = html & "</tr>"

                html = html & "<tr>"
                If tollFreeNumber <> "" Then
                    html = html & "<td align='center'>Toll Free " & WebUtility.HtmlEncode(tollFreeNumber) & "</td>"
                Else
                    html = html & "<td></td>"
                End If
                html = html & "<td></td><td></td>"
                html = html & "</tr>"
                html = html & "</table>"
                html = html & "<br>"

                '//=== Now the bill to and ship to ===============================================
                html = html & "<table border='0' cellspacing='0' width='100%'>"
                html = html & "<tr>"

                html = html & "<td width='50%' align='center'>"
                html = html & "<table border='0' cellspacing='1' width='300' height='90'>"
                html = html & "<tr>"
                html = html & "<td><b>Bill To:</b></td>"
                html = html & "</tr>"
                html = html & "<tr>"
                html = html & "<td>" & WebUtility.HtmlEncode(billToName) & "</td>"
                html = html & "</tr>"
                html = html & "<tr>"
                html = html & "<td>" & WebUtility.HtmlEncode(billToAddress) & "</td>"
                html = html & "</tr>"
                html = html & "<tr>"
                html = html & "<td>" & WebUtility.HtmlEncode(billToCity) & ", " & WebUtility.HtmlEncode(billToState) & " " & WebUtility.HtmlEncode(billToZip) & "</td>"
                html = html & "</tr>"
                html = html & "</table>"
                html = html & "</td>"

                html = html & "<td width='50%' align='center'>"
                html = html & "<table border='0' cellspacing='1' width='300' height='90'>"
                html = html & "<tr>"
                html = html & "<td><b>Ship To:</b></td>"
                html = html & "</tr>"
                html = html & "<tr>"
                html = html & "<td>" & WebUtility.HtmlEncode(shipToCompanyName) & "</td>"
                html = html & "</tr>"
                html = html & "<tr>"
                html = html & "<td>" & WebUtility.HtmlEncode(shipToAddress) & "</td>"
                html = html & "</tr>"
                html = html & "<tr>"
                html = html & "<td>" & WebUtility.HtmlEncode(shipToCity) & ", " & WebUtility.HtmlEncode(shipToState) & " " & WebUtility.HtmlEncode(shipToZip) & "</td>"
                html = html & "</tr>"
                html = html & "</table>"
                html = html & "</td>"

                html = html & "</tr>"
                html = html & "</table>"
                '================================================================================

                html = html & "<br>"
                html = html & "<br>"

                '//=== Order Info ================================================================================
                html = html & "<table cellspacing='1' width='100%'>"
                html = html & "<tr align='center' style='font-size:8pt;background-color:gray;'>"
                html = html & "<td width='25%' class='header'>Carrier</td>"
                html = html & "<td width='25%' class='header'>Terms</td>"
                html = html & "<td width='25%' class='header'>Sales Person</td>"
                html = html & "<td width='25%' class='header'>Invoice Date</td>"
                html = html & "</tr>"
                html = html & "<tr align='center' style='font-size:8pt;'>"
                html = html & "<td>" & WebUtility.HtmlEncode(CType(orderDr("Carrier"), String).Trim) & "</td>"
                ' Not HTML-encoded because the names come from the fixed array above.
                html = html & "<td>" & paymentConditionNames(CInt(paymentCondition)) & "</td>"

                If Not orderDr("SalesPerson") Is DBNull.Value Then
                    html = html & "<td>" & WebUtility.HtmlEncode(CType(orderDr("SalesPerson"), String)) & "</td>"
                Else
                    html = html & "<td></td>"
                End If

                html = html & "<td>" & Format(orderDr("DueDate"), "MM/dd/yyyy") & "</td>"
                html = html & "</tr>"
                html = html & "</table>"

                '//=== Order Lines ================================================================================
                html = html & "<table cellspacing='1' width='100%'>"
                html = html & "<tr align='center' style='font-size:8pt;background-color:gray;'>"
                html = html & "<td width='110' class='header'>Item</td>"
                html = html & "<td class='header'>Description</td>"
                html = html & "<td width='60' class='header'>Boxes</td>"
                html = html & "<td width='60' class='header'>Pack</td>"
                html = html & "<td width='100' class='header'>Unit Price</td>"
                html = html & "<td width='100' class='header'>Amount</td>"
                html = html & "</tr>"

                'Here we print the 30 rows
                For f = rowId To linesDt.Rows.Count - 1
                    dr = linesDt.Rows(f)
                    html = html & "<tr style='font-size:8pt;'>"

                    If Not dr("Slot") Is DBNull.Value Then
                        html = html & "<td>" & WebUtility.HtmlEncode(CType(dr("Slot"), String)) & "</td>"
                    Else
                        html = html & "<td></td>"
                    End If

                    html = html & "<td>" & WebUtility.HtmlEncode(CType(dr("Name"), String)) & "</td>"
                    html = html & "<td align='right'>" & CType(dr("Boxes"), String) & "</td>"
                    html = html & "<td align='right'>" & CType(dr("Pack"), String) & "</td>"
                    html = html & "<td align='right'>" & Format(dr("Price"), "###,##0.000") & "</td>"
                    html = html & "<td align='right'>" & Format(dr("Boxes") * dr("Pack") * dr("Price"), "###,##0.00") & "</td>"
                    html = html & "</tr>"

                    ' After 30 rows (f - rowId = 29) the next page's start is saved and the loop
                    ' breaks; with rowId 0 this prints rows 0 to 29 and sets rowId to 30.
                    If f - rowId = 29 Then
                        rowId = f + 1
                        Exit For
                    End If
                Next

                html = html & "</table>"

                '//=== This is the last row with the comments and total =======================================================================================
                html = html & "<table border='1' cellspacing='0' width='100%' style='font-size:6pt;position:absolute;top:9.7in;height:0.9in;'>"
                html = html & "<tr valign='top'>"
                Try
                    ' Comments is inserted without encoding because it carries its own line-break
                    ' markup.
                    html = html & "<td>" & Comments & "</td>"
                Catch ex As Exception
                    html = html & "<td></td>"
                End Try
                html = html & "</tr>"

                html = html & "</table>"

                ' Totals appear only on the last page of an order and come from the SQL sums, not
                ' from the lines printed on that page.
                If index = totalPages Then
                    html = html & "<table border='0' cellspacing='0' width='100%'>"
                    html = html & "<tr style='font-size:8pt;'>"
                    html = html & "<td width='110'></td>"
                    html = html & "<td align='right'><b>Total:</b></td>"
                    html = html & "<td width='59' align='right' style='border-style:ridge;border-width:2px;'><b>" & CType(orderDr("TotalBoxes"), String) & "</b></td>"
                    html = html & "<td width='60'></td>"
                    html = html & "<td width='100' align='right'><b>Total:</b></td>"
                    html = html & "<td width='99' align='right' style='border-style:ridge;border-width:2px;'><b>" & Format(orderDr("TotalAmount"), "###,##0.00") & "</b></td>"
                    html = html & "</tr>"
                    html = html & "</table>"
                End If

                'Closing this page
                html = html & "</div>"

                bt += PageTopMargin
            Next
        Next

        ' Reports the number of orders rendered, which can be fewer than the ids given when some
        ' lack an invoice number or drop out of the joins.
        html = html & "<input type='hidden' id='txtNInvoices' value='" & totalRows.ToString() & "' />"

        Return html

    End Function

    ''' <summary>
    ''' Turns an empty string into the SQL keyword NULL and wraps anything else in single quotes,
    ''' replacing each quote with a backtick, so O'Neil becomes 'O`Neil'.
    ''' </summary>
    Private Sub FormatToSQL(ByRef Value As String)
        If Value = "" Then
            Value = "NULL"
        Else
            Value = "'" & Value.Replace("'", "`") & "'"
        End If
    End Sub

End Class
