' Reads EDI trading partners, EDI document transactions and internal vendor accounts from SQL
' Server tables into business entities, and updates EDI status flags and the invoice change log.
' Each public getter opens its own connection from ConnString, runs one SELECT, maps rows through
' a private Load helper, then closes reader, connection and command in its Finally block. The
' transaction and vendor-account loaders call GetEdiTradingPartner for the partner id in each row,
' so each such row opens a further connection while the outer reader is still open. Getters
' rethrow any failure, while the status setters and InsertInvoicesChanges catch it and return
' False instead.
Imports JalriNo.Enums
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Common.DataAccess
Imports JalriNo.Edi.BusinessEntities
Imports System.Data
Imports System.Data.SqlClient


''' <summary>
''' Declares no fields of its own; every method builds and disposes its own connection and command,
''' so no open resource survives between calls.
''' </summary>
Public Class DBManagerEdi
    Inherits DBManagerCommon

#Region " Constructor(s) "

    ''' <summary>
    ''' The connection string goes to the base class, and every method here opens its connections
    ''' from ConnString.
    ''' </summary>
    Sub New(ByVal ConnectionString As String)
        MyBase.New(ConnectionString)
    End Sub

#End Region

#Region " Private Methods "

    ''' <summary>
    ''' Maps the row the reader is currently positioned on, so the caller must already have called
    ''' Read and got True. The two optional columns are tested for DBNull first; when null, the
    ''' entity keeps its default for that property, and otherwise the value is parsed with
    ''' Int32.Parse from its string form.
    ''' </summary>
    Private Function LoadEdiTradingPartner(ByVal DataReader As IDataReader) As EdiTradingPartner
        Dim ediTradingPartner As New EdiTradingPartner
        ediTradingPartner.Id = Cast(DataReader.Item("EDITradingPartnerId"), TypeCode.Int32)
        ediTradingPartner.Name = Cast(DataReader.Item("Name"), TypeCode.String)
        ediTradingPartner.TradingPartnerIdentifier = Cast(DataReader.Item("TradingPartnerIdentifier"), TypeCode.String)
        ediTradingPartner.UseInvoiceIntegrationCode = Cast(DataReader.Item("UseInvoiceIntegrationCode"), TypeCode.Boolean)
        ediTradingPartner.ProductGettingMode = Cast(DataReader.Item("ProductGettingMode"), TypeCode.Int32)
        ediTradingPartner.UpcCorrectingMode = Cast(DataReader.Item("UpcCorrectingMode"), TypeCode.Int32)
        ediTradingPartner.CompanyNumber = Cast(DataReader.Item("CompanyNumber"), TypeCode.String)
        ' Without this check Int32.Parse would receive DBNull and fail, so a partner with no
        ' connection id or default customer still loads.
        If DataReader.Item("ISalesIntegratorConnectionId") IsNot System.DBNull.Value Then
            ediTradingPartner.ISalesIntegratorConnectionId = Int32.Parse(DataReader.Item("ISalesIntegratorConnectionId"))
        End If
        If DataReader.Item("DefaultCustomerId") IsNot System.DBNull.Value Then
            ediTradingPartner.DefaultCustomerId = Int32.Parse(DataReader.Item("DefaultCustomerId"))
        End If
        Return ediTradingPartner
    End Function

    ''' <summary>
    ''' The DateCreated column feeds CreationDate. The partner is resolved by a nested
    ''' GetEdiTradingPartner call rather than from this row, so the property stays Nothing both when
    ''' the id column is DBNull and when no partner row has that id.
    ''' </summary>
    Private Function LoadEdiDocumentTransaction(ByVal DataReader As IDataReader) As EdiDocumentTransaction
        Dim ediDocumentTransaction As New EdiDocumentTransaction
        ediDocumentTransaction.Id = Cast(DataReader.Item("EDIDocumentTransactionId"), TypeCode.Int32)
        ediDocumentTransaction.TransactionNumber = Cast(DataReader.Item("TransactionNumber"), TypeCode.String)
        ediDocumentTransaction.TransactionReference = Cast(DataReader.Item("TransactionReference"), TypeCode.String)
        ediDocumentTransaction.TransactionDate = Cast(DataReader.Item("TransactionDate"), TypeCode.DateTime)
        ediDocumentTransaction.Direction = Cast(DataReader.Item("Direction"), TypeCode.String)
        ediDocumentTransaction.DocumentCode = Cast(DataReader.Item("DocumentCode"), TypeCode.String)
        ediDocumentTransaction.CreationDate = Cast(DataReader.Item("DateCreated"), TypeCode.DateTime)
        ediDocumentTransaction.CreatedBy = Cast(DataReader.Item("CreatedBy"), TypeCode.String)
        If DataReader.Item("EDITradingPartnerId") IsNot System.DBNull.Value Then
            ediDocumentTransaction.EdiTradingPartner = GetEdiTradingPartner(Int32.Parse(DataReader.Item("EDITradingPartnerId")))
        End If
        Return ediDocumentTransaction
    End Function

    ''' <summary>
    ''' Unlike the transaction loader, the partner id is passed straight to GetEdiTradingPartner
    ''' with no DBNull test, so the column must hold a value for the implicit conversion to Integer
    ''' to succeed. If the id matches no partner, EdiTradingPartner comes back Nothing.
    ''' </summary>
    Private Function LoadEdiInternalVendorAccount(ByVal DataReader As IDataReader) As EdiInternalVendorAccount
        Dim ediInternalVendorAccount As New EdiInternalVendorAccount
        ediInternalVendorAccount.Id = Cast(DataReader.Item("EDIInternalVendorAccountId"), TypeCode.Int32)
        ediInternalVendorAccount.EdiTradingPartner = GetEdiTradingPartner(DataReader.Item("EDITradingPartnerId"))
        ediInternalVendorAccount.AccountNumber = Cast(DataReader.Item("AccountNumber"), TypeCode.String)
        ediInternalVendorAccount.Name = Cast(DataReader.Item("Name"), TypeCode.String)
        ediInternalVendorAccount.CreationDate = Cast(DataReader.Item("DateCreated"), TypeCode.DateTime)
        ediInternalVendorAccount.DateModified = Cast(DataReader.Item("DateModified"), TypeCode.DateTime)
        Return ediInternalVendorAccount
    End Function
#End Region

#Region " Public Methods "

#Region " EdiTradingPartner "

    ''' <summary>
    ''' Returns Nothing when no row has the id, and only the first row read is mapped. The id is
    ''' written into the SQL text, so id 42 gives "WHERE EDITradingPartnerId = 42". Other loaders
    ''' call this once per row they map.
    ''' </summary>
    Public Function GetEdiTradingPartner(ByVal EDITradingPartnerId As Integer) As EdiTradingPartner
        Dim selectCmd As New SqlCommand
        selectCmd.Connection = New SqlConnection(ConnString)
        selectCmd.Connection.Open()
        selectCmd.CommandText = " SELECT * FROM dbo.tblEDITradingPartners " & _
                                " WHERE EDITradingPartnerId = " & EDITradingPartnerId.ToString()

        Dim reader As SqlDataReader
        Dim ediTradingPartner As EdiTradingPartner
        Try
            reader = selectCmd.ExecuteReader()
            If reader.Read Then
                ediTradingPartner = LoadEdiTradingPartner(reader)
            End If
        Catch ex As Exception
            ediTradingPartner = Nothing
            Throw ex
        Finally
            ' The Nothing test covers the case where ExecuteReader threw before reader was
            ' assigned; the reader is closed before the connection it reads from.
            If Not (reader Is Nothing) AndAlso Not reader.IsClosed Then
                reader.Close()
                reader.Dispose()
            End If
            selectCmd.Connection.Close()
            selectCmd.Connection.Dispose()
            selectCmd.Dispose()
        End Try

        Return ediTradingPartner
    End Function

    ''' <summary>
    ''' The identifier is trimmed before binding, so " P01 " is sent as "P01"; a Nothing argument
    ''' makes Trim throw before any query runs. Returns Nothing when no partner matches, and maps
    ''' only the first row if several do.
    ''' </summary>
    Public Function GetEdiTradingPartnerByTradingPartnerIdentifier(ByVal TradingPartnerIdentifier As String) As EdiTradingPartner
        Dim selectCmd As New SqlCommand
        selectCmd.Connection = New SqlConnection(ConnString)
        selectCmd.Connection.Open()
        selectCmd.CommandText = " SELECT * FROM dbo.tblEDITradingPartners " & _
                                " WHERE TradingPartnerIdentifier = @TradingPartnerIdentifier"
        selectCmd.Parameters.AddWithValue("@TradingPartnerIdentifier", TradingPartnerIdentifier.Trim())

        Dim reader As SqlDataReader
        Dim ediTradingPartner As EdiTradingPartner
        Try
            reader = selectCmd.ExecuteReader()
            If reader.Read Then
                ediTradingPartner = LoadEdiTradingPartner(reader)
            End If
        Catch ex As Exception
            ediTradingPartner = Nothing
            Throw ex
        Finally
            If Not (reader Is Nothing) AndAlso Not reader.IsClosed Then
                reader.Close()
                reader.Dispose()
            End If
            selectCmd.Connection.Close()
            selectCmd.Connection.Dispose()
            selectCmd.Dispose()
        End Try

        Return ediTradingPartner
    End Function

    ''' <summary>
    ''' Returns every partner row in whatever order the server yields, since there is no ORDER BY;
    ''' an empty table gives an empty list, never Nothing.
    ''' </summary>
    Public Function GetEdiTradingPartners() As List(Of EdiTradingPartner)
        Dim selectCmd As New SqlCommand
        Dim reader As SqlDataReader
        Dim ediTradingPartners As New List(Of EdiTradingPartner)
        selectCmd.Connection = New SqlConnection(ConnString)
        selectCmd.CommandText = " SELECT * FROM dbo.tblEDITradingPartners "
        selectCmd.Connection.Open()
        Try
            reader = selectCmd.ExecuteReader()
            While reader.Read
                ediTradingPartners.Add(LoadEdiTradingPartner(reader))
            End While
        Catch ex As Exception
            Throw ex
        Finally
            If Not (reader Is Nothing) AndAlso Not reader.IsClosed Then
                reader.Close()
                reader.Dispose()
            End If
            selectCmd.Connection.Close()
            selectCmd.Connection.Dispose()
            selectCmd.Dispose()
        End Try

        Return ediTradingPartners
    End Function

#End Region

#Region " EdiDocumentTransaction "

    ''' <summary>
    ''' Same shape as GetEdiTradingPartner: Nothing when no row matches, first row only otherwise.
    ''' Mapping the row triggers one more connection for the partner lookup.
    ''' </summary>
    Public Function GetEdiDocumentTransaction(ByVal EDIDocumentTransactionId As Integer) As EdiDocumentTransaction
        Dim selectCmd As New SqlCommand

        selectCmd.Connection = New SqlConnection(ConnString)
        selectCmd.CommandText = " SELECT * FROM dbo.tblEDIDocumentTransactions " & _
                                " WHERE EDIDocumentTransactionId = " & EDIDocumentTransactionId.ToString()
        selectCmd.Connection.Open()

        Dim reader As SqlDataReader
        Dim ediDocumentTransaction As EdiDocumentTransaction
        Try
            reader = selectCmd.ExecuteReader()
            If reader.Read Then
                ediDocumentTransaction = LoadEdiDocumentTransaction(reader)
            End If
        Catch ex As Exception
            ediDocumentTransaction = Nothing
            Throw ex
        Finally
            If Not (reader Is Nothing) AndAlso Not reader.IsClosed Then
                reader.Close()
                reader.Dispose()
            End If
            selectCmd.Connection.Close()
            selectCmd.Connection.Dispose()
            selectCmd.Dispose()
        End Try

        Return ediDocumentTransaction
    End Function

    ''' <summary>
    ''' Each transaction row opens its own partner lookup while this reader stays open, so three
    ''' matching rows mean one connection here plus three nested ones. No rows gives an empty list.
    ''' </summary>
    Public Function GetEdiDocumentTransactions(ByVal EDITradingPartnerId As Integer) As List(Of EdiDocumentTransaction)
        Dim selectCmd As New SqlCommand
        Dim reader As SqlDataReader = Nothing
        Dim ediDocumentTransactions As New List(Of EdiDocumentTransaction)

        selectCmd.Connection = New SqlConnection(ConnString)
        selectCmd.CommandText = " SELECT * FROM dbo.tblEDIDocumentTransactions " & _
                                " WHERE EDITradingPartnerId = " & EDITradingPartnerId.ToString()
        selectCmd.Connection.Open()

        Try
            reader = selectCmd.ExecuteReader()
            While reader.Read
                ediDocumentTransactions.Add(LoadEdiDocumentTransaction(reader))
            End While
        Catch ex As Exception
            Throw ex
        Finally
            If Not (reader Is Nothing) AndAlso Not reader.IsClosed Then
                reader.Close()
                reader.Dispose()
            End If
            selectCmd.Connection.Close()
            selectCmd.Connection.Dispose()
            selectCmd.Dispose()
        End Try
        Return ediDocumentTransactions
    End Function

#End Region

#Region " EdiInternalVendorAccount "

    ''' <summary>
    ''' Both sides of the account match are trimmed: the argument by Trim and the stored column by
    ''' RTrim, so a stored "A100  " matches an argument " A100". The partner is limited through a
    ''' subquery on TradingPartnerIdentifier; if several accounts match, only the first row read is
    ''' returned, and Nothing when none match.
    ''' </summary>
    Public Function GetEdiInternalVendorAccountByAccountNumber(ByVal TradingPartnerIdentifier As String, ByVal AccountNumber As String) As EdiInternalVendorAccount
        Dim selectCmd As New SqlCommand
        Dim reader As SqlDataReader = Nothing
        Dim ediInternalVendorAccount As EdiInternalVendorAccount = Nothing

        selectCmd.Connection = New SqlConnection(ConnString)
        selectCmd.CommandText = " SELECT * FROM dbo.tblEDIInternalVendorAccounts " & _
                                " WHERE RTrim(AccountNumber) = @AccountNumber " & _
                                " AND EDITradingPartnerId IN ( " & _
                                "                            SELECT EDITradingPartnerId FROM dbo.tblEDITradingPartners " & _
                                "                             WHERE TradingPartnerIdentifier = @TradingPartnerIdentifier" & _
                                "                           ) "
        ' Trim on either argument throws if it is Nothing, before the connection is opened.
        selectCmd.Parameters.AddWithValue("@AccountNumber", AccountNumber.Trim())
        selectCmd.Parameters.AddWithValue("@TradingPartnerIdentifier", TradingPartnerIdentifier.Trim())

        selectCmd.Connection.Open()

        Try
            reader = selectCmd.ExecuteReader()
            If reader.Read Then
                ediInternalVendorAccount = LoadEdiInternalVendorAccount(reader)
            End If
        Catch ex As Exception
            Throw ex
        Finally
            If Not (reader Is Nothing) AndAlso Not reader.IsClosed Then
                reader.Close()
                reader.Dispose()
            End If
            selectCmd.Connection.Close()
            selectCmd.Connection.Dispose()
            selectCmd.Dispose()
        End Try
        Return ediInternalVendorAccount
    End Function

    ''' <summary>
    ''' Looks up one account by its id, written into the SQL text; returns Nothing when no row has
    ''' it.
    ''' </summary>
    Public Function GetEdiInternalVendorAccount(ByVal EDIInternalVendorAccountId As Integer) As EdiInternalVendorAccount
        Dim selectCmd As New SqlCommand
        Dim reader As SqlDataReader
        Dim ediInternalVendorAccount As EdiInternalVendorAccount = Nothing

        selectCmd.Connection = New SqlConnection(ConnString)
        selectCmd.CommandText = " SELECT * FROM dbo.tblEDIInternalVendorAccounts " & _
                                " WHERE EDIInternalVendorAccountId = " & EDIInternalVendorAccountId.ToString()
        selectCmd.Connection.Open()
        Try
            reader = selectCmd.ExecuteReader()
            If reader.Read Then
                ediInternalVendorAccount = LoadEdiInternalVendorAccount(reader)
            End If
        Catch ex As Exception
            Throw ex
        Finally
            If Not (reader Is Nothing) AndAlso Not reader.IsClosed Then
                reader.Close()
                reader.Dispose()
            End If
            selectCmd.Connection.Close()
            selectCmd.Connection.Dispose()
            selectCmd.Dispose()
        End Try

        Return ediInternalVendorAccount
    End Function

    ''' <summary>
    ''' Passing -1 returns every vendor account; any other value keeps only accounts whose partner
    ''' appears in tblCustomerGroups for that group. For 7 the query gains "WHERE
    ''' EDITradingPartnerId IN(SELECT ... WHERE GroupId = 7)". No matches give an empty list.
    ''' </summary>
    Public Function GetEdiInternalVendorAccountByCustomerGroup(ByVal CustomergroupId As Integer) As List(Of EdiInternalVendorAccount)
        Dim selectCmd As New SqlCommand
        Dim reader As SqlDataReader
        Dim ediInternalVendorAccounts As New List(Of EdiInternalVendorAccount)

        selectCmd.Connection = New SqlConnection(ConnString)
        selectCmd.CommandText = " SELECT * FROM dbo.tblEDIInternalVendorAccounts "
        ' The WHERE clause is appended only for values other than -1, so the unfiltered query has
        ' no WHERE at all.
        If CustomergroupId <> -1 Then
            selectCmd.CommandText &= " WHERE EDITradingPartnerId IN(SELECT EDITradingPartnerId FROM tblCustomerGroups WHERE GroupId = " & _
                                    CustomergroupId.ToString() & ")"
        End If

        selectCmd.Connection.Open()
        Try
            reader = selectCmd.ExecuteReader()
            While reader.Read
                ediInternalVendorAccounts.Add(LoadEdiInternalVendorAccount(reader))
            End While
        Catch ex As Exception
            Throw ex
        Finally
            If Not (reader Is Nothing) AndAlso Not reader.IsClosed Then
                reader.Close()
                reader.Dispose()
            End If
            selectCmd.Connection.Close()
            selectCmd.Connection.Dispose()
            selectCmd.Dispose()
        End Try
        Return ediInternalVendorAccounts
    End Function

#End Region

    ''' <summary>
    ''' Changes EDIStatus from 1 to 2 only for the invoice whose InvoiceTypeId is 0. The affected
    ''' row count is not checked, so True is returned even when no row matched, and False only when
    ''' ExecuteNonQuery throws; the exception is not passed on.
    ''' </summary>
    Public Function SetInvoiceEDIStatusToTranferred(ByVal InvoiceNumber As Integer) As Boolean
        Dim result As Boolean
        Dim strSQL As String = _
            " UPDATE tblInvoices SET EDIStatus = 2 " & _
            " WHERE Invoice = " & InvoiceNumber.ToString() & " And InvoiceTypeId = 0 AND EDIStatus = 1 "
        Try
            ExecuteNonQuery(strSQL)
            result = True
        Catch ex As Exception
            result = False
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Changes EDIStatus from 1 to 2 for the one order; True means the statement ran, not that a
    ''' row changed, and any exception becomes False.
    ''' </summary>
    Public Function SetSaleOrderEDIStatusToTranferred(ByVal OrderId As Integer) As Boolean
        Dim result As Boolean
        Dim strSQL As String = _
            " UPDATE tblOrders SET EDIStatus = 2 " & _
            " WHERE OrderId = " & OrderId.ToString() & " AND EDIStatus = 1 "
        Try
            ExecuteNonQuery(strSQL)
            result = True
        Catch ex As Exception
            result = False
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Takes a comma-separated id list. Every part must parse as an Integer after trimming, or the
    ''' method returns False before touching the database; the SQL is rebuilt from the parsed
    ''' values, so "5, 8 ,13" becomes "IN (5,8,13)". An empty string or "5,,8" yields an empty part
    ''' and so returns False.
    ''' </summary>
    Public Function SetSaleOrdersEDIStatusToTranferred(ByVal OrderIds As String) As Boolean
        Dim result As Boolean
        Dim ids As New List(Of String)
        For Each part As String In OrderIds.Split(","c)
            Dim id As Integer
            If Not Integer.TryParse(part.Trim(), id) Then
                Return False
            End If
            ids.Add(id.ToString())
        Next
        Dim strSQL As String = _
            " UPDATE tblOrders SET EDIStatus = 2 " & _
            " WHERE OrderId IN (" & String.Join(",", ids) & ") AND EDIStatus = 1 "
        Try
            ExecuteNonQuery(strSQL)
            result = True
        Catch ex As Exception
            result = False
        End Try

        Return result
    End Function

    ''' <summary>
    ''' No return type is declared, so the Boolean result comes back as Object. The insert runs
    ''' inside its own transaction on a fresh connection; any failure, including a Nothing argument
    ''' reaching ToString, rolls back and returns False rather than throwing.
    ''' </summary>
    Public Function InsertInvoicesChanges(ByVal InvoiceNumber As Integer, ByVal ChangedBy As String, ByVal Action As String, ByVal OldStatus As String, ByVal NewStatus As String)
        Dim result As Boolean
        Dim cn As New SqlClient.SqlConnection(ConnString)
        Dim YCTran As SqlTransaction
        Dim strSQL As String
        Dim myCommand As New SqlClient.SqlCommand
        Try
            cn.Open()
            YCTran = cn.BeginTransaction()
            myCommand.Connection = cn
            myCommand.Transaction = YCTran
            myCommand.CommandType = CommandType.Text
            ' The new ChangedId comes from GetNextID before the insert is built, and GetNextID is
            ' not given this connection or transaction.
            Dim ChangeID As Integer = GetNextID("tblInvoicesAndChanges", "ChangedId")
            strSQL = "INSERT INTO tblInvoicesAndChanges (ChangedId, InvoiceNumber, ChangedBy, LogDate, Action, OldStatus, NewStatus) Values "
            ' ChangeID and InvoiceNumber are written into the text, while the four string values
            ' go in as parameters; LogDate is stamped by the server through GETDATE().
            strSQL += "(" + ChangeID.ToString() + ", " + InvoiceNumber.ToString() + ", " + "@ChangedBy, " + "GETDATE() ,@Action, @OldStatus, @NewStatus) "

            myCommand.CommandText = strSQL
            myCommand.Parameters.AddWithValue("@ChangedBy", ChangedBy.ToString())
            myCommand.Parameters.AddWithValue("@Action", Action.ToString())
            myCommand.Parameters.AddWithValue("@OldStatus", OldStatus.ToString)
            myCommand.Parameters.AddWithValue("@NewStatus", NewStatus.ToString)
            myCommand.ExecuteNonQuery()
            YCTran.Commit()
            result = True
        Catch ex As Exception
            ' YCTran is still Nothing when Open or BeginTransaction failed, so rollback is
            ' attempted only once a transaction exists.
            If YCTran IsNot Nothing Then YCTran.Rollback()
            result = False
        Finally
            ' The connection is closed before the transaction object is disposed, and both happen
            ' on success and failure alike.
            cn.Close()
            If YCTran IsNot Nothing Then YCTran.Dispose()
            myCommand.Dispose()
            cn.Dispose()
        End Try
        Return result
    End Function

    ''' <summary>
    ''' True when the invoice's InvoiceIntegrationNumber is not DBNull. Only Rows(0) is read, so an
    ''' invoice number with no row makes the indexer throw rather than return False.
    ''' </summary>
    Public Function bIsObtained(ByVal Invoice As Integer) As Boolean
        Dim strSQL As Object
        Dim dt As New DataTable
        strSQL = "SELECT InvoiceIntegrationNumber FROM tblInvoices WHERE Invoice = " + Invoice.ToString()
        dt = GetDataTable(strSQL)
        Dim result As Boolean
        If dt.Rows(0).Item("InvoiceIntegrationNumber") Is DBNull.Value Then
            result = False
        Else
            result = True
        End If
        dt.Dispose()
        Return result
    End Function

    ''' <summary>
    ''' True only when the invoice's EDIStatus equals 1, any other value gives False. Like
    ''' bIsObtained it reads Rows(0) and throws when the invoice has no row.
    ''' </summary>
    Public Function bIsEnable(ByVal Invoice As Integer) As Boolean
        Dim strSQL As Object
        Dim dt As New DataTable
        strSQL = "SELECT EDIStatus FROM tblInvoices WHERE Invoice = " + Invoice.ToString()
        dt = GetDataTable(strSQL)
        Dim result As Boolean
        If dt.Rows(0).Item("EDIStatus") <> 1 Then
            result = False
        Else
            result = True
        End If
        dt.Dispose()
        Return result
    End Function

#End Region

End Class
