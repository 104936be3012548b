Imports JalriNo.BusinessEntities
Imports JalriNo.DataAccess
Imports JalriNo.Enums
Imports System.Data
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions
Imports JalriNo.Tools.Utils
Imports JalriNo.GeneralEntities
Imports JalriNo.GeneralData
Imports JalriNo.FarmData
Imports JalriNo.SupplyChainData
Imports JalriNo.SupplyChain.DataAccess
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Edi.BusinessEntities


Partial Public Class DataManagerAccounting
    Inherits DataManagerCommon


    ''' <summary>
    ''' Builds one SELECT from two views, flower order lines and product order lines, joined by
    ''' UNION ALL so both kinds of purchase order line come back in one DataTable with the same
    ''' columns. A value of -1 for POId, VendorId or POType, or an empty string for the text
    ''' filters, means no filter. When ViewPendingForAllVendors is true, every filter except the
    ''' due-date range is ignored, including CompanyId and Status.
    ''' </summary>
    Public Function GetAllAccountingPayableLines(ByVal CompanyId As Integer, ByVal POId As Integer, ByVal ReferenceNumber As String, ByVal InvoiceNumber As String, ByVal VendorId As Integer,
                                                 ByVal POType As POTypes, ByVal Status As AccountPayableAuditStatus, ByVal DueDateFrom As String, ByVal DueDateTo As String,
                                                 ByVal SortParameterString As String, ByVal ViewPendingForAllVendors As Boolean) As DataTable
        Dim Query As String

        ' Doubling single quotes lets these values sit inside the quoted SQL literals below. A
        ' reference typed as O'Neil becomes O''Neil, which the server reads back as one quote.
        ReferenceNumber = Replace(ReferenceNumber, "'", "''")
        InvoiceNumber = Replace(InvoiceNumber, "'", "''")
        DueDateFrom = Replace(DueDateFrom, "'", "''")
        DueDateTo = Replace(DueDateTo, "'", "''")

        ' The flower branch subtracts returns. Amount is reduced by CostPerUnit times
        ' StemsReturned, and NetStems is UnitsPerBox*Boxes minus StemsReturned. Example: 10 boxes
        ' of 25 stems with 20 returned at 0.30 gives NetStems 230 and an Amount 6.00 below the
        ' view's. DateReceived is selected twice here and in the product SELECT, so the column
        ' counts still match.
        Query = "SELECT DateReceived, DateClosed, CompanyId, VendorId, Vendor, POId, POTypeId, POType, Reference, InvoiceNumber, DueDate, DateReceived, POLineId, " &
                " TypeId, GradeId, ColorId, VarietyId, Code, Name, BoxCode, Pack, Boxes, " &
                " Stems, UnitsPerBox, " &
                " StemsPerBunch, CostUnit, CostPerUnit, Cost, " &
                " (Amount - " &
                " (CostPerUnit " &
                " * StemsReturned)) AS Amount, BoxesReceived, AccountPayableLineId, ExchangeRate, CurrencyCode, Currency, " &
                " ReturnedUnits, AccountPayableId, AccountPayableInvoice, AccountPayableReference, InvoiceDate, AuditDateClosed, ReferenceCost, StemsReturned, (UnitsPerBox * Boxes) - StemsReturned AS NetStems " &
                " FROM qryAllFlowerOrderLinesAndAccountPayableLines " &
                " WHERE "

        ' Pending mode keeps only lines not yet attached to a payable line, across every company
        ' and vendor. Status is not consulted.
        If ViewPendingForAllVendors Then
            Query += "AccountPayableLineId IS NULL "

            ' The date range applies only when both ends are given; a single end is ignored.
            ' Adding 00:00 and 23:59 stretches the range over whole days, so the strings are
            ' expected to be plain dates the server can parse.
            Query += IIf(DueDateFrom <> "" AndAlso DueDateTo <> "", " AND (DueDate BETWEEN '" & DueDateFrom & " 00:00' AND '" & DueDateTo & " 23:59') ", "")

        Else
            ' Each IIf appends an AND clause only for a filter that was supplied. Reference and
            ' invoice use LIKE with a trailing %, so they match by prefix: "INV1" also matches
            ' "INV10".
            Query += "CompanyId = " & CompanyId.ToString &
                IIf(Not POId = -1, " AND POId = " & POId.ToString, "") &
                IIf(Not ReferenceNumber = "", " AND Reference LIKE '" & ReferenceNumber & "%'", "") &
                IIf(Not InvoiceNumber = "", " AND AccountPayableInvoice LIKE '" & InvoiceNumber & "%'", "") &
                IIf(Not VendorId = -1, " AND VendorId = " & VendorId.ToString, "") &
                IIf(Not POType = -1, " AND POTypeId = " & CInt(POType).ToString, "") &
                IIf(DueDateFrom <> "" AndAlso DueDateTo <> "", " AND (DueDate BETWEEN '" & DueDateFrom & " 00:00' AND '" & DueDateTo & " 23:59') ", "")

            ' Status narrows the result by whether a payable line exists and whether its audit is
            ' closed. All still excludes lines without a payable line, so only
            ' PendingAccountPayable returns unattached lines. Any other Status value adds no
            ' condition.
            If Status = AccountPayableAuditStatus.All Then
                Query += " AND AccountPayableLineId IS NOT NULL "
            ElseIf Status = AccountPayableAuditStatus.Audited Then
                Query += " AND AccountPayableLineId IS NOT NULL AND AuditDateClosed IS NOT NULL "
            ElseIf Status = AccountPayableAuditStatus.PendingAudit Then
                Query += " AND AccountPayableLineId IS NOT NULL AND AuditDateClosed IS NULL "
            ElseIf Status = AccountPayableAuditStatus.PendingAccountPayable Then
                Query += " AND AccountPayableLineId IS NULL "
            End If
        End If

        ' UNION ALL keeps duplicate rows and requires both SELECTs to list the same number of
        ' columns in the same order. A column added to one SELECT must be added to the other.
        Query += " UNION ALL "
        ' Product lines have no type, grade, color, variety or returned stems. Those columns are
        ' filled with NULL or 0, and Amount is taken unchanged from the view.
        Query += " SELECT DateReceived, DateClosed, CompanyId, VendorId, Vendor, POId, POTypeId, POType, Reference, InvoiceNumber, DueDate, DateReceived, POLineId, " &
                " NULL AS TypeId, NULL AS GradeId, NULL AS ColorId, NULL AS VarietyId, Code, Name, BoxCode, Pack, Boxes, " &
                " Stems,UnitsPerBox," &
                " StemsPerBunch, CostUnit, CostPerUnit, Cost, Amount, BoxesReceived, AccountPayableLineId, ExchangeRate, CurrencyCode, Currency, " &
                " ReturnedUnits, AccountPayableId, AccountPayableInvoice, AccountPayableReference, InvoiceDate, AuditDateClosed, ReferenceCost, 0 AS StemsReturned, (UnitsPerBox * Boxes) - 0 AS NetStems " &
                " FROM qryAllProductOrderLinesAndAccountPayableLines " &
                " WHERE "

        ' The filter logic repeats the flower branch. The two blocks must be kept identical, or
        ' the two halves of the result will be filtered differently.
        If ViewPendingForAllVendors Then
            Query += "AccountPayableLineId IS NULL "

            Query += IIf(DueDateFrom <> "" AndAlso DueDateTo <> "", " AND (DueDate BETWEEN '" & DueDateFrom & " 00:00' AND '" & DueDateTo & " 23:59') ", "")
        Else
            Query += "CompanyId = " & CompanyId.ToString &
                IIf(Not POId = -1, " AND POId = " & POId.ToString, "") &
                IIf(Not ReferenceNumber = "", " AND Reference LIKE '" & ReferenceNumber & "%'", "") &
                IIf(Not InvoiceNumber = "", " AND AccountPayableInvoice LIKE '" & InvoiceNumber & "%'", "") &
                IIf(Not VendorId = -1, " AND VendorId = " & VendorId.ToString, "") &
                IIf(Not POType = -1, " AND POTypeId = " & CInt(POType).ToString, "") &
                IIf(DueDateFrom <> "" AndAlso DueDateTo <> "", " AND (DueDate BETWEEN '" & DueDateFrom & " 00:00' AND '" & DueDateTo & " 23:59') ", "")


            If Status = AccountPayableAuditStatus.All Then
                Query += " AND AccountPayableLineId IS NOT NULL "
            ElseIf Status = AccountPayableAuditStatus.Audited Then
                Query += " AND AccountPayableLineId IS NOT NULL AND AuditDateClosed IS NOT NULL "
            ElseIf Status = AccountPayableAuditStatus.PendingAudit Then
                Query += " AND AccountPayableLineId IS NOT NULL AND AuditDateClosed IS NULL "
            ElseIf Status = AccountPayableAuditStatus.PendingAccountPayable Then
                Query += " AND AccountPayableLineId IS NULL "
            End If
        End If

        ' The sort text cannot be passed as a parameter, so it is checked by IsOrderByExpression
        ' before being appended. Anything else, such as a function call or a semicolon, raises
        ' ArgumentException before any query runs.
        If Not SortParameterString = "" AndAlso Not IsOrderByExpression(SortParameterString) Then
            Throw New ArgumentException("Invalid sort expression.", "SortParameterString")
        End If

        ' An ORDER BY after a UNION ALL sorts the combined result, so the names used must be
        ' column names of the first SELECT.
        Query += IIf(Not SortParameterString = "", " ORDER BY " & SortParameterString, "")

        Return GetDataTable(Query, 600)
    End Function

    ''' <summary>
    ''' Accepts a comma-separated list in which each term is one bare or bracketed identifier,
    ''' optionally followed by ASC or DESC in any case, with whitespace around it. "Vendor, DueDate
    ''' desc" passes. "Vendor.Name", "LEN(Vendor)" and the empty term left by a trailing comma all
    ''' fail.
    ''' </summary>
    Private Shared Function IsOrderByExpression(ByVal value As String) As Boolean
        For Each term As String In value.Split(","c)
            If Not Regex.IsMatch(term, "^\s*(\[[A-Za-z_][A-Za-z0-9_]*\]|[A-Za-z_][A-Za-z0-9_]*)(\s+(ASC|DESC))?\s*\z", RegexOptions.IgnoreCase) Then
                Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Lists vendor payable headers whose audit is still open, with the vendor name joined in.
    ''' RTRIM removes trailing spaces, so a padded BusinessType still equals 'Vendor'.
    ''' </summary>
    Public Function GetOpenedAccountPayablesForAudit() As DataTable
        Dim Query As String

        Query = "SELECT tblAccountsPayables.*, tblVendors.Name AS Vendor " &
                " FROM tblAccountsPayables INNER JOIN tblVendors ON tblAccountsPayables.VendorId = tblVendors.VendorId " &
                " WHERE RTRIM(BusinessType) = 'Vendor' AND AuditDateClosed IS NULL "

        Return GetDataTable(Query)
    End Function

    ''' <summary>
    ''' Same as the open-audit query except that it keeps headers whose AuditDateClosed is set.
    ''' </summary>
    Public Function GetClosedAccountPayablesForAudit() As DataTable
        Dim Query As String

        Query = "SELECT tblAccountsPayables.*, tblVendors.Name AS Vendor " &
                " FROM tblAccountsPayables INNER JOIN tblVendors ON tblAccountsPayables.VendorId = tblVendors.VendorId " &
                " WHERE RTRIM(BusinessType) = 'Vendor' AND AuditDateClosed IS NOT NULL "

        Return GetDataTable(Query)
    End Function

    ''' <summary>
    ''' Creates or edits one vendor invoice header and its lines in a single transaction and returns
    ''' the header id. SavedAccountPayableId -1 means a new header. Each line is either inserted and
    ''' linked back to its order line, or updated in place. The line's Cost is then copied onto the
    ''' order line and logged when it changed. Finally, totals are recomputed and headers left with
    ''' no lines are deleted.
    ''' </summary>
    Public Function SaveAccountPayable(ByVal SavedAccountPayableId As Integer,
                                       ByVal VendorId As Integer,
                                       ByVal InvoiceDate As String,
                                       ByVal InvoiceNumber As String,
                                       ByVal dtAccountPayableLines As DataTable,
                                       ByVal CreatedBy As String) As Integer

        Dim dalProcurement As New DataManagerProcurement(ConnectionString)

        Dim Dao As New SqlClient.SqlConnection(ConnectionString)
        Dim Cmd As New SqlClient.SqlCommand
        Dim Transaction As SqlClient.SqlTransaction
        Dim dtPOHeader As DataTable
        Dim AccountPayableId As Integer
        Dim NewAccountPayableLineId As Integer
        Dim LogQuery As String
        Dim dr As DataRow
        Dim result As Object
        Dim OldCost As Single

        ' The vendor name and the header dates come from the order of the first line, read before
        ' the transaction opens. An empty line table fails here because there is no row 0.
        dtPOHeader = dalProcurement.GetPurchaseOrderLinesByPOLineIds(dtAccountPayableLines.Rows(0).Item("POLineId"), dtAccountPayableLines.Rows(0).Item("POType"))

        ' Every command below shares this connection and transaction, so all the writes commit or
        ' roll back together.
        Dao.Open()
        Transaction = Dao.BeginTransaction
        Cmd.Connection = Dao
        Cmd.Transaction = Transaction

        Try

            ' Invoice numbers are compared per vendor after trimming. The parameter is cleared
            ' afterwards so that later commands, which reuse Cmd, do not carry it.
            Cmd.CommandText = " SELECT AccountPayableId FROM tblAccountsPayables " &
                            " WHERE VendorId = " & VendorId.ToString &
                            " AND " &
                            " RTRIM(Invoice) = @InvoiceNumber AND " &
                            " RTRIM(BusinessType) = 'Vendor' "
            Cmd.Parameters.AddWithValue("@InvoiceNumber", If(InvoiceNumber, ""))
            result = Cmd.ExecuteScalar
            Cmd.Parameters.Clear()

            ' ExecuteScalar returns Nothing when no header matches. A match on the header being
            ' edited is allowed; a match on any other header aborts the save. The format "#000000"
            ' pads the id to six digits, so 42 shows as 000042.
            If (Not result Is Nothing) AndAlso (Not CType(result, Integer) = SavedAccountPayableId) Then
                Throw New Exception("There is already saved an Invoice# '" & CType(result, Integer).ToString("#000000") & "' for vendor: '" & dtPOHeader.Rows(0).Item("Vendor").ToString.Trim & "' and Invoice: '" & InvoiceNumber & "'")
            End If

            ' A new header gets the next id from GetNextID. It stores NULL for POId and POType,
            ' and AmountToPay and TotalPaid start at 0 until the total is recomputed at the end.
            If SavedAccountPayableId = -1 Then
                AccountPayableId = GetNextID("tblAccountsPayables", "AccountPayableId")

                Cmd.CommandText = "INSERT INTO tblAccountsPayables " &
                                   "(AccountPayableId, POId, POType, VendorId, " &
                                   "DueDate, DateReceived, " &
                                   " DateClosed, AmountToPay, TotalPaid, CreatedBy, " &
                                   "DateCreated, Invoice, BusinessType, InvoiceDate) " &
                                    " VALUES (" & AccountPayableId.ToString & ", NULL, NULL," &
                                    FormatSQLString(VendorId) & "," &
                                    FormatSQLString(dtPOHeader.Rows(0).Item("DueDate")) & "," &
                                    FormatSQLString(dtPOHeader.Rows(0).Item("DateReceived")) & "," &
                                    FormatSQLString(dtPOHeader.Rows(0).Item("DateClosed")) & "," &
                                    "0,0," &
                                    FormatSQLString(CreatedBy) & ",GETDATE()," &
                                    FormatSQLString(InvoiceNumber) & ",'Vendor'," &
                                    FormatSQLString(InvoiceDate) & ")"
                Cmd.ExecuteNonQuery()
            Else
                AccountPayableId = SavedAccountPayableId
            End If

            ' A row whose AccountPayableLineId is DBNull is a new line; any other row updates its
            ' existing line.
            For Each row As DataRow In dtAccountPayableLines.Rows
                If row("AccountPayableLineId") Is DBNull.Value Then
                    ' This GetNextID call is given Cmd, which carries the open transaction.
                    NewAccountPayableLineId = GetNextID("tblAccountPayableLines", "AccountPayableLineId", Cmd)

                    Cmd.CommandText = "INSERT INTO tblAccountPayableLines " &
                                       "(AccountPayableLineId, AccountPayableId, POLineId, POType, ExchangeRate, ReturnedUnits," &
                                       " CurrencyCode, ReferenceCost, Boxes, Code, Name, " &
                                       "UnitOfMeasureCode, Units, UnitCost, AccountingAccountTypeId) " &
                                       " VALUES (" & FormatSQLString(NewAccountPayableLineId) & "," &
                                       FormatSQLString(AccountPayableId) & "," &
                                       FormatSQLString(row("POLineId")) & "," &
                                       FormatSQLString(row("POType")) & "," &
                                       FormatSQLString(row("ExchangeRate")) & "," &
                                       FormatSQLString(row("ReturnedUnits")) & "," &
                                       FormatSQLString(row("CurrencyCode")) & "," &
                                       FormatSQLString(row("ReferenceCost")) & "," &
                                       FormatSQLString(row("Boxes")) & "," &
                                       FormatSQLString(row("Code")) & "," &
                                       FormatSQLString(row("Name")) & "," &
                                       FormatSQLString(row("UnitOfMeasureCode")) & "," &
                                       FormatSQLString(row("Units")) & "," &
                                       FormatSQLString(row("UnitCost")) & "," &
                                        FormatSQLString(row("AccountingAccountTypeId")) & ")"
                    Cmd.ExecuteNonQuery()

                    ' POType 0 means flower order lines and 1 means product order lines. Storing
                    ' the new line id on the order line is what moves it out of the pending
                    ' results of GetAllAccountingPayableLines.
                    If CInt(row("POType")) = 0 Then
                        Cmd.CommandText = "UPDATE tblFlowerOrderLines SET AccountPayableLineId = " & NewAccountPayableLineId.ToString & " WHERE POLineId = " & row("POLineId").ToString
                    ElseIf CInt(row("POType")) = 1 Then
                        Cmd.CommandText = "UPDATE tblProductOrderLines SET AccountPayableLineId = " & NewAccountPayableLineId.ToString & " WHERE POLineId = " & row("POLineId").ToString
                    End If
                    Cmd.ExecuteNonQuery()
                Else
                    ' An existing line is rewritten field by field, including AccountPayableId, so
                    ' a line can be moved onto this header from another one.
                    Cmd.CommandText = "UPDATE tblAccountPayableLines SET " &
                                      "AccountPayableId = " & FormatSQLString(AccountPayableId) & "," &
                                      "POLineId = " & FormatSQLString(row("POLineId")) & "," &
                                      "POType = " & FormatSQLString(row("POType")) & "," &
                                      "ExchangeRate = " & FormatSQLString(row("ExchangeRate")) & "," &
                                      "ReturnedUnits = " & FormatSQLString(row("ReturnedUnits")) & "," &
                                      "CurrencyCode = " & FormatSQLString(row("CurrencyCode")) & "," &
                                      "ReferenceCost = " & FormatSQLString(row("ReferenceCost")) & "," &
                                      "Boxes = " & FormatSQLString(row("Boxes")) & "," &
                                      "Code = " & FormatSQLString(row("Code")) & "," &
                                      "Name = " & FormatSQLString(row("Name")) & "," &
                                      "UnitOfMeasureCode = " & FormatSQLString(row("UnitOfMeasureCode")) & "," &
                                      "Units = " & FormatSQLString(row("Units")) & "," &
                                      "UnitCost = " & FormatSQLString(row("UnitCost")) & "," &
                                        "AccountingAccountTypeId = " & FormatSQLString(row("AccountingAccountTypeId")) & " " &
                                      "WHERE AccountPayableLineId = " & row("AccountPayableLineId").ToString
                    Cmd.ExecuteNonQuery()

                End If

                ' The order line is read from its view inside the transaction to capture the cost
                ' before it is overwritten. Rows(0) throws if the order line is missing, which
                ' rolls back the whole save.
                If CInt(row("POType")) = 0 Then
                    dr = GetDataTable("SELECT * FROM qryFlowerOrderLines WHERE POLineId =" & row("POLineId").ToString, Cmd).Rows(0)
                ElseIf CInt(row("POType")) = 1 Then
                    dr = GetDataTable("SELECT * FROM qryProductOrderLines WHERE POLineId =" & row("POLineId").ToString, Cmd).Rows(0)
                End If

                OldCost = dr("CostPerUnit")

                ' The row's Cost becomes the order line's CostPerUnit, keeping the order and the
                ' invoice in agreement.
                If CInt(row("POType")) = 0 Then
                    Cmd.CommandText = "UPDATE tblFlowerOrderLines SET CostPerUnit = " & FormatSQLString(row("Cost")) & " WHERE POLineId = " & row("POLineId").ToString()
                ElseIf CInt(row("POType")) = 1 Then
                    Cmd.CommandText = "UPDATE tblProductOrderLines SET CostPerUnit = " & FormatSQLString(row("Cost")) & " WHERE POLineId = " & row("POLineId").ToString()
                End If
                Cmd.ExecuteNonQuery()

                ' Only a real change is logged. Moving from 0.25 to 0.30 adds one row; 0.30 to
                ' 0.30 adds none. For both line types the log row is keyed by the FlowerOrderId
                ' found in the view row.
                If OldCost <> row("Cost") Then
                    Cmd.CommandText = "INSERT INTO tblFlowerOrdersAndChanges (FlowerOrderId, ChangedBy, FieldName, OldValue, NewValue, Product, LogDate) " &
                                    "VALUES (" & dr("FlowerOrderId").ToString & "," &
                                    FormatSQLString(CreatedBy) & "," &
                                    "'CostPerUnit'," & FormatSQLString(OldCost.ToString) & "," & FormatSQLString(row("Cost").ToString) & "," &
                                    FormatSQLString(dr("Name").ToString.Trim) & ",GETDATE())"

                    Cmd.ExecuteNonQuery()
                End If

            Next

            ' LogQuery collects the header ids carried by the rows, which may name other headers,
            ' then appends this header. The result is a list such as "15,15,22,31"; repeated ids
            ' do no harm inside IN.
            LogQuery = ""
            For Each logrow As DataRow In dtAccountPayableLines.Select("AccountPayableId IS NOT NULL")
                LogQuery = LogQuery & logrow("AccountPayableId").ToString & ","
            Next
            LogQuery += AccountPayableId.ToString

            'Actualizar total
            Cmd.CommandText = "UPDATE tblAccountsPayables SET" &
                              " AmountToPay = " &
                               "ISNULL(" &
                                "( SELECT " &
                                "SUM(TotalCost) " &
                                "FROM tblAccountPayableLines " &
                                "WHERE  " &
                                "tblAccountPayableLines.AccountPayableId" &
                                " = " & "tblAccountsPayables.AccountPayableId), 0)  " &
                              "WHERE tblAccountsPayables.AccountPayableId IN(" & LogQuery & ")"
            ' SUM over a header with no lines yields NULL, so ISNULL makes its AmountToPay 0.
            Cmd.ExecuteNonQuery()

            ' Listed headers that no longer have any lines are removed. For example, an older
            ' invoice whose every line was moved onto this one is deleted.
            Cmd.CommandText = " DELETE FROM tblAccountsPayables " &
                              "WHERE  " &
                              "(SELECT " &
                              "COUNT(*) " &
                              "FROM tblAccountPayableLines " &
                              "WHERE tblAccountPayableLines.AccountPayableId " &
                              " = tblAccountsPayables.AccountPayableId) = 0 AND " &
                              " tblAccountsPayables.AccountPayableId IN(" & LogQuery & ") "
            Cmd.ExecuteNonQuery()

            ' The commit comes only after every step has run. Any exception rolls back all the
            ' writes, including the header insert, and is rethrown to the caller.
            Transaction.Commit()
        Catch ex As Exception
            AccountPayableId = -1

            Transaction.Rollback()
            Throw ex
        Finally
            ' Runs after both commit and rollback, releasing the connection and the command.
            Dao.Close()
            Cmd.Dispose()
            Dao.Dispose()
        End Try

        Return AccountPayableId
    End Function

    ''' <summary>
    ''' Edits existing payable lines only, in one transaction: no inserts, no invoice duplicate
    ''' check and no deletion of emptied headers. Each row updates its payable line, copies Cost
    ''' onto the order line with a change log, and the headers named by the rows get their totals
    ''' recomputed.
    ''' </summary>
    Public Sub UpdateAccountPayableLines(ByVal dtAccountPayableLines As DataTable,
                                         ByVal CreatedBy As String)

        Dim dalProcurement As New DataManagerProcurement(ConnectionString)
        Dim Dao As New SqlClient.SqlConnection(ConnectionString)
        Dim Cmd As New SqlClient.SqlCommand
        Dim Transaction As SqlClient.SqlTransaction
        Dim LogQuery As String
        Dim dr As DataRow
        Dim OldCost As Single

        Dao.Open()
        Transaction = Dao.BeginTransaction
        Cmd.Connection = Dao
        Cmd.Transaction = Transaction

        Try

            For Each row As DataRow In dtAccountPayableLines.Rows
                ' Only the link fields and the exchange, currency and reference-cost values are
                ' written; boxes, code, name, units, unit cost and account type stay as stored.
                ' AccountPayableId comes from each row, not from a single header.
                Cmd.CommandText = "UPDATE tblAccountPayableLines SET " &
                                  "AccountPayableId = " & FormatSQLString(row("AccountPayableId")) & "," &
                                  "POLineId = " & FormatSQLString(row("POLineId")) & "," &
                                  "POType = " & FormatSQLString(row("POType")) & "," &
                                  "ExchangeRate = " & FormatSQLString(row("ExchangeRate")) & "," &
                                  "ReturnedUnits = " & FormatSQLString(row("ReturnedUnits")) & "," &
                                  "CurrencyCode = " & FormatSQLString(row("CurrencyCode")) & "," &
                                  "ReferenceCost = " & FormatSQLString(row("ReferenceCost")) & " " &
                                  "WHERE AccountPayableLineId = " & row("AccountPayableLineId").ToString
                Cmd.ExecuteNonQuery()

                ' This picks the view by POType as in SaveAccountPayable. Rows(0) throws when the
                ' order line is missing, which rolls everything back.
                If CInt(row("POType")) = 0 Then
                    dr = GetDataTable("SELECT * FROM qryFlowerOrderLines WHERE POLineId =" & row("POLineId").ToString, Cmd).Rows(0)
                ElseIf CInt(row("POType")) = 1 Then
                    dr = GetDataTable("SELECT * FROM qryProductOrderLines WHERE POLineId =" & row("POLineId").ToString, Cmd).Rows(0)
                End If

                ' The old cost is captured before the update below so that the change log can
                ' record both values.
                OldCost = dr("CostPerUnit")

                If CInt(row("POType")) = 0 Then
                    Cmd.CommandText = "UPDATE tblFlowerOrderLines SET CostPerUnit = " & FormatSQLString(row("Cost")) & " WHERE POLineId = " & row("POLineId").ToString()
                ElseIf CInt(row("POType")) = 1 Then
                    Cmd.CommandText = "UPDATE tblProductOrderLines SET CostPerUnit = " & FormatSQLString(row("Cost")) & " WHERE POLineId = " & row("POLineId").ToString()
                End If
                Cmd.ExecuteNonQuery()

                ' A log row is written only when the cost actually changed, using the same table
                ' and FlowerOrderId key as in SaveAccountPayable.
                If OldCost <> row("Cost") Then
                    Cmd.CommandText = "INSERT INTO tblFlowerOrdersAndChanges (FlowerOrderId, ChangedBy, FieldName, OldValue, NewValue, Product, LogDate) " &
                                    "VALUES (" & dr("FlowerOrderId").ToString & "," &
                                    FormatSQLString(CreatedBy) & "," &
                                    "'CostPerUnit'," & FormatSQLString(OldCost.ToString) & "," & FormatSQLString(row("Cost").ToString) & "," &
                                    FormatSQLString(dr("Name").ToString.Trim) & ",GETDATE())"

                    Cmd.ExecuteNonQuery()
                End If
            Next

            ' Only rows that carry a header id contribute to the list.
            LogQuery = ""

            For Each logrow As DataRow In dtAccountPayableLines.Select("AccountPayableId IS NOT NULL")
                LogQuery = LogQuery & logrow("AccountPayableId").ToString & ","
            Next
            ' The trailing comma is removed, so "15,22," becomes "15,22".
            If LogQuery.Length > 0 Then
                LogQuery = LogQuery.Substring(0, LogQuery.Length - 1)
            End If

            'Actualizar total
            Cmd.CommandText = "UPDATE tblAccountsPayables SET" &
                              " AmountToPay = " &
                               "ISNULL(" &
                                "( SELECT " &
                                "SUM(Amount) " &
                                "FROM qryPurchaseOrderLinesAndAccountPayableLines " &
                                "WHERE  " &
                                "qryPurchaseOrderLinesAndAccountPayableLines.AccountPayableId" &
                                " = " & "tblAccountsPayables.AccountPayableId), 0)  " &
                              "WHERE tblAccountsPayables.AccountPayableId IN(" & LogQuery & ")"
            ' Here the total is the sum of Amount from
            ' qryPurchaseOrderLinesAndAccountPayableLines, while SaveAccountPayable sums TotalCost
            ' from tblAccountPayableLines. The two methods therefore take the total from different
            ' sources.
            Cmd.ExecuteNonQuery()

            ' The commit comes after every line and total update. Any exception rolls them all
            ' back and is rethrown.
            Transaction.Commit()
        Catch ex As Exception
            Transaction.Rollback()

            Throw ex
        Finally
            Dao.Close()
            Cmd.Dispose()
            Dao.Dispose()
        End Try
    End Sub

End Class
