' Reads month-end closing records from tblAccountingMonthEndClosing and maps each row into a
' ThinAccountingMonthEndClosing through one shared private loader; the file also has row loaders
' for invoices and invoice lines. Each public query builds its own connection and command, opens
' the connection, reads inside a Try, and closes the reader, connection and command in Finally. If
' reading fails, the exception is swallowed and the method returns Nothing, so callers must check
' for Nothing. Every loader expects the reader to already be positioned on a row and reads columns
' by name with the Cast helper.
Imports System.Data.SqlClient
Imports JalriNo.Accounting.BusinessEntities
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Products.BusinessEntities
Imports JalriNo.Common.DataAccess

Partial Public Class DBManagerAccounting
    Inherits DBManagerCommon
    Public Function GetThinAccountingMonthsEndClosing(ByVal Year As String, Optional ByVal Month As String = "") As List(Of ThinAccountingMonthEndClosing)
        Dim lstThinAccountingMonthEndClosing As New List(Of ThinAccountingMonthEndClosing)

        Dim DataReader As SqlDataReader = Nothing
        Dim Connection As New SqlConnection(ConnString)
        Dim Command As New SqlCommand

        Dim YearParameters As New List(Of String)
        For Each YearValue As String In Year.Split(","c)
            ' The suffix is the list count taken before the add, so names run 0, 1, 2 and never
            ' collide; the value is bound under that same name so the SQL text built later
            ' matches.
            YearParameters.Add("@Year" & YearParameters.Count.ToString)
            Command.Parameters.AddWithValue(YearParameters(YearParameters.Count - 1), YearValue.Trim)
        Next

        Dim MonthParameters As New List(Of String)
        ' The same Month <> "" test guards the IN clause at 31, so the clause only appears when
        ' month parameters exist; an empty IN() would not be valid SQL.
        If Month <> "" Then
            For Each MonthValue As String In Month.Split(","c)
                MonthParameters.Add("@Month" & MonthParameters.Count.ToString)
                Command.Parameters.AddWithValue(MonthParameters(MonthParameters.Count - 1), MonthValue.Trim)
            Next
        End If

        ' Only parameter names are concatenated into the text; the trimmed values go in as string
        ' parameters, and SQL Server converts them to the column type when comparing.
        Dim StrSQL As String = "SELECT * FROM tblAccountingMonthEndClosing " & _
                                " WHERE Year IN(" & String.Join(",", YearParameters) & ")" & _
                                        IIf(Month <> "", " And Month IN(" & String.Join(",", MonthParameters) & ")", "")
        ' Opening happens before the Try, so a connection failure is thrown to the caller instead
        ' of producing Nothing.
        Connection.Open()
        Command.Connection = Connection
        Command.CommandText = StrSQL

        Try

            DataReader = Command.ExecuteReader()

            While DataReader.Read
                lstThinAccountingMonthEndClosing.Add(LoadThinAccountingMonthEndClosing(DataReader))
            End While

        Catch ex As Exception

            ' Nothing tells the caller the read failed, which is distinct from an empty list
            ' meaning no closings were found.
            lstThinAccountingMonthEndClosing = Nothing

        Finally
            ' Close and Dispose run only for a reader that was created and is still open.
            If DataReader IsNot Nothing Then
                If Not DataReader.IsClosed Then
                    DataReader.Close()
                    DataReader.Dispose()
                End If
            End If
            Connection.Close()
            Connection.Dispose()
            Command.Dispose()

        End Try


        Return lstThinAccountingMonthEndClosing
    End Function
    ''' <summary>
    ''' Looks up one closing by year and month. Integers are concatenated straight into the text,
    ''' for example Year 2024 and Month 3 give "WHERE Year =2024  And Month =3". When no row
    ''' matches, the new default object from the Dim line is returned rather than Nothing; Nothing
    ''' comes back only when the read fails.
    ''' </summary>
    Public Function GetThinAccountingMonthEndClosing(ByVal Year As Integer, ByVal Month As Integer) As ThinAccountingMonthEndClosing

        Dim objThinAccountingMonthEndClosing As New ThinAccountingMonthEndClosing

        Dim DataReader As SqlDataReader = Nothing
        Dim Connection As New SqlConnection(ConnString)
        Dim Command As New SqlCommand

        Connection.Open()
        Command.Connection = Connection

        Try
            Command.CommandText = "SELECT * FROM tblAccountingMonthEndClosing " & _
                                    " WHERE Year =" & Year.ToString & " " & _
                                    " And Month =" & Month.ToString

            DataReader = Command.ExecuteReader()

            ' Only the first row is read; any further rows with the same year and month are
            ' ignored.
            If DataReader.Read Then
                objThinAccountingMonthEndClosing = LoadThinAccountingMonthEndClosing(DataReader)
            End If

        Catch ex As Exception

            objThinAccountingMonthEndClosing = Nothing

        Finally
            If DataReader IsNot Nothing Then
                If Not DataReader.IsClosed Then
                    DataReader.Close()
                    DataReader.Dispose()
                End If
            End If
            Connection.Close()
            Connection.Dispose()
            Command.Dispose()

        End Try

        Return objThinAccountingMonthEndClosing
    End Function

    ''' <summary>
    ''' Maps the current invoice row. Columns guarded with a DBNull check keep the object's defaults
    ''' when null; unguarded columns are assumed to hold values.
    ''' </summary>
    Private Function LoadThinInvoice(ByVal DataReader As IDataReader) As ThinInvoice
        Dim objThinInvoice As New ThinInvoice
        Dim DBMGCustomer As New JalriNo.DataAccess.DBManagerCustomers(ConnString)

        ' ID = InvioceID in VB6
        objThinInvoice.Id = Cast(DataReader.Item("Invoice"), TypeCode.Int32)
        objThinInvoice.Invoice = objThinInvoice.Id
        objThinInvoice.InvoiceTypeId = Cast(DataReader.Item("InvoiceTypeId"), TypeCode.Int32)
        If DataReader.Item("Orderid") IsNot DBNull.Value Then objThinInvoice.OrderId = Cast(DataReader.Item("OrderId"), TypeCode.Int32)
        ' The customer is fetched through a separate lookup for each row, so loading N invoices
        ' makes N customer calls.
        objThinInvoice.Customer = DBMGCustomer.GetThinCustomer(DataReader.Item("CustomerId"))

        If DataReader.Item("PONumber") IsNot DBNull.Value Then objThinInvoice.PONumber = Cast(DataReader.Item("PONumber"), TypeCode.String)
        objThinInvoice.DueDate = Cast(DataReader.Item("DueDate"), TypeCode.DateTime)
        objThinInvoice.TotalAmount = Cast(DataReader.Item("TotalAmount"), TypeCode.Single)
        objThinInvoice.TotalPaid = Cast(DataReader.Item("TotalPaid"), TypeCode.Single)

        If DataReader.Item("Comments") IsNot DBNull.Value Then objThinInvoice.Comments = Cast(DataReader.Item("Comments"), TypeCode.String)
        If DataReader.Item("CreatedBy") IsNot DBNull.Value Then objThinInvoice.CreatedBy = Cast(DataReader.Item("CreatedBy"), TypeCode.String)

        objThinInvoice.EdiStatus = Cast(DataReader.Item("EdiStatus"), TypeCode.Int32)
        If DataReader.Item("StoreOrderId") IsNot DBNull.Value Then objThinInvoice.StoreOrderId = Cast(DataReader.Item("StoreOrderId"), TypeCode.Int32)

        objThinInvoice.ShipToId = Cast(DataReader.Item("ShipToId"), TypeCode.Int32)
        objThinInvoice.TotalCredit = Cast(DataReader.Item("TotalCredit"), TypeCode.String)
        objThinInvoice.TotalDiscount = Cast(DataReader.Item("TotalDiscount"), TypeCode.Single)


        If DataReader.Item("InvoiceIntegrationNumber") IsNot DBNull.Value Then objThinInvoice.InvoiceIntegrationNumber = Cast(DataReader.Item("InvoiceIntegrationNumber"), TypeCode.String)

        If DataReader.Item("DateInvoiced") IsNot DBNull.Value Then objThinInvoice.DateInvoiced = Cast(DataReader.Item("DateInvoiced"), TypeCode.DateTime)
        If DataReader.Item("InvoicedBy") IsNot DBNull.Value Then objThinInvoice.InvoiceBy = Cast(DataReader.Item("InvoicedBy"), TypeCode.String)

        If DataReader.Item("OrderShipmentId") IsNot DBNull.Value Then objThinInvoice.OrderShipmentId = Cast(DataReader.Item("OrderShipmentId"), TypeCode.String)

        Return objThinInvoice
    End Function
    ''' <summary>
    ''' Maps the current invoice line row. ProductCode comes from the Code column, and null
    ''' OrderLineId, TotalCost, Boxes and StoreOrderId leave their defaults.
    ''' </summary>
    Private Function LoadInvoiceLine(ByVal DataReader As IDataReader) As InvoiceLine
        Dim objThinInvoiceLine As New InvoiceLine
        Dim DBMGProduct As New JalriNo.Products.DataAccess.DBManagerProducts(ConnString)

        objThinInvoiceLine.Id = Cast(DataReader.Item("InvoiceLineId"), TypeCode.Int32)
        objThinInvoiceLine.InvoiceTypeId = Cast(DataReader.Item("InvoiceTypeId"), TypeCode.Int32)
        objThinInvoiceLine.Invoice = Cast(DataReader.Item("Invoice"), TypeCode.Int32)

        If DataReader.Item("OrderLineId") IsNot DBNull.Value Then objThinInvoiceLine.OrderLineId = Cast(DataReader.Item("OrderLineId"), TypeCode.Int32)
        objThinInvoiceLine.ExchangeRate = Cast(DataReader.Item("ExchangeRate"), TypeCode.Decimal)

        objThinInvoiceLine.CurrencyCode = Cast(DataReader.Item("CurrencyCode"), TypeCode.String)
        objThinInvoiceLine.ProductCode = Cast(DataReader.Item("Code"), TypeCode.String)
        objThinInvoiceLine.Name = Cast(DataReader.Item("Name"), TypeCode.String)
        objThinInvoiceLine.UnitOfMeasureCode = Cast(DataReader.Item("UnitOfMeasureCode"), TypeCode.String)

        objThinInvoiceLine.Units = Cast(DataReader.Item("Units"), TypeCode.Decimal)
        objThinInvoiceLine.UnitsCost = Cast(DataReader.Item("UnitsCost"), TypeCode.Decimal)
        If DataReader.Item("TotalCost") IsNot DBNull.Value Then objThinInvoiceLine.TotalCost = Cast(DataReader.Item("TotalCost"), TypeCode.Decimal)
        If DataReader.Item("Boxes") IsNot DBNull.Value Then objThinInvoiceLine.Boxes = Cast(DataReader.Item("Boxes"), TypeCode.Decimal)
        If DataReader.Item("StoreOrderId") IsNot DBNull.Value Then objThinInvoiceLine.StoreOrderId = Cast(DataReader.Item("StoreOrderId"), TypeCode.Int32)

        Return objThinInvoiceLine
    End Function

    ''' <summary>
    ''' Shared by both month-end closing queries, so a column rename in tblAccountingMonthEndClosing
    ''' has to be reflected here for both.
    ''' </summary>
    Private Function LoadThinAccountingMonthEndClosing(ByVal DataReader As IDataReader) As ThinAccountingMonthEndClosing
        Dim objThinAccountingMonthEndClosing As New ThinAccountingMonthEndClosing

        objThinAccountingMonthEndClosing.Id = Cast(DataReader.Item("AccountingMonthEndClosingId"), TypeCode.Int32)
        objThinAccountingMonthEndClosing.Year = Cast(DataReader.Item("Year"), TypeCode.Int32)
        objThinAccountingMonthEndClosing.Month = Cast(DataReader.Item("Month"), TypeCode.Int32)
        objThinAccountingMonthEndClosing.Balance = Cast(DataReader.Item("Balance"), TypeCode.Decimal)

        objThinAccountingMonthEndClosing.DateClosed = Cast(DataReader.Item("DateClosed"), TypeCode.DateTime)
        objThinAccountingMonthEndClosing.ClosedBy = Cast(DataReader.Item("ClosedBy"), TypeCode.String)

        ' The five figures from here down pass a third True argument to Cast, unlike the identity
        ' and closing fields above.
        objThinAccountingMonthEndClosing.Sales = Cast(DataReader.Item("Sales"), TypeCode.Decimal, True)
        objThinAccountingMonthEndClosing.OperationalCost = Cast(DataReader.Item("OperationalCost"), TypeCode.Decimal, True)
        objThinAccountingMonthEndClosing.Shrink = Cast(DataReader.Item("Shrink"), TypeCode.Decimal, True)
        objThinAccountingMonthEndClosing.ShrinkPercentage = Cast(DataReader.Item("ShrinkPercentage"), TypeCode.Decimal, True)
        ' The ThirdPartyPurchases property is filled from the ThirdPartyPurchasesPercentage
        ' column, not from a column named ThirdPartyPurchases.
        objThinAccountingMonthEndClosing.ThirdPartyPurchases = Cast(DataReader.Item("ThirdPartyPurchasesPercentage"), TypeCode.Decimal, True)

        Return objThinAccountingMonthEndClosing
    End Function

End Class
