Imports System.Data
Imports System.Data.SqlClient
Imports JalriNo.BusinessEntities
Imports JalriNo.Companies.BusinessEntities
Imports JalriNo.Flowers.BusinessEntities
Imports JalriNo.Hardgoods.BusinessEntities
Imports JalriNo.Common.DataAccess
Imports JalriNo.Common.DataAccess.DBManagerCommon
Imports JalriNo.General.BusinessEntities
Imports GalviNor.Core
Imports JalriNo.SupplyChain.BusinessEntities
Imports JalriNo.Enums
Imports JalriNo.Companies.DataAccess
Imports JalriNo.General.DataAccess
Imports JalriNo.Tools
Imports JalriNo.Products.DataAccess
Imports JalriNo.Hardgoods.DataAccess
Imports JalriNo.Integration.Core
Imports JalriNo.Products.BusinessEntities
Imports JalriNo.SupplyChain.DataAccess
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Infra.ServiceBus
Imports GalviNor.Core.Win.DataAccess
Imports JalriNo.Flowers.DataAccess
Imports GalviNorAzure.CrossCutting

Partial Public Class DBManagerSales
    Inherits DBManagerCommon


#Region "StandingSaleOrderLine"
    ''' <summary>
    ''' Writes one standing order line and stores the new row's identity in
    ''' SaleStandingOrderLine.Id, so that the caller can then attach the line's days and products to
    ''' it. Every value is put into the SQL text through FormatSQLString. The order of the values
    ''' must match the column list exactly.
    ''' </summary>
    Private Sub InsertSaleStandingOrderLine(ByVal SaleStandingOrderLine As SaleStandingOrderLine, Optional ByRef contextCommand As SqlCommand = Nothing)

        Dim strSQL As String
        Dim cmd As SqlCommand

        ' When the caller passes contextCommand, the INSERT runs on the caller's connection and
        ' transaction, so it commits or rolls back together with the rest of the order. Without
        ' one, a new connection is opened just for this call.
        If contextCommand IsNot Nothing Then
            cmd = contextCommand
        Else
            cmd = New SqlCommand
            cmd.Connection = New SqlConnection(ConnString)
            cmd.Connection.Open()
        End If

        strSQL = "INSERT INTO tblSaleStandingOrderLines (SaleStandingOrderId, ProductId, RecipeId, IsCombo, BoxCode, Pack, PackUnit, Price, " &
                 "Stems, Boxes, CustomerId, CostUnit, UPCNumber, SlotNumber, RetailPrice, PullDate, Reference, VendorId, SequenceNumber)"

        strSQL = strSQL & " VALUES (" & SaleStandingOrderLine.SaleStandingOrderId.ToString
        ' The ProductId column takes Product.ProductType.Id, and the RecipeId column takes
        ' Product.Id. Both Product and its ProductType must be set, or this line throws.
        strSQL = strSQL & "," & FormatSQLString(SaleStandingOrderLine.Product.ProductType.Id)
        strSQL = strSQL & "," & FormatSQLString(SaleStandingOrderLine.Product.Id)
        strSQL = strSQL & "," & FormatSQLString(SaleStandingOrderLine.Product.IsCombo)
        strSQL = strSQL & "," & FormatSQLString(SaleStandingOrderLine.BoxCode)
        strSQL = strSQL & "," & FormatSQLString(SaleStandingOrderLine.Pack)
        strSQL = strSQL & "," & FormatSQLString(SaleStandingOrderLine.PackUnit)
        strSQL = strSQL & "," & FormatSQLString(SaleStandingOrderLine.Price)
        strSQL = strSQL & "," & FormatSQLString(SaleStandingOrderLine.Stems)
        ' Boxes is written as 0 at first. UpDateSaleStandingOrderLineBoxes fills in the real total
        ' once the line's day rows exist.
        strSQL = strSQL & ",0"
        ' A CustomerId of -1 means no customer and is stored as NULL.
        If Not SaleStandingOrderLine.CustomerId = -1 Then
            strSQL = strSQL & "," & FormatSQLString(SaleStandingOrderLine.CustomerId)
        Else
            strSQL = strSQL & ",NULL"
        End If
        strSQL = strSQL & "," & FormatSQLString(SaleStandingOrderLine.CostUnit)
        strSQL = strSQL & "," & FormatSQLString(SaleStandingOrderLine.UPC)
        strSQL = strSQL & "," & FormatSQLString(SaleStandingOrderLine.Slot)
        strSQL = strSQL & "," & FormatSQLString(SaleStandingOrderLine.RetailPrice)
        strSQL = strSQL & "," & FormatSQLString(SaleStandingOrderLine.PullDate)
        strSQL = strSQL & "," & FormatSQLString(SaleStandingOrderLine.Reference)
        strSQL = strSQL & "," & FormatSQLString(SaleStandingOrderLine.VendorId)
        strSQL = strSQL & "," & FormatSQLString(SaleStandingOrderLine.SequenceNumber)

        strSQL = strSQL & ")"

        cmd.CommandText = strSQL
        cmd.ExecuteNonQuery()

        ' @@IDENTITY gives the last identity value made on this connection in any scope. For that
        ' reason it runs on the same command, straight after the INSERT and before any other
        ' statement.
        cmd.CommandText = "SELECT  @@IDENTITY"
        SaleStandingOrderLine.Id = cmd.ExecuteScalar

    End Sub
    ''' <summary>
    ''' Inserts one weekday row for a line. The caller must first set StandingOrderLineId to the
    ''' line's Id. All three values are integers and are written straight into the SQL text.
    ''' </summary>
    Private Sub InsertSaleStandingOrderLineAndDay(ByVal StandingOrderLineDay As PurchaseStandingOrderLineDay, Optional ByRef contextCommand As SqlCommand = Nothing)

        Dim strSQL As String
        Dim cmd As SqlCommand

        If contextCommand IsNot Nothing Then
            cmd = contextCommand
        Else
            cmd = New SqlCommand
            cmd.Connection = New SqlConnection(ConnString)
            cmd.Connection.Open()
        End If


        strSQL = "INSERT INTO tblSaleStandingOrderLinesAndDays (SaleStandingOrderLineId, [DayOfWeek], Boxes) VALUES(" & StandingOrderLineDay.StandingOrderLineId.ToString & "," & StandingOrderLineDay.DayOfWeek.ToString & "," & StandingOrderLineDay.Boxes.ToString & ")"

        cmd.CommandText = strSQL
        cmd.ExecuteNonQuery()

    End Sub
    ''' <summary>
    ''' Sets the line's Boxes to the sum of Boxes over its day rows. For example, days with 3 and 2
    ''' boxes give 5. It must run after those day rows are inserted or updated on the same command,
    ''' so that it sees them inside the transaction. A line with no day rows gets NULL from SUM.
    ''' </summary>
    Private Sub UpDateSaleStandingOrderLineBoxes(ByVal SaleStandingOrderLine As SaleStandingOrderLine, Optional ByRef contextCommand As SqlCommand = Nothing)
        Dim strSQL As String
        Dim cmd As SqlCommand

        If contextCommand IsNot Nothing Then
            cmd = contextCommand
        Else
            cmd = New SqlCommand
            cmd.Connection = New SqlConnection(ConnString)
            cmd.Connection.Open()
        End If

        ' Update the Sale Standing Order Line Boxes
        strSQL = "UPDATE tblSaleStandingOrderLines SET Boxes =  " & _
                    "(SELECT SUM(Boxes) FROM tblSaleStandingOrderLinesAndDays " & _
                    "WHERE SaleStandingOrderLineId = " & SaleStandingOrderLine.Id.ToString & ")" & _
                    " WHERE SaleStandingOrderLineId = " & SaleStandingOrderLine.Id.ToString
        cmd.CommandText = strSQL
        cmd.ExecuteNonQuery()
    End Sub
    ''' <summary>
    ''' Inserts one extra product for a line using parameters. Empty strings and a ComboId of -1 are
    ''' stored as NULL. DateCreated comes from the server's GETDATE rather than from the entity.
    ''' </summary>
    Private Sub InsertSaleStandingOrderLineProduct(ByVal SaleStandingOrderLineProduct As SaleStandingOrderLineProduct, Optional ByRef contextCommand As SqlCommand = Nothing)

        Dim strSQL As String
        Dim cmd As SqlCommand

        If contextCommand IsNot Nothing Then
            cmd = contextCommand
        Else
            cmd = New SqlCommand
            cmd.Connection = New SqlConnection(ConnString)
            cmd.Connection.Open()
        End If

        strSQL = "INSERT INTO tblSaleStandingOrderLinesProducts ([SaleStandingOrderLineId],[RecipeId],[ComboId],[Quantity],[UpcName],[UpcNumber],[PullDate],[RetailPrice],[SlotNumber],"
        strSQL = strSQL & "[Comments],[DateCreated],[SequenceNumber],[AlternativeUPCName])"
        strSQL = strSQL & " VALUES(@SaleStandingOrderLineId,@RecipeId,@ComboId,"
        strSQL = strSQL & "@Quantity,@UpcName,@UpcNumber,"
        strSQL = strSQL & "@PullDate,@RetailPrice,"
        strSQL = strSQL & "@SlotNumber,@Comments,"
        strSQL = strSQL & "GETDATE(),@SequenceNumber,@AlternativeUPCName)"

        ' The shared command may still hold parameters from an earlier call, so they are cleared
        ' before the new ones are added. The Finally block clears them again, so the next
        ' plain-text statement on the same command does not carry them along.
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@SaleStandingOrderLineId", SaleStandingOrderLineProduct.SaleStandingOrderLineId)
        cmd.Parameters.AddWithValue("@RecipeId", SaleStandingOrderLineProduct.RecipeId)
        cmd.Parameters.AddWithValue("@ComboId", IIf(SaleStandingOrderLineProduct.ComboId = -1, DBNull.Value, SaleStandingOrderLineProduct.ComboId))
        cmd.Parameters.AddWithValue("@Quantity", SaleStandingOrderLineProduct.Quantity)
        cmd.Parameters.AddWithValue("@UpcName", IIf(SaleStandingOrderLineProduct.UpcName = "", DBNull.Value, SaleStandingOrderLineProduct.UpcName))
        cmd.Parameters.AddWithValue("@UpcNumber", IIf(SaleStandingOrderLineProduct.UpcNumber = "", DBNull.Value, SaleStandingOrderLineProduct.UpcNumber))
        cmd.Parameters.AddWithValue("@PullDate", IIf(SaleStandingOrderLineProduct.PullDate = "", DBNull.Value, SaleStandingOrderLineProduct.PullDate))
        cmd.Parameters.AddWithValue("@RetailPrice", IIf(SaleStandingOrderLineProduct.RetailPrice = "", DBNull.Value, SaleStandingOrderLineProduct.RetailPrice))
        cmd.Parameters.AddWithValue("@SlotNumber", IIf(SaleStandingOrderLineProduct.SlotNumber = "", DBNull.Value, SaleStandingOrderLineProduct.SlotNumber))
        cmd.Parameters.AddWithValue("@Comments", IIf(SaleStandingOrderLineProduct.Comments = "", DBNull.Value, SaleStandingOrderLineProduct.Comments))
        cmd.Parameters.AddWithValue("@SequenceNumber", SaleStandingOrderLineProduct.SequenceNumber)
        cmd.Parameters.AddWithValue("@AlternativeUPCName", IIf(SaleStandingOrderLineProduct.AlternativeUPCName = "", DBNull.Value, SaleStandingOrderLineProduct.AlternativeUPCName))

        cmd.CommandText = strSQL
        Try
            cmd.ExecuteNonQuery()
        Finally
            cmd.Parameters.Clear()
        End Try

    End Sub
#End Region

    ''' <summary>
    ''' Saves a whole standing order in one transaction, in this order: the header row, then each
    ''' line with its days, its Boxes total and its products, and last the order's week days. On
    ''' success the order is read back from the database and returned. On any error the transaction
    ''' is rolled back and Nothing is returned, and the exception is not thrown again.
    ''' </summary>
    Private Function UpdateSaleStandingOrder(ByVal SaleStandingOrder As SaleStandingOrder) As SaleStandingOrder

        Dim cn As New SqlConnection(ConnString)
        Dim cmd As New SqlCommand
        Dim trans As SqlTransaction
        Dim strSQL As String
        Dim _rValue As New SaleStandingOrder
        _rValue = SaleStandingOrder.DeepClone

        Try
            cn.Open()
            trans = cn.BeginTransaction 'abrindo a transa?ao
            cmd.Connection = cn
            cmd.CommandType = System.Data.CommandType.Text
            cmd.Transaction = trans 'amarrando a transacao com o command

            strSQL = "UPDATE tblSaleStandingOrders SET "
            strSQL = strSQL & "CustomerID = " & FormatSQLString(_rValue.CustomerId) & ","
            strSQL = strSQL & "OrderNumber = " & FormatSQLString(_rValue.OrderNumber) & ","
            strSQL = strSQL & "DueDay = " & FormatSQLString(_rValue.DueDay) & ","
            strSQL = strSQL & "WeekFrom = " & FormatSQLString(_rValue.WeekFrom.ToString) & ","
            strSQL = strSQL & "WeekTo = " & FormatSQLString(_rValue.WeekTo.ToString) & ","
            strSQL = strSQL & "IsActive = " & FormatSQLString(_rValue.IsActive) & ","
            strSQL = strSQL & "DateModified = " & FormatSQLString(_rValue.DateModified) & ","
            strSQL = strSQL & "ModifiedBy = " & FormatSQLString(_rValue.ModifiedBy) & ","
            ' A CarrierId of 0 or -1 is stored as NULL.
            If _rValue.CarrierId = 0 OrElse _rValue.CarrierId = -1 Then
                strSQL = strSQL & "CarrierId = NULL,"
            Else
                strSQL = strSQL & "CarrierId = " & FormatSQLString(_rValue.CarrierId) & ","
            End If
            ' A FinalCustomerId of -1 is turned into an empty string before it is formatted. Any
            ' other value is passed on as it is.
            strSQL = strSQL & "FinalCustomerId = " & FormatSQLString(IIf(_rValue.FinalCustomerId = -1, "", _rValue.FinalCustomerId)) & ","
            strSQL = strSQL & "Comments = " & FormatSQLString(_rValue.Comments)
            strSQL = strSQL & " WHERE SaleStandingOrderId = " & _rValue.Id.ToString
            cmd.CommandText = strSQL
            cmd.ExecuteNonQuery()

            ' Every line is linked to this order's Id first. A line Id of -1 marks a new line to
            ' insert; any other Id is updated in place.
            For Each _line As SaleStandingOrderLine In _rValue.Lines
                _line.SaleStandingOrderId = _rValue.Id
                If Not _line.Id = -1 Then
                    'UPDATE

                    ' Update the Sale Standing Order Line
                    UpDateSaleStandingOrderLine(_line, cmd)

                    For Each day As PurchaseStandingOrderLineDay In _line.Days
                        ' A day Id of -1 marks a new day row to insert; any other Id is updated.
                        ' Both cases take the line's Id first.
                        If Not day.StandingOrderLineDayId = -1 Then
                            day.StandingOrderLineId = _line.Id
                            UpDateSaleStandingOrderLineAndDay(day, cmd)
                        Else
                            day.StandingOrderLineId = _line.Id
                            InsertSaleStandingOrderLineAndDay(day, cmd)
                        End If
                    Next
                    ' Update the Sale Standing Order Line Boxes
                    UpDateSaleStandingOrderLineBoxes(_line, cmd)

                    For Each standingProduct As SaleStandingOrderLineProduct In _line.SaleStandingOrderLinesProducts
                        ' A product Id of -1 is inserted under the line's Id. Existing products
                        ' are updated through the same command.
                        If standingProduct.Id = -1 Then
                            standingProduct.SaleStandingOrderLineId = _line.Id
                            InsertSaleStandingOrderLineProduct(standingProduct, cmd)
                        Else
                            UpDateSaleStandingOrderLineProduct(standingProduct, cmd)
                        End If
                    Next
                Else
                    'INSERT
                    InsertSaleStandingOrderLine(_line, cmd)
                    ' InsertSaleStandingOrderLine has just set _line.Id from the identity, so
                    ' these days and products link to the new row. Moving them before the insert
                    ' would leave them pointing at -1.
                    For Each day As PurchaseStandingOrderLineDay In _line.Days
                        day.StandingOrderLineId = _line.Id
                        InsertSaleStandingOrderLineAndDay(day, cmd)
                    Next
                    ' Update the Sale Standing Order Line Boxes
                    UpDateSaleStandingOrderLineBoxes(_line, cmd)
                    For Each standingProduct As SaleStandingOrderLineProduct In _line.SaleStandingOrderLinesProducts
                        standingProduct.SaleStandingOrderLineId = _line.Id
                        InsertSaleStandingOrderLineProduct(standingProduct, cmd)
                    Next
                End If

            Next

            ' The week days are saved on the same command, so they belong to the transaction
            ' committed on the next line.
            SaveSaleStandingOrdersAndWeekDays(_rValue.Id, _rValue.Days, cmd)

            trans.Commit()
            ' Reading the order back after the commit means the returned object holds the stored
            ' ids and the Boxes sums worked out in SQL.
            _rValue = GetSaleStandingOrders(_rValue.Id)
        Catch ex As Exception
            _rValue = Nothing
            ' trans is still Nothing if opening the connection failed, so there is nothing to roll
            ' back in that case. Callers must check the result for Nothing, because the error
            ' itself is not passed on.
            If trans IsNot Nothing Then trans.Rollback()
        Finally
            cn.Close()
            If trans IsNot Nothing Then trans.Dispose()
            cmd.Dispose()
            cn.Dispose()
        End Try
        Return _rValue
    End Function

End Class
