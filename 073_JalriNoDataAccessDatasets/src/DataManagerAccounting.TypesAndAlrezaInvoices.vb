' Holds the accounting enums and the data access for accounts payable and invoices.
' DeleteAccountPayableLines works inside one transaction: it detaches order lines, removes payable
' lines, and then drops payable headers that have no lines left. CloseAccountPayable and
' OpenAccountPayable set and clear the closing date. GetAccountPayableLineId runs on a command the
' caller supplies, so it shares that caller's connection and transaction. The invoice readers pass
' comma-separated id strings through ToIdList before building an IN list, while the totals query
' hands the raw string to a stored procedure.
Imports System.Data.SqlClient
Imports JalriNo.Enums
Imports JalriNo.Tools

Partial Public Class DataManagerAccounting
    Inherits DataManagerCommon

#Region "Public enums, Structure"

    ''' <summary>
    ''' Because All is -1, the other members count up from 0, giving Credit 0, OpenCredit 1, Payment
    ''' 2 and Discount 3, the same values as PaymentTypes.
    ''' </summary>
    Public Enum AccountType
        All = -1
        Credit
        OpenCredit
        Payment
        Discount
    End Enum

    ' tblAccountsPayablesAndPayments.PaymentType, as the payments report names them.
    Public Enum PaymentTypes As Integer
        Credit = 0
        OpenCredit = 1
        Payment = 2
        Discount = 3
    End Enum

    ''' <summary>
    ''' Pending is 0 and Applied is 1, with All at -1 as the no-filter value.
    ''' </summary>
    Public Enum EDIPaymentStatus
        All = -1
        Pending
        Applied
    End Enum

    ''' <summary>
    ''' Discount is 4 here but 3 in PaymentTypes, so values from the two enums are not
    ''' interchangeable.
    ''' </summary>
    Public Enum PaymentMethods
        All = -1
        Credit
        FromOpenCredit
        Cash
        Check
        WireTransfer
        Discount
    End Enum

    Public Structure AccountPayablePayment
        Public AccountPayable As Integer
        Public POType As Integer
        Public LastBalance As Double

    End Structure

#End Region

    ''' <summary>
    ''' Each row must supply the POType, POLineId, AccountPayableLineId and AccountPayableId
    ''' columns. Any failure rolls back every row's changes and rethrows the error.
    ''' </summary>
    Public Sub DeleteAccountPayableLines(ByVal dtAccountPayableLines As DataTable)

        Dim ObjDataManagerProcManagerProcurement As New DataManagerProcurement(Me.connectionString)
        Dim ObjConnection As New SqlConnection(Me.connectionString)
        Dim ObjCommand As New SqlCommand
        Dim ObjTransaction As SqlTransaction
        Dim lstAccountPayableId As New List(Of Integer)

        ObjConnection.Open()
        ObjTransaction = ObjConnection.BeginTransaction
        ObjCommand.Connection = ObjConnection
        ObjCommand.Transaction = ObjTransaction

        Try

            For Each Row As DataRow In dtAccountPayableLines.Rows

                ' A row whose POType matches neither case leaves CommandText unchanged, so the
                ' execute below runs whatever statement was set before it.
                If Row("POType") = POTypes.Order Then

                    ' The order line's link is cleared before the payable line is deleted, so no
                    ' order line is left pointing at a removed row.
                    ObjCommand.CommandText = " UPDATE tblFlowerOrderLines SET AccountPayableLineId = NULL " & _
                                                " WHERE POLineId = " & Row("POLineId").ToString

                ElseIf Row("POType") = POTypes.Products Then

                    ObjCommand.CommandText = " UPDATE tblProductOrderLines SET AccountPayableLineId = NULL " & _
                                                " WHERE POLineId = " & Row("POLineId").ToString

                End If

                ObjCommand.ExecuteNonQuery()

                ObjCommand.CommandText = " DELETE FROM tblAccountPayableLines " & _
                            " WHERE AccountPayableLineId = " & Row("AccountPayableLineId").ToString
                ObjCommand.ExecuteNonQuery()

                ' Header ids are collected once each; for example, rows with header ids 5, 5 and 8
                ' give the list {5, 8}.
                If Not lstAccountPayableId.Contains(CInt(Row("AccountPayableId"))) Then
                    lstAccountPayableId.Add(CInt(Row("AccountPayableId")))
                End If

            Next

            Dim AccountPayableIds As String = ""

            For Each AccountPayableId As String In lstAccountPayableId
                AccountPayableIds += AccountPayableId + ","
            Next

            If lstAccountPayableId.Count > 0 Then

                ' This drops the trailing comma, so "5,8," becomes "5,8".
                AccountPayableIds = AccountPayableIds.Substring(0, AccountPayableIds.Length - 1)

                ' Only headers in the list whose line count is now zero are deleted. A header that
                ' still has lines outside the passed table is kept.
                ObjCommand.CommandText = " DELETE FROM tblAccountsPayables" & _
                                        " WHERE " & _
                                        " (SELECT COUNT(*) FROM tblAccountPayableLines WHERE tblAccountPayableLines.AccountPayableId  = tblAccountsPayables.AccountPayableId) = 0 AND " & _
                                        " tblAccountsPayables.AccountPayableId IN(" + AccountPayableIds + ") "

                ObjCommand.ExecuteNonQuery()

            End If

            ObjTransaction.Commit()

        Catch ex As Exception
            ObjTransaction.Rollback()
            Throw ex
        Finally
            ObjConnection.Close()
            ObjCommand.Dispose()
            ObjConnection.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' GETDATE() stamps the database server's time. Calling this again overwrites the earlier
    ''' closing date.
    ''' </summary>
    Public Sub CloseAccountPayable(ByVal AccountPayableId As Integer)

        Dim ObjDataManagerProcManagerProcurement As New DataManagerProcurement(Me.connectionString)
        Dim ObjConnection As New SqlConnection(Me.connectionString)
        Dim ObjCommand As New SqlCommand

        ObjConnection.Open()
        ObjCommand.Connection = ObjConnection

        Try

            ObjCommand.CommandText = " UPDATE tblAccountsPayables SET AuditDateClosed = GETDATE() WHERE AccountPayableId = " & AccountPayableId.ToString
            ObjCommand.ExecuteNonQuery()

        Catch ex As Exception
            Throw ex
        Finally
            ObjConnection.Close()
            ObjCommand.Dispose()
            ObjConnection.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Clearing AuditDateClosed reverses CloseAccountPayable. The IN list here holds only the
    ''' single id passed in.
    ''' </summary>
    Public Sub OpenAccountPayable(ByVal AccountPayableIds As Integer)

        Dim ObjDataManagerProcManagerProcurement As New DataManagerProcurement(Me.connectionString)
        Dim ObjConnection As New SqlConnection(Me.connectionString)
        Dim ObjCommand As New SqlCommand

        ObjConnection.Open()
        ObjCommand.Connection = ObjConnection

        Try
            ObjCommand.CommandText = " UPDATE tblAccountsPayables SET AuditDateClosed = NULL WHERE AccountPayableId IN (" & AccountPayableIds.ToString & ")"
            ObjCommand.ExecuteNonQuery()

        Catch ex As Exception
            Throw ex
        Finally
            ObjConnection.Close()
            ObjCommand.Dispose()
            ObjConnection.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Sets the CommandText of the caller's command, so the caller must reset it before reusing the
    ''' command. Both a missing row and any exception return Nothing, so callers cannot tell an
    ''' error from no match.
    ''' </summary>
    Public Function GetAccountPayableLineId(ByVal POLineId As Integer, ByVal POType As Integer, ByVal Command As SqlCommand) As Integer?

        Try

            Dim strSQL As String = " SELECT AccountPayableLineId FROM tblAccountPayableLines WHERE POLineId = " & POLineId.ToString & " AND POType = " & POType.ToString

            Command.CommandText = strSQL

            Return Command.ExecuteScalar

        Catch ex As Exception
            Return Nothing
        End Try


    End Function

    ''' <summary>
    ''' The inner joins drop invoices whose customer or customer group has no matching row.
    ''' </summary>
    Public Function GetInvoiceType(ByVal OrderIds As String) As DataTable

        Try

            Dim strSql As String = " SELECT tblInvoices.Invoice,tblCustomerGroups.InvoiceType "
            strSql += " FROM tblInvoices "
            strSql += " INNER JOIN tblCustomers ON tblInvoices.CustomerId = tblcustomers.CustomerId "
            strSql += " INNER JOIN tblCustomerGroups ON tblCustomers.CustomerGroupId = tblCustomerGroups.GroupId "
            strSql += " WHERE tblInvoices.Invoice IN(" + ToIdList(OrderIds) + ") "

            Return GetDataTable(strSql)

        Catch ex As Exception
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Returns every column of the GetAlrezaInvoice database object for the given invoice numbers.
    ''' </summary>
    Public Function GetAlrezaInvoice(ByVal InvoiceIds As String) As DataTable

        Try

            Dim strSQL As String = "SELECT * FROM [GetAlrezaInvoice] WHERE Invoice IN(" + ToIdList(InvoiceIds) + ")"

            Return GetDataTable(strSQL)

        Catch ex As Exception
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Rebuilds an id list from numbers only; for example, " 12, ,+7" becomes "12,7". A non-numeric
    ''' part throws FormatException, and a value outside the Long range throws OverflowException.
    ''' Empty or blank input gives an empty string. The invariant culture keeps the parsing and
    ''' output the same whatever the thread's culture.
    ''' </summary>
    Private Shared Function ToIdList(ByVal ids As String) As String

        Dim values As New List(Of String)

        For Each part As String In ids.Split(","c)
            If part.Trim().Length > 0 Then
                values.Add(Long.Parse(part.Trim(), Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture).ToString(Globalization.CultureInfo.InvariantCulture))
            End If
        Next

        Return String.Join(",", values)

    End Function

    ''' <summary>
    ''' Unlike the other invoice readers, this passes the id string as a parameter without checking
    ''' it first. The procedure decides how to split it.
    ''' </summary>
    Public Function GetAlreZaInvoiceTotals(ByVal invoiceIds As String) As DataTable

        Dim ObjConnection As New SqlConnection(Me.connectionString)
        Dim ObjCommand As New SqlCommand
        Dim ObjDataSet As New DataSet

        ObjCommand.Connection = ObjConnection

        ObjCommand.Connection.Open()

        Try

            With ObjCommand
                .CommandType = CommandType.StoredProcedure
                .CommandText = "GetAlreZaInvoiceTotals"
                .Parameters.Add("@InvoiceIds", invoiceIds)
            End With

            Dim objAdapter As New SqlDataAdapter(ObjCommand)
            objAdapter.Fill(ObjDataSet)

            ' Only the first result set of the procedure is returned.
            Return ObjDataSet.Tables(0)
        Catch ex As Exception
            Throw ex
        Finally

            ' Fill leaves the connection open because the connection was already open when it ran,
            ' so it is closed here.
            If ObjConnection.State = ConnectionState.Open Then
                ObjCommand.Connection.Close()
                ObjCommand.Dispose()
            End If

        End Try

    End Function

End Class
