' Builds accounts payable records in memory from product and hardgood purchase orders, and reads
' stored payables, their lines and invoices from SQL Server tables. A stored payable is read in a
' chain: GetAccountsPayable finds the header row, LoadAccountsPayable maps it and calls
' GetAccountPayableLines, and that method maps each row through LoadAccountPayableLine. Each of
' these reads opens and disposes its own connection. GetAccountPayablesPendingForTransfer and
' UpdateAccountPayableStatus share the Status column, where 0 marks a payable as pending.
' GetInvoice calls GetThinInvoice first; both can run on a caller's command so that they share its
' connection.
Imports System.Data.SqlClient
Imports JalriNo.BusinessEntities
Imports JalriNo.Common.DataAccess
Imports JalriNo.Accounting.BusinessEntities
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Enums
Imports JalriNo.DataAccess.Datasets
Imports JalriNo.DataAccess

Partial Public Class DBManagerAccounting
    Inherits DBManagerCommon


#Region "Accounts Payable"

    ''' <summary>
    ''' Maps a product purchase order onto a new payable with one line per order line. The payable's
    ''' total and box count are summed from those lines. Nothing is written to the database here,
    ''' and the ByRef order is only read.
    ''' </summary>
    Public Function FillAccountPayableFromProductPurchaseOrder(ByRef ProductPurchaseOrder As ProductPurchaseOrder, ByVal CreatedBy As String) As AccountPayable
        Dim AccountPayable As New AccountPayable
        Dim AccountPayableLines As AccountPayableLines

        ' Both the payable and each line's AccountPayableId start at -1 because this method
        ' assigns no real key.
        AccountPayable.Id = -1
        AccountPayable.POId = ProductPurchaseOrder.POId
        AccountPayable.POType = ProductPurchaseOrder.POType
        AccountPayable.VendorId = ProductPurchaseOrder.VendorId
        AccountPayable.DueDate = ProductPurchaseOrder.DueDate

        ' Both accumulators start at zero, so an order with no lines gives AmountToPay 0 and
        ' BoxesReceived 0.
        Dim TotalCost As Decimal
        Dim RecdBoxes As Integer


        For Each ProductPurchaseOrderLine In ProductPurchaseOrder.Lines
            AccountPayableLines = New AccountPayableLines
            AccountPayableLines.Id = -1
            AccountPayableLines.AccountPayableId = -1
            AccountPayableLines.POLineId = ProductPurchaseOrderLine.Id
            AccountPayableLines.POType = ProductPurchaseOrder.POType
            AccountPayableLines.ExchangeRate = ProductPurchaseOrderLine.ExchangeRate
            ' Currency and unit of measure are fixed for every product line. Only the exchange
            ' rate comes from the order line.
            AccountPayableLines.CurrencyCode = "USD"
            AccountPayableLines.Boxes = ProductPurchaseOrderLine.Boxes
            RecdBoxes += AccountPayableLines.Boxes
            ' The line cost is Pack × CostPerUnit × Boxes, which equals Units × UnitCost below.
            ' For example, Pack 10, CostPerUnit 2.5 and Boxes 4 add 100 to TotalCost.
            TotalCost += CDec((ProductPurchaseOrderLine.Pack) * ProductPurchaseOrderLine.CostPerUnit * ProductPurchaseOrderLine.Boxes)
            ' Joins the product type code and the product id with a dash, so type code "X" and
            ' product 57 give "X-57".
            AccountPayableLines.Code = String.Concat(ProductPurchaseOrderLine.Product.ProductType.Code.ToString, "-", ProductPurchaseOrderLine.Product.Id.ToString)
            AccountPayableLines.Name = ProductPurchaseOrderLine.Product.Name
            AccountPayableLines.UnitOfMeasureCode = "BU"
            AccountPayableLines.AccountingAccountTypeId = AccountingAccountTypes.CostOfGoodsSold
            ' Units counts individual pieces rather than boxes. With Pack 10 and Boxes 4 this
            ' gives 40.
            AccountPayableLines.Units = CType((ProductPurchaseOrderLine.Pack * ProductPurchaseOrderLine.Boxes), Decimal)
            AccountPayableLines.UnitCost = CType(ProductPurchaseOrderLine.CostPerUnit, Decimal)

            ' BusinessType is set only inside the loop, so it stays unset when the order has no
            ' lines.
            AccountPayable.BusinessType = "Vendor"

            AccountPayable.Lines.Add(AccountPayableLines)
        Next

        AccountPayable.BoxesReceived = RecdBoxes
        ' The Decimal total is converted to Double, because AmountToPay is stored as Double.
        AccountPayable.AmountToPay = CDbl(TotalCost)
        AccountPayable.CreatedBy = CreatedBy
        ' Both dates are set to today's date with no time part, so a new payable is received and
        ' closed on the same day.
        AccountPayable.DateReceived = Now.Date
        AccountPayable.DateClosed = Now.Date

        Return AccountPayable

    End Function

    ''' <summary>
    ''' Does the same mapping as the product version for hardgood orders. Here the line code is a
    ''' plain "-", the unit is "CA", and lines are booked to the HardGoods account type instead of
    ''' CostOfGoodsSold.
    ''' </summary>
    Public Function FillAccountPayableFromHardgoodPurchaseOrder(ByRef HardgoodPurchaseOrder As HardgoodPurchaseOrder, ByVal CreatedBy As String) As AccountPayable
        Dim AccountPayable As New AccountPayable
        Dim AccountPayableLines As AccountPayableLines

        AccountPayable.Id = -1
        AccountPayable.POId = HardgoodPurchaseOrder.Id
        AccountPayable.POType = HardgoodPurchaseOrder.POType
        AccountPayable.VendorId = HardgoodPurchaseOrder.VendorId
        AccountPayable.DueDate = HardgoodPurchaseOrder.DueDate

        Dim TotalCost As Decimal
        Dim RecdBoxes As Integer

        For Each HardgoodPurchaseOrderLine In HardgoodPurchaseOrder.Lines
            AccountPayableLines = New AccountPayableLines
            AccountPayableLines.Id = -1
            AccountPayableLines.AccountPayableId = -1
            AccountPayableLines.POLineId = HardgoodPurchaseOrderLine.Id
            AccountPayableLines.POType = HardgoodPurchaseOrder.POType
            AccountPayableLines.ExchangeRate = HardgoodPurchaseOrderLine.ExchangeRate
            AccountPayableLines.CurrencyCode = "USD"
            AccountPayableLines.Boxes = HardgoodPurchaseOrderLine.Boxes
            RecdBoxes += AccountPayableLines.Boxes
            ' The hardgood line cost is Pack × CostPerUnit, matching Units × UnitCost below. Pack
            ' 12 and CostPerUnit 3 add 36, and Boxes does not enter the total.
            TotalCost += CDec((HardgoodPurchaseOrderLine.Pack) * HardgoodPurchaseOrderLine.CostPerUnit)
            AccountPayableLines.Code = "-"
            AccountPayableLines.Name = HardgoodPurchaseOrderLine.Hardgood.Name
            AccountPayableLines.UnitOfMeasureCode = "CA"
            AccountPayableLines.AccountingAccountTypeId = AccountingAccountTypes.HardGoods
            AccountPayableLines.Units = HardgoodPurchaseOrderLine.Pack
            AccountPayableLines.UnitCost = HardgoodPurchaseOrderLine.CostPerUnit

            AccountPayable.BusinessType = "Vendor"

            AccountPayable.Lines.Add(AccountPayableLines)
        Next
        AccountPayable.BoxesReceived = RecdBoxes
        AccountPayable.AmountToPay = CDbl(TotalCost)
        AccountPayable.CreatedBy = CreatedBy
        AccountPayable.DateReceived = Now.Date
        AccountPayable.DateClosed = Now.Date

        Return AccountPayable

    End Function

    ''' <summary>
    ''' Returns Nothing when no row has the given id. Otherwise it returns the mapped header with
    ''' its lines already loaded.
    ''' </summary>
    Public Function GetAccountsPayable(ByVal AccountPayableId As Integer) As AccountPayable
        Dim oConnection As New SqlConnection(ConnString)
        Dim oCommand As New SqlCommand
        Dim DataReader As SqlDataReader = Nothing
        Dim oAccountsPayable As AccountPayable = Nothing
        oConnection.Open()
        oCommand.Connection = oConnection
        ' The id is an Integer, so only digits are placed into the SQL text.
        oCommand.CommandText = "SELECT * FROM tblAccountsPayables WHERE AccountPayableId = " + AccountPayableId.ToString
        Try
            DataReader = oCommand.ExecuteReader()
            ' Only the first row is read; AccountPayableId is expected to match at most one row.
            If DataReader.Read Then
                ' LoadAccountsPayable is declared to return ThinAccountPayable but builds a full
                ' AccountPayable, so this cast back succeeds.
                oAccountsPayable = CType(LoadAccountsPayable(DataReader), AccountPayable)
            End If
        Catch ex As Exception
            Throw ex
        Finally
            ' The reader is closed before its connection. This Finally block runs on success, on
            ' failure and when no row matched.
            If DataReader IsNot Nothing AndAlso (Not DataReader.IsClosed) Then
                DataReader.Close()
                DataReader.Dispose()
            End If
            oConnection.Close()
            oConnection.Dispose()
            oCommand.Dispose()
        End Try
        Return oAccountsPayable
    End Function

    ''' <summary>
    ''' Maps the current reader row onto an AccountPayable and converts every column through the
    ''' inherited Cast helper. The reader must already be on a row.
    ''' </summary>
    Protected Function LoadAccountsPayable(ByVal DataReader As IDataReader) As ThinAccountPayable
        Dim AccountPayable As New AccountPayable

        AccountPayable.Id = CType(Cast(DataReader("AccountPayableId"), TypeCode.Int32, False), Integer)
        AccountPayable.POId = CType(Cast(DataReader("POId"), TypeCode.Int32, False), Integer)
        AccountPayable.POType = CType(Cast(DataReader("POType"), TypeCode.Int32, False), Integer)
        AccountPayable.VendorId = CType(Cast(DataReader("VendorId"), TypeCode.Int32, False), Integer)
        AccountPayable.Reference = CType(Cast(DataReader("Reference"), TypeCode.String, False), String)
        AccountPayable.DueDate = CType(Cast(DataReader("DueDate"), TypeCode.DateTime, False), DateTime)
        AccountPayable.DateReceived = CType(Cast(DataReader("DateReceived"), TypeCode.DateTime, False), DateTime)
        AccountPayable.DateClosed = CType(Cast(DataReader("DateClosed"), TypeCode.DateTime, False), DateTime)
        AccountPayable.BoxesReceived = CType(Cast(DataReader("BoxesReceived"), TypeCode.Int32, False), Integer)
        AccountPayable.AmountToPay = CType(Cast(DataReader("AmountToPay"), TypeCode.Double, False), Double)
        AccountPayable.TotalPaid = CType(Cast(DataReader("TotalPaid"), TypeCode.Double, False), Double)
        AccountPayable.Balance = CType(Cast(DataReader("Balance"), TypeCode.Double, False), Double)
        AccountPayable.Comments = CType(Cast(DataReader("Comments"), TypeCode.String, False), String)
        AccountPayable.CreatedBy = CType(Cast(DataReader("CreatedBy"), TypeCode.String, False), String)
        AccountPayable.CreationDate = CType(Cast(DataReader("DateCreated"), TypeCode.DateTime, False), DateTime)
        AccountPayable.ModifiedBy = CType(Cast(DataReader("ModifiedBy"), TypeCode.String, False), String)
        AccountPayable.DateModified = CType(Cast(DataReader("DateModified"), TypeCode.DateTime, False), DateTime)
        AccountPayable.Invoice = CType(Cast(DataReader("Invoice"), TypeCode.String, False), String)
        AccountPayable.BusinessType = CType(Cast(DataReader("BusinessType"), TypeCode.String, False), String)
        ' Loading the lines opens a second connection while this reader is still open on the
        ' first, so the header and line reads do not compete for one connection.
        AccountPayable.Lines = GetAccountPayableLines(AccountPayable.Id, AccountPayable.POType)

        Return AccountPayable
    End Function

    ''' <summary>
    ''' Returns every line of one payable as a new list, which is empty when the payable has no
    ''' lines. The SQL is chosen by PO type.
    ''' </summary>
    Public Function GetAccountPayableLines(ByVal AccountPayableId As Integer, ByVal POTypeId As Integer) As List(Of AccountPayableLines)
        Dim oConnection As New SqlConnection(ConnString)
        Dim oCommand As New SqlCommand
        Dim DataReader As SqlDataReader = Nothing
        Dim sSQL As String = Nothing
        Dim AccountPayableLine As AccountPayableLines
        Dim AccountPayableLines As New List(Of AccountPayableLines)
        ' The integer is turned into its text form and then converted to the enum. A value that
        ' matches no named member falls through to Case Else.
        Dim POType As POTypes = CType(POTypeId.ToString, POTypes)

        Select Case POType
            Case POTypes.Flowers
                ' For flower payables, each line also gets a PurchaseOrderId column from a
                ' correlated subquery on the order lines table. The subquery must return at most
                ' one row per POLineId, or the query fails.
                sSQL = "SELECT tblAccountPayableLines.*, PurchaseOrderId = " + _
                "(SELECT FlowerOrderId AS PurchaseOrderId FROM tblFlowerOrderLines WHERE tblFlowerOrderLines.POLineId = tblAccountPayableLines.POLineId) "
                sSQL += "FROM tblAccountPayableLines " + _
                "WHERE tblAccountPayableLines.AccountPayableId = " + AccountPayableId.ToString
            Case POTypes.Products
                ' Products and hardgoods use the same query shape as flowers but look up their own
                ' order lines table.
                sSQL = "SELECT tblAccountPayableLines.*, PurchaseOrderId = " + _
                "(SELECT FlowerOrderId AS PurchaseOrderId FROM tblProductOrderLines WHERE tblProductOrderLines.POLineId = tblAccountPayableLines.POLineId) "
                sSQL += " FROM tblAccountPayableLines " + _
                "WHERE tblAccountPayableLines.AccountPayableId = " + AccountPayableId.ToString
            Case POTypes.Hardgoods
                sSQL = "SELECT tblAccountPayableLines.*, PurchaseOrderId = " + _
                "(SELECT FlowerOrderId AS PurchaseOrderId FROM tblHardgoodOrderLines WHERE tblHardgoodOrderLines.POLineId = tblAccountPayableLines.POLineId) "
                sSQL += " FROM tblAccountPayableLines " + _
                "WHERE tblAccountPayableLines.AccountPayableId = " + AccountPayableId.ToString
            Case Else
                ' Freight and other payables have no order lines table to take a PurchaseOrderId
                ' from, so only their own lines are read.
                sSQL = "SELECT * FROM tblAccountPayableLines WHERE AccountPayableId = @AccountPayableId"
                oCommand.Parameters.AddWithValue("@AccountPayableId", AccountPayableId)
        End Select

        ' The connection opens only after the SQL and any parameter are ready, and Case Else is
        ' the only branch that adds a parameter.
        oConnection.Open()
        oCommand.Connection = oConnection
        oCommand.CommandText = sSQL
        Try
            DataReader = oCommand.ExecuteReader()
            ' Each row becomes a new entry, so the list keeps the order in which the server
            ' returned the rows.
            While DataReader.Read
                AccountPayableLine = New AccountPayableLines
                AccountPayableLine = CType(LoadAccountPayableLine(DataReader), AccountPayableLines)
                AccountPayableLines.Add(AccountPayableLine)
            End While
        Catch ex As Exception
            ' Any failure is passed to the caller. LoadAccountsPayable stores a successful
            ' result directly in Lines.
            Throw
        Finally
            If DataReader IsNot Nothing AndAlso (Not DataReader.IsClosed) Then
                DataReader.Close()
                DataReader.Dispose()
            End If
            oConnection.Close()
            oConnection.Dispose()
            oCommand.Dispose()
        End Try
        Return AccountPayableLines
    End Function

    ''' <summary>
    ''' Maps one line row. The reader must be on a row that has all the columns named here; the
    ''' extra PurchaseOrderId column from the typed queries is not needed.
    ''' </summary>
    Protected Function LoadAccountPayableLine(ByVal DataReader As IDataReader) As AccountPayableLines
        Dim AccountPayableLine As New AccountPayableLines
        Dim DBManagerProcurement As New DBManagerProcurement(ConnString)
        AccountPayableLine.Id = CType(Cast(DataReader("AccountPayableLineId"), TypeCode.Int32, False), Integer)
        AccountPayableLine.AccountPayableId = CType(Cast(DataReader("AccountPayableId"), TypeCode.Int32, False), Integer)
        AccountPayableLine.POLineId = CType(Cast(DataReader("POLineId"), TypeCode.Int32, False), Integer)
        AccountPayableLine.POType = CType(Cast(DataReader("POType"), TypeCode.Int32, False), Integer)
        AccountPayableLine.ExchangeRate = CType(Cast(DataReader("ExchangeRate"), TypeCode.Decimal, False), Decimal)
        AccountPayableLine.ReferenceCost = CType(Cast(DataReader("ReferenceCost"), TypeCode.Decimal, False), Decimal)
        AccountPayableLine.ReturnedUnits = CType(Cast(DataReader("ReturnedUnits"), TypeCode.Int32, False), Integer)
        AccountPayableLine.CurrencyCode = CType(Cast(DataReader("CurrencyCode"), TypeCode.String, False), String)
        AccountPayableLine.Code = CType(Cast(DataReader("Code"), TypeCode.String, False), String)
        AccountPayableLine.Name = CType(Cast(DataReader("Name"), TypeCode.String, False), String)
        AccountPayableLine.UnitOfMeasureCode = CType(Cast(DataReader("UnitOfMeasureCode"), TypeCode.String, False), String)
        AccountPayableLine.Units = CType(Cast(DataReader("Units"), TypeCode.Decimal, False), Decimal)
        AccountPayableLine.UnitCost = CType(Cast(DataReader("UnitCost"), TypeCode.Decimal, False), Decimal)
        ' TotalCost is read as stored. It is not recomputed from Units and UnitCost.
        AccountPayableLine.TotalCost = CType(Cast(DataReader("TotalCost"), TypeCode.Decimal, False), Decimal)
        AccountPayableLine.Boxes = CType(Cast(DataReader("Boxes"), TypeCode.Int32, False), Integer)
        AccountPayableLine.AccountingAccountTypeId = CType(Cast(DataReader("AccountingAccountTypeId"), TypeCode.Int32, False), Integer)
        Return AccountPayableLine
    End Function

    ''' <summary>
    ''' Collects the ids of payables whose Status is 0 by way of the inherited GetDataTable. The
    ''' query has no ORDER BY, so the order of ids is not fixed, and no matches give an empty list.
    ''' </summary>
    Public Function GetAccountPayablesPendingForTransfer() As List(Of Integer)
        Dim AccountPayableId As Integer
        Dim AccountPayablesId As New List(Of Integer)
        Dim DataRow As DataRow
        Dim dtAccountsPayable As DataTable
        Dim sSQL As String
        sSQL = "SELECT * FROM tblAccountsPayables WHERE Status = 0"
        dtAccountsPayable = GetDataTable(sSQL)
        If dtAccountsPayable.Rows.Count > 0 Then
            For Each DataRow In dtAccountsPayable.Rows
                ' Only the id column is kept, so callers load each full payable afterwards with
                ' GetAccountsPayable.
                AccountPayableId = CType(DataRow("AccountPayableId"), Integer)
                AccountPayablesId.Add(AccountPayableId)
            Next
        End If
        Return AccountPayablesId
    End Function

    ''' <summary>
    ''' Writes any integer into Status. Setting it back to 0 puts the payable into the pending list
    ''' again, and an unknown id updates no rows without raising an error.
    ''' </summary>
    Public Sub UpdateAccountPayableStatus(ByVal AccountPayableId As Integer, ByVal Status As Integer)
        Dim oConnection As New SqlConnection(ConnString)
        Dim oCommand As New SqlCommand
        oConnection.Open()
        oCommand.Connection = oConnection
        oCommand.CommandType = CommandType.Text
        Try
            oCommand.CommandText = " UPDATE tblAccountsPayables SET Status = " + Status.ToString + " WHERE AccountPayableId = " + AccountPayableId.ToString
            oCommand.ExecuteNonQuery()
        Catch ex As Exception
            Throw ex
        Finally
            oConnection.Close()
            oCommand.Dispose()
            oConnection.Dispose()
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' No return type is declared, so the result is typed as Object; callers cast it to
    ''' ThinInvoice. When a command is supplied, its connection is used and left open, and its
    ''' CommandText is overwritten.
    ''' </summary>
    Public Function GetThinInvoice(ByVal InvoiceType As Integer, ByVal InvoiceId As Integer, Optional ByVal Command As SqlCommand = Nothing)
        Dim oThinInvoice As New ThinInvoice
        Dim Connection As SqlConnection = Nothing
        Dim oCommand As SqlCommand
        Dim DataReader As SqlDataReader
        Dim sSQL As String

        ' A caller's command must already have an open connection, because this branch does not
        ' open one.
        If Command IsNot Nothing Then
            oCommand = Command
        Else
            oCommand = New SqlCommand
            Connection = New SqlConnection(ConnString)
            Connection.Open()
            oCommand.Connection = Connection
        End If
        DataReader = Nothing
        sSQL = " SELECT *  FROM tblInvoices  WHERE InvoiceTypeId= " + InvoiceType.ToString + "  AND  Invoice = " + InvoiceId.ToString
        oCommand.CommandText = sSQL
        Try
            DataReader = oCommand.ExecuteReader()
            ' Only the first matching row is used. With no match the result is Nothing, and
            ' GetInvoice tests for that.
            If DataReader.Read Then
                oThinInvoice = CType(LoadThinInvoice(DataReader), ThinInvoice)
            Else
                oThinInvoice = Nothing
            End If
        Finally
            ' The reader is closed here even on a borrowed connection, because that connection
            ' cannot run the caller's next reader while this one stays open.
            If DataReader IsNot Nothing AndAlso (Not DataReader.IsClosed) Then
                DataReader.Close()
                DataReader.Dispose()
            End If
            ' Only objects created by this method are disposed. A caller's command and connection
            ' are left as they were.
            If Command Is Nothing Then
                Connection.Close()
                Connection.Dispose()
                oCommand.Dispose()
            End If
        End Try
        Return oThinInvoice
    End Function

    ''' <summary>
    ''' Returns a new, empty Invoice rather than Nothing when no header row matches. Callers cannot
    ''' tell a missing invoice by testing for Nothing.
    ''' </summary>
    Public Function GetInvoice(ByVal InvoiceType As Integer, ByVal InvoiceId As Integer, Optional ByVal Command As SqlCommand = Nothing) As Invoice
        Dim oInvoice As New Invoice
        Dim InvoiceLines As New List(Of InvoiceLine)
        Dim oThinInvoice As New ThinInvoice
        oThinInvoice = GetThinInvoice(InvoiceType, InvoiceId, Command)
        If oThinInvoice IsNot Nothing Then
            ' StoreOrderId takes precedence over OrderId. The order id that is not used is passed
            ' as -1, and both are -1 when neither is set.
            If oThinInvoice.StoreOrderId IsNot Nothing Then
                InvoiceLines = GetInvoiceLines(InvoiceType, InvoiceId, -1, oThinInvoice.StoreOrderId, Command)
            ElseIf oThinInvoice.OrderId IsNot Nothing Then
                InvoiceLines = GetInvoiceLines(InvoiceType, InvoiceId, oThinInvoice.OrderId, -1, Command)
            Else
                InvoiceLines = GetInvoiceLines(InvoiceType, InvoiceId, -1, -1, Command)
            End If
            ' The header fields are copied after the lines are fetched, and the lines list is then
            ' assigned over whatever Lines the copy left behind.
            DBManagerCommon.FillFromThinObject(oThinInvoice, oInvoice)
            oInvoice.Lines = InvoiceLines
        End If
        Return oInvoice
    End Function

End Class
