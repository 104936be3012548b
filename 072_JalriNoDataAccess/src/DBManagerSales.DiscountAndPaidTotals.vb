' Sales-side data access for invoice discounts, paid totals and order lookups. Each method opens
' its own connection from ConnString, builds a text SQL command, runs it, and closes and disposes
' the connection and command in a Finally block. ApplyDiscount is the only method that writes.
' Inside one transaction it reads the invoice's balance, caps the discount to it, records the
' discount as a payment row and adds it to the invoice's TotalPaid, so both writes commit or roll
' back together. The other methods are single reads: they sum paid amounts for an order line, load
' a set of orders by id, or resolve a related order id or a multi-store flag, falling back to -1,
' False or Nothing when nothing matches or input is rejected.
Imports System.Data.SqlClient
Imports JalriNo.BusinessEntities


Partial Public Class DBManagerSales
    Inherits JalriNo.Common.DataAccess.DBManagerCommon


    ''' <summary>
    ''' Returns True after commit, even when nothing is written because the capped discount is zero
    ''' or less, and False after rolling back on any exception. The Balance argument is overwritten
    ''' by the value read from qryInvoices, so the caller's value plays no part.
    ''' </summary>
    Public Function ApplyDiscount(ByVal Invoice As Integer, ByVal InvoiceTypeId As Integer, ByVal CustomerId As Integer,
                                 ByVal RefNumber As String, ByVal DiscountAmount As Double, ByVal Balance As Double, ByVal Comments As String,
                                 ByVal DiscountTypeId As Integer, ByVal ReferenceDate As DateTime) As Boolean

        Dim sqlConnection1 As New SqlConnection(ConnString)
        Dim cmd As New SqlCommand
        Dim sqlTrans As SqlTransaction
        ' Stays the literal SQL NULL unless a non-negative DiscountTypeId is given, and is spliced
        ' unquoted into the INSERT.
        Dim strSubTypeId As String = "NULL"

        ' The invariant culture with an ISO 8601 layout keeps the date text independent of
        ' regional settings. No quotes are added around strDate, RefNumber or Comments below, so
        ' FormatSQLString's output is used directly as the SQL literal.
        Dim strDate As String = ReferenceDate.ToString("yyyy-MM-dd'T'HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture)
        strDate = FormatSQLString(strDate)
        RefNumber = FormatSQLString(RefNumber)
        Comments = FormatSQLString(Comments)
        ' Rounding happens before the balance comparison, so the cap and the stored amount work in
        ' hundredths. For example, 10.456 becomes 10.46.
        DiscountAmount = Math.Round(DiscountAmount, 2)

        Try
            Dim SQLStr As String

            sqlConnection1.Open()
            ' The balance read and both writes run in this one transaction, so the cap is checked
            ' against the balance seen within the same unit of work.
            sqlTrans = sqlConnection1.BeginTransaction()
            cmd.Connection = sqlConnection1
            cmd.Transaction = sqlTrans
            cmd.CommandType = CommandType.Text

            SQLStr = "SELECT Balance FROM qryInvoices WHERE InvoiceTypeId = " & InvoiceTypeId.ToString
            SQLStr = SQLStr & " AND Invoice = " & Invoice.ToString
            cmd.CommandText = SQLStr
            Balance = cmd.ExecuteScalar

            ' Caps the discount at the outstanding balance. With Balance 30 and DiscountAmount 50,
            ' only 30 is applied. A zero or negative balance drops the amount to that value, so
            ' the writes below are skipped.
            If Balance < DiscountAmount Then
                DiscountAmount = Balance
            End If

            If DiscountAmount > 0 Then

                If DiscountTypeId >= 0 Then
                    strSubTypeId = CStr(DiscountTypeId)
                End If

                'inserta el discount como un payment 
                SQLStr = "INSERT INTO tblInvoicesAndPayments (InvoiceTypeId, Invoice, PaymentDate, ReferenceDate, ReferenceNumber, PaymentType, AccountType, Amount, Comments, SubTypeId) VALUES "
                ' The payment date is produced on the server from GETUTCDATE through the dbo
                ' function, while the caller's ReferenceDate fills ReferenceDate.
                SQLStr = SQLStr & "(" & InvoiceTypeId.ToString & "," & Invoice.ToString & ",dbo.GetDateApplyingOffsetTimeZone(GETUTCDATE())," _
                            & strDate & "," & RefNumber
                ' Invariant formatting keeps a dot as the decimal separator, so the amount stays a
                ' valid SQL numeric literal in any locale.
                SQLStr = SQLStr & ",5,3," & DiscountAmount.ToString(System.Globalization.CultureInfo.InvariantCulture) & "," & Comments & "," & strSubTypeId & ")"
                cmd.CommandText = SQLStr
                cmd.ExecuteNonQuery()

                'Actualiza el total pagado en el invoice
                SQLStr = "UPDATE tblInvoices SET "
                ' TotalPaid is incremented rather than overwritten, so the discount adds to what
                ' was already paid. The InvoiceTypeId and Invoice pair matches the one used for
                ' the balance query.
                SQLStr = SQLStr & " TotalPaid=TotalPaid+" & DiscountAmount.ToString(System.Globalization.CultureInfo.InvariantCulture)
                SQLStr = SQLStr & " WHERE InvoiceTypeId=" & InvoiceTypeId.ToString
                SQLStr = SQLStr & " AND Invoice=" & Invoice.ToString
                cmd.CommandText = SQLStr
                cmd.ExecuteNonQuery()
            End If

            sqlTrans.Commit()
            Return True

        Catch ex As Exception
            ' sqlTrans is Nothing when Open or BeginTransaction threw, so only a started
            ' transaction is rolled back.
            If sqlTrans IsNot Nothing Then sqlTrans.Rollback()
            Return False
        Finally
            sqlConnection1.Close()
            If sqlTrans IsNot Nothing Then sqlTrans.Dispose()
            cmd.Dispose()
            sqlConnection1.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Sums the amounts linked to one PO invoice line, restricted to payments whose
    ''' OrderLinePaymentId belongs to the given order line.
    ''' </summary>
    Public Function GetInvoicedPOLineTotalPaid(ByVal OrderLineId As Integer, ByVal StoreId As Integer,
                                           ByVal POInvoiceId As Integer, ByVal POInvoiceLineId As Integer) As Double
        Dim SqlStr As String
        Dim sqlConnection1 As New SqlConnection(ConnString)
        Dim cmd As New SqlCommand
        Dim Total As Double

        Try
            sqlConnection1.Open()
            cmd.Connection = sqlConnection1
            cmd.CommandType = CommandType.Text

            'OJO StoreId = -1 permite que es traiga lo pagado a la linea
            'sin tener en cuenta la tienda
            'en casos em que la linea se haya dividido entre varias tiendas, se traeria el
            'monto total pagado para esa linea (todas las tiendas)
            'que son los casos que se usan

            SqlStr = "  SELECT SUM(Amount) FROM tblInvoicePaymentsAndInvoicedPOLines "
            SqlStr = SqlStr & " WHERE POInvoiceId = " & POInvoiceId.ToString
            SqlStr = SqlStr & " AND POInvoiceLineId = " & POInvoiceLineId.ToString
            SqlStr = SqlStr & " AND OrderLinePaymentId IN ("
            SqlStr = SqlStr & "     SELECT OrderLinePaymentId FROM tblInvoicePaymentsAndOrderLines "
            SqlStr = SqlStr & "     WHERE OrderLineId = " & OrderLineId.ToString
            ' Only exactly -1 removes the store filter; any other negative value is still added as
            ' a condition. GetSaleOrderLineTotalPaid instead drops the filter for every negative
            ' StoreId.
            If StoreId <> -1 Then
                SqlStr = SqlStr & " AND StoreId = " & StoreId.ToString
            End If
            SqlStr = SqlStr & " ) "
            cmd.CommandText = SqlStr

            Total = cmd.ExecuteScalar
            Return Total

        Catch ex As Exception

        Finally
            sqlConnection1.Close()
            cmd.Dispose()
            sqlConnection1.Dispose()
        End Try

    End Function


    ''' <summary>
    ''' Totals the payment amounts recorded against an order line, optionally for one store. ISNULL
    ''' turns an empty set into 0, so an unpaid line returns 0, and exceptions are rethrown to the
    ''' caller.
    ''' </summary>
    Public Function GetSaleOrderLineTotalPaid(ByVal OrderLineId As Integer, ByVal StoreId As Integer) As Double
        Dim SqlStr As String
        Dim sqlConnection1 As New SqlConnection(ConnString)
        Dim cmd As New SqlCommand
        Dim Total As Double

        Try
            sqlConnection1.Open()
            cmd.Connection = sqlConnection1
            cmd.CommandType = CommandType.Text

            SqlStr = "SELECT ISNULL(SUM(Amount), 0) FROM tblInvoicePaymentsAndOrderLines WHERE OrderLineId = " & OrderLineId.ToString
            ' Any negative StoreId means all stores. For example, StoreId -2 sums the rows of
            ' every store.
            If StoreId >= 0 Then
                SqlStr = SqlStr & " AND StoreId = " & StoreId.ToString
            End If
            cmd.CommandText = SqlStr

            Total = cmd.ExecuteScalar
            Return Total

        Catch ex As Exception
            Throw
        Finally
            sqlConnection1.Close()
            cmd.Dispose()
            sqlConnection1.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Parses a comma-separated id list and returns the matching tblOrders rows built by
    ''' LoadSaleOrder. For example, "3, 7,12" queries ids 3, 7 and 12, while "3,x" makes the whole
    ''' result Nothing. A query failure also yields Nothing rather than a partial list.
    ''' </summary>
    Public Function GetSaleOrders(ByVal OrderIds As String) As List(Of JalriNo.BusinessEntities.SaleOrder)

        Dim sqlConnection1 As New SqlConnection(ConnString)
        Dim cmd As New SqlCommand
        Dim reader As SqlDataReader
        Dim saleOrder As JalriNo.BusinessEntities.SaleOrder
        Dim items As List(Of JalriNo.BusinessEntities.SaleOrder) = New List(Of JalriNo.BusinessEntities.SaleOrder)
        Dim SQlStr As String
        Dim orderIdList As New List(Of String)
        Dim validIds As Boolean = True
        Dim orderIdValue As Integer

        ' Trimming lets spaces around commas pass, and each token is re-emitted through
        ' Integer.ToString, so only parsed integers reach the IN list.
        For Each orderIdText As String In OrderIds.Split(","c)
            If Integer.TryParse(orderIdText.Trim, orderIdValue) Then
                orderIdList.Add(orderIdValue.ToString)
            Else
                validIds = False
            End If
        Next

        SQlStr = "SELECT * FROM tblOrders "
        SQlStr = SQlStr & " WHERE OrderId IN (" & String.Join(",", orderIdList) & ")"

        sqlConnection1.Open()
        cmd.Connection = sqlConnection1
        cmd.CommandText = SQlStr

        Try
            ' The connection is already open at this point, so it is opened even when an id was
            ' rejected.
            If validIds Then
                reader = cmd.ExecuteReader
                Do While reader.Read
                    ' Orders are added in the reader's row order, which the query leaves
                    ' unspecified since it has no ORDER BY.
                    saleOrder = LoadSaleOrder(reader, "")
                    items.Add(saleOrder)
                Loop
            Else
                items = Nothing
            End If
        Catch ex As Exception
            items = Nothing
        Finally
            If reader IsNot Nothing Then
                If reader.IsClosed = False Then
                    reader.Close()
                    reader.Dispose()
                End If
            End If
            sqlConnection1.Close()
            sqlConnection1.Dispose()
            cmd.Dispose()
        End Try

        Return items
    End Function

    ''' <summary>
    ''' Finds the order created from RelatedOrderId by the given sender company. It returns -1 when
    ''' no row matches and the first row's OrderId when several do.
    ''' </summary>
    Public Function GetOrderByRelatedOrderId(ByVal RelatedOrderId As Integer, ByVal SentByCompanyId As Integer) As Integer
        Dim OrderId As Integer = -1
        Dim obj As Object
        Dim sqlConnection1 As New SqlConnection(ConnString)
        Dim cmd As New SqlCommand
        Dim SQlStr As String
        'Comparar la compañia tambien, ya que puede ser venta directa
        SQlStr = "SELECT OrderId FROM tblOrders WHERE RelatedOrderId = " & RelatedOrderId.ToString
        SQlStr = SQlStr & " AND SentByCompanyId = " & SentByCompanyId.ToString
        Try
        sqlConnection1.Open()
        cmd.Connection = sqlConnection1
        cmd.CommandText = SQlStr

        cmd.CommandText = SQlStr
        obj = cmd.ExecuteScalar

        If obj IsNot Nothing Then

            ' The Object scalar is converted implicitly to Integer.
            OrderId = obj
        End If

        Finally
        sqlConnection1.Close()
        cmd.Dispose()
        sqlConnection1.Dispose()
        End Try

        Return OrderId
    End Function

    ''' <summary>
    ''' This overload ignores the company and only considers orders that have neither a
    ''' DateTransferred nor a SentBy value, returning -1 when none matches.
    ''' </summary>
    Public Function GetOrderByRelatedOrderId(ByVal RelatedOrderId As Integer) As Integer
        Dim OrderId As Integer = -1
        Dim obj As Object
        Dim sqlConnection1 As New SqlConnection(ConnString)
        Dim cmd As New SqlCommand
        Dim SQlStr As String
        SQlStr = "SELECT OrderId FROM tblOrders WHERE DateTransferred IS NULL AND SentBy IS NULL AND " & _
        " RelatedOrderId = " & RelatedOrderId.ToString
        Try
        sqlConnection1.Open()
        cmd.Connection = sqlConnection1
        cmd.CommandText = SQlStr

        cmd.CommandText = SQlStr
        obj = cmd.ExecuteScalar

        If obj IsNot Nothing Then

            OrderId = obj
        End If

        Finally
        sqlConnection1.Close()
        cmd.Dispose()
        sqlConnection1.Dispose()
        End Try

        Return OrderId
    End Function

    ''' <summary>
    ''' Reads the IsMultiStoreOrder flag of one order, keeping the default False when the order id
    ''' has no row.
    ''' </summary>
    Public Function GetIsMultiStoreOrder(ByVal OrderId As Integer) As Boolean
        Dim isMultiStore As Boolean = False
        Dim obj As Object
        Dim sqlConnection1 As New SqlConnection(ConnString)
        Dim cmd As New SqlCommand
        Dim SQlStr As String
        SQlStr = "SELECT IsMultiStoreOrder FROM tblOrders WHERE " & _
        " OrderId = " & OrderId.ToString
        Try
        sqlConnection1.Open()
        cmd.Connection = sqlConnection1
        cmd.CommandText = SQlStr

        cmd.CommandText = SQlStr
        obj = cmd.ExecuteScalar

        If obj IsNot Nothing Then

            isMultiStore = obj
        End If

        Finally
        sqlConnection1.Close()
        cmd.Dispose()
        sqlConnection1.Dispose()
        End Try

        Return isMultiStore
    End Function

End Class
