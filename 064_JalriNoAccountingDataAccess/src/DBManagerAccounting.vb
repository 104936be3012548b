' Reads and writes accounting data in SQL Server: the configured currency, bank checks, bill
' payments against accounts payable, banks and bank accounts. The methods that build their own
' SqlCommand open a fresh SqlConnection from the inherited ConnString and close it in a Finally
' block. ApplyPayments is the only multi-statement writer. Inside one transaction it can insert a
' check and advance that account's check counter, then insert each bill payment and recompute its
' payable's TotalPaid. The Load* helpers turn the current reader row into an entity and call Get*
' methods for nested objects, so one row can open further connections while the outer reader stays
' open.
Imports JalriNo.Accounting
Imports JalriNo.Accounting.BusinessEntities
Imports JalriNo.BusinessEntities
Imports JalriNo.Common.DataAccess
Imports JalriNo.DataAccess
Imports System.Data.SqlClient
Imports JalriNo.Products.BusinessEntities
Imports JalriNo.Flowers.BusinessEntities
Imports JalriNo.Common.BusinessEntities

Partial Public Class DBManagerAccounting
    Inherits DBManagerCommon

    ''' <summary>
    ''' ConnString, used by every method below that opens its own connection, comes from this value
    ''' through the base constructor.
    ''' </summary>
    Public Sub New(ByVal ConnectionString As String)
        MyBase.New(ConnectionString)
    End Sub
    ''' <summary>
    ''' Joins the settings row whose Id is 0 to tblCurrencies, so only a code present in the
    ''' currency table is returned; the value is trimmed of padding.
    ''' </summary>
    Public Function GetCurrencyCode() As String
        Dim SQL As String
        SQL = " SELECT [dbo].[tblCurrencies].[Code] "
        SQL &= " FROM [dbo].[tblCurrencies] INNER JOIN [dbo].[Settings.Accounting] "
        SQL &= " ON [dbo].[tblCurrencies].[Code] = [dbo].[Settings.Accounting].[CurrencyCode] "
        SQL &= " WHERE [dbo].[Settings.Accounting].[Id] = 0 "
        Return GetScalar(SQL).ToString.Trim
    End Function
    ''' <summary>
    ''' Same query, but the caller's SqlCommand is handed to GetScalar instead of letting it build
    ''' its own.
    ''' </summary>
    Public Function GetCurrencyCode(ByVal Commnad As SqlCommand) As String
        Dim SQL As String
        SQL = " SELECT [dbo].[tblCurrencies].[Code] "
        SQL &= " FROM [dbo].[tblCurrencies] INNER JOIN [dbo].[Settings.Accounting] "
        SQL &= " ON [dbo].[tblCurrencies].[Code] = [dbo].[Settings.Accounting].[CurrencyCode] "
        SQL &= " WHERE [dbo].[Settings.Accounting].[Id] = 0 "
        Return GetScalar(SQL, Commnad).ToString.Trim
    End Function
    ''' <summary>
    ''' The counter stored here is whatever CheckNumber ApplyPayments last wrote for this account,
    ''' not a count of checks; Integer.Parse throws when the scalar text is not an integer.
    ''' </summary>
    Public Function GetCurrentCheckConsecutiveNumber(ByVal BankAccountId As Integer) As Integer
        Dim SQL As String
        SQL = "SELECT CheckConsecutiveNumber FROM tblBankAccounts WHERE BankAccountId = " & BankAccountId.ToString
        Dim obj As Object
        obj = GetScalar(SQL)

        Return Integer.Parse(CStr(obj))
    End Function
    ''' <summary>
    ''' Saves an optional check and a list of bill payments as one unit and returns the new check
    ''' Id, or -1 when BankCheck is Nothing. Any exception rolls everything back, so one overpaid or
    ''' already-saved payment discards the check and every earlier payment in the list.
    ''' </summary>
    Public Function ApplyPayments(ByVal BankCheck As ThinBankCheck, ByVal BillPayments As List(Of ThinBillPayment)) As Integer
        Dim Cnn As New SqlConnection(ConnString)
        Dim Cmd As New SqlCommand
        Dim Transact As SqlTransaction
        Dim SQL As String
        Dim Balance As Double

        ' The transaction begins before any statement runs, and the single Cmd is reused for every
        ' statement below so all of them belong to it.
        Cnn.Open()
        Cmd.Connection = Cnn
        Transact = Cnn.BeginTransaction()
        Cmd.Transaction = Transact

        Cmd.CommandType = CommandType.Text

        Try

            If Not BankCheck Is Nothing Then
                ' The DeepClone result replaces the parameter, so the Id set next, and the one
                ' returned at the end, are on that object rather than on the caller's reference.
                BankCheck = DirectCast(BankCheck.DeepClone(), ThinBankCheck)
                ' The check Id comes from GetNextID for tblBankChecks.CheckId, not from the insert
                ' itself, because the payments below need it before they are written.
                BankCheck.Id = CInt(GetNextID("tblBankChecks", "CheckId"))
                Cmd.CommandText = " INSERT INTO tblBankChecks (" & _
                " CheckId, " & _
                " CheckNumber, " & _
                " BankAccountId, " & _
                " Amount, " & _
                " DatePaid, " & _
                " BusinessId, " & _
                " BusinessType, " & _
                " PayTo, " & _
                " Comments, " & _
                " PrintedScript " & _
                ") VALUES (" & _
                "@CheckId," & _
                "@CheckNumber," & _
                "@BankAccountId," & _
                "@Amount," & _
                "@DatePaid," & _
                "@BusinessId," & _
                "@BusinessType," & _
                "@PayTo," & _
                "@Comments," & _
                "@PrintedScript)"
                ' Cleared because Cmd is shared, and parameters from an earlier statement would
                ' otherwise remain attached.
                Cmd.Parameters.Clear()
                Cmd.Parameters.AddWithValue("@CheckId", ToDbValue(BankCheck.Id))
                Cmd.Parameters.AddWithValue("@CheckNumber", ToDbValue(BankCheck.CheckNumber))
                Cmd.Parameters.AddWithValue("@BankAccountId", ToDbValue(BankCheck.BankAccount.Id))
                Cmd.Parameters.AddWithValue("@Amount", ToDbValue(BankCheck.Amount))
                Cmd.Parameters.AddWithValue("@DatePaid", ToDbValue(BankCheck.DatePaid))
                Cmd.Parameters.AddWithValue("@BusinessId", ToDbValue(BankCheck.BusinessId))
                Cmd.Parameters.AddWithValue("@BusinessType", ToDbValue(BankCheck.BusinessType))
                Cmd.Parameters.AddWithValue("@PayTo", ToDbValue(BankCheck.PayTo))
                Cmd.Parameters.AddWithValue("@Comments", ToDbValue(BankCheck.Comments))
                Cmd.Parameters.AddWithValue("@PrintedScript", ToDbValue(BankCheck.PrintedScript))
                Cmd.ExecuteNonQuery()

                ' The account's counter is overwritten with this check's number, not incremented;
                ' for example, check 1043 on account 7 leaves account 7 holding 1043.
                Cmd.CommandText = " UPDATE tblBankAccounts " & _
                "SET CheckConsecutiveNumber = @CheckNumber " & _
                "WHERE BankAccountId = @BankAccountId"
                Cmd.Parameters.Clear()
                Cmd.Parameters.AddWithValue("@CheckNumber", ToDbValue(BankCheck.CheckNumber))
                Cmd.Parameters.AddWithValue("@BankAccountId", ToDbValue(BankCheck.BankAccount.Id))

                Cmd.ExecuteNonQuery()
                Cmd.Parameters.Clear()
            End If

            ' A Nothing list makes For Each throw inside the Try, so an already inserted check is
            ' rolled back too.
            For Each BillPayment As ThinBillPayment In BillPayments

                BillPayment = DirectCast(BillPayment.DeepClone(), ThinBillPayment)
                ' Reset for each payment so a NULL balance, or a payable row that does not exist,
                ' counts as 0 instead of carrying over the previous payment's balance.
                Balance = 0

                ' Read through the transactional command, so it sees the TotalPaid updates this
                ' loop has already made. If the payable is missing, ExecuteScalar yields Nothing,
                ' which is not DBNull.Value, and CDbl(Nothing) gives 0.
                Cmd.CommandText = "SELECT Balance FROM tblAccountsPayables WHERE AccountPayableId = " & FormatSQLString(BillPayment.AccountPayable.Id)
                If Not Cmd.ExecuteScalar Is DBNull.Value Then
                    Balance = CDbl(Cmd.ExecuteScalar)
                End If

                ' Only a strictly larger amount is rejected: with a balance of 120.00, paying
                ' 120.00 passes and 150.00 throws. With a balance of 0, any positive amount
                ' throws.
                If BillPayment.Amount > Balance Then
                    Throw New Exception("Amount to pay is greater than balance pending.")
                End If

                ' An Id of -1 marks a payment not yet stored. Any other Id throws and rolls back
                ' the whole call.
                If BillPayment.Id = -1 Then
                    Cmd.CommandText = " INSERT INTO tblAccountsPayablesAndPayments (" & _
                    " AccountPayableId, " & _
                    " ReferenceNumber, " & _
                    " Amount, " & _
                    " PaymentDate, " & _
                    " PaymentType, " & _
                    " SubTypeId,  " & _
                    " PaymentMethod, " & _
                    " Comments, " & _
                    " CreatedBy, " & _
                    " CheckId " & _
                    ") VALUES (" & _
                    "@AccountPayableId," & _
                    "@ReferenceNumber," & _
                    "@Amount," & _
                    "@PaymentDate," & _
                    "@PaymentType," & _
                    "@SubTypeId," & _
                    "@PaymentMethod," & _
                    "@Comments," & _
                    "@CreatedBy,"
                    ' CheckId is appended as a literal rather than a parameter: the cloned check's
                    ' integer Id, or NULL when there is no check. Every payment in one call links
                    ' to the same check.
                    If Not BankCheck Is Nothing Then
                        Cmd.CommandText &= BankCheck.Id.ToString & ")"
                    Else
                        Cmd.CommandText &= "NULL)"
                    End If
                    ' Clearing here also drops any parameters left from the balance query or from
                    ' the previous iteration.
                    Cmd.Parameters.Clear()
                    Cmd.Parameters.AddWithValue("@AccountPayableId", ToDbValue(BillPayment.AccountPayable.Id))
                    Cmd.Parameters.AddWithValue("@ReferenceNumber", ToDbValue(BillPayment.ReferenceNumber))
                    Cmd.Parameters.AddWithValue("@Amount", ToDbValue(BillPayment.Amount))
                    Cmd.Parameters.AddWithValue("@PaymentDate", ToDbValue(BillPayment.PaymentDate))
                    Cmd.Parameters.AddWithValue("@PaymentType", ToDbValue(BillPayment.PaymentType))
                    Cmd.Parameters.AddWithValue("@SubTypeId", ToDbValue(BillPayment.SubTypeId))
                    Cmd.Parameters.AddWithValue("@PaymentMethod", ToDbValue(BillPayment.PaymentMethod))
                    Cmd.Parameters.AddWithValue("@Comments", ToDbValue(BillPayment.Comments))
                    Cmd.Parameters.AddWithValue("@CreatedBy", ToDbValue(BillPayment.CreatedBy))

                    Cmd.ExecuteNonQuery()
                    Cmd.Parameters.Clear()

                    ' TotalPaid is recomputed from every payment row of this payable, including
                    ' the one just inserted, rather than incremented. Existing payments of 40 plus
                    ' a new 60 give 100; IsNull turns an empty sum into 0.
                    Cmd.CommandText = " UPDATE tblAccountsPayables " & _
                    "SET  TotalPaid = (SELECT IsNull(SUM(Amount),0) AS Amount FROM tblAccountsPayablesAndPayments WHERE AccountPayableId = " & _
                    "tblAccountsPayables.AccountPayableId)  " & _
                    "WHERE AccountPayableId = " & FormatSQLString(BillPayment.AccountPayable.Id)

                    Cmd.ExecuteNonQuery()
                Else
                    Throw New Exception("Payment already exist.")
                End If

            Next

            ' Committed only after every payment has passed its checks, so partial results are
            ' never kept.
            Transact.Commit()
        Catch ex As Exception
            ' The rollback happens before rethrowing, so the caller sees the original exception
            ' with nothing saved.
            Transact.Rollback()
            Throw ex
        Finally
            ' Runs after either commit or rollback, so the connection, transaction and command are
            ' released on both paths.
            Cnn.Close()
            Cnn.Dispose()
            Transact.Dispose()
            Cmd.Dispose()
        End Try

        ' BankCheck is the clone by now, so this is the Id that was actually inserted.
        If Not BankCheck Is Nothing Then
            Return BankCheck.Id
        Else
            Return -1
        End If
    End Function
    ''' <summary>
    ''' SqlClient sends SQL NULL only for DBNull.Value, so a Nothing property must be converted
    ''' before it goes into AddWithValue.
    ''' </summary>
    Private Shared Function ToDbValue(ByVal Value As Object) As Object
        If Value Is Nothing Then
            Return DBNull.Value
        End If
        Return Value
    End Function
    ''' <summary>
    ''' Runs without a transaction. An Id with no matching row updates zero rows and raises no
    ''' error.
    ''' </summary>
    Public Sub SetAccountPayableInvoiceNumber(ByVal AcountPayableId As Integer, ByVal InvoiceNumber As String)
        Dim Cnn As New SqlConnection(ConnString)
        Dim Cmd As New SqlCommand
        Dim SQL As String

        Cnn.Open()
        Cmd.Connection = Cnn
        Try

            SQL = " UPDATE tblAccountsPayables " & _
            "SET  Invoice = @Invoice " & _
            "WHERE AccountPayableId = " & AcountPayableId.ToString

            Cmd.CommandText = SQL
            ' IIf evaluates both branches, which is harmless here because neither has side
            ' effects. A Nothing invoice stores NULL.
            Cmd.Parameters.AddWithValue("@Invoice", IIf(InvoiceNumber IsNot Nothing, InvoiceNumber, DBNull.Value))

            Cmd.ExecuteNonQuery()

        Catch ex As Exception
            Throw ex
        Finally

            Cnn.Close()
            Cnn.Dispose()
            Cmd.Dispose()

        End Try

    End Sub
    '================================================================================
    ' BillPayments
    '================================================================================
    Protected Function LoadThinBillPayment(ByVal DataReader As IDataReader) As ThinBillPayment
        ' Expects the reader to be positioned on a row of tblAccountsPayablesAndPayments.
        ' AccountPayableId and CheckId are read directly with CInt rather than through Cast, and a
        ' NULL CheckId simply leaves Check unset. The nested GetThinAccountsPayable and
        ' GetThinBankCheck calls run while the caller's reader is still open.
        Dim BillPayment As New ThinBillPayment

        BillPayment.Id = CInt(DBManagerCommon.Cast(DataReader("PaymentId"), TypeCode.Int32, False))
        BillPayment.AccountPayable = GetThinAccountsPayable(CInt(DataReader("AccountPayableId")))
        BillPayment.ReferenceNumber = CStr(DBManagerCommon.Cast(DataReader("ReferenceNumber"), TypeCode.String, False))
        BillPayment.Amount = CDbl(DBManagerCommon.Cast(DataReader("Amount"), TypeCode.Double, False))
        BillPayment.PaymentDate = CDate(DBManagerCommon.Cast(DataReader("PaymentDate"), TypeCode.DateTime, False))
        BillPayment.PaymentType = CInt(DBManagerCommon.Cast(DataReader("PaymentType"), TypeCode.Int32, False))
        BillPayment.SubTypeId = CInt(DBManagerCommon.Cast(DataReader("SubTypeId"), TypeCode.Int32, False))
        BillPayment.PaymentMethod = CInt(DBManagerCommon.Cast(DataReader("PaymentMethod"), TypeCode.Int32, False))
        BillPayment.Comments = CStr(DBManagerCommon.Cast(DataReader("Comments"), TypeCode.String, False))
        BillPayment.CreatedBy = CStr(DBManagerCommon.Cast(DataReader("CreatedBy"), TypeCode.String, False))
        BillPayment.DateCreated = CDate(DBManagerCommon.Cast(DataReader("DateCreated"), TypeCode.DateTime, False))

        If Not IsDBNull(DataReader("CheckId")) Then
            BillPayment.Check = GetThinBankCheck(CInt(DataReader("CheckId")))
        End If

        Return BillPayment
    End Function
    ''' <summary>
    ''' Returns Nothing when no payment has this Id; only the first row is read.
    ''' </summary>
    Public Function GetThinBillPayment(ByVal PaymentId As Integer) As ThinBillPayment
        Dim Cnn As New SqlConnection(ConnString)
        Dim Cmd As New SqlCommand
        Dim BillPayment As ThinBillPayment = Nothing
        Dim DR As SqlDataReader

        Cnn.Open()
        Cmd.Connection = Cnn
        Cmd.CommandText = "SELECT * FROM tblAccountsPayablesAndPayments WHERE PaymentId = " & PaymentId.ToString

        Try
            DR = Cmd.ExecuteReader()
            If DR.Read() Then
                BillPayment = LoadThinBillPayment(DR)
            End If
        Catch ex As Exception
            Throw ex
        Finally
            ' The reader is closed before its connection, and only if ExecuteReader actually
            ' produced one.
            If Not DR Is Nothing AndAlso Not DR.IsClosed Then
                DR.Close()
                DR.Dispose()
            End If
            Cnn.Close()
            Cnn.Dispose()
            Cmd.Dispose()
        End Try

        Return BillPayment
    End Function
    ''' <summary>
    ''' Returns every payment linked to the given check, or an empty list when none are. Each row
    ''' triggers the nested lookups in LoadThinBillPayment.
    ''' </summary>
    Public Function GetThinBillPayments(ByVal CheckId As Integer) As List(Of ThinBillPayment)
        Dim Cnn As New SqlConnection(ConnString)
        Dim Cmd As New SqlCommand
        Dim BillPayments As New List(Of ThinBillPayment)
        Dim DR As SqlDataReader

        Cnn.Open()
        Cmd.Connection = Cnn
        Cmd.CommandText = "SELECT * FROM tblAccountsPayablesAndPayments WHERE CheckId = " & CheckId.ToString

        Try
            DR = Cmd.ExecuteReader()
            While DR.Read()
                BillPayments.Add(LoadThinBillPayment(DR))
            End While
        Catch ex As Exception
            Throw ex
        Finally
            If Not DR Is Nothing AndAlso Not DR.IsClosed Then
                DR.Close()
                DR.Dispose()
            End If
            Cnn.Close()
            Cnn.Dispose()
            Cmd.Dispose()
        End Try

        Return BillPayments
    End Function
    '================================================================================
    ' Banks
    '================================================================================
    Protected Function LoadThinBank(ByVal DataReader As IDataReader) As ThinBank
        ' Maps the current tblBanks row; it has no nested lookups, so it opens no further
        ' connections.
        Dim Bank As New ThinBank

        Bank.Id = CInt(DBManagerCommon.Cast(DataReader("BankId"), TypeCode.Int32, False))
        Bank.Code = CStr(DBManagerCommon.Cast(DataReader("Code"), TypeCode.String, False))
        Bank.Name = CStr(DBManagerCommon.Cast(DataReader("Name"), TypeCode.String, False))
        Bank.RoutingNumber = CStr(DBManagerCommon.Cast(DataReader("RoutingNumber"), TypeCode.String, False))

        Return Bank
    End Function
    ''' <summary>
    ''' Returns Nothing when the Id is absent. LoadThinBankAccount calls this for each account row,
    ''' each call opening its own connection.
    ''' </summary>
    Public Function GetThinBank(ByVal BankId As Integer) As ThinBank
        Dim Cnn As New SqlConnection(ConnString)
        Dim Cmd As New SqlCommand
        Dim Bank As ThinBank = Nothing
        Dim DR As SqlDataReader

        Cnn.Open()
        Cmd.Connection = Cnn
        Cmd.CommandText = "SELECT * FROM tblBanks WHERE BankId = " & BankId.ToString

        Try
            DR = Cmd.ExecuteReader()
            If DR.Read() Then
                Bank = LoadThinBank(DR)
            End If
        Catch ex As Exception
            Throw ex
        Finally
            If Not DR Is Nothing AndAlso Not DR.IsClosed Then
                DR.Close()
                DR.Dispose()
            End If
            Cnn.Close()
            Cnn.Dispose()
            Cmd.Dispose()
        End Try

        Return Bank
    End Function
    ''' <summary>
    ''' No ORDER BY is given, so the list follows whatever order the server returns.
    ''' </summary>
    Public Function GetThinBanks() As List(Of ThinBank)
        Dim Cnn As New SqlConnection(ConnString)
        Dim Cmd As New SqlCommand
        Dim Banks As New List(Of ThinBank)
        Dim DR As SqlDataReader

        Cnn.Open()
        Cmd.Connection = Cnn
        Cmd.CommandText = "SELECT * FROM tblBanks "

        Try
            DR = Cmd.ExecuteReader()
            While DR.Read()
                Banks.Add(LoadThinBank(DR))
            End While
        Catch ex As Exception
            Throw ex
        Finally
            If Not DR Is Nothing AndAlso Not DR.IsClosed Then
                DR.Close()
                DR.Dispose()
            End If
            Cnn.Close()
            Cnn.Dispose()
            Cmd.Dispose()
        End Try

        Return Banks
    End Function
    '================================================================================
    ' BanksAccounts
    '================================================================================
    Protected Function LoadThinBankAccount(ByVal DataReader As IDataReader) As ThinBankAccount
        ' BankId is read with a plain CInt. GetThinBank opens a second connection while the
        ' caller's reader is still open on the first, and Bank is Nothing when the referenced bank
        ' row is missing.
        Dim BankAccount As New ThinBankAccount

        BankAccount.Id = CInt(DBManagerCommon.Cast(DataReader("BankAccountId"), TypeCode.Int32, False))
        BankAccount.AccountNumber = CStr(DBManagerCommon.Cast(DataReader("AccountNumber"), TypeCode.String, False))
        BankAccount.Bank = GetThinBank(CInt(DataReader("BankId")))
        BankAccount.CheckConsecutiveNumber = CInt(DBManagerCommon.Cast(DataReader("CheckConsecutiveNumber"), TypeCode.Int32, False))

        Return BankAccount
    End Function
    ''' <summary>
    ''' Returns Nothing when no account has this Id; when one is found, its bank is loaded as well.
    ''' </summary>
    Public Function GetThinBankAccount(ByVal BankAccountId As Integer) As ThinBankAccount
        Dim Cnn As New SqlConnection(ConnString)
        Dim Cmd As New SqlCommand
        Dim BankAccount As ThinBankAccount = Nothing
        Dim DR As SqlDataReader

        Cnn.Open()
        Cmd.Connection = Cnn
        Cmd.CommandText = "SELECT * FROM tblBankAccounts WHERE BankAccountId = " & BankAccountId.ToString

        Try
            DR = Cmd.ExecuteReader()
            If DR.Read() Then
                BankAccount = LoadThinBankAccount(DR)
            End If
        Catch ex As Exception
            Throw ex
        Finally
            If Not DR Is Nothing AndAlso Not DR.IsClosed Then
                DR.Close()
                DR.Dispose()
            End If
            Cnn.Close()
            Cnn.Dispose()
            Cmd.Dispose()
        End Try

        Return BankAccount
    End Function
    ''' <summary>
    ''' Every account row costs one extra GetThinBank connection, so N accounts open N+1 connections
    ''' in total.
    ''' </summary>
    Public Function GetThinBankAccounts() As List(Of ThinBankAccount)
        Dim Cnn As New SqlConnection(ConnString)
        Dim Cmd As New SqlCommand
        Dim BankAccounts As New List(Of ThinBankAccount)
        Dim DR As SqlDataReader

        Cnn.Open()
        Cmd.Connection = Cnn
        Cmd.CommandText = "SELECT * FROM tblBankAccounts"

        Try
            DR = Cmd.ExecuteReader()
            While DR.Read()
                BankAccounts.Add(LoadThinBankAccount(DR))
            End While
        Catch ex As Exception
            Throw ex
        Finally
            If Not DR Is Nothing AndAlso Not DR.IsClosed Then
                DR.Close()
                DR.Dispose()
            End If
            Cnn.Close()
            Cnn.Dispose()
            Cmd.Dispose()
        End Try

        Return BankAccounts
    End Function
End Class
