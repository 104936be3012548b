Imports System.Collections.Specialized
Imports System.Data.SqlClient
Imports System.Reflection
Imports System.Text

Imports JalriNo.Enums

Imports JalriNo.BusinessEntities

Imports JalriNo.Common.BusinessEntities


Partial Public Class DataManagerSales
    Inherits DataManagerCommon

    ''' <summary>
    ''' Returns live payment rows and logged payment changes in one result, filtered by a date
    ''' column, invoice type, customer and account type, then sorted. A CustomerId or AccountTypeId
    ''' of -1 switches that filter off, and so does InvoiceType.All for the type filter. FilterBy
    ''' and SortBy are column names, not values, and SqlColumnName bracket-quotes both.
    ''' </summary>
    Public Function GetPaymentsAndLog(ByVal CustomerId As Integer, ByVal AccountTypeId As Integer, ByVal InvoiceTypeId As DataManagerSales.InvoiceType, ByVal DateFrom As Date, ByVal DateTo As Date, ByVal FilterBy As String, ByVal SortBy As String, ByVal SortMode As String) As System.Data.DataTable
        Dim SqlStr As New StringBuilder("")
        ' The CTE unions current rows from qryInvoicesAndPayments, which get the placeholder
        ' Action 'N/A' and an empty LogDateCreated, with rows from tblInvoicesAndPaymentsLog. The
        ' log rows are joined to tblInvoices on both Invoice and InvoiceTypeId for the PO number,
        ' and to qryCustomers for the name. UNION ALL keeps rows that are identical in both
        ' sources. CustomerId is carried in the CTE only so the outer WHERE can filter on it; the
        ' outer SELECT does not return it.
        SqlStr.Append("
                ;WITH InvoiceAndPaymentsAndLogs AS (
                SELECT PaymentType, AccountType, Comments, InvoiceTypeId, Invoice, PaymentId, Amount,PaymentDate, ReferenceDate, PONumber, Customer, 
                    ReferenceNumber, UserTransaction, 'N/A' [Action], '' LogDateCreated, CustomerId
                FROM [dbo].[qryInvoicesAndPayments]
                UNION ALL
                SELECT dbo.tblInvoicesAndPaymentsLog.PaymentType, dbo.tblInvoicesAndPaymentsLog.AccountType,dbo.tblInvoicesAndPaymentsLog.Comments, dbo.tblInvoicesAndPaymentsLog.InvoiceTypeId,
                    dbo.tblInvoicesAndPaymentsLog.Invoice, dbo.tblInvoicesAndPaymentsLog.PaymentId, dbo.tblInvoicesAndPaymentsLog.Amount, dbo.tblInvoicesAndPaymentsLog.PaymentDate, dbo.tblInvoicesAndPaymentsLog.ReferenceDate, 
                    dbo.tblInvoices.PONumber, dbo.qryCustomers.Name AS Customer, dbo.tblInvoicesAndPaymentsLog.ReferenceNumber, dbo.tblInvoicesAndPaymentsLog.UserTransaction, dbo.tblInvoicesAndPaymentsLog.Action, 
                    dbo.tblInvoicesAndPaymentsLog.LogDateCreated, qryCustomers.CustomerId
                FROM dbo.tblInvoices 
                INNER JOIN dbo.tblInvoicesAndPaymentsLog ON dbo.tblInvoices.Invoice = dbo.tblInvoicesAndPaymentsLog.Invoice 
                    AND  dbo.tblInvoices.InvoiceTypeId = dbo.tblInvoicesAndPaymentsLog.InvoiceTypeId 
                INNER JOIN dbo.qryCustomers ON dbo.tblInvoices.CustomerId = dbo.qryCustomers.CustomerId )")

        SqlStr.Append("Select PaymentType, AccountType, Comments, InvoiceTypeId, Invoice, PaymentId, Amount,PaymentDate,ReferenceDate, PONumber, Customer, ReferenceNumber, UserTransaction,  [Action],  LogDateCreated FROM InvoiceAndPaymentsAndLogs")
        ' Dates are written as yyyyMMdd with the invariant culture, a form SQL Server reads the
        ' same under any session language. The range runs from 00:00 of DateFrom to 23:59 of
        ' DateTo, so equal DateFrom and DateTo keep just that one day, up to 23:59:00.
        SqlStr.Append(" WHERE (" & SqlColumnName(FilterBy) & " BETWEEN '" & DateFrom.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 00:00'")
        SqlStr.Append("  AND '" & DateTo.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 23:59')")

        ' The enum's integer value is compared directly, e.g. a member whose value is 1 appends "
        ' AND InvoiceTypeId = 1".
        If InvoiceTypeId <> DataManagerSales.InvoiceType.All Then SqlStr.Append(" AND InvoiceTypeId = " & CInt(InvoiceTypeId).ToString)


        If CustomerId <> -1 Then SqlStr.Append(" AND CustomerId = " & CustomerId.ToString)
        If AccountTypeId <> -1 Then SqlStr.Append(" AND AccountType = " & AccountTypeId.ToString)

        ' An empty SortMode leaves no direction, so SQL Server's default ascending order applies.
        ' An unsupported one makes SqlSortDirection throw ArgumentException before any query is
        ' sent.
        SqlStr.Append(" ORDER BY " & SqlColumnName(SortBy) & " " & SqlSortDirection(SortMode))
        Return GetDataTable(SqlStr.ToString)
    End Function

    ''' <summary>
    ''' Searches by PO number instead of by dates and ids, using the same union of live and logged
    ''' rows but without CustomerId. Quotes are doubled so the value stays one literal. The trailing
    ''' % makes a starts-with match: "PO-1" finds "PO-12" but not "XPO-1". Any % or _ inside
    ''' PONumber keeps its LIKE meaning.
    ''' </summary>
    Public Function GetPaymentsAndLog(ByVal PONumber As String, ByVal SortBy As String, ByVal SortMode As String) As System.Data.DataTable
        Dim SqlStr As New StringBuilder("")
        SqlStr.Append("
                ;WITH InvoiceAndPaymentsAndLogs AS (
                SELECT PaymentType, AccountType, Comments, InvoiceTypeId, Invoice, PaymentId, Amount,PaymentDate, ReferenceDate, PONumber, Customer, ReferenceNumber, UserTransaction, 'N/A' [Action], '' LogDateCreated
                FROM [dbo].[qryInvoicesAndPayments]
                UNION ALL
                SELECT dbo.tblInvoicesAndPaymentsLog.PaymentType, dbo.tblInvoicesAndPaymentsLog.AccountType,dbo.tblInvoicesAndPaymentsLog.Comments, dbo.tblInvoicesAndPaymentsLog.InvoiceTypeId,dbo.tblInvoicesAndPaymentsLog.Invoice, dbo.tblInvoicesAndPaymentsLog.PaymentId, dbo.tblInvoicesAndPaymentsLog.Amount, dbo.tblInvoicesAndPaymentsLog.PaymentDate, dbo.tblInvoicesAndPaymentsLog.ReferenceDate, dbo.tblInvoices.PONumber, dbo.qryCustomers.Name AS Customer, dbo.tblInvoicesAndPaymentsLog.ReferenceNumber, dbo.tblInvoicesAndPaymentsLog.UserTransaction, dbo.tblInvoicesAndPaymentsLog.Action, dbo.tblInvoicesAndPaymentsLog.LogDateCreated
                FROM         dbo.tblInvoices INNER JOIN
                                      dbo.tblInvoicesAndPaymentsLog ON dbo.tblInvoices.Invoice = dbo.tblInvoicesAndPaymentsLog.Invoice AND 
                                      dbo.tblInvoices.InvoiceTypeId = dbo.tblInvoicesAndPaymentsLog.InvoiceTypeId INNER JOIN
                                      dbo.qryCustomers ON dbo.tblInvoices.CustomerId = dbo.qryCustomers.CustomerId )")

        SqlStr.Append("Select PaymentType, AccountType, Comments, InvoiceTypeId, Invoice, PaymentId, Amount,PaymentDate,ReferenceDate, PONumber, Customer, ReferenceNumber, UserTransaction,  [Action],  LogDateCreated FROM InvoiceAndPaymentsAndLogs")
        SqlStr.Append(" WHERE PONumber LIKE '" & Replace(PONumber, "'", "''") & "%'")
        SqlStr.Append(" ORDER BY " & SqlColumnName(SortBy) & " " & SqlSortDirection(SortMode))

        Return GetDataTable(SqlStr.ToString)
    End Function

    ''' <summary>
    ''' Lists the company's payments dated on the current local day. DateFrom holds today as
    ''' yyyyMMdd and goes through FormatToSQL before being placed in the statement with no quotes
    ''' added here. The half-open range up to DATEADD of one day covers every time of that day.
    ''' </summary>
    Public Function GetTodayPayments(ByVal CompanyId As Integer) As DataTable
        Dim SqlStr As String = ""
        Dim DateFrom As String = DateTime.Today.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture)

        FormatToSQL(DateFrom)
        SqlStr = "SELECT OrderId, AccountNumber, PONumber, PaymentId, ReferenceNumber, Amount, PaymentType, AccountType, Invoice, Customer, Comments"
        SqlStr &= " FROM qryInvoicesAndPayments"
        SqlStr &= " WHERE CompanyId=" & CompanyId.ToString & " AND PaymentDate >= " & DateFrom & " AND PaymentDate < DATEADD(day, 1, " & DateFrom & ")"
        SqlStr &= " ORDER BY ReferenceNumber,Customer,PaymentId,Invoice ASC"
        Return GetDataTable(SqlStr)
    End Function

    ''' <summary>
    ''' Deletes payments given as parallel arrays: PaymentIds(i) pairs with InvoiceTypeIds(i), so
    ''' InvoiceTypeIds needs at least as many elements. Each payment gets its own transaction on one
    ''' shared connection. In it the payment is logged, deleted and unlinked from EDI transactions,
    ''' its balance effect is reversed, and a report item is written. A failure rolls back only the
    ''' current payment and returns False; payments committed earlier stay deleted.
    ''' </summary>
    Public Function DeletePayments(ByVal InvoiceTypeIds() As Integer, ByVal PaymentIds() As Integer, Optional ByVal UserTransaction As String = Nothing) As Boolean
        Dim SqlStr As String
        Dim SqlDbTran As SqlTransaction = Nothing
        Dim PaymentEntity As DataRow
        Dim PaymentId As Integer
        Dim InvoiceTypeId As Integer
        Dim i As Integer
        Dim SQLConn As New SqlConnection(ConnectionString)
        Dim SQLCmd As New SqlCommand
        ' DBM is later handed SQLCmd, which carries the current transaction, when it saves report
        ' items.
        Dim DBM As New DBManagerSales(ConnectionString)

        Try
            SQLConn.Open()
            Dim ModificationReportItems = New List(Of ModificationReportItem)
            For i = 0 To PaymentIds.Length - 1
                ' A new transaction starts for every payment; the previous one was committed at
                ' the bottom of the loop, since a SqlConnection allows one open transaction at a
                ' time.
                SqlDbTran = SQLConn.BeginTransaction()
                SQLCmd.Connection = SQLConn
                SQLCmd.CommandType = CommandType.Text
                SQLCmd.Transaction = SqlDbTran
                InvoiceTypeId = InvoiceTypeIds(i)
                PaymentId = PaymentIds(i)

                'Get the Payment Entity
                SqlStr = "SELECT CustomerId, Amount, Invoice, InvoiceTypeId, AccountType, PaymentType "
                ' The payment's customer, amount, invoice and type codes are read before the row
                ' is deleted, because they drive the balance reversal below. Rows(0) throws
                ' IndexOutOfRangeException when nothing matches, which ends in the Catch and
                ' returns False.
                SqlStr &= " FROM qryInvoicesAndPayments WHERE PaymentId = " & PaymentId.ToString
                SqlStr &= " AND InvoiceTypeId = " & InvoiceTypeId.ToString
                PaymentEntity = GetDataTable(SqlStr).Rows(0)

                'Get The OrderId
                SqlStr = "SELECT A.OrderId FROM tblInvoices A INNER JOIN tblInvoicesAndPayments B ON A.Invoice = B.Invoice WHERE B.InvoiceTypeId = " & InvoiceTypeId.ToString
                ' ExecuteScalar gives DBNull for a null OrderId and Nothing when no row joins.
                ' Both leave orderId empty, which skips the modification report for this payment.
                SqlStr &= " AND B.PaymentId = " & PaymentId.ToString
                SQLCmd.CommandText = SqlStr
                Dim orderIdResult = SQLCmd.ExecuteScalar
                Dim orderId As Nullable(Of Integer)
                If orderIdResult Is DBNull.Value Then
                    orderId = Nothing
                Else
                    orderId = CType(orderIdResult, Nullable(Of Integer))
                End If

                ' Must run before the DELETE, because the log helper reloads the payment from
                ' tblInvoicesAndPayments by PaymentId and InvoiceTypeId. It works on its own
                ' connection through CreateDMLCommand, so its insert is not part of SqlDbTran and
                ' a rollback does not remove it.
                InsertInvoiceAndPaimentLog(InvoiceTypeId, PaymentId, UserTransaction)

                'Delete the Payment Entity
                SqlStr = "DELETE tblInvoicesAndPayments WHERE PaymentId = " & PaymentId.ToString
                SqlStr &= " AND InvoiceTypeId = " & InvoiceTypeId.ToString
                SQLCmd.CommandText = SqlStr
                SQLCmd.ExecuteNonQuery()

                'Update tblEDIPaymentTransactions if is necesary
                SqlStr = " UPDATE tblEDIPaymentTransactions SET "
                ' EDI transactions linked to the payment are released by clearing PaymentId and
                ' VendorId and resetting Status to 0. When none are linked, no rows change.
                SqlStr &= " PaymentId = NULL, Status = 0, VendorId = NULL WHERE PaymentId = " & PaymentId.ToString
                SQLCmd.CommandText = SqlStr
                SQLCmd.ExecuteNonQuery()

                'Updating Customer Account Balance
                Select Case CInt(PaymentEntity("AccountType"))
                    ' Code 1, named Open Credit by GetAccounTypeNameByCode, takes the amount back
                    ' off the customer's OpenCredit. The amount's text has any comma replaced by a
                    ' dot so a decimal-comma culture still yields a SQL number: "12,5" becomes
                    ' "12.5" before the CAST to decimal(18,3).
                    Case 1
                        'Open Credit
                        SqlStr = String.Format("UPDATE tblCustomers SET OpenCredit=OpenCredit- CAST({0} As Decimal(18,3))", PaymentEntity("Amount").ToString.Replace(",", "."))
                        SqlStr &= " WHERE CustomerId=" & CStr(PaymentEntity("CustomerId"))

                        SQLCmd.CommandText = SqlStr
                        SQLCmd.ExecuteNonQuery()

                    ' Codes 0, 2 and 3 (Credit, Payment, Discount) are tied to the row's invoice,
                    ' so TotalPaid is lowered below. PaymentType 1 also adds the amount back to
                    ' OpenCredit. Any other AccountType changes no balance.
                    Case 0, 2, 3
                        'Check if is a cash payment
                        If CInt(PaymentEntity("PaymentType")) = 1 Then

                            'IF IT IS A CASH PAYMENT
                            '******************
                            SqlStr = String.Format("UPDATE tblCustomers SET OpenCredit=OpenCredit + CAST({0} As Decimal(18,3))", PaymentEntity("Amount").ToString.Replace(",", "."))
                            SqlStr &= " WHERE CustomerId=" & CStr(PaymentEntity("CustomerId"))

                            SQLCmd.CommandText = SqlStr
                            SQLCmd.ExecuteNonQuery()
                        End If

                        'Updating Invoice total paid and last payment date
                        '*******************************************
                        SqlStr = String.Format("UPDATE tblInvoices SET TotalPaid=TotalPaid- CAST({0} As Decimal(18,3))", PaymentEntity("Amount").ToString.Replace(",", "."))
                        ' The invoice is matched on InvoiceTypeId and Invoice together, as in the
                        ' log join of GetPaymentsAndLog.
                        SqlStr &= " WHERE InvoiceTypeId =" & InvoiceTypeId.ToString
                        SqlStr &= " AND Invoice=" & CStr(PaymentEntity("Invoice"))
                        SQLCmd.CommandText = SqlStr
                        SQLCmd.ExecuteNonQuery()

                End Select

                If orderId IsNot Nothing Then
                    'Add items to modification report
                    Dim reportItem = New ModificationReportItem()
                    reportItem.Id = orderId.Value
                    reportItem.CreatedBy = UserTransaction
                    reportItem.FieldName = $"Delete {GetAccounTypeNameByCode(PaymentEntity("AccountType"))}"
                    reportItem.NewValue = FormatCurrency(PaymentEntity("Amount"), 2)
                    ModificationReportItems.Add(reportItem)
                    DBM.SaveModificationReportItems(ModificationReportItems, SQLCmd)
                    ModificationReportItems.Clear()
                End If

                ' Committing here makes this payment's deletion permanent before the next
                ' iteration begins.
                SqlDbTran.Commit()
            Next


            Return True

        Catch ex As Exception
            ' After Commit a SqlTransaction's Connection is Nothing, so only a transaction still
            ' in progress is rolled back.
            If SqlDbTran IsNot Nothing AndAlso SqlDbTran.Connection IsNot Nothing Then SqlDbTran.Rollback()
            Return False
        Finally
            SQLConn.Close()
            If SqlDbTran IsNot Nothing Then SqlDbTran.Dispose()
            SQLCmd.Dispose()
            SQLConn.Dispose()

        End Try

    End Function

    ''' <summary>
    ''' Copies a payment row into tblInvoicesAndPaymentsLog just before it is deleted. A key-only
    ''' entity is filled from tblInvoicesAndPayments by CreateDMLCommand. Same-named properties are
    ''' copied onto the log entity by reflection, then Action, UserTransaction and LogDateCreated
    ''' are set and the log entity is inserted. LogDateCreated is DateTime.Today, a date with
    ''' midnight time.
    ''' </summary>
    Private Sub InsertInvoiceAndPaimentLog(ByVal InvoiceTypeId As Integer, ByVal PaymentId As Integer, Optional ByVal UserTransaction As String = Nothing)
        Dim factory As System.Data.Common.DbProviderFactory = System.Data.Common.DbProviderFactories.GetFactory("System.Data.SqlClient")
        Dim paymentEntity As New JalriNo.BusinessEntities.InvoicesAndPayments
        Dim paymentEntityLog As New JalriNo.BusinessEntities.InvoicesAndPaymentsLog

        'Get Ghost Object
        paymentEntity.PaymentId = PaymentId
        paymentEntity.InvoiceTypeId = InvoiceTypeId
        ' CreateDMLCommand fills paymentEntity in place and returns that same object, so the copy
        ' loop reads paymentEntity. It throws when no row matches, since it reads the first row of
        ' the result.
        Dim loadedEntity As Object = CreateDMLCommand(paymentEntity, factory, "tblInvoicesAndPayments", DML.SELECT)

        For Each paymentEntityProperty As PropertyInfo In paymentEntity.GetType.GetProperties
            ' Properties are matched by name only; a shared name with different property types
            ' makes SetValue throw ArgumentException.
            Dim hasProp As Object = paymentEntityLog.GetType.GetProperties.Count(Function(p) p.Name = paymentEntityProperty.Name) > 0
            If hasProp Then
                Dim invoiceEntityLogProperty As PropertyInfo = paymentEntityLog.GetType.GetProperty(paymentEntityProperty.Name)
                invoiceEntityLogProperty.SetValue(paymentEntityLog, paymentEntityProperty.GetValue(paymentEntity, Nothing), Nothing)
            End If
        Next

        paymentEntityLog.Action = "Delete"
        paymentEntityLog.UserTransaction = UserTransaction
        paymentEntityLog.LogDateCreated = DateTime.Today
        CreateDMLCommand(paymentEntityLog, factory, "tblInvoicesAndPaymentsLog", DML.INSERT)
    End Sub

    ''' <summary>
    ''' Builds and runs a parameterised SELECT or INSERT for an entity by reflection. Each method
    ''' carrying a DAOAttribute adds its DatabaseColumn to the column list. For DML.SELECT the
    ''' primary key columns also form the WHERE; for DML.INSERT every column gets a parameter.
    ''' Values come from, and for SELECT go back to, the property named exactly like DatabaseColumn.
    ''' The same object is returned.
    ''' </summary>
    Private Function CreateDMLCommand(ByVal dataObject As Object, ByVal factory As System.Data.Common.DbProviderFactory, ByVal TableName As String, ByVal dmlAction As Integer) As Object
        Dim objectType As Type = dataObject.GetType
        Dim entityAttribute As DAOAttribute
        Dim dbCommand As System.Data.Common.DbCommand = factory.CreateCommand
        ' Every call opens its own connection from ConnectionString, separate from any connection
        ' or transaction the caller holds.
        dbCommand.Connection = factory.CreateConnection
        dbCommand.Connection.ConnectionString = ConnectionString
        Dim dbParameter As System.Data.Common.DbParameter
        Dim listOfParameters As New StringCollection
        Dim listOfParametersToInsert As New List(Of String)
        Dim sqlWhere As New StringBuilder(" WHERE ")
        Dim whereFilled As Boolean = False
        Dim ArrayOfParams() As String

        Dim methods As System.Reflection.MethodInfo() = objectType.GetMethods
        For Each _method As System.Reflection.MethodInfo In methods
            Dim attributes As Attribute() = Attribute.GetCustomAttributes(_method)
            For Each methodAttribute As Attribute In attributes
                If GetType(DAOAttribute).IsAssignableFrom(methodAttribute.GetType()) Then
                    entityAttribute = CType(methodAttribute, DAOAttribute)
                    'Adding column to Select Clause of the command to be executed
                    listOfParameters.Add(entityAttribute.DatabaseColumn)

                    Select Case dmlAction
                        Case DML.SELECT
                            'Adding column to the where Clause
                            If entityAttribute.PrimaryKey Then
                                ' Keys are joined with AND, e.g. PaymentId and InvoiceTypeId give
                                ' " WHERE PaymentId = @PaymentId AND InvoiceTypeId =
                                ' @InvoiceTypeId".
                                If whereFilled Then sqlWhere.Append(" AND ")
                                sqlWhere.AppendFormat("{0} = @{0}", entityAttribute.DatabaseColumn)

                                dbParameter = factory.CreateParameter
                                dbParameter.ParameterName = "@" & entityAttribute.DatabaseColumn
                                listOfParametersToInsert.Add(dbParameter.ParameterName)

                                'Assign Value
                                If Not dbCommand.Parameters.Contains(dbParameter.ParameterName) Then
                                    ' DbType is found by name, so the attribute's ValueType name
                                    ' must be a DbType member: Int32 maps to DbType.Int32 and
                                    ' String to DbType.String. Any other name makes Enum.Parse
                                    ' throw ArgumentException.
                                    dbParameter.DbType = CInt(System.Enum.Parse(GetType(System.Data.DbType), entityAttribute.ValueType.Name))
                                    dbParameter.Value = dataObject.GetType().GetProperty(entityAttribute.DatabaseColumn).GetValue(dataObject, Nothing)
                                    dbCommand.Parameters.Add(dbParameter)
                                End If
                                whereFilled = True
                            End If

                        Case DML.INSERT
                            dbParameter = factory.CreateParameter
                            dbParameter.ParameterName = "@" & entityAttribute.DatabaseColumn
                            listOfParametersToInsert.Add(dbParameter.ParameterName)
                            'Assign Value
                            If Not dbCommand.Parameters.Contains(dbParameter.ParameterName) Then
                                dbParameter.DbType = CInt(System.Enum.Parse(GetType(System.Data.DbType), entityAttribute.ValueType.Name))
                                dbParameter.Value = dataObject.GetType().GetProperty(entityAttribute.DatabaseColumn).GetValue(dataObject, Nothing)
                                dbCommand.Parameters.Add(dbParameter)
                            End If
                    End Select
                End If
            Next

        Next

        ReDim ArrayOfParams(listOfParameters.Count - 1)
        listOfParameters.CopyTo(ArrayOfParams, 0)

        Select Case dmlAction

            ' Without a primary key column the WHERE is left out, so the whole table is read and
            ' only its first row is used.
            Case DML.SELECT
                'Building Command
                dbCommand.CommandText = "SELECT " + _
                                         (String.Join(",", ArrayOfParams) + _
                                         (" FROM " + (TableName + _
                                         IIf(whereFilled, sqlWhere.ToString(), " "))))

                ' Each attributed column of the first row is converted with Convert.ChangeType to
                ' its property's type and written into dataObject. An empty result makes Rows(0)
                ' throw, and DBNull for a value-type property makes ChangeType throw
                ' InvalidCastException. Finally closes the connection either way.
                Try
                    dbCommand.Connection.Open()
                    Dim da As System.Data.Common.DbDataAdapter = factory.CreateDataAdapter
                    Dim dt As New DataTable
                    da.SelectCommand = dbCommand
                    da.Fill(dt)

                    methods = objectType.GetMethods
                    For Each _method As System.Reflection.MethodInfo In methods
                        Dim attributes As Attribute() = Attribute.GetCustomAttributes(_method)
                        For Each methodAttribute As Attribute In attributes
                            If GetType(DAOAttribute).IsAssignableFrom(methodAttribute.GetType()) Then
                                entityAttribute = CType(methodAttribute, DAOAttribute)

                                'Setting value from DB to the object
                                Dim value As Object
                                value = Convert.ChangeType(dt.Rows(0).Item(entityAttribute.DatabaseColumn), dataObject.GetType.GetProperty(entityAttribute.DatabaseColumn).PropertyType)
                                dataObject.GetType().GetProperty(entityAttribute.DatabaseColumn).SetValue(dataObject, value, Nothing)

                            End If
                        Next
                    Next

                Catch ex As Exception
                    Throw ex
                Finally
                    dbCommand.Connection.Close()
                End Try

            Case DML.INSERT
                'Building Command
                Try
                    ' Columns and parameter names were collected in the same pass, so they line
                    ' up: PaymentId and Amount give "INSERT INTO t (PaymentId,Amount) VALUES
                    ' (@PaymentId,@Amount)".
                    dbCommand.CommandText = "INSERT INTO " & TableName & _
                        " (" & String.Join(",", ArrayOfParams) & ")" & _
                        " VALUES " & _
                        "(" & String.Join(",", listOfParametersToInsert) & ")"

                    dbCommand.Connection.Open()
                    dbCommand.ExecuteNonQuery()

                Catch ex As Exception
                    Throw ex
                Finally
                    dbCommand.Connection.Close()
                End Try
        End Select

        Return dataObject
    End Function

    ''' <summary>
    ''' Maps the AccountType codes handled in DeletePayments to display names. Any code outside 0 to
    ''' 3 returns Nothing, which makes the report field name just "Delete ".
    ''' </summary>
    Private Function GetAccounTypeNameByCode(ByVal accountType As Integer) As String
        Dim accountTypeName As String = Nothing

        Select Case accountType
            Case 0
                accountTypeName = "Credit"
            Case 1
                accountTypeName = "Open Credit"
            Case 2
                accountTypeName = "Payment"
            Case 3
                accountTypeName = "Discount"
        End Select


        Return accountTypeName
    End Function

    ''' <summary>
    ''' Turns a caller-supplied, possibly dotted column name into bracket-quoted identifiers. Each
    ''' part between dots is trimmed; a bracketed part is unwrapped with ]] unescaped, then
    ''' QuoteIdentifier wraps it again. "PaymentDate" gives "[PaymentDate]" and "dbo.[Pay]]Date]"
    ''' gives "[dbo].[Pay]]Date]". Nothing throws on Trim, and an empty part becomes "[]".
    ''' </summary>
    Private Shared Function SqlColumnName(ByVal Name As String) As String
        Using builder As New SqlCommandBuilder()
            Dim parts() As String = Name.Trim.Split("."c)
            For p As Integer = 0 To parts.Length - 1
                Dim part As String = parts(p).Trim
                If part.Length >= 2 AndAlso part.StartsWith("[") AndAlso part.EndsWith("]") Then
                    part = part.Substring(1, part.Length - 2).Replace("]]", "]")
                End If
                parts(p) = builder.QuoteIdentifier(part)
            Next
            Return String.Join(".", parts)
        End Using
    End Function

    ''' <summary>
    ''' Accepts ASC, DESC or empty, ignoring case and outer spaces, and returns them upper-cased;
    ''' Nothing counts as empty. " desc" returns "DESC", while "DOWN" throws ArgumentException
    ''' naming SortMode.
    ''' </summary>
    Private Shared Function SqlSortDirection(ByVal Mode As String) As String
        Dim direction As String = If(Mode, "").Trim.ToUpperInvariant
        If direction = "" OrElse direction = "ASC" OrElse direction = "DESC" Then Return direction
        Throw New ArgumentException("Unsupported sort direction.", "SortMode")
    End Function

    ''' <summary>
    ''' Debits are tblInvoices rows with InvoiceTypeId 1, and DebitId is their Invoice number.
    ''' </summary>
    Public Function GetDebit(ByVal DebitId As Integer) As DataTable
        Dim SqlStr As String

        SqlStr = "SELECT * "
        SqlStr &= " FROM tblInvoices "
        SqlStr &= " WHERE Invoice = " & DebitId.ToString
        SqlStr &= " AND InvoiceTypeId = 1"

        Return GetDataTable(SqlStr)
    End Function

    ''' <summary>
    ''' With GetPending the dates are ignored and every debit with a positive Balance is returned.
    ''' Otherwise debits are chosen by DueDate from 00:00 of DateFrom to 23:59 of DateTo. A
    ''' CustomerId of -1 means all customers.
    ''' </summary>
    Public Function GetDebits(ByVal CustomerId As Integer, ByVal DateFrom As DateTime, ByVal DateTo As DateTime, ByVal GetPending As Boolean, ByVal SortBy As String, ByVal SortMode As String) As DataTable
        Dim SqlStr As String

        SqlStr = "SELECT * "
        SqlStr &= " FROM qryInvoices WHERE InvoiceTypeId = 1"

        If GetPending Then
            SqlStr &= " AND Balance > 0 "
        Else
            SqlStr &= " AND (DueDate BETWEEN '" & DateFrom.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 00:00'"
            SqlStr &= " AND '" & DateTo.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 23:59')"
        End If

        If CustomerId <> -1 Then SqlStr &= " AND CustomerId = " & CustomerId.ToString
        SqlStr &= " ORDER BY " & SqlColumnName(SortBy) & " " & SqlSortDirection(SortMode)
        Return GetDataTable(SqlStr)
    End Function

    Public Function GetDebits(ByVal DateFrom As DateTime, ByVal DateTo As DateTime, ByVal GetPending As Boolean, ByVal SortBy As String, ByVal SortMode As String) As DataTable
        Dim SqlStr As String

        SqlStr = "SELECT * "
        SqlStr &= " FROM qryInvoices WHERE InvoiceTypeId = 1"

        If GetPending Then
            SqlStr &= " AND Balance > 0 "
        Else
            SqlStr &= " AND (DueDate BETWEEN '" & DateFrom.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 00:00'"
            SqlStr &= " AND '" & DateTo.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 23:59')"
        End If

        SqlStr &= " ORDER BY " & SqlColumnName(SortBy) & " " & SqlSortDirection(SortMode)
        Return GetDataTable(SqlStr)
    End Function

    ''' <summary>
    ''' The trimmed Reference may appear anywhere in PONumber: "12" finds "A-120". An empty
    ''' Reference becomes LIKE '%%', which matches every debit with a non-null PONumber.
    ''' </summary>
    Public Function GetDebits(ByVal Reference As String, ByVal SortBy As String, ByVal SortMode As String) As DataTable
        Dim SqlStr As String

        SqlStr = "SELECT * "
        SqlStr &= " FROM qryInvoices WHERE InvoiceTypeId = 1"

        SqlStr &= " AND PONumber LIKE '%" & Replace(Reference.Trim, "'", "''") & "%'"

        SqlStr &= " ORDER BY " & SqlColumnName(SortBy) & " " & SqlSortDirection(SortMode)
        Return GetDataTable(SqlStr)
    End Function

    ''' <summary>
    ''' Adds a debit as a tblInvoices row with InvoiceTypeId 1, DueDate today and ShipToId set to
    ''' the customer, returning the new number through DebitId. When the trimmed Reference exceeds
    ''' 20 characters, the first 20 of the untrimmed text are kept. The text values go through
    ''' FormatToSQL and are inserted as returned. Any exception gives False.
    ''' </summary>
    Public Function InsertDebit(ByRef DebitId As Integer, ByVal Reference As String, ByVal CustomerId As Integer, ByVal Amount As Single, ByVal CreatedBy As String, ByVal Comments As String) As Boolean
        Dim SQLConn As New SqlConnection(ConnectionString)
        Dim SQLCmd As New SqlCommand
        Dim SqlStr As String
        Dim ErrMsg As String = ""
        Dim DateCreated As String = DateTime.Today.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture)

        If Reference.Trim.Length > 20 Then Reference = Reference.Substring(0, 20)
        FormatToSQL(Reference)
        FormatToSQL(DateCreated)
        FormatToSQL(CreatedBy)
        FormatToSQL(Comments)
        ' Rounded to two decimals, then written with the invariant culture so the separator is a
        ' dot; 19.999 becomes 20.
        Amount = Math.Round(Amount, 2)

        Try
            SQLConn.Open()
            SQLCmd.Connection = SQLConn
            SQLCmd.CommandType = CommandType.Text
            Dim invoiceNumberKey As Boolean = False

            'Get the Accounting Settings
            DataManagerSettings.ConnString = ConnectionString
            ' UseInvoiceNumberUniqueKey is compared as the text "True". When set, GetNextID draws
            ' the next Invoice over the whole table; otherwise it draws only over InvoiceTypeId 1.
            ' DebitId is assigned before the INSERT, so a failed insert still leaves the attempted
            ' number with the caller.
            Dim settings = DataManagerSettings.GetAccountingSettings
            If settings IsNot Nothing Then
                If CBool(settings("UseInvoiceNumberUniqueKey").ToString = "True") Then
                    invoiceNumberKey = True
                End If
            End If

            'Getting next Id
            If invoiceNumberKey Then
                DebitId = CInt(GetNextID("tblInvoices", "Invoice"))
            Else
                DebitId = CInt(GetNextID("tblInvoices", "Invoice", "InvoiceTypeId", "1"))
            End If

            SqlStr = "INSERT INTO tblInvoices (Invoice, InvoiceTypeId, PONumber, CustomerId, ShipToId, TotalAmount, DueDate, CreatedBy, Comments) VALUES "
            SqlStr &= "(" & DebitId.ToString & ",1," & Reference & "," & CustomerId.ToString & "," & CustomerId.ToString & "," & Amount.ToString(System.Globalization.CultureInfo.InvariantCulture)
            SqlStr &= "," & DateCreated & "," & CreatedBy & "," & Comments & ")"
            SQLCmd.CommandText = SqlStr
            SQLCmd.ExecuteNonQuery()

            Return True

        Catch ex As Exception

            Return False

        Finally
            SQLConn.Close()
            SQLCmd.Dispose()
            SQLConn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Rewrites a debit only while TotalPaid is 0, resetting DueDate to today and replacing
    ''' CreatedBy. The affected row count is not checked, so True also comes back when nothing
    ''' matched.
    ''' </summary>
    Public Function UpdateDebit(ByVal DebitId As Integer, ByVal Reference As String, ByVal CustomerId As Integer, ByVal Amount As Single, ByVal CreatedBy As String, ByVal Comments As String) As Boolean
        Dim SQLConn As New SqlConnection(ConnectionString)
        Dim SQLCmd As New SqlCommand
        Dim SqlStr As String
        Dim DateCreated As String = DateTime.Today.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture)

        If Reference.Trim.Length > 20 Then Reference = Reference.Substring(0, 20)
        FormatToSQL(Reference)
        FormatToSQL(DateCreated)
        FormatToSQL(CreatedBy)
        FormatToSQL(Comments)
        Amount = Math.Round(Amount, 2)

        Try
            SQLConn.Open()
            SQLCmd.Connection = SQLConn
            SQLCmd.CommandType = CommandType.Text

            SqlStr = "UPDATE tblInvoices SET "
            SqlStr &= "CustomerId = " & CustomerId.ToString
            SqlStr &= ", ShipToId = " & CustomerId.ToString
            SqlStr &= ", PONumber = " & Reference
            SqlStr &= ", TotalAmount = " & Amount.ToString(System.Globalization.CultureInfo.InvariantCulture)
            SqlStr &= ", DueDate = " & DateCreated
            SqlStr &= ", CreatedBy = " & CreatedBy
            SqlStr &= ", Comments = " & Comments
            SqlStr &= " WHERE Invoice = " & DebitId.ToString
            SqlStr &= " AND InvoiceTypeId = 1"
            SqlStr &= " AND TotalPaid = 0"

            SQLCmd.CommandText = SqlStr
            SQLCmd.ExecuteNonQuery()

            Return True

        Catch
            Return False

        Finally
            SQLConn.Close()
            SQLCmd.Dispose()
            SQLConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Deletes the Invoice with InvoiceTypeId 1 without looking at TotalPaid. The result is True
    ''' whether or not a row went, and False only when the command throws.
    ''' </summary>
    Public Function DeleteDebit(ByVal DebitId As Integer) As Boolean
        Dim SQLConn As New SqlConnection(ConnectionString)
        Dim SQLCmd As New SqlCommand
        Dim SqlStr As String

        Try
            SQLConn.Open()
            SQLCmd.Connection = SQLConn
            SQLCmd.CommandType = CommandType.Text

            SqlStr = "DELETE FROM tblInvoices WHERE Invoice = " & DebitId.ToString
            SqlStr &= " AND InvoiceTypeId = 1"

            SQLCmd.CommandText = SqlStr
            SQLCmd.ExecuteNonQuery()

            Return True

        Catch
            Return False

        Finally
            SQLConn.Close()
            SQLCmd.Dispose()
            SQLConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists invoices with a positive Balance under a fixed precedence. An InvoiceNumber above 0
    ''' selects that invoice alone. Otherwise a GroupId other than -1 selects the customer group,
    ''' and failing that CustomerId is always applied, with no -1 shortcut. The default -1 and an
    ''' explicit 0 both fall through. Rows sort by InvoiceTypeId before the caller's column.
    ''' </summary>
    Public Function GetOutstandingInvoices(ByVal CustomerId As Integer, ByVal InvoiceType As InvoiceType, ByVal SortBy As String, ByVal SortMode As String, ByVal GroupId As Integer, Optional ByVal InvoiceNumber As Integer = -1) As DataTable
        Dim SqlStr As String = "SELECT * "
        SqlStr &= " FROM qryInvoices"
        SqlStr &= " WHERE Balance > 0"

        If InvoiceNumber > 0 Then
            SqlStr &= " AND Invoice = " & InvoiceNumber.ToString
        Else
            If GroupId <> -1 Then
                SqlStr &= " AND CustomerGroupId = " & GroupId.ToString
            Else
                SqlStr &= " AND CustomerId = " & CustomerId.ToString
            End If
        End If


        If InvoiceType <> InvoiceType.All Then

            SqlStr &= " And InvoiceTypeId = " & CInt(InvoiceType).ToString

        End If
        SqlStr &= " ORDER BY InvoiceTypeId, " & SqlColumnName(SortBy) & " " & SqlSortDirection(SortMode)
        Return GetDataTable(SqlStr, 900)
    End Function

    ''' <summary>
    ''' Exact PO number match across all customers, limited to invoices with a positive Balance.
    ''' </summary>
    Public Function GetOutstandingInvoicesByPONumber(ByVal PONumber As String, ByVal InvoiceType As InvoiceType, ByVal SortBy As String, ByVal SortMode As String) As DataTable
        Dim SqlStr As String = "Select * "
        SqlStr &= " FROM qryInvoices"
        SqlStr &= " WHERE PONumber = '" & Replace(PONumber, "'", "''") & "'"
        SqlStr &= " AND Balance > 0"
        If InvoiceType <> InvoiceType.All Then
            SqlStr &= " AND InvoiceTypeId = " & CInt(InvoiceType).ToString

        End If
        SqlStr &= " ORDER BY InvoiceTypeId, " & SqlColumnName(SortBy) & " " & SqlSortDirection(SortMode)

        Return GetDataTable(SqlStr, 900)
    End Function

    ''' <summary>
    ''' Same exact PO number search, restricted to one customer.
    ''' </summary>
    Public Function GetOutstandingInvoicesByCustomerIdAndPONumber(ByVal CustomerId As Integer, ByVal PONumber As String, ByVal InvoiceType As InvoiceType, ByVal SortBy As String, ByVal SortMode As String) As DataTable

        Dim SqlStr As String = "SELECT * "
        SqlStr &= " FROM qryInvoices"
        SqlStr &= " WHERE CustomerId = " & CustomerId.ToString
        SqlStr &= " AND PONumber = '" & Replace(PONumber, "'", "''") & "'"
        SqlStr &= " AND Balance > 0"

        If InvoiceType <> InvoiceType.All Then
            SqlStr &= " AND InvoiceTypeId = " & CInt(InvoiceType).ToString

        End If
        SqlStr &= " ORDER BY InvoiceTypeId, " & SqlColumnName(SortBy) & " " & SqlSortDirection(SortMode)

        Return GetDataTable(SqlStr, 900)
    End Function

End Class
