' Copies a flower purchase order into new tblFlowerOrders and tblFlowerOrderLines rows inside one
' transaction, and turns data reader rows into hardgood, flower and product purchase order
' objects. The insert first takes a new order id and a PO number from GetNextID and the
' procurement settings, then writes the header and one row per line, linking each back to the
' source order and its line ids. ParameterValue turns Nothing into DBNull for every parameter it
' wraps. Each loader maps the reader's current row and then fetches that order's lines by its id,
' so one lines query runs per order loaded.
Imports System.Data.SqlClient
Imports JalriNo.BusinessEntities
Imports JalriNo.Flowers.BusinessEntities
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Companies.BusinessEntities
Imports JalriNo.Common.DataAccess

Partial Public Class DBManagerProcurement
    Inherits DBManagerCommon

#Region "Insert"
    ''' <summary>
    ''' Returns the clone with its new FlowerOrderId set, and nothing else changed on it; the
    ''' computed POId is written to the database but not copied onto the returned object.
    ''' </summary>
    Public Function InsertFlowerPOIntercom(ByVal PurchaseOrder As FlowerPurchaseOrder, ByVal Company As ThinCompany) As FlowerPurchaseOrder
        Dim SQLconnect As New SqlConnection(ConnString)
        Dim SQLCommand As New SqlCommand
        Dim Transaction As SqlTransaction = Nothing
        Dim Query As String
        Dim NewPurchaseOrder As New FlowerPurchaseOrder
        Dim POId As Integer
        Dim DBSettings As New DBManagerSettings(ConnString)

        ' The new Id is set on the clone, while the RelatedOrderId parameter below still reads
        ' PurchaseOrder.Id, so the new row points back at the source order.
        NewPurchaseOrder = PurchaseOrder.DeepClone

        NewPurchaseOrder.Id = CInt(GetNextID("tblFlowerOrders", "FlowerOrderId"))

        ' If PONumberCreationMode matches neither branch, POId keeps its default of 0 and that
        ' value is inserted.
        If DBSettings.GetProcurementSettings().Item("PONumberCreationMode") = DBManagerSettings.PONumberCreationMode.DifferentConsecutive Then
            POId = GetNextID("tblFlowerOrders", "POId", "CompanyId", "0")
        ElseIf DBSettings.GetProcurementSettings().Item("PONumberCreationMode") = DBManagerSettings.PONumberCreationMode.UniqueConsecutive Then
            ' UniqueConsecutive makes flower and hardgood orders share one number sequence, so the
            ' candidates from both tables are compared.
            Dim _HardGoodsPOId As Integer = GetNextID("tblHardgoodOrders", "POId", "CompanyId", "0")
            Dim _FlowerPOId As Integer = GetNextID("tblFlowerOrders", "POId", "CompanyId", "0")

            ' Takes the larger candidate, e.g. flower 120 and hardgoods 135 gives 135; on a tie
            ' the flower value is used.
            POId = IIf(_FlowerPOId >= _HardGoodsPOId, _FlowerPOId, _HardGoodsPOId)
        End If

        ' The header and all line inserts commit together or not at all; the id and PO number
        ' lookups above run before the transaction starts.
        Try
            SQLconnect.Open()
            Transaction = SQLconnect.BeginTransaction
            SQLCommand.Connection = SQLconnect
            SQLCommand.CommandType = CommandType.Text
            SQLCommand.Transaction = Transaction
            ' CompanyId and POType are fixed at 0, CreatedBy at '-', and both DateCreated and
            ' DateTransferred take the server's current time, while the sending company's name and
            ' id fill SentBy and SentByCompanyId.
            Query = "INSERT INTO tblFlowerOrders (FlowerOrderId, POId, CompanyId, VendorId"
            Query &= ", DueDate, Reference, TimeRequired, Comments, DateCreated, POType, CreatedBy"
            Query &= ", DateTransferred, SentBy, SentByCompanyId, FlowerOrderShipmentId, RelatedOrderId) VALUES ("
            Query &= NewPurchaseOrder.Id.ToString & ","
            Query &= POId.ToString & ","
            Query &= "0" & ","
            Query &= "@VendorId,"
            Query &= "@DueDate,"
            Query &= "@Reference,"
            Query &= "@TimeRequired,"
            Query &= "@Comments,"
            Query &= " GETDATE()" & ","
            Query &= "0" & ","
            Query &= "'" & "-" & "' " & ","
            Query &= " GETDATE()" & ","
            Query &= "@SentBy,"
            Query &= "@SentByCompanyId,"
            Query &= "@FlowerOrderShipmentId,"
            Query &= "@RelatedOrderId"
            Query &= ")"

            SQLCommand.CommandText = Query
            SQLCommand.Parameters.Clear()
            SQLCommand.Parameters.AddWithValue("@VendorId", ParameterValue(PurchaseOrder.VendorId))
            SQLCommand.Parameters.AddWithValue("@DueDate", ParameterValue(PurchaseOrder.DueDate))
            SQLCommand.Parameters.AddWithValue("@Reference", ParameterValue(PurchaseOrder.Reference))
            SQLCommand.Parameters.AddWithValue("@TimeRequired", ParameterValue(PurchaseOrder.TimeRequired))
            SQLCommand.Parameters.AddWithValue("@Comments", ParameterValue(PurchaseOrder.Comments))
            SQLCommand.Parameters.AddWithValue("@SentBy", ParameterValue(Company.Name))
            SQLCommand.Parameters.AddWithValue("@SentByCompanyId", ParameterValue(Company.Id))
            SQLCommand.Parameters.AddWithValue("@FlowerOrderShipmentId", ParameterValue(PurchaseOrder.FlowerOrderShipmentId))
            SQLCommand.Parameters.AddWithValue("@RelatedOrderId", ParameterValue(PurchaseOrder.Id))
            SQLCommand.ExecuteNonQuery()

            ' Lines come from the passed-in order, and each is inserted under the new
            ' FlowerOrderId.
            For Each Line As FlowerPurchaseOrderLine In PurchaseOrder.Lines
                Query = "INSERT INTO tblFlowerOrderLines "
                Query &= "(FlowerOrderId, TypeId, GradeId, ColorId, VarietyId"
                Query &= ", BoxCode, Boxes, Pack, Stems, Cost, OrderId, CustomerId, RelatedOrderId, RelatedLineId) VALUES ("
                Query &= NewPurchaseOrder.Id.ToString
                Query &= ",@TypeId"
                Query &= ",@GradeId"
                Query &= ",@ColorId"
                Query &= ",@VarietyId"
                Query &= ",@BoxCode"
                Query &= ",@Boxes"
                Query &= ",@Pack"
                Query &= ",@Stems"
                Query &= ",@Cost"

                ' The command object is reused for every line, so the previous line's parameters
                ' must be cleared before the optional @OrderId and @CustomerId are added.
                SQLCommand.Parameters.Clear()

                ' A PurchaseOrderId or CustomerId of -1 means none and is written as a literal
                ' NULL with no parameter added.
                If Line.PurchaseOrderId <> -1 Then
                    Query &= ",@OrderId"
                    SQLCommand.Parameters.AddWithValue("@OrderId", ParameterValue(Line.PurchaseOrderId))
                Else
                    Query &= ",NULL"
                End If

                If Line.CustomerId <> -1 Then
                    Query &= ",@CustomerId"
                    SQLCommand.Parameters.AddWithValue("@CustomerId", ParameterValue(Line.CustomerId))
                Else
                    Query &= ",NULL"
                End If

                Query &= ",@LineRelatedOrderId"
                Query &= ",@RelatedLineId"
                Query &= ")"
                SQLCommand.CommandText = Query
                SQLCommand.Parameters.AddWithValue("@TypeId", ParameterValue(Line.Flower.Type.Id))
                SQLCommand.Parameters.AddWithValue("@GradeId", ParameterValue(Line.Flower.Grade.Id))
                SQLCommand.Parameters.AddWithValue("@ColorId", ParameterValue(Line.Flower.Color.Id))
                SQLCommand.Parameters.AddWithValue("@VarietyId", ParameterValue(Line.Flower.Variety.Id))
                SQLCommand.Parameters.AddWithValue("@BoxCode", ParameterValue(Line.BoxCode))
                SQLCommand.Parameters.AddWithValue("@Boxes", ParameterValue(Line.Boxes))
                SQLCommand.Parameters.AddWithValue("@Pack", ParameterValue(Line.Pack))
                SQLCommand.Parameters.AddWithValue("@Stems", ParameterValue(Line.Stems))
                SQLCommand.Parameters.AddWithValue("@Cost", ParameterValue(Line.Cost))
                ' RelatedOrderId takes Line.PurchaseOrderId unconditionally, so a -1 there is
                ' stored as -1 rather than NULL, unlike the OrderId column.
                SQLCommand.Parameters.AddWithValue("@LineRelatedOrderId", ParameterValue(Line.PurchaseOrderId))
                SQLCommand.Parameters.AddWithValue("@RelatedLineId", ParameterValue(Line.Id))
                SQLCommand.ExecuteNonQuery()
            Next

            Transaction.Commit()
        Catch ex As Exception
            ' Transaction is still Nothing if opening the connection or starting the transaction
            ' threw, so rollback is only attempted once it exists; the exception is then rethrown
            ' to the caller.
            If Transaction IsNot Nothing Then
                Transaction.Rollback()
            End If
            Throw
        Finally
            SQLconnect.Close()
            If Transaction IsNot Nothing Then
                Transaction.Dispose()
            End If
            SQLCommand.Dispose()
            SQLconnect.Dispose()
        End Try

        Return NewPurchaseOrder
    End Function

    ''' <summary>
    ''' SqlClient treats a parameter whose value is Nothing as not supplied, so Nothing is swapped
    ''' for DBNull.Value to send an SQL NULL; any other value passes through unchanged.
    ''' </summary>
    Private Shared Function ParameterValue(ByVal Value As Object) As Object
        If Value Is Nothing Then
            Return DBNull.Value
        End If
        Return Value
    End Function

#End Region

#Region "Load"

    ''' <summary>
    ''' Builds a hardgood order from the reader's current row; VendorId and DueDate go through CInt
    ''' and CDate, so those columns must not be NULL, while nullable fields go through
    ''' DBManagerCommon.Cast.
    ''' </summary>
    Private Function LoadHardgoodPurchaseOrder(ByVal DataReader As IDataReader) As HardgoodPurchaseOrder
        Dim po As New HardgoodPurchaseOrder
        po.Id = CInt(DataReader.Item("HardgoodOrderId"))
        po.VendorId = CInt(DataReader.Item("VendorId"))
        po.Reference = FormatUIString(DataReader.Item("Reference"), "", "")
        po.DueDate = CDate(DataReader.Item("DueDate"))
        po.TimeRequired = DataReader.Item("TimeRequired").ToString
        po.DateReceived = DBManagerCommon.Cast(DataReader.Item("DateReceived"), TypeCode.DateTime, False)
        po.Comments = DBManagerCommon.Cast(DataReader.Item("Comments"), TypeCode.String, False)
        po.DueWeek = DBManagerCommon.Cast(DataReader.Item("WeekId"), TypeCode.Int32, False)
        po.DateClosed = DBManagerCommon.Cast(DataReader.Item("DateClosed"), TypeCode.DateTime, False)

        ' Any exception while reading POType, such as the column being absent from the result set,
        ' is swallowed and POType keeps its default value.
        Try
            po.POType = DataReader.Item("POType")
        Catch ex As Exception

        End Try

        po.CreationDate = FormatLoadEntitieDate(DataReader.Item("DateCreated"))

        ' Each loaded order triggers its own lines query, which runs while the caller's reader is
        ' still positioned on this row.
        po.Lines = GetHardgoodPurchaseOrderLines(po.Id)

        Return po
    End Function

    ''' <summary>
    ''' Same mapping as the hardgood loader, except that POType is read without a guard, so it must
    ''' be present, and ShipToId and IsRequest are also read.
    ''' </summary>
    Private Function LoadFlowerPurchaseOrder(ByVal DataReader As IDataReader) As FlowerPurchaseOrder
        Dim po As New FlowerPurchaseOrder
        po.Id = CInt(DataReader.Item("FlowerOrderId"))
        po.VendorId = CInt(DataReader.Item("VendorId"))
        po.Reference = FormatUIString(DataReader.Item("Reference"), "", "")
        po.DueDate = CDate(DataReader.Item("DueDate"))
        po.TimeRequired = DataReader.Item("TimeRequired").ToString
        po.DateReceived = DBManagerCommon.Cast(DataReader.Item("DateReceived"), TypeCode.DateTime, False)
        po.Comments = DBManagerCommon.Cast(DataReader.Item("Comments"), TypeCode.String, False)
        po.DueWeek = DBManagerCommon.Cast(DataReader.Item("WeekId"), TypeCode.Int32, False)
        po.DateClosed = DBManagerCommon.Cast(DataReader.Item("DateClosed"), TypeCode.DateTime, False)
        po.POType = DataReader.Item("POType")
        po.CreationDate = FormatLoadEntitieDate(DataReader.Item("DateCreated"))

        po.Lines = GetFlowerPurchaseOrderLines(po.Id)

        ' ShipToId and IsRequest are read after the lines query returns, still from the same
        ' current row of the reader.
        po.ShipToId = DBManagerCommon.Cast(DataReader.Item("ShipToId"), TypeCode.Int32, False)
        po.IsRequest = DBManagerCommon.Cast(DataReader.Item("IsRequest"), TypeCode.Boolean, False)

        Return po
    End Function

    ''' <summary>
    ''' Same mapping for product orders; ShipToId is read, but no IsRequest column is read here.
    ''' </summary>
    Private Function LoadProductPurchaseOrder(ByVal DataReader As IDataReader) As ProductPurchaseOrder
        Dim po As New ProductPurchaseOrder
        po.Id = CInt(DataReader.Item("ProductOrderId"))
        po.VendorId = CInt(DataReader.Item("VendorId"))
        po.Reference = FormatUIString(DataReader.Item("Reference"), "", "")
        po.DueDate = CDate(DataReader.Item("DueDate"))
        po.TimeRequired = DataReader.Item("TimeRequired").ToString
        po.DateReceived = DBManagerCommon.Cast(DataReader.Item("DateReceived"), TypeCode.DateTime, False)
        po.ShipToId = DBManagerCommon.Cast(DataReader.Item("ShipToId"), TypeCode.Int32, False)
        po.Comments = DBManagerCommon.Cast(DataReader.Item("Comments"), TypeCode.String, False)
        po.DueWeek = DBManagerCommon.Cast(DataReader.Item("WeekId"), TypeCode.Int32, False)
        po.DateClosed = DBManagerCommon.Cast(DataReader.Item("DateClosed"), TypeCode.DateTime, False)
        po.POType = DataReader.Item("POType")
        po.CreationDate = FormatLoadEntitieDate(DataReader.Item("DateCreated"))

        po.Lines = GetProductPurchaseOrderLines(po.Id)

        Return po
    End Function

#End Region

#Region "Update"

#End Region

End Class
