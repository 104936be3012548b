Imports JalriNo.Flowers.DataAccess.DBManagerFlowers
Imports System.Data.Common
Imports JalriNo.Common.DataAccess.DBManagerCommon
Imports JalriNo.Flowers.BusinessEntities
Imports JalriNo.Hardgoods.BusinessEntities
Imports JalriNo.Common.BusinessEntities.BusinessEntity
Imports System.Data.SqlClient
Imports JalriNo.BusinessEntities.Globals
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Accounting.BusinessEntities
Imports JalriNo.General.BusinessEntities
Imports JalriNo.DataAccess.Datasets
Imports JalriNo.Enums
Imports JalriNo.BusinessEntities
Imports JalriNo.General.DataAccess

Partial Public Class DBManagerAccounting
    Inherits JalriNo.Common.DataAccess.DBManagerCommon

#Region "Updates"

    ''' <summary>
    ''' Updates a thin invoice
    ''' </summary>
    ''' <param name="ThinInvoice">Thin invoice to be updated</param>
    ''' <param name="_Command">Command for the query</param>
    ''' <returns>The updated thin invoice</returns>
    ''' <remarks>Used in the total amounts update process, just after a new detail is added or
    ''' removed from the invoice</remarks>
    Protected Function UpdateThinInvoice(ByRef ThinInvoice As ThinInvoice, ByRef _Command As SqlCommand) As ThinInvoice
        Dim Command As New SqlCommand
        ' The ByRef argument is rebound to the object DeepClone returns, so after the call the
        ' caller's variable refers to that object and not the one it passed in.
        ThinInvoice = DirectCast(ThinInvoice.DeepClone, ThinInvoice)

        'If command is passed by argument, use it
        If Not _Command Is Nothing Then
            ' Reusing the caller's command keeps this update on the caller's connection and inside
            ' any transaction on it, and the caller stays responsible for closing it.
            Command = _Command
        Else
            ' Without a caller command, a private connection is opened here and closed in Finally,
            ' and no transaction is started, so the update takes effect on its own.
            Command.Connection = New SqlConnection(ConnString)
            Command.Connection.Open()
        End If

        Try
            ' The five SET columns are joined by commas with none after InvoicedBy, so the WHERE
            ' clause can be appended directly.
            Dim strInvoiceUpdateSQL As String = "  UPDATE TblInvoices  SET "

            strInvoiceUpdateSQL += (" Duedate = " + FormatSQLString(ThinInvoice.DueDate)) + ","
            strInvoiceUpdateSQL += (" TotalAmount = " + FormatSQLString(ThinInvoice.TotalAmount)) + ","
            strInvoiceUpdateSQL += (" CustomerId = " + FormatSQLString(ThinInvoice.Customer.Id)) + ","
            strInvoiceUpdateSQL += (" ShipToId = " + FormatSQLString(ThinInvoice.ShipToId)) + ","
            strInvoiceUpdateSQL += " InvoicedBy = " + FormatSQLString(ThinInvoice.InvoiceBy)
            ' The row is picked by the pair InvoiceTypeId and Invoice, which fits InsertInvoice's
            ' option of numbering invoices separately for each type.
            strInvoiceUpdateSQL &= (" WHERE InvoiceTypeId =" + FormatSQLString(ThinInvoice.InvoiceTypeId)) + " AND Invoice = " + FormatSQLString(ThinInvoice.Invoice)

            Command.CommandText = strInvoiceUpdateSQL
            Command.ExecuteNonQuery()
            ' Id is set to the invoice number, as LoadThinInvoice also does when reading rows.
            ThinInvoice.Id = ThinInvoice.Invoice
        Catch ex As Exception
            If Not _Command Is Nothing Then
                ' Only a caller-supplied command carries a transaction to undo, so it is rolled
                ' back here before the exception reaches the caller.
                _Command.Transaction.Rollback()
            End If
            Throw ex
        Finally
            ' Cleanup runs only for the internally created command, leaving a passed command open
            ' for the caller's later steps.
            If _Command Is Nothing Then
                Command.Connection.Close()     'Close de internal connection
                Command.Connection.Dispose()   'Dispose de object
                Command.Dispose()               'Dispose de command
            End If
        End Try

        Return ThinInvoice
    End Function
#End Region


#Region "EDI"

    ''' <summary>
    ''' Returns the list of Invoices marked for edi network, given the ID of a CustomerEDITradingPartner.
    ''' </summary>
    ''' <param name="EdiTradingPartnerIdentifier">Identifier of the EditTradingPartner associated to the invoices' customer. (ISA08)</param>
    Public Function GetPendingEdiInvoices(ByVal EdiTradingPartnerIdentifier As String) As List(Of ThinInvoice)
        Dim rdr As IDataReader = Nothing
        Dim result As New List(Of ThinInvoice)
        ' The nested subqueries go from the trading partner identifier to its id, then to the
        ' customer groups bound to that partner, then to their customers, and keep only invoices
        ' with EDIStatus = 1. The innermost subquery is compared with =, so it must return at most
        ' one row or SQL Server raises an error. Single quotes are doubled so a value like O'Neil
        ' stays one literal.
        Dim sqlCmd As String = " SELECT * FROM tblInvoices WHERE EDIStatus = 1 AND CustomerId IN " & _
        " (  " & _
        " SELECT CustomerId FROM tblCustomers WHERE CustomerGroupId IN  " & _
        "  ( " & _
        "     SELECT GroupId FROM tblCustomerGroups WHERE EDITradingPartnerId = " & _
        "            (SELECT EDITradingPartnerId FROM tblEDITradingPartners WHERE RTrim(TradingPartnerIdentifier) = '" & EdiTradingPartnerIdentifier.Trim.Replace("'", "''") & "')   " & _
        " ) " & _
        " ) "
        Dim Command As IDbCommand = CreateCommand(sqlCmd)
        Try
            ' The state check lets the method work whether the command comes with its connection
            ' open or closed.
            If Command.Connection.State = ConnectionState.Closed Then Command.Connection.Open()
            rdr = Command.ExecuteReader

            While rdr.Read
                ' Each row goes through LoadThinInvoice, which also does one customer lookup per
                ' row.
                result.Add(LoadThinInvoice(rdr))
            End While

        Catch ex As Exception
            Throw (ex)
        Finally
            ' rdr is still Nothing here when the command failed before ExecuteReader returned.
            CloseCommand(Command, rdr)
        End Try

        ' An empty list means no invoice matched.
        Return result
    End Function
    ''' <summary>
    ''' This method takes no command argument, so unlike the save methods it cannot be joined to a
    ''' caller's transaction.
    ''' </summary>
    Public Sub SetInvoiceIntegrationNumber(ByVal Invoice As Integer, ByVal InvoiceType As InvoiceType, ByVal InvoiceIntegrationNumber As String)
        Dim InvoiceUpdateSQL As String = ""

        InvoiceUpdateSQL += " UPDATE tblInvoices "

        InvoiceUpdateSQL += " SET InvoiceIntegrationNumber = " + ValueToSqlCommandText(InvoiceIntegrationNumber)

        InvoiceUpdateSQL += " WHERE Invoice = " + ValueToSqlCommandText(Invoice)
        ' Invoice number and type together pick the row, the same key the update methods use.
        InvoiceUpdateSQL += " AND InvoiceTypeId = " + ValueToSqlCommandText(InvoiceType)

        ExecuteNonQuery(InvoiceUpdateSQL)

    End Sub

#End Region


#Region "Invoice"

    ''' <summary>
    ''' Inserts or Updates an invoice into the database (Used when editting invoices).
    ''' </summary>
    ''' <param name="Invoice">Invoice to save</param>
    ''' <remarks>
    ''' Se agrega la opción de que si no hay transacción, 
    ''' la transacción la crea este proceso
    ''' </remarks>
    Public Function SaveInvoice(ByVal Invoice As Invoice, Optional ByVal ContextCommand As SqlClient.SqlCommand = Nothing) As JalriNo.Accounting.BusinessEntities.Invoice
        ' This blank invoice is returned only if neither InsertInvoice nor UpdateInvoice assigns a
        ' result.
        Dim ReturnInvoice As New Invoice
        Dim cnn As SqlClient.SqlConnection
        Dim tnx As SqlClient.SqlTransaction
        Dim Command As SqlClient.SqlCommand

        ' With a ContextCommand, the caller owns the connection and transaction, and the commit,
        ' rollback and dispose steps below are all skipped.
        If Not ContextCommand Is Nothing Then
            Command = ContextCommand
        Else
            cnn = New SqlConnection(ConnString)
            Command = New SqlClient.SqlCommand()
            cnn.Open()
            ' Otherwise a transaction is opened here so the header and all its lines are saved or
            ' undone together.
            tnx = cnn.BeginTransaction
            Command.Connection = cnn
            Command.CommandType = CommandType.Text
            Command.Transaction = tnx
        End If

        Try

            ' An Id of -1 marks a new invoice, and any other value updates the existing row.
            If Invoice.Id = -1 Then
                ' InsertInvoice sets Invoice.Id on this same object, so the loop below stamps the
                ' lines with the newly assigned number.
                ReturnInvoice = InsertInvoice(Invoice, Command)
                For Each IvcLine As InvoiceLine In Invoice.Lines
                    ' Each line takes the header's number and type before it is saved. For
                    ' example, new invoice 1051 of type 2 gives every line Invoice = 1051 and
                    ' InvoiceTypeId = 2.
                    IvcLine.Invoice = Invoice.Id
                    IvcLine.InvoiceTypeId = Invoice.InvoiceTypeId
                    ' Assigning to the loop variable does not put the returned line back into
                    ' Invoice.Lines.
                    IvcLine = SaveInvoiceLine(IvcLine, Command)
                Next
            Else
                ' UpdateInvoice copies Invoice.Invoice into Id, so the lines below get that
                ' number.
                ReturnInvoice = UpdateInvoice(Invoice, Command)
                For Each IvcLine As InvoiceLine In Invoice.Lines
                    IvcLine.Invoice = Invoice.Id
                    IvcLine.InvoiceTypeId = Invoice.InvoiceTypeId
                    IvcLine = SaveInvoiceLine(IvcLine, Command)
                Next
            End If
            ' A commit happens only for a transaction this method opened itself.
            If ContextCommand Is Nothing Then tnx.Commit()
        Catch ex As Exception
            If ContextCommand Is Nothing Then
                tnx.Rollback()
            End If
            Throw (ex)
        Finally
            ' Only the objects created here are released, and a caller's command is left open.
            If ContextCommand Is Nothing Then
                cnn.Close()
                tnx.Dispose()
                Command.Dispose()
                cnn.Dispose()
            End If
        End Try

        Return ReturnInvoice
    End Function

    ''' <summary>
    ''' Unlike UpdateThinInvoice, this writes the full set of editable columns and works on the
    ''' passed object directly, without a clone.
    ''' </summary>
    Public Function UpdateInvoice(ByVal Invoice As Invoice, Optional ByVal Command As SqlClient.SqlCommand = Nothing) As JalriNo.Accounting.BusinessEntities.Invoice
        Dim Sql As String = "  UPDATE TblInvoices  SET "

        Sql += (" CustomerId = " + FormatSQLString(Invoice.Customer.Id)) + ","
        Sql += (" [PONumber] = " + FormatSQLString(Invoice.PONumber)) + ","
        Sql += (" Duedate = " + FormatSQLString(Invoice.DueDate)) + ","
        Sql += (" [TotalAmount] = " + FormatSQLString(Invoice.TotalAmount)) + ","
        Sql += (" [TotalPaid] = " + FormatSQLString(Invoice.TotalPaid)) + ","
        Sql += (" [Comments] = " + FormatSQLString(Invoice.Comments)) + ","
        Sql += (" [StoreOrderId] = " + FormatSQLString(Invoice.StoreOrderId)) + ","
        Sql += (" [ShipToId] = " + FormatSQLString(Invoice.ShipToId)) + ","
        Sql += (" [TotalCredit] = " + FormatSQLString(Invoice.TotalCredit)) + ","
        Sql += (" [TotalDiscount] = " + FormatSQLString(Invoice.TotalDiscount)) + ","
        Sql += (" [InvoiceIntegrationNumber] = " + FormatSQLString(Invoice.InvoiceIntegrationNumber)) + ","
        Sql += (" [InvoicedBy] = " + FormatSQLString(Invoice.InvoiceBy)) + ","
        Sql += (" [OrderShipmentId] = " + FormatSQLString(Invoice.OrderShipmentId))

        Sql += (" WHERE InvoiceTypeId =" + FormatSQLString(Invoice.InvoiceTypeId)) + " AND Invoice = " + FormatSQLString(Invoice.Invoice)

        ' Whether this method owns the command is recorded once, so Finally disposes only what was
        ' created here.
        Dim IsInternalCommand As Boolean = Command Is Nothing
        If IsInternalCommand Then
            Command = New SqlClient.SqlCommand()
            Command.Connection = New SqlConnection(ConnString)
            ' The internal connection has no transaction, so a call without a command takes effect
            ' on its own.
            Command.Connection.Open()
        End If

        Try
            Command.CommandText = Sql
            Command.ExecuteNonQuery()
            Invoice.Id = Invoice.Invoice
        Catch ex As Exception
            ' No rollback happens here, and undoing the work is left to whoever owns the
            ' transaction.
            Throw ex
        Finally
            If IsInternalCommand Then
                Command.Connection.Close()
                Command.Connection.Dispose()
                Command.Dispose()
            End If
        End Try

        Return Invoice
    End Function

    ''' <summary>
    ''' The Id set below is assigned on the passed object, so SaveInvoice sees the new number after
    ''' this returns.
    ''' </summary>
    Protected Function InsertInvoice(ByRef Invoice As Invoice, ByRef Command As SqlClient.SqlCommand) As JalriNo.Accounting.BusinessEntities.ThinInvoice
        Try
            Dim rdr As DataRow
            Dim InvoiceNumber As Integer
            Dim strInvoiceInsertSQL As String

            Dim UseInvoiceNumberUniqueKey As Boolean
            Dim objDBManagerSettings As New JalriNo.DataAccess.DBManagerSettings(connectionString)

            'Si requiere el numero de factura
            If Invoice.Id = -1 And Invoice.Invoice = -1 Then
                ' The settings are read through the same command, so the read runs inside the
                ' caller's transaction.
                rdr = objDBManagerSettings.GetAccountingSettings(Command)

                ' The setting is read as text and parsed with Boolean.Parse, which accepts only
                ' True or False in any letter case and throws on other text.
                If Boolean.Parse(CStr(rdr("UseInvoiceNumberUniqueKey"))) Then
                    UseInvoiceNumberUniqueKey = True
                End If

                'Si es la clave primaria de la tabla tblInvoices
                If UseInvoiceNumberUniqueKey Then
                    'Es llave primaria
                    InvoiceNumber = GetNextID("tblInvoices", "Invoice", Command)
                Else
                    'Se toma en cuenta el tipo de factura
                    InvoiceNumber = GetNextID("tblInvoices", "Invoice", "InvoiceTypeId", Invoice.InvoiceTypeId.ToString, Command)
                End If

                ' The generated number becomes Id, and Id is what gets written to the Invoice
                ' column.
                Invoice.Id = InvoiceNumber
            Else
                ' A supplied invoice number wins. For example, Id -1 with Invoice 500 gives Id
                ' 500, while Id 7 with Invoice -1 keeps Id 7.
                If Invoice.Invoice <> -1 Then
                    Invoice.Id = Invoice.Invoice
                End If
            End If

            ' The column list and the VALUES below must match one for one, and both hold 19
            ' entries in the same order.
            strInvoiceInsertSQL = " INSERT INTO tblInvoices (InvoiceTypeId,Invoice,OrderId,CustomerId,PONumber,Duedate,TotalAmount,TotalPaid,"
            strInvoiceInsertSQL &= "Comments,CreatedBy,EDIStatus,StoreOrderId,ShipToId,TotalCredit,TotalDiscount,InvoiceIntegrationNumber,DateInvoiced,InvoicedBy,OrderShipmentId) VALUES ("
            strInvoiceInsertSQL += FormatSQLString(Invoice.InvoiceTypeId) + ","
            ' Id, not the Invoice property, fills the Invoice column.
            strInvoiceInsertSQL += FormatSQLString(Invoice.Id) + ","
            strInvoiceInsertSQL += FormatSQLString(Invoice.OrderId) + ","
            strInvoiceInsertSQL += FormatSQLString(Invoice.Customer.Id) + ","
            strInvoiceInsertSQL += FormatSQLString(Invoice.PONumber) + ","
            strInvoiceInsertSQL += FormatSQLString(Invoice.DueDate) + ","
            strInvoiceInsertSQL += FormatSQLString(Invoice.TotalAmount) + ","
            strInvoiceInsertSQL += FormatSQLString(Invoice.TotalPaid) + ","
            strInvoiceInsertSQL += FormatSQLString(Invoice.Comments) + ","
            strInvoiceInsertSQL += FormatSQLString(Invoice.CreatedBy) + ","
            strInvoiceInsertSQL += FormatSQLString(Invoice.EdiStatus) + ","
            strInvoiceInsertSQL += FormatSQLString(Invoice.StoreOrderId) + ","
            strInvoiceInsertSQL += FormatSQLString(Invoice.ShipToId) + ","
            strInvoiceInsertSQL += FormatSQLString(Invoice.TotalCredit) + ","
            strInvoiceInsertSQL += FormatSQLString(Invoice.TotalDiscount) + ","
            strInvoiceInsertSQL += FormatSQLString(Invoice.InvoiceIntegrationNumber) + ","
            strInvoiceInsertSQL += FormatSQLString(Invoice.DateInvoiced) + ","
            strInvoiceInsertSQL += FormatSQLString(Invoice.InvoiceBy) + ","
            strInvoiceInsertSQL += FormatSQLString(Invoice.OrderShipmentId) + ")"

            Command.CommandText = strInvoiceInsertSQL
            ' The insert runs on the caller's command and transaction, and committing is left to
            ' the caller.
            Command.ExecuteNonQuery()
        Catch ex As Exception
            Throw ex
        End Try

        ' The same object is returned with its Id now set.
        Return Invoice
    End Function

#End Region

End Class
