' Reads purchase order headers from the database and maps them into entity objects.
' GetPurchaseOrder chooses the flower or hardgood order table by PO type, queries one row and
' passes the open reader to LoadThinPurchaseOrder. That loader maps the columns and runs extra
' lookups for the shipment and the vendor through new manager instances built on the same
' connection string. GetFlowerPurchaseOrder and GetProductPurchaseOrder copy that thin header into
' a typed order and attach its lines and adjustments. An exception raised while reading or mapping
' a row is caught, and the getter then returns Nothing.
Imports GalviNor.Core.DataAccess
Imports JalriNo.BusinessEntities
Imports JalriNo.Common.DataAccess
Imports JalriNo.Enums

Partial Public Class DBManagerProcurement
    Inherits DBManagerCommon
#Region "Funciones Get"

    Public Function GetPurchaseOrder(ByVal PurchaseOrderId As Int32, ByVal POType As POTypes) As PurchaseOrder
        Dim con As New SqlClient.SqlConnection(ConnString)
        Dim cmd As New SqlClient.SqlCommand()
        Dim dr As SqlClient.SqlDataReader
        Dim sSql As String
        Dim pPurchaseOrder As PurchaseOrder

        ' Flowers To Products is a range over the enum's numeric values, so every type in that
        ' span reads tblFlowerOrders, while Hardgoods reads tblHardgoodOrders. Both queries alias
        ' their key column as PurchaseOrderId, so one loader can read either table.
        Select Case POType
            Case POTypes.Flowers To POTypes.Products
                sSql = "SELECT FlowerOrderId AS PurchaseOrderId, * FROM tblFlowerOrders WHERE FlowerOrderId = " & PurchaseOrderId.ToString()
            Case POTypes.Hardgoods
                sSql = "SELECT HardgoodOrderId AS PurchaseOrderId , * FROM tblHardgoodOrders WHERE HardgoodOrderId = " & PurchaseOrderId.ToString()
        End Select

        con.Open()
        cmd.Connection = con
        cmd.CommandType = CommandType.Text
        cmd.CommandText = sSql

        Try
            dr = cmd.ExecuteReader()
            ' Only the first row is mapped. If the id matches no row, pPurchaseOrder stays Nothing
            ' and is returned as such.
            If dr.Read Then
                pPurchaseOrder = LoadThinPurchaseOrder(dr)
            End If
        Catch ex As Exception
            pPurchaseOrder = Nothing
        Finally
            ' The Finally block releases the reader, connection and command whether mapping
            ' succeeded or threw.
            If dr IsNot Nothing AndAlso Not dr.IsClosed Then
                dr.Close()
                dr.Dispose()
            End If
            con.Close()
            con.Dispose()
            cmd.Dispose()
        End Try

        Return pPurchaseOrder
    End Function

    Public Function GetHardgoodPurchaseOrderByReference(ByVal Reference As String, ByVal DueDate As String) As HardgoodPurchaseOrder
        Dim con As New SqlClient.SqlConnection(ConnString)
        Dim cmd As New SqlClient.SqlCommand()
        Dim dr As SqlClient.SqlDataReader
        ' The due date is matched as a whole day. A DueDate text d becomes the bounds "d 00:00"
        ' and "d 23:59", so any time on that day up to 23:59 matches. Reference is trimmed before
        ' binding.
        Dim sSql As String = "SELECT HardgoodOrderId AS PurchaseOrderId , * FROM tblHardgoodOrders WHERE Reference = @Reference" &
                             " AND DueDate BETWEEN @DueDateFrom AND @DueDateTo"
        Dim pPurchaseOrder As HardgoodPurchaseOrder
        cmd.Parameters.AddWithValue("@Reference", Reference.Trim())
        cmd.Parameters.AddWithValue("@DueDateFrom", DueDate.ToString() & " 00:00")
        cmd.Parameters.AddWithValue("@DueDateTo", DueDate.ToString() & " 23:59")
        con.Open()
        cmd.Connection = con
        cmd.CommandType = CommandType.Text
        cmd.CommandText = sSql

        Try
            dr = cmd.ExecuteReader()
            ' When several orders share the reference and day, only the first row returned is
            ' loaded.
            If dr.Read Then
                pPurchaseOrder = LoadHardgoodPurchaseOrder(dr)
            End If
        Catch ex As Exception
            pPurchaseOrder = Nothing
        Finally
            If dr IsNot Nothing AndAlso Not dr.IsClosed Then
                dr.Close()
                dr.Dispose()
            End If
            con.Close()
            con.Dispose()
            cmd.Dispose()
        End Try

        Return pPurchaseOrder
    End Function

#End Region

#Region "Funciones Load"


    ''' <summary>
    ''' Maps the reader's current row. Columns read outside a Try must be present in the query
    ''' result, or the exception reaches the caller's Catch and the whole order becomes Nothing.
    ''' </summary>
    Private Function LoadThinPurchaseOrder(ByVal DataReader As IDataReader) As PurchaseOrder
        Dim pDB As New DBManagerProcurement(ConnString)
        Dim pPurchaseOrder As New PurchaseOrder
        With pPurchaseOrder
            .Id = DataReader("PurchaseOrderId")
            .POId = DataReader("POId")
            .VendorId = DataReader("VendorId")
            .CarrierId = Cast(DataReader("CarrierId"), TypeCode.Int32, False)
            .Reference = FormatUIString(DataReader("Reference"), "", "")
            .OrderReferenceUC = FormatUIString(DataReader("OrderReferenceUC"), "", "")
            .InvoiceNumber = FormatUIString(DataReader("InvoiceNumber"), "", "")
            .DueDate = DataReader("DueDate")
            .TimeRequired = DataReader("TimeRequired").ToString()
            .CreatedBy = DataReader("CreatedBy").ToString()
            .DateReceived = Cast(DataReader("DateReceived"), TypeCode.DateTime, False)
            .Comments = Cast(DataReader("Comments"), TypeCode.String, False).ToString().Trim()
            .DueWeek = Cast(DataReader("WeekId"), TypeCode.Int32, False)
            .DateClosed = Cast(DataReader("DateClosed"), TypeCode.DateTime, False)
            .POType = DataReader("POType")
            .FlowerPurchaseStandingOrderId = Cast(DataReader("FlowerPurchaseStandingOrderId"), TypeCode.Int32, False)
            ' Each loaded order triggers a separate shipment query through its own manager
            ' instance.
            .Shipment = pDB.GetThinFlowerOrderShipment(Cast(DataReader("FlowerOrderShipmentId"), TypeCode.Int32, False))
            .ShipToId = Cast(DataReader("ShipToId"), TypeCode.Int32, False)
            .IsRequest = Cast(DataReader("IsRequest"), TypeCode.Boolean, False)
            .HeadquaterId = Cast(DataReader("HeadquaterId"), TypeCode.Int32, False)

            ' This overwrites the FormatUIString value set above. If the cast throws, the earlier
            ' value is kept.
            Try
                .Reference = Cast(DataReader("Reference"), TypeCode.String, False)
            Catch
                'Ignore
            End Try

            ' Both voided fields share one Try. If reading VoidedBy succeeds but DateVoided fails,
            ' VoidedBy stays set and DateVoided keeps its default.
            Try
                If Not [String].IsNullOrWhiteSpace(DataReader("VoidedBy")) Then
                    .VoidedBy = Cast(DataReader("VoidedBy"), TypeCode.String, False)
                End If

                If DataReader("DateVoided") IsNot DBNull.Value Then
                    .DateVoided = Cast(DataReader("DateVoided"), TypeCode.String, False)
                End If

            Catch
                'Ignore
            End Try


            ' VendorStatus is read only for product orders.
            If .POType = POTypes.Products Then
                .VendorStatus = Cast(DataReader("VendorStatus"), TypeCode.String, False).ToString().Trim()
            End If

            ' A NULL route leaves SupplyChainRouteId at whatever default the entity gives it.
            If DataReader("SupplyChainRouteId") IsNot DBNull.Value Then
                .SupplyChainRouteId = CInt(DataReader("SupplyChainRouteId"))
            End If

            'Add the new column PurchaseOrderType if exists in the DataReader
            'Otherwise fill it with "-1" value
            Try
                ' A failed conversion of an existing column also lands in the Catch and yields -1.
                .PurchaseOrderType = DataReader("PurchaseOrderType")
            Catch
                .PurchaseOrderType = -1
            End Try

            If Not [String].IsNullOrWhiteSpace(DataReader("IdAttribute").ToString()) Then
                .IdAttribute = DataReader("IdAttribute").ToString()
            End If

            If DataReader("DefaultStorageZone") IsNot DBNull.Value Then
                .DefaultStorageZone = CInt(DataReader("DefaultStorageZone"))
            End If

            .CostingSystemAcceptanceDate = Cast(DataReader("CostingSystemAcceptanceDate"), TypeCode.DateTime, False)

            .ShippingDate = Cast(DataReader("ShippingDate"), TypeCode.DateTime, False)

            Dim pDL As New DBManagerVendors(ConnString)
            ' A vendor query runs for every order loaded. Any exception here reaches the caller's
            ' Catch, so the whole order is returned as Nothing.
            .IsMarketPlace = pDL.GetVendor(.VendorId).IsMarketPlace.Value
        End With
        Return pPurchaseOrder

    End Function
#End Region

    ''' <summary>
    ''' Never returns Nothing. If the header is not found, an empty FlowerPurchaseOrder with no
    ''' lines or adjustments comes back. Lines are fetched by the Id copied from the thin header.
    ''' </summary>
    Public Function GetFlowerPurchaseOrder(ByVal PurchaseOrderId As Int32) As FlowerPurchaseOrder
        Dim pPurchaseOrder As New FlowerPurchaseOrder
        Dim pThin As PurchaseOrder
        pThin = GetPurchaseOrder(PurchaseOrderId, POTypes.Flowers)
        If pThin IsNot Nothing Then
            FillFromThinObject(pThin, pPurchaseOrder)
            pPurchaseOrder.Lines = GetFlowerPurchaseOrderLines(pPurchaseOrder.Id)
            pPurchaseOrder.Adjustments = GetPurchaseOrderAdjustments(PurchaseOrderId, POTypes.Products)
        End If

        Return pPurchaseOrder
    End Function

    ''' <summary>
    ''' Follows the same pattern as GetFlowerPurchaseOrder, reading the header as a Products type. A
    ''' missing order yields an empty ProductPurchaseOrder rather than Nothing.
    ''' </summary>
    Public Function GetProductPurchaseOrder(ByVal PurchaseOrderId As Int32) As ProductPurchaseOrder
        Dim pPurchaseOrder As New ProductPurchaseOrder
        Dim pThin As PurchaseOrder
        pThin = GetPurchaseOrder(PurchaseOrderId, POTypes.Products)
        If pThin IsNot Nothing Then
            FillFromThinObject(pThin, pPurchaseOrder)
            pPurchaseOrder.Lines = GetProductPurchaseOrderLines(pPurchaseOrder.Id)
            pPurchaseOrder.Adjustments = GetPurchaseOrderAdjustments(PurchaseOrderId, POTypes.Products)
        End If

        Return pPurchaseOrder
    End Function
End Class
