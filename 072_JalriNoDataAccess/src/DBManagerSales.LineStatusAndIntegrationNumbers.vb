' Records order change-log rows, sets approval or rejection status on sale order lines, and looks
' up order totals, produced box quantities and invoice or order numbers. SaveStatusOrderLines
' opens one connection and transaction and passes a single SqlCommand to the status checks, the
' update helpers and the change-log insert, so every write in a batch commits or rolls back
' together. Helpers that take a Command ByRef overwrite its text and parameters and rely on the
' caller for the connection, the transaction and disposal. Lookups without a Command either open
' their own connection or go through the base class's GetDataTable and ExecuteScalar.
' SaveLegalizedOrder sets instance fields before handing off to SaveOrder.
Imports JalriNo.Common.DataAccess
Imports System.Data.SqlClient
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.General.DataAccess
Imports JalriNo.Hardgoods.DataAccess
Imports JalriNo.Flowers.DataAccess
Imports JalriNo.General.BusinessEntities
Imports JalriNo.Hardgoods.BusinessEntities
Imports JalriNo.Flowers.BusinessEntities
Imports JalriNo.BusinessEntities
Imports JalriNo.Supplychain.DataAccess
Imports JalriNo.Supplychain.BusinessEntities
Imports JalriNo.Companies.DataAccess
Imports JalriNo.Companies.BusinessEntities
Imports JalriNo.Products.DataAccess
Imports JalriNo.Products.BusinessEntities
Imports JalriNo.Enums.SalesProgram
Imports JalriNo.Enums.GeneralProcedureType
Imports JalriNo.Enums.Language
Imports JalriNo.Enums.GeneralProcedure
Imports JalriNo.Enums
Imports JalriNo.Integration.Core
Imports GalviNor.Core.Win.DataAccess
Imports JalriNo.Enums.TagType
Imports LZStringCSharp
Imports System.Text.RegularExpressions
Imports JalriNo.Enums.AddressType
Imports System.IO.File
Imports JalriNo.Tools

Partial Public Class DBManagerSales
    Inherits JalriNo.Common.DataAccess.DBManagerCommon

    ''' <summary>
    ''' Writes one log row per entry of OrderIds, pairing each with the OrderLineIds element at the
    ''' same index, so OrderLineIds must be at least as long as OrderIds; otherwise indexing throws
    ''' and every row already inserted is rolled back. All rows share the same ChangedBy, FieldName,
    ''' values and product. Example: OrderIds {10, 10} with OrderLineIds {5, -1} gives one row with
    ''' LineId 5 and one with a NULL LineId.
    ''' </summary>
    Public Sub InsertOrderChanges(OrderIds As List(Of Integer), ChangedBy As String, FieldName As String, OldValue As String, NewValue As String, ProductId As String, OrderLineIds As List(Of Integer))
        Dim Conn As New SqlConnection(ConnString)
        Dim Command As New SqlCommand
        Dim Transaction As SqlTransaction
        Dim Success As Boolean

        Try
            Conn.Open()
            Transaction = Conn.BeginTransaction
            Command.Connection = Conn
            Command.Transaction = Transaction

            ' Position counter that keeps OrderLineIds in step with the For Each over OrderIds.
            Dim i As Integer = 0
            For Each OrderId As Integer In OrderIds
                Dim OrderLineId As Integer = OrderLineIds(i)
                Command.CommandText = "INSERT INTO tblOrdersAndChanges (OrderId, ChangedBy, FieldName, OldValue, NewValue, Product,LineId, LogDate) " +
                    "VALUES (@OrderId, @ChangedBy, @FieldName, @OldValue, @NewValue, @Product, @LineId, GETDATE())"
                ' The same command is reused on each pass. Without clearing, a second set of
                ' parameters with the same names would be added and the insert would fail.
                Command.Parameters.Clear()
                Command.Parameters.AddWithValue("@OrderId", OrderId)
                Command.Parameters.AddWithValue("@ChangedBy", DbValue(ChangedBy))
                Command.Parameters.AddWithValue("@FieldName", DbValue(FieldName))
                Command.Parameters.AddWithValue("@OldValue", DbValue(OldValue))
                Command.Parameters.AddWithValue("@NewValue", DbValue(NewValue))
                Command.Parameters.AddWithValue("@Product", DbValue(ProductId))
                ' -1 means the change is not tied to a line and is stored as NULL. CObj gives both
                ' branches of If the type Object so an Integer and DBNull can be mixed.
                Command.Parameters.AddWithValue("@LineId", If(OrderLineId <> -1, CObj(OrderLineId), DBNull.Value))
                Command.ExecuteNonQuery()
                i += 1
            Next
            Command.Parameters.Clear()
            ' The commit comes only after every insert, so a failure partway leaves no partial
            ' log.
            Transaction.Commit()
            Success = True
        Catch ex As Exception
            Success = False
            ' Transaction is still Nothing if Open or BeginTransaction failed, so rollback is
            ' attempted only when a transaction exists.
            If Transaction IsNot Nothing Then Transaction.Rollback()
            Throw ex
        Finally
            Conn.Close()
            Conn.Dispose()
            Command.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Action must be exactly "Approved" or "Rejected". Any other value runs no statements and
    ''' commits an empty transaction. For each line the current status is read inside the same
    ''' transaction. If any line is already approved or rejected, an exception rolls back the whole
    ''' batch, including farm order lines saved earlier in it.
    ''' </summary>
    Public Sub SaveStatusOrderLines(Action As String, SaleOrderLines As List(Of SaleOrderLine), Optional FarmOrderLines As List(Of FarmOrderLine) = Nothing)
        Dim Conn As New SqlConnection(ConnString)
        Dim Command As New SqlCommand
        Dim Transaction As SqlTransaction
        Dim oDBManagerProcurement As New DBManagerProcurement(ConnString)
        Dim SaleOrderId As Integer
        Dim boxes As String
        Dim OrderLineIsApproved As Boolean = False
        Dim OrderLineIsRejected As Boolean = False

        Try
            Conn.Open()
            Transaction = Conn.BeginTransaction
            Command.Connection = Conn
            Command.Transaction = Transaction

            If Action = "Approved" Then
                ' The procurement manager gets this same command, so the farm order lines join
                ' this transaction and are undone if a later sale line fails its status check.
                FarmOrderLines = oDBManagerProcurement.SaveFarmOrderLines(FarmOrderLines, Command)

                'Guardando las Ordenes de Venta
                For Each SaleOrderLine As SaleOrderLine In SaleOrderLines
                    OrderLineIsApproved = False
                    SaleOrderId = SaleOrderLine.OrderId
                    ' Both status checks run through the shared command. The update and log
                    ' helpers that follow set their own CommandText and parameters again.
                    OrderLineIsApproved = SaleOrderLineIsApproved(SaleOrderId, SaleOrderLine.Id, Command)
                    OrderLineIsRejected = SaleOrderLineIsRejected(SaleOrderId, SaleOrderLine.Id, Command)
                    If Not OrderLineIsApproved And Not OrderLineIsRejected Then
                        ApprovedSaleOrderLine(SaleOrderId, SaleOrderLine.Id, SaleOrderLine.ApprovedBy, SaleOrderLine.DateApproved, Command)
                        ' Logs the approval in the same transaction, with an empty old value and
                        ' the approver as the new value.
                        InsertOrderChange(SaleOrderId, SaleOrderLine.ApprovedBy, "OrderLineApproved", "", SaleOrderLine.ApprovedBy.ToString, "", SaleOrderLine.Id, -1, Command)
                    Else
                        Throw New Exception("Error. Unable to approve order lines, some lines already have a defined status")
                    End If
                Next

            ElseIf Action = "Rejected" Then
                For Each SaleOrderLine As SaleOrderLine In SaleOrderLines
                    OrderLineIsRejected = False
                    SaleOrderId = SaleOrderLine.OrderId
                    ' The box count is captured as text before the in-memory line is zeroed, so
                    ' the log keeps the previous quantity. The object belongs to the caller's
                    ' list, so the caller also sees Boxes = 0.
                    boxes = SaleOrderLine.Boxes.ToString
                    SaleOrderLine.Boxes = 0
                    OrderLineIsApproved = SaleOrderLineIsApproved(SaleOrderId, SaleOrderLine.Id, Command)
                    OrderLineIsRejected = SaleOrderLineIsRejected(SaleOrderId, SaleOrderLine.Id, Command)
                    If Not OrderLineIsApproved And Not OrderLineIsRejected Then
                        RejectedSaleOrderLine(SaleOrderId, SaleOrderLine.Id, SaleOrderLine.RejectComments, SaleOrderLine.RejectedBy, SaleOrderLine.DateRejected, Command)
                        ' Old and new box counts go into the log. For example, a line with 12
                        ' boxes logs OldValue "12" and NewValue "0".
                        InsertOrderChange(SaleOrderId, SaleOrderLine.RejectedBy, "OrderLineRejected", boxes, "0", "", SaleOrderLine.Id, -1, Command)
                    Else
                        Throw New Exception("Error. Unable to reject order lines, some lines already have a defined status.")
                    End If
                Next
            End If

            ' Reached only when every line in the chosen branch passed its status check.
            Transaction.Commit()

        Catch ex As Exception
            If Transaction IsNot Nothing Then Transaction.Rollback()
            Throw ex
        Finally
            Conn.Close()
            Conn.Dispose()
            Command.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Zeroes the line's boxes, stores the rejection details and clears the approval fields, so the
    ''' row never holds both an approval and a rejection. The command must already be bound to an
    ''' open connection, and to the caller's transaction if one exists. Matching on both OrderId and
    ''' LineId leaves a LineId that belongs to another order untouched.
    ''' </summary>
    Public Sub RejectedSaleOrderLine(SaleOrderId As Integer, SaleOrderLineId As Integer, RejectComments As String, RejectedBy As String, DateRejected As Date, ByRef Command As SqlCommand)
        Dim SQLCommand As String = ""

        Try
            SQLCommand = "UPDATE tblOrderLines SET "
            SQLCommand = SQLCommand + "Boxes = 0,"
            SQLCommand = SQLCommand + "RejectComments = @RejectComments,"
            SQLCommand = SQLCommand + "ApprovedBy = NULL,"
            SQLCommand = SQLCommand + "DateApproved = NULL,"
            SQLCommand = SQLCommand + "RejectedBy = @RejectedBy,"
            SQLCommand = SQLCommand + "DateRejected = @DateRejected"
            SQLCommand = SQLCommand + " WHERE OrderId = @OrderId"
            SQLCommand = SQLCommand + " AND LineId = @LineId"
            Command.CommandText = SQLCommand
            Command.Parameters.Clear()
            Command.Parameters.AddWithValue("@RejectComments", DbValue(RejectComments))
            Command.Parameters.AddWithValue("@RejectedBy", DbValue(RejectedBy))
            Command.Parameters.AddWithValue("@DateRejected", DateRejected)
            Command.Parameters.AddWithValue("@OrderId", SaleOrderId)
            Command.Parameters.AddWithValue("@LineId", SaleOrderLineId)

            Command.ExecuteNonQuery()
            ' Clearing afterwards leaves the shared command without parameters for whichever
            ' statement the caller runs next.
            Command.Parameters.Clear()
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Mirror of RejectedSaleOrderLine: sets the approver and date and clears the rejection fields.
    ''' Boxes and RejectComments are left as they are. The same connection and transaction rules
    ''' apply.
    ''' </summary>
    Public Sub ApprovedSaleOrderLine(SaleOrderId As Integer, SaleOrderLineId As Integer, ApprovedBy As String, DateApproved As Date, ByRef Command As SqlCommand)
        Dim SQLCommand As String = ""

        Try
            SQLCommand = "UPDATE tblOrderLines SET "
            SQLCommand = SQLCommand + "ApprovedBy = @ApprovedBy,"
            SQLCommand = SQLCommand + "DateApproved = @DateApproved,"
            SQLCommand = SQLCommand + "RejectedBy = NULL,"
            SQLCommand = SQLCommand + "DateRejected = NULL "
            SQLCommand = SQLCommand + " WHERE OrderId = @OrderId"
            SQLCommand = SQLCommand + " AND LineId = @LineId"

            Command.CommandText = SQLCommand
            Command.Parameters.Clear()
            Command.Parameters.AddWithValue("@ApprovedBy", DbValue(ApprovedBy))
            Command.Parameters.AddWithValue("@DateApproved", DateApproved)
            Command.Parameters.AddWithValue("@OrderId", SaleOrderId)
            Command.Parameters.AddWithValue("@LineId", SaleOrderLineId)

            Command.ExecuteNonQuery()
            Command.Parameters.Clear()
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Turns Nothing into DBNull so AddWithValue sends SQL NULL. A parameter whose value is Nothing
    ''' would be treated as not supplied. Empty strings pass through unchanged.
    ''' </summary>
    Private Shared Function DbValue(value As Object) As Object
        Return If(value Is Nothing, DBNull.Value, value)
    End Function

    ''' <summary>
    ''' Returns one item per line of the order that has production work order lines: Id is the
    ''' LineId, Name is the ProductCode and Value is the summed BoxesToProduce. For example, a line
    ''' with work order rows of 4 and 6 boxes gives Value 10. The inner join drops lines that have
    ''' no work orders, so each grouped row counts at least one row.
    ''' </summary>
    Public Function CheckSaleOrderLinesProducedQuantities(SaleOrderId As Integer) As List(Of ItemList)
        Dim SQLCommand As String = ""
        Dim LinesProduced As DataTable
        Dim boxesToProduce As DataRow()
        Dim listLinesProduced As New List(Of ItemList)

        Try
            SQLCommand = "SELECT tblOrderLines.LineId, tblOrderLines.ProductCode, tblOrderLines.Boxes, SUM(tblProductionWorkOrderLines.BoxesToProduce) AS TotalBoxesToProduce, COUNT(*) AS linesToProduce "
            SQLCommand = SQLCommand + "FROM tblProductionWorkOrderLines INNER JOIN tblOrderLines ON tblProductionWorkOrderLines.OrderLineId = tblOrderLines.LineId "
            SQLCommand = SQLCommand + "WHERE(tblOrderLines.OrderId = " + FormatSQLString(SaleOrderId) + ") "
            SQLCommand = SQLCommand + "GROUP BY tblOrderLines.LineId, tblOrderLines.ProductCode, tblOrderLines.Boxes "

            LinesProduced = MyBase.GetDataTable(SQLCommand)

            ' A Nothing table from the base query yields an empty list instead of an error.
            If LinesProduced IsNot Nothing Then
                For Each row As DataRow In LinesProduced.Rows
                    If CDbl(row("linesToProduce").ToString) > 0 Then
                        Dim lineToProduce As New ItemList
                        lineToProduce.Id = Cast(row("LineId"), TypeCode.Int32, False)
                        lineToProduce.Name = Cast(row("ProductCode"), TypeCode.String, False)
                        lineToProduce.Value = Cast(row("TotalBoxesToProduce"), TypeCode.Decimal, False)
                        listLinesProduced.Add(lineToProduce)
                    End If
                Next
            End If

        Catch ex As Exception
            Throw ex
        End Try

        Return listLinesProduced
    End Function

    ''' <summary>
    ''' Sums the Amount of every line of the order, counting NULL amounts as 0. The base
    ''' ExecuteScalar result is converted to Decimal on assignment.
    ''' </summary>
    Public Function GetOrderTotalAmount(OrderId As Integer) As Decimal
        Dim SQLCommand As String = " SELECT SUM(ISNULL(Amount,0)) FROM tblOrderLines WHERE OrderId = " + OrderId.ToString
        GetOrderTotalAmount = MyBase.ExecuteScalar(SQLCommand)
    End Function

    ''' <summary>
    ''' Runs on the caller's command, so inside a transaction it sees that transaction's uncommitted
    ''' line amounts. The command's CommandText is replaced.
    ''' </summary>
    Public Function GetOrderTotalAmount(OrderId As Integer, ByRef Command As SqlCommand) As Decimal
        Dim SQLCommand As String = " SELECT SUM(ISNULL(Amount,0)) FROM tblOrderLines WHERE OrderId = " + OrderId.ToString

        Command.CommandText = SQLCommand
        ' The cast from the scalar happens inside the Try. An order with no lines (SUM returns
        ' NULL) yields 0, and query errors propagate to the caller.
        Try
            Dim result As Object = Command.ExecuteScalar
            If result Is Nothing OrElse result Is DBNull.Value Then
                GetOrderTotalAmount = 0
            Else
                GetOrderTotalAmount = CDec(result)
            End If
        Catch ex As Exception
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Looks up the integration number of the invoice with InvoiceTypeId 0. It returns Nothing when
    ''' no row matches or the column is NULL, and trims padding otherwise. If several rows match,
    ''' ExecuteScalar takes the first column of the first row.
    ''' </summary>
    Public Function GetInvoiceIntegrationNumber(InvoiceNumber As Integer) As String
        Dim SQLCommand As String = " SELECT InvoiceIntegrationNumber FROM tblInvoices WHERE Invoice = " + InvoiceNumber.ToString + " AND InvoiceTypeId = 0"

        Dim result As Object = MyBase.ExecuteScalar(SQLCommand)
        If result Is Nothing Then
            Return Nothing
        ElseIf result Is DBNull.Value Then
            Return Nothing
        Else
            Return CType(result, String).Trim
        End If

    End Function

    ''' <summary>
    ''' Returns the Invoice column from qryInvoices for a PO number and account number, both trimmed
    ''' before comparison, so neither argument may be Nothing. It returns Nothing when there is no
    ''' match or the value is NULL.
    ''' </summary>
    Public Function GetInvoiceIntegrationNumber(customerAccountNumber As String, poNumber As String, OrdeType As OrderType) As String
        Dim Conn As New SqlConnection(ConnString)
        Dim Command As New SqlCommand
        Dim Transaction As SqlTransaction

        Try
            Conn.Open()
            ' The connection is used for a single read and is given no transaction.
            Command.Connection = Conn

            Dim SQLCommand As String = " SELECT Invoice  FROM qryInvoices  WHERE PONumber = @PONumber AND AccountNumber = @AccountNumber"
            Command.CommandText = SQLCommand
            Command.Parameters.AddWithValue("@PONumber", poNumber.Trim)
            Command.Parameters.AddWithValue("@AccountNumber", customerAccountNumber.Trim)
            ' When several invoices share the PO and account, only the first row's value is
            ' returned.
            Dim result As Object = Command.ExecuteScalar
            If result Is Nothing Then
                Return Nothing
            ElseIf result Is DBNull.Value Then
                Return Nothing
            Else
                Return CType(result, String).Trim
            End If

        Catch ex As Exception
            Throw ex
        Finally
            Conn.Close()
            Conn.Dispose()
            Command.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Same lookup as the invoice version above, but it returns the OrderId column, converted to a
    ''' trimmed string, or Nothing when there is no match or the value is NULL.
    ''' </summary>
    Public Function GetOrderIntegrationNumber(customerAccountNumber As String, poNumber As String, OrdeType As OrderType) As String
        Dim Conn As New SqlConnection(ConnString)
        Dim Command As New SqlCommand
        Dim Transaction As SqlTransaction

        Try
            Conn.Open()
            Command.Connection = Conn

            Dim SQLCommand As String = " SELECT OrderId  FROM qryInvoices  WHERE PONumber = @PONumber AND AccountNumber = @AccountNumber"
            Command.CommandText = SQLCommand
            Command.Parameters.AddWithValue("@PONumber", poNumber.Trim)
            Command.Parameters.AddWithValue("@AccountNumber", customerAccountNumber.Trim)
            Dim result As Object = Command.ExecuteScalar
            If result Is Nothing Then
                Return Nothing
            ElseIf result Is DBNull.Value Then
                Return Nothing
            Else
                Return CType(result, String).Trim
            End If

        Catch ex As Exception
            Throw ex
        Finally
            Conn.Close()
            Conn.Dispose()
            Command.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Loads the order line with the given LineId through LoadSaleOrderLine. When no row matches,
    ''' the loop never runs and the function returns Nothing. When several rows come back, the last
    ''' one read wins.
    ''' </summary>
    Public Function GetSaleOrderLine(LineId As Integer) As SaleOrderLine
        Dim Conn As New SqlConnection(ConnString)
        Dim Command As New SqlCommand
        Dim SQLCommand As String

        SQLCommand = "SELECT * FROM tblOrderLines "
        SQLCommand = SQLCommand + " WHERE LineId = " + LineId.ToString
        SQLCommand = SQLCommand + " ORDER BY LineId ASC "

        Conn.Open()
        Command.Connection = Conn
        Command.CommandText = SQLCommand
        Dim Reader As SqlDataReader

        Try
            Reader = Command.ExecuteReader

            Do While Reader.Read
                ' The fresh instance is replaced at once by the object LoadSaleOrderLine returns.
                GetSaleOrderLine = New SaleOrderLine
                GetSaleOrderLine = LoadSaleOrderLine(Reader)

            Loop

        Catch ex As Exception
            ' Query and mapping errors propagate to the caller. A failure to open the
            ' connection is not caught and propagates.
            Throw ex
        Finally
            ' Reader is still Nothing if ExecuteReader threw, hence the check before closing it.
            If Reader IsNot Nothing AndAlso Not Reader.IsClosed Then
                Reader.Close()
                Reader.Dispose()
            End If

            Conn.Close()
            Conn.Dispose()
            Command.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Marks this manager as saving a legalized order and stores the bulk flower consecutive on the
    ''' instance, then forwards every argument to SaveOrder, adding an empty string as the last one.
    ''' The two fields are not reset here, so they stay set on this instance after the call.
    ''' OrderId, OrderNumber and dtProducts are passed ByRef, so any values SaveOrder assigns reach
    ''' the caller.
    ''' </summary>
    Public Function SaveLegalizedOrder(ByRef OrderId As Integer, ByRef OrderNumber As Integer, CompanyId As Integer, _
                               CustomerId As Integer, CarrierId As Integer, DueDate As String, WeekId As Integer, _
                               PONumber As String, CutoffTime As String, SaleTypeId As Integer, Comments As String, _
                               CreatedBy As String, SalesPerson As String, Released As Boolean, SalesProgram As SalesProgram, _
                               SaveInitialBoxesProjected As Boolean, ByRef dtProducts As DataTable, FinalCustomerId As String, _
                               InvoiceId As Integer, CustomerVendorAccountNumberId As String, _
                               OrderAdjustments As List(Of OrderAdjustment), CustomerCode As String, _
                               Optional AutoCompleteOpenMarketOrders As Boolean = False, _
                               Optional SaleOrderRelationshipMode As Integer? = Nothing, Optional NumberOfInvoices As Integer? = Nothing, _
                               Optional bulkFlowerConsecutive As Integer = 0) As Boolean
        Dim saved As Boolean = False
        isLegalizedOrder = True
        Me.bulkFlowerConsecutive = bulkFlowerConsecutive

        saved = SaveOrder(OrderId, OrderNumber, CompanyId, CustomerId, CarrierId, DueDate, WeekId, PONumber, CutoffTime, SaleTypeId, Comments, CreatedBy, SalesPerson, Released, SalesProgram, SaveInitialBoxesProjected, dtProducts, FinalCustomerId, InvoiceId, CustomerVendorAccountNumberId, OrderAdjustments, CustomerCode, AutoCompleteOpenMarketOrders, SaleOrderRelationshipMode, NumberOfInvoices, "")

        ' The result is exactly what SaveOrder returned.
        Return saved
    End Function

End Class
