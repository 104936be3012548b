' Saves invoice-line payment allocations and order-line price levels, and reads flower price-level
' matrices, all by building SQL text and running it through SqlCommand. Saving payments cascades:
' each new invoice-line payment row is inserted on the caller's command, its generated id is read
' back with SELECT @@IDENTITY, and that id becomes the parent key for the shipment-line
' allocations inserted under it. Matrix reads run one query over qryFlowersCombination, and for
' each row LoadFlowerPriceLevelsCost calls GetPriceLevelsCost to attach that combination's prices.
' Order-line price levels are inserted when Id is -1 and updated otherwise, either on a shared
' command or on a connection each method opens and closes for itself.
Imports System.Data.SqlClient
Imports JalriNo.Common.DataAccess
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Accounting.BusinessEntities
Imports JalriNo.Flowers.BusinessEntities
Imports JalriNo.Flowers.DataAccess
Imports JalriNo.Products.BusinessEntities
Imports JalriNo.Enums
Imports JalriNo.General.DataAccess
Imports JalriNo.BusinessEntities
Imports JalriNo.DataAccess
Imports System.Data.SqlTypes
Imports JalriNo.Hardgoods.BusinessEntities

Partial Public Class DBManagerAccounting
    Inherits DBManagerCommon

    ''' <summary>
    ''' For each entry, inserts a tblInvoiceLinesAndPayments row under PaymentId when the entry is
    ''' unsaved and tied to an invoice line, and writes the new id back onto it. Its Lines are then
    ''' saved under that id. Entries that already have an id are not inserted again, but their Lines
    ''' are still passed on, so new allocations can attach to an existing parent. Every statement
    ''' runs on ContextCommand, so all of them share the caller's connection and any transaction set
    ''' on it. The same list is returned with ids filled in.
    ''' </summary>
    Private Function SaveInvoiceLinesAndPayments(ByVal InvoiceLinesAndPayments As List(Of BusinessEntities.InvoiceLinesAndPayments), ByVal PaymentId As Integer, Optional ByVal ContextCommand As SqlClient.SqlCommand = Nothing) As List(Of BusinessEntities.InvoiceLinesAndPayments)
        Dim strSQL As String = ""
        Try
            For Each ilp As BusinessEntities.InvoiceLinesAndPayments In InvoiceLinesAndPayments
                If ilp.Id = -1 And ilp.InvoiceLineId <> -1 Then
                    strSQL = " INSERT INTO tblInvoiceLinesAndPayments "
                    strSQL += " (InvoiceLineId,PaymentId,Amount,DateCreated,BoxesPaid) "
                    strSQL += "VALUES ("
                    strSQL += FormatSQLString(ilp.InvoiceLineId) + ","
                    strSQL += FormatSQLString(PaymentId) + ","
                    strSQL += FormatSQLString(ilp.Amount) + ","
                    strSQL += FormatSQLString(ilp.CreationDate) + ","
                    strSQL += FormatSQLString(ilp.BoxesPaid) + ")"

                    ' A failed insert is rethrown as a new exception that names the invoice line,
                    ' so the database's own message is not passed on.
                    Try
                        ContextCommand.CommandText = strSQL
                        ContextCommand.ExecuteNonQuery()
                    Catch
                        Throw New Exception("No se pudo insertar la linea para la InvoiceLine " & ilp.InvoiceLineId & ".")
                    End Try
                    ' Run on the same command, this returns the last identity value created on
                    ' that connection, which is the row just inserted. The ExecuteScalar result is
                    ' converted to Integer when assigned.
                    strSQL = "SELECT @@IDENTITY"
                    ContextCommand.CommandText = strSQL
                    ilp.Id = ContextCommand.ExecuteScalar
                End If

                ' This runs for every entry, including skipped ones. If an entry still has Id -1,
                ' the child method's parent-id check stops its lines from being inserted.
                SaveOrderShipmentLineInvoiceLinesAndPayment(ilp.Lines, ilp.Id, ContextCommand)

            Next
        Catch ex As Exception
            Throw ex
        Finally

        End Try

        Return InvoiceLinesAndPayments
    End Function

    ''' <summary>
    ''' Inserts the new shipment-line allocations under one invoice-line payment and writes each
    ''' generated id back onto its object. It returns the whole input list, not only the filtered
    ''' subset.
    ''' </summary>
    Private Function SaveOrderShipmentLineInvoiceLinesAndPayment(ByVal OrderShipmentLineInvoiceLinesAndPayments As List(Of BusinessEntities.OrderShipmentLineInvoiceLinesAndPayment), ByVal InvoiceLinePaymentId As Integer, Optional ByVal ContextCommand As SqlClient.SqlCommand = Nothing) As List(Of BusinessEntities.OrderShipmentLineInvoiceLinesAndPayment)
        Dim strSQL As String = ""
        Dim orderShipmentLineInvoiceLinesAndPaymentsFilter As List(Of BusinessEntities.OrderShipmentLineInvoiceLinesAndPayment) = New List(Of BusinessEntities.OrderShipmentLineInvoiceLinesAndPayment)

        ' Keeps only lines that are unsaved, linked to a shipment/invoice line, and carry a
        ' nonzero Amount. For example, a line with Amount 0 is dropped even if BoxesPaid is set.
        ' The filtered list holds the same objects, so ids assigned below also appear in the
        ' returned list.
        orderShipmentLineInvoiceLinesAndPaymentsFilter = (From olilp In OrderShipmentLineInvoiceLinesAndPayments
                                                      Where olilp.Id = -1 And olilp.OrderShipmentLineInvoiceLineId <> -1 And olilp.Amount <> 0
                                                      Select olilp).ToList
        Try
            For Each olilp As BusinessEntities.OrderShipmentLineInvoiceLinesAndPayment In orderShipmentLineInvoiceLinesAndPaymentsFilter
                ' The Id test repeats the filter. The parent test skips every insert when the
                ' parent payment was not saved and InvoiceLinePaymentId is still -1.
                If olilp.Id = -1 And InvoiceLinePaymentId <> -1 Then
                    strSQL = " INSERT INTO tblOrderShipmentLineInvoiceLinesAndPayments "
                    strSQL += " (InvoiceLinePaymentId,OrderShipmentLineInvoiceLineId,Amount,BoxesPaid,DateCreated)"
                    strSQL += "VALUES ("
                    strSQL += FormatSQLString(InvoiceLinePaymentId) + ","
                    strSQL += FormatSQLString(olilp.OrderShipmentLineInvoiceLineId) + ","
                    strSQL += FormatSQLString(olilp.Amount) + ","
                    strSQL += FormatSQLString(olilp.BoxesPaid) + ","
                    strSQL += FormatSQLString(olilp.CreationDate) + ")"

                    Try
                        ContextCommand.CommandText = strSQL
                        ContextCommand.ExecuteNonQuery()
                    Catch
                        Throw New Exception("No se pudo insertar la linea para la linea de Despacho/Factura " & olilp.OrderShipmentLineInvoiceLineId & ".")
                    End Try
                    ' Reads back the new row's identity in the same way as the parent insert does.
                    strSQL = "SELECT @@IDENTITY"
                    ContextCommand.CommandText = strSQL
                    olilp.Id = ContextCommand.ExecuteScalar


                End If

            Next
        Catch ex As Exception
            Throw ex
        Finally

        End Try

        Return OrderShipmentLineInvoiceLinesAndPayments
    End Function

    ''' <summary>
    ''' Returns a UNION of two selects over qryFlowersCombination that use identical filters. The
    ''' first half keeps real variety columns only when checkVariety is set; otherwise it forces the
    ''' variety to '-1' and '-'. The second half always returns variety-less rows. Because UNION
    ''' removes duplicates, with checkVariety False both halves yield the same rows and the result
    ''' collapses to the distinct type/color/grade combinations. Each row becomes a
    ''' FlowerPriceLevelCost with its prices under FlowerPriceLevelMatrixId.
    ''' </summary>
    Public Function GetFlowersPriceLevelMatrices(ByVal FlowerPriceLevelMatrixId As Integer, ByVal FlowerTypeId As Integer, ByVal FlowerColorId As Integer, ByVal FlowerGradeId As Integer, ByVal FlowerVarietyId As Nullable(Of Integer), ByVal checkVariety As Boolean) As List(Of FlowerPriceLevelCost)

        Dim cnn As New SqlConnection(ConnString)
        Dim cmd As New SqlCommand
        Dim dr As SqlDataReader = Nothing
        Dim result As New List(Of FlowerPriceLevelCost)
        Dim strSQL As String = ""

        If checkVariety Then
            strSQL += " SELECT TypeId AS FlowerTypeId, FlowerName, ColorId AS FlowerColorId, ColorName, GradeId AS FlowerGradeId, GradeName, VarietyId AS FlowerVarietyId, VarietyName, IsGenericType,IsGenericColor, VarietyLevel"
        Else
            strSQL += " SELECT TypeId AS FlowerTypeId, FlowerName, ColorId AS FlowerColorId, ColorName, GradeId AS FlowerGradeId, GradeName, '-1' AS FlowerVarietyId, '-' AS VarietyName, IsGenericType,IsGenericColor, VarietyLevel"
        End If

        strSQL += " FROM qryFlowersCombination WHERE TypeId = " + FlowerTypeId.ToString

        ' A color of -1 leaves color unfiltered.
        If FlowerColorId <> -1 Then strSQL += " AND ColorId = " + FlowerColorId.ToString

        ' A grade of -1 means any grade. A grade of -2 selects only rows whose stored GradeId is
        ' -1.
        If FlowerGradeId <> -1 Then
            If FlowerGradeId = -2 Then
                strSQL += " AND GradeId = -1 "
            Else
                strSQL += " AND GradeId = " + FlowerGradeId.ToString
            End If
        End If

        ' The variety filter is applied to both halves. When a variety is given, the second half
        ' returns that variety's rows again but labelled as variety -1.
        If FlowerVarietyId IsNot Nothing Then
            strSQL += " AND VarietyId = " + FlowerVarietyId.ToString
        End If

        strSQL += " UNION "

        strSQL += " SELECT DISTINCT TypeId AS FlowerTypeId, FlowerName, ColorId AS FlowerColorId, ColorName, GradeId AS FlowerGradeId, GradeName, '-1' AS FlowerVarietyId, '-' AS VarietyName, IsGenericType, IsGenericColor, VarietyLevel "

        strSQL += " FROM qryFlowersCombination WHERE TypeId = " + FlowerTypeId.ToString

        If FlowerColorId <> -1 Then strSQL += " AND ColorId = " + FlowerColorId.ToString

        If FlowerGradeId <> -1 Then
            If FlowerGradeId = -2 Then
                strSQL += " AND GradeId = -1 "
            Else
                strSQL += " AND GradeId = " + FlowerGradeId.ToString
            End If
        End If

        If FlowerVarietyId IsNot Nothing Then
            strSQL += " AND VarietyId = " + FlowerVarietyId.ToString
        End If

        cnn.Open()
        Try
            cmd.Connection = cnn
            cmd.CommandText = strSQL
            dr = cmd.ExecuteReader
            Do While dr.Read()
                ' While this reader is still open, each row triggers the lookups in
                ' LoadFlowerPriceLevelsCost and a GetPriceLevelsCost query, each on its own
                ' connection.
                result.Add(LoadFlowerPriceLevelsCost(dr, FlowerPriceLevelMatrixId))
            Loop
        Catch ex As Exception
            Throw ex
        Finally
            If dr IsNot Nothing Then
                If Not dr.IsClosed Then dr.Close()
            End If
            cmd.Dispose()
            cnn.Close()
            cnn.Dispose()

        End Try
        Return result

    End Function

    ''' <summary>
    ''' Reads the price rows for exactly one type/color/grade/variety combination within one matrix,
    ''' with no wildcard values.
    ''' </summary>
    Public Function GetPriceLevelsCost(ByVal PriceLevelMatrixId As Integer, ByVal TypeId As Integer, ByVal GradeId As Integer, ByVal ColorId As Integer, ByVal VarietyId As Nullable(Of Integer)) As List(Of BusinessEntities.PriceLevelCost)
        Dim cnn As New SqlConnection(ConnString)
        Dim cmd As New SqlCommand
        Dim dr As SqlDataReader = Nothing
        Dim result As New List(Of BusinessEntities.PriceLevelCost)
        Dim strSQL As String = "SELECT FlowerPriceLevelId, FlowerTypeId, FlowerGradeId, FlowerColorId, FlowerVarietyId, PriceLevelId,Price, DateCreated, CreatedBy, PriceLevelMatrixId FROM tblFlowersPriceLevels WHERE FlowerTypeId = " + TypeId.ToString

        strSQL += " AND FlowerColorId = " + ColorId.ToString
        strSQL += " AND FlowerGradeId = " + GradeId.ToString


        ' Both Nothing and -1 select the generic price with a NULL variety. For example, VarietyId
        ' -1 adds " AND FlowerVarietyId IS NULL".
        If VarietyId IsNot Nothing Then
            If VarietyId = -1 Then
                strSQL += " AND FlowerVarietyId IS NULL"
            Else
                strSQL += " AND FlowerVarietyId = " + VarietyId.ToString
            End If
        Else
            strSQL += " AND FlowerVarietyId IS NULL"
        End If

        ' A matrix id of 0 or less selects prices that belong to no matrix.
        If PriceLevelMatrixId > 0 Then
            strSQL += " AND PriceLevelMatrixId= " + PriceLevelMatrixId.ToString
        Else
            strSQL += " AND PriceLevelMatrixId IS NULL"
        End If

        cnn.Open()

        Try
            cmd.Connection = cnn
            cmd.CommandText = strSQL
            dr = cmd.ExecuteReader
            Do While dr.Read()
                result.Add(LoadPriceLevelCost(dr))
            Loop
        Catch ex As Exception
            Throw ex
        Finally
            If dr IsNot Nothing Then
                If Not dr.IsClosed Then dr.Close()
            End If
            cmd.Dispose()
            cnn.Close()
            cnn.Dispose()

        End Try
        Return result

    End Function

    ''' <summary>
    ''' Type, grade and color are resolved through a DBManagerFlowers built on the same connection
    ''' string. A variety is resolved only when the column is not DBNull. Variety-less rows from
    ''' GetFlowersPriceLevelMatrices carry -1 rather than NULL, so CInt gives -1, and
    ''' GetPriceLevelsCost turns that into the IS NULL variety filter.
    ''' </summary>
    Public Function LoadFlowerPriceLevelsCost(ByVal DataReader As IDataReader, ByVal PriceLevelMatrixId As Integer) As FlowerPriceLevelCost
        Dim flowerPriceLevel As FlowerPriceLevelCost = New FlowerPriceLevelCost

        Dim flowersManager As DBManagerFlowers = New DBManagerFlowers(ConnString)

        flowerPriceLevel.FlowerType = flowersManager.GetFlowerType(DataReader("FlowerTypeId"))
        flowerPriceLevel.FlowerGrade = flowersManager.GetFlowerGrade(DataReader("FlowerGradeId"))
        flowerPriceLevel.FlowerColor = flowersManager.GetFlowerColor(DataReader("FlowerColorId"))

        ' This stays Nothing when the column is DBNull, and GetPriceLevelsCost also reads Nothing
        ' as a NULL variety.
        Dim FlowerVarietyId As Nullable(Of Integer)


        If DataReader("FlowerVarietyId") IsNot DBNull.Value Then
            FlowerVarietyId = CInt(DataReader("FlowerVarietyId"))
            flowerPriceLevel.FlowerVariety = flowersManager.GetFlowerVariety(DataReader("FlowerVarietyId"))
        End If

        flowerPriceLevel.PriceLevelCost = GetPriceLevelsCost(PriceLevelMatrixId, DataReader("FlowerTypeId"), DataReader("FlowerGradeId"), DataReader("FlowerColorId"), FlowerVarietyId)
        Return flowerPriceLevel

    End Function


    ''' <summary>
    ''' Opens one connection and routes each item: Id -1 is inserted, anything else is updated. The
    ''' shared command is passed along so the helpers do not open connections of their own. No
    ''' transaction is used, so an exception stops the loop and leaves the items already written in
    ''' place. The method returns True whenever no exception occurs.
    ''' </summary>
    Public Function SaveOrdersLinePriceLevels(ByVal OrdersLinePriceLevels As List(Of OrderLinePriceLevel)) As Boolean
        Dim cnn As SqlConnection = New SqlConnection(ConnString)
        Dim cmd As SqlCommand = New SqlCommand
        cnn.Open()
        Try
            For Each linePriceLevel As OrderLinePriceLevel In OrdersLinePriceLevels
                cmd.Connection = cnn
                cmd.CommandType = CommandType.Text
                If linePriceLevel.Id = -1 Then
                    InsertOrderLinePriceLevel(linePriceLevel, cmd)
                Else
                    UpdateOrderLinePriceLevel(linePriceLevel, cmd)
                End If
            Next
        Catch ex As Exception
            Throw ex
        Finally
            cnn.Close()
            cmd.Dispose()
            cnn.Dispose()
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Uses the supplied command if there is one; otherwise it opens its own connection and
    ''' disposes it in Finally. A supplied command is left open for the caller. The new row's id is
    ''' not read back, so orderLinePriceLevel.Id stays -1 after the insert.
    ''' </summary>
    Public Function InsertOrderLinePriceLevel(ByVal orderLinePriceLevel As OrderLinePriceLevel, Optional ByRef contextCommand As SqlCommand = Nothing) As Boolean
        Dim cmd As SqlCommand
        If (contextCommand IsNot Nothing) Then
            cmd = contextCommand
        Else
            cmd = New SqlCommand()
            cmd.Connection = New SqlConnection(ConnString)
            cmd.Connection.Open()
        End If
        Try
            cmd.CommandText = "INSERT INTO tblOrderLinesPriceLevels(LineId ,PriceLevelId) "
            cmd.CommandText += "VALUES(" + orderLinePriceLevel.LineId.ToString + ", " + orderLinePriceLevel.PriceLevelId.ToString + ")"
            cmd.ExecuteNonQuery()

        Catch ex As Exception
            Throw ex
        Finally
            If (contextCommand Is Nothing) Then
                cmd.Connection.Close()
                cmd.Connection.Dispose()
                cmd.Dispose()
            End If
        End Try
        Return True
    End Function


    ''' <summary>
    ''' Overwrites LineId and PriceLevelId on the row whose key equals Id. An Id that matches no row
    ''' changes nothing and raises no error. Connection handling matches InsertOrderLinePriceLevel.
    ''' </summary>
    Public Function UpdateOrderLinePriceLevel(ByVal orderLinePriceLevel As OrderLinePriceLevel, Optional ByRef contextCommand As SqlCommand = Nothing) As Boolean
        Dim cmd As SqlCommand
        If (contextCommand IsNot Nothing) Then
            cmd = contextCommand
        Else
            cmd = New SqlCommand()
            cmd.Connection = New SqlConnection(ConnString)
            cmd.Connection.Open()
        End If
        Try
            cmd.CommandText = "UPDATE tblOrderLinesPriceLevels SET LineId = " + orderLinePriceLevel.LineId.ToString + ", PriceLevelId = " + orderLinePriceLevel.PriceLevelId.ToString
            cmd.CommandText += " WHERE OrderLinePriceLevelId =" + orderLinePriceLevel.Id.ToString
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            Throw ex
        Finally
            If (contextCommand Is Nothing) Then
                cmd.Connection.Close()
                cmd.Connection.Dispose()
                cmd.Dispose()
            End If
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Deletes each item by its Id over one connection it opens and closes itself, and ids that
    ''' match no row are ignored. No transaction is used, so a failure partway leaves the earlier
    ''' deletes in effect.
    ''' </summary>
    Public Function DeleteOrdersLinePriceLevels(ByVal ordersLinePriceLevels As List(Of OrderLinePriceLevel)) As Boolean
        Dim linePriceLevel As OrderLinePriceLevel
        Dim cmd As New SqlCommand
        cmd.Connection = New SqlConnection(ConnString)
        cmd.Connection.Open()
        Try
            For Each linePriceLevel In ordersLinePriceLevels
                cmd.CommandText = "DELETE FROM tblOrderLinesPriceLevels WHERE OrderLinePriceLevelId = " + linePriceLevel.Id.ToString
                cmd.ExecuteNonQuery()
            Next
        Catch ex As Exception
            Throw ex
        Finally
            cmd.Connection.Close()
            cmd.Connection.Dispose()
            cmd.Dispose()
        End Try
        Return True
    End Function

End Class
