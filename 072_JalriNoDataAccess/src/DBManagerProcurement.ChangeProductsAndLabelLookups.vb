' Substitutes the product on purchase order lines and builds box label data for flower order
' shipments. ChangeProducts first reads the lines and the replacement product. It then rewrites
' each purchase order line, its linked farm line and its sales order line, and writes audit rows,
' all through one SqlCommand bound to a single transaction, so a failure rolls back every change.
' GetLineIdFromSubLineId and the sales order lookup receive that same command, so their reads run
' inside the transaction. The label methods look up the vendor's label type, pick either a per-box
' or a per-line shipment query, and pass the resulting table to
' GetFlowerOrderShipmentLabelDocument.
Imports JalriNo.BusinessEntities
Imports JalriNo.BaseTypes
Imports System.Data.SqlClient
Imports System.Text
Imports JalriNo.Enums
Imports System.Data.SqlTypes
Imports JalriNo.Tools.General
Imports JalriNo.Tools.Logging
Imports JalriNo.Products.DataAccess
Imports JalriNo.Common.DataAccess
Imports GalviNor.Core.DataAccess.WinApplication
Imports JalriNo.Products.BusinessEntities

Partial Public Class DBManagerProcurement
    Inherits DBManagerCommon


    ''' <summary>
    ''' tblPOsLines
    ''' </summary>
    Public Function ChangeProducts(PoLineIds As List(Of Integer),
                                   RecipeId As Integer, ChangedBy As String) As Boolean

        ' Res becomes True only after the commit; on failure the exception is rethrown, so callers
        ' get either True or an exception and never a False return.
        Dim Res = False

        Dim POLineList As List(Of ProductPurchaseOrderLine) = New List(Of ProductPurchaseOrderLine)
        Dim dbManagerSales As DBManagerSales = New DBManagerSales(ConnString)

        ' The lines are read before the transaction opens, so line.Product still holds the old
        ' product when the audit rows are written below.
        For Each PoLineId In PoLineIds
            POLineList.Add(Me.GetProductPurchaseOrderLine(PoLineId))
        Next


        ' get product
        Dim Product As Products.BusinessEntities.Product = New Products.BusinessEntities.Product()
        Dim DBManagerProducts As New JalriNo.Products.DataAccess.DBManagerProducts(Me.ConnString)
        Dim oProds As New List(Of JalriNo.Products.BusinessEntities.Product)
        ' RecipeId is passed as a string, and the first product returned becomes the replacement
        ' for every line.
        oProds = DBManagerProducts.GetProductsByProductsIds(RecipeId.ToString)

        Product = oProds(0)


        Dim oconn As New SqlConnection(ConnString)
        Dim sqlcommand As New SqlCommand
        Dim sqlQuery As String = ""
        oconn.Open()
        ' Every statement below runs on this command and transaction, including the helper lookups
        ' that receive sqlcommand.
        Dim trx As SqlTransaction = oconn.BeginTransaction()
        sqlcommand.Connection = oconn
        sqlcommand.Transaction = trx
        Dim pack As Decimal

        Dim OrderId As Integer
        Try
            For Each line In POLineList

                ' For DefaultPackUnit 1 the pack is stored per stem: pack 100 with quantity 25
                ' gives 4. VB's / is floating division, so pack 10 with quantity 4 gives 2.5, not
                ' 2.
                If Product.DefaultPackUnit = 1 Then    ' Stems
                    pack = Product.pack / Product.quantity
                Else
                    pack = Product.pack
                End If

                'Purchase order lines list
                sqlQuery = " UPDATE tblProductOrderLines SET RecipeId = " & Product.Id.ToString
                sqlQuery += " ,Name = " + DBManagerCommon.FormatSQLString(Product.Name)
                sqlQuery += " ,ProductId = " + DBManagerCommon.FormatSQLString(Product.ProductType.Id)
                ' Stems and StemsPerBunch both take the product quantity.
                sqlQuery += " ,Stems = " + DBManagerCommon.FormatSQLString(Product.Quantity)
                sqlQuery += " ,StemsPerBunch = " + DBManagerCommon.FormatSQLString(Product.Quantity)
                sqlQuery += " ,Pack = " + DBManagerCommon.FormatSQLString(pack)
                sqlQuery += " ,IsCombo = " + DBManagerCommon.FormatSQLString(Product.IsCombo)
                ' Each line is updated by its own id, so a duplicate id in PoLineIds updates and
                ' audits the same line twice.
                sqlQuery += " WHERE PoLineId = " & line.Id.ToString

                sqlcommand.CommandText = sqlQuery
                sqlcommand.ExecuteNonQuery()

                ' OrderId is the purchase order id, written as FlowerOrderId in the audit row.
                OrderId = line.PurchaseOrderId

                ' The OldValue variable holds the field label and goes into the FieldName column.
                ' The OldValue and NewValue columns get the old and new recipe ids in the form
                ' Recipe:<id>, for example Recipe:12 and Recipe:40.
                Dim OldValue As String = "Product Order Line Substituted"
                Dim OldProduct As String = "Recipe:" & line.Product.Id.ToString
                Dim NewProduct As String = "Recipe:" & Product.Id.ToString
                sqlQuery = "INSERT INTO tblFlowerOrdersAndChanges (FlowerOrderId, ChangedBy, "
                sqlQuery += "FieldName, OldValue, NewValue, Product, LogDate) VALUES ("
                sqlQuery += OrderId.ToString + ","
                sqlQuery += DBManagerCommon.FormatSQLString(ChangedBy) + ","
                sqlQuery += DBManagerCommon.FormatSQLString(OldValue) + " ,"
                sqlQuery += DBManagerCommon.FormatSQLString(OldProduct) + ","
                sqlQuery += DBManagerCommon.FormatSQLString(NewProduct) + ","
                sqlQuery += DBManagerCommon.FormatSQLString(Product.Name) + ","
                sqlQuery += "GETDATE()"
                sqlQuery += ")"

                sqlcommand.CommandText = sqlQuery
                sqlcommand.ExecuteNonQuery()

                ' A FarmSubLineId of -1 means the purchase line has no linked farm sub-line, so
                ' only the purchase order side is changed and audited.
                If line.FarmSubLineId <> -1 Then

                    ' Update FarmLine with new Product
                    sqlQuery = " UPDATE tblFarmLines SET ProductId = " & Product.Id.ToString
                    ' The farm line takes the product's unadjusted Pack, not the per-stem value
                    ' written to the purchase order line.
                    sqlQuery += " ,Pack = " + DBManagerCommon.FormatSQLString(Product.Pack)
                    sqlQuery += " WHERE SubLineId = " & line.FarmSubLineId.ToString

                    sqlcommand.CommandText = sqlQuery
                    sqlcommand.ExecuteNonQuery()


                    ' Runs on the same command, so it reads inside the open transaction and sees
                    ' the farm line update above.
                    Dim LineId As Integer = Me.GetLineIdFromSubLineId(line.FarmSubLineId, sqlcommand)

                    ' Update Order Line with the new Product
                    sqlQuery = " UPDATE tblOrderLines SET RecipeId = " & Product.Id.ToString
                    sqlQuery += " ,Name = " + DBManagerCommon.FormatSQLString(Product.Name)
                    sqlQuery += " ,IntegrationCode = " + DBManagerCommon.FormatSQLString(Product.IntegrationCode)
                    sqlQuery += " ,ProductId = " + DBManagerCommon.FormatSQLString(Product.ProductType.Id)
                    sqlQuery += " ,IsCombo = " + DBManagerCommon.FormatSQLString(Product.IsCombo)
                    sqlQuery += " ,Pack = " + DBManagerCommon.FormatSQLString(Product.Pack)
                    sqlQuery += " ,Stems = " + DBManagerCommon.FormatSQLString(Product.Quantity)
                    sqlQuery += " WHERE LineId = " & LineId.ToString

                    sqlcommand.CommandText = sqlQuery
                    sqlcommand.ExecuteNonQuery()

                    ' Finds the sales order that owns the line, again through the transaction's
                    ' command, so the audit row below is attached to that order.
                    Dim OriginalOrderId As Integer = dbManagerSales.GetOrderIdByLineId(LineId, sqlcommand)

                    ' Add Orders and Changes
                    sqlQuery = "INSERT INTO tblOrdersAndChanges (OrderId, ChangedBy, "
                    sqlQuery += "FieldName, OldValue, NewValue, Product, LogDate, LineId, StoreId) VALUES ("
                    sqlQuery += OriginalOrderId.ToString + ","
                    sqlQuery += DBManagerCommon.FormatSQLString(ChangedBy) + ", "
                    sqlQuery += DBManagerCommon.FormatSQLString(OldValue) + ","
                    sqlQuery += DBManagerCommon.FormatSQLString(OldProduct) + ","
                    sqlQuery += DBManagerCommon.FormatSQLString(NewProduct) + ","
                    sqlQuery += DBManagerCommon.FormatSQLString(Product.Name) + ","
                    sqlQuery += "GETDATE(),"
                    ' IIf evaluates both arguments and returns Object; the chosen text is appended
                    ' as the LineId value, and StoreId is always NULL.
                    sqlQuery += IIf(LineId <> -1, LineId.ToString, "NULL") + ","
                    sqlQuery += "NULL"
                    sqlQuery += ")"

                    sqlcommand.CommandText = sqlQuery
                    sqlcommand.ExecuteNonQuery()
                End If

            Next
            trx.Commit()
            Res = True
        Catch ex As Exception
            Res = False
            ' Rollback undoes every statement for every line processed so far, and then the
            ' exception goes to the caller.
            trx.Rollback()
            Throw ex
        Finally
            ' Runs after both success and failure, releasing the connection, command and
            ' transaction.
            oconn.Close()
            oconn.Dispose()
            sqlcommand.Dispose()
            trx.Dispose()
        End Try


        Return Res

    End Function


    ''' <summary>
    ''' Reads the parent LineId of a farm sub-line through the caller's command, so it uses that
    ''' command's connection and transaction and overwrites its CommandText.
    ''' </summary>
    Public Function GetLineIdFromSubLineId(SubLineId As Integer, ByRef Command As SqlCommand) As Integer

        Dim sqlQuery As String
        Dim Result As Integer
        Try

            sqlQuery = "SELECT LineId FROM tblFarmLines WHERE SubLineId = " + SubLineId.ToString
            Command.CommandText = sqlQuery
            ' Returns 0 when no row matches. A failed query throws to the caller, so a transaction
            ' using this command can roll back.
            Result = Command.ExecuteScalar()

        Catch ex As Exception
            Throw
        End Try
        Return Result

    End Function

    Public Function GetTotalBoxesByFarmLineId(SubLineId As Integer, POLineId As Integer,  ByRef Command As SqlCommand) As Integer

        Dim sqlQuery As String
        Dim Result As Integer
        Try

            sqlQuery = " SELECT ISNULL(SUM(Boxes),0) FROM tblProductOrderLines WHERE FarmSubLineId = " + SubLineId.ToString
            sqlQuery += " AND PoLineId <> " + POLineId.ToString
            Command.CommandText = sqlQuery

            Result = Command.ExecuteScalar()

        Catch ex As Exception
            Throw

        End Try
        Return Result

    End Function

    ''' <summary>
    ''' Delegates with key flag 0 and the purchase order line id; note that the arguments are
    ''' reordered, with PoType moved before the sort options.
    ''' </summary>
    Public Function GetFlowerOrderShipmentLinesBoxesByPOLine(FlowerOrderShipmentId As Integer, POLineId As Integer, PoType As Integer, SortBy As String, SortMode As String) As Object
        Return GetFlowerOrderShipmentLinesBoxesByOrderKey(FlowerOrderShipmentId, PoType, SortBy, SortMode, 0, POLineId)
    End Function

    ''' <summary>
    ''' Delegates to the same method with key flag 1 and the purchase order id.
    ''' </summary>
    Public Function GetFlowerOrderShipmentLinesBoxesByFlowerOrderShipmentId(FlowerOrderShipmentId As Integer, PurchaseOrderId As Integer, PoType As Integer, SortBy As String, SortMode As String) As Object
        Return GetFlowerOrderShipmentLinesBoxesByOrderKey(FlowerOrderShipmentId, PoType, SortBy, SortMode, 1, PurchaseOrderId)
    End Function

    ''' <summary>
    ''' Lists the shipment lines of one purchase order line for the detailed label layout. It reads
    ''' the product-order view for product POs and the flower-order view for every other type.
    ''' </summary>
    Public Function GetFlowerOrderShipmentLinesByPOLine(FlowerOrderShipmentId As Integer, POLineId As Integer, PoType As Integer, SortBy As String, SortMode As String) As Object

        Dim sqlQuery As String
        If PoType = POTypes.Products Then
            sqlQuery = "SELECT POId,CustomerAccountNumber, POLineId, Slot, SlotNumber, BoxesInTransit, BoxesReceived, Pack, BoxCode, Name, ProductCode, Vendor, Customer, CustomerAccountNumber, InvoiceId , Reference,"
            ' Each AWB value is split into all but its last four characters and its last four, so
            ' 12345678901 gives 1234567 and 8901.
            sqlQuery += "SUBSTRING(AWBShipment, 1,LEN(AWBShipment) - 4) As FirstSegmentAWBShipment, SUBSTRING(HomeAWB, 1,LEN(HomeAWB) - 4) As FirstSegmentHomeAWB ,RTRIM(RIGHT(AWBShipment,4)) AS LastSegmentAWBShipment,"
            sqlQuery += "RTRIM(RIGHT(HomeAWB,4)) AS LastSegmentAWBHome,VendorCode,Boxes,MIdCode,ShippingDate, 1 as ScriptMode, IsLEAWB, AAO, AWB, IntegrationCode"
            sqlQuery = sqlQuery + " FROM qryFlowerOrderShipmentProductOrderLines  WHERE FlowerOrderShipmentId = " + FlowerOrderShipmentId.ToString + " AND POLineId = " + POLineId.ToString
            ' Both sort inputs pass through CleanOrderByPart before they are appended to ORDER BY.
            sqlQuery = sqlQuery + " ORDER BY " + CleanOrderByPart(SortBy) + " " + CleanOrderByPart(SortMode)
        Else
            sqlQuery = "SELECT POId,CustomerAccountNumber, POLineId, Slot, SlotNumber, BoxesInTransit, BoxesReceived, Pack, BoxCode, Name, ProductCode, Vendor, Customer, CustomerAccountNumber, InvoiceId , Reference,"
            sqlQuery += "SUBSTRING(AWBShipment, 1,LEN(AWBShipment) - 4) As FirstSegmentAWBShipment, SUBSTRING(HomeAWB, 1,LEN(HomeAWB) - 4) As FirstSegmentHomeAWB ,RTRIM(RIGHT(AWBShipment,4)) AS LastSegmentAWBShipment,"
            ' NULL AS IntegrationCode keeps the column set the same as in the product branch.
            sqlQuery += "RTRIM(RIGHT(HomeAWB,4)) AS LastSegmentAWBHome,VendorCode,Boxes,MIdCode,ShippingDate, 1 as ScriptMode, IsLEAWB, AAO, AWB, NULL AS IntegrationCode"
            sqlQuery = sqlQuery + " FROM qryFlowerOrderShipmentFlowerOrderLines  WHERE FlowerOrderShipmentId = " + FlowerOrderShipmentId.ToString + " AND POLineId = " + POLineId.ToString
            sqlQuery = sqlQuery + " ORDER BY " + CleanOrderByPart(SortBy) + " " + CleanOrderByPart(SortMode)
        End If
        Return MyBase.GetDataTable(sqlQuery)

    End Function

    Public Function GetFlowerOrderShipmentLinesByFlowerOrderShipmentId(FlowerOrderShipmentId As Integer, PurchaseOrderId As Integer, POType As Integer, SortBy As String, SortMode As String) As Object

        Dim sqlQuery As String
        If POType = POTypes.Products Then
            sqlQuery = "SELECT POId,CustomerAccountNumber, POLineId, Slot, SlotNumber, BoxesInTransit, BoxesReceived, Pack, BoxCode, Name, ProductCode, Vendor, Customer, CustomerAccountNumber, InvoiceId , Reference,"
            ' This variant also adds a constant POType column (1 here, 0 in the flower branch) and
            ' filters by FlowerOrderId instead of POLineId.
            sqlQuery += "SUBSTRING(AWBShipment, 1,LEN(AWBShipment) - 4) As FirstSegmentAWBShipment, 1 AS POType, SUBSTRING(HomeAWB, 1,LEN(HomeAWB) - 4) As FirstSegmentHomeAWB ,RTRIM(RIGHT(AWBShipment,4)) AS LastSegmentAWBShipment,"
            sqlQuery += "RTRIM(RIGHT(HomeAWB,4)) AS LastSegmentAWBHome,VendorCode,Boxes,MIdCode, ShippingDate, 1 as ScriptMode, IsLEAWB, AAO, AWB, IntegrationCode"
            sqlQuery = sqlQuery + " FROM qryFlowerOrderShipmentProductOrderLines  WHERE FlowerOrderShipmentId = " + FlowerOrderShipmentId.ToString + " AND FlowerOrderId = " + PurchaseOrderId.ToString
            sqlQuery = sqlQuery + " ORDER BY " + CleanOrderByPart(SortBy) + " " + CleanOrderByPart(SortMode)
        Else
            sqlQuery = "SELECT POId,CustomerAccountNumber, POLineId, Slot, SlotNumber, 0 AS POTYpe, BoxesInTransit, BoxesReceived, Pack, BoxCode, Name, ProductCode, Vendor, Customer, CustomerAccountNumber, InvoiceId , Reference,"
            sqlQuery += "SUBSTRING(AWBShipment, 1,LEN(AWBShipment) - 4) As FirstSegmentAWBShipment, SUBSTRING(HomeAWB, 1,LEN(HomeAWB) - 4) As FirstSegmentHomeAWB ,RTRIM(RIGHT(AWBShipment,4)) AS LastSegmentAWBShipment,"
            sqlQuery += "RTRIM(RIGHT(HomeAWB,4)) AS LastSegmentAWBHome,VendorCode,Boxes,MIdCode,ShippingDate, 1 as ScriptMode, IsLEAWB, AAO, AWB, NULL AS IntegrationCode"
            sqlQuery = sqlQuery + " FROM qryFlowerOrderShipmentFlowerOrderLines  WHERE FlowerOrderShipmentId = " + FlowerOrderShipmentId.ToString + " AND FlowerOrderId = " + PurchaseOrderId.ToString
            sqlQuery = sqlQuery + " ORDER BY " + CleanOrderByPart(SortBy) + " " + CleanOrderByPart(SortMode)
        End If
        Return MyBase.GetDataTable(sqlQuery)

    End Function

    ''' <summary>
    ''' Keeps letters, digits, underscore, space, comma, period and square brackets and drops every
    ''' other character; Nothing returns an empty string. For example, Name DESC;-- becomes Name
    ''' DESC.
    ''' </summary>
    Private Shared Function CleanOrderByPart(value As String) As String

        If value Is Nothing Then Return ""
        Dim sb As New StringBuilder
        For Each c As Char In value
            If Char.IsLetterOrDigit(c) OrElse c = "_"c OrElse c = " "c OrElse c = ","c OrElse c = "."c OrElse c = "["c OrElse c = "]"c Then
                sb.Append(c)
            End If
        Next
        Return sb.ToString()

    End Function

    ''' <summary>
    ''' Reads the vendor's PDFBoxLabelType on a separate connection and trims it; any failure yields
    ''' an empty string instead of an exception.
    ''' </summary>
    Public Function GetLabelTypePerVendor(VendorId As Integer) As Object

        Dim sqlQuery As String
        Dim Result As String
        Dim oconn As New SqlConnection(ConnString)
        Dim sqlcommand As New SqlCommand
        Try
            oconn.Open()
            sqlcommand.Connection = oconn
            sqlcommand.CommandType = CommandType.Text
            sqlQuery = "SELECT PDFBoxLabelType FROM qryVendors WHERE VendorId = " + VendorId.ToString
            sqlcommand.CommandText = sqlQuery
            ' An unknown vendor makes ExecuteScalar return Nothing, so ToString throws and the
            ' catch sets an empty string. A NULL column comes back as DBNull, whose text is also
            ' empty.
            Result = sqlcommand.ExecuteScalar().ToString().Trim()
            oconn.Close()
        Catch ex As Exception
            sqlcommand.Dispose()
            oconn.Close()
            Result = ""
        End Try
        Return Result

    End Function

    Public Function GetFlowerOrderShipmentLabelDocumentByPO(FlowerOrderShipmentId As Integer, PurchaseOrderId As Integer, PoType As Integer, SortBy As String, SortMode As String, Optional VendorIdForLabelType As Integer? = Nothing) As DataTable

        Dim dt As New DataTable
        Dim LabelType As String = ""
        ' Without a vendor id, LabelType stays empty, which leads to the per-box query below.
        If VendorIdForLabelType.HasValue Then LabelType = CStr(GetLabelTypePerVendor(VendorIdForLabelType.Value))
        If Not LabelType Is Nothing Then
            ' Only the exact text DetailedStandard selects the per-line query. Every other value,
            ' including the empty result of a failed lookup, selects the per-box query.
            If LabelType <> "DetailedStandard" Then
                dt = CType(GetFlowerOrderShipmentLinesBoxesByFlowerOrderShipmentId(FlowerOrderShipmentId, PurchaseOrderId, PoType, SortBy, SortMode), DataTable)
            Else
                dt = CType(GetFlowerOrderShipmentLinesByFlowerOrderShipmentId(FlowerOrderShipmentId, PurchaseOrderId, PoType, SortBy, SortMode), DataTable)
            End If
        Else
            dt = CType(GetFlowerOrderShipmentLinesBoxesByFlowerOrderShipmentId(FlowerOrderShipmentId, PurchaseOrderId, PoType, SortBy, SortMode), DataTable)
        End If
        ' Whichever query ran, its DataTable is passed to GetFlowerOrderShipmentLabelDocument to
        ' build the label document.
        Return GetFlowerOrderShipmentLabelDocument(dt)

    End Function

    ''' <summary>
    ''' Makes the same label-type choice as GetFlowerOrderShipmentLabelDocumentByPO, but limited to
    ''' one purchase order line.
    ''' </summary>
    Public Function GetFlowerOrderShipmentLabelDocumentByPOLine(FlowerOrderShipmentId As Integer, POLineId As Integer, PoType As Integer, SortBy As String, SortMode As String, Optional VendorIdForLabelType As Integer? = Nothing) As DataTable

        Dim dt As New DataTable
        Dim LabelType As String = ""
        If VendorIdForLabelType.HasValue Then LabelType = CStr(GetLabelTypePerVendor(VendorIdForLabelType.Value))
        If Not LabelType Is Nothing Then
            If LabelType <> "DetailedStandard" Then
                dt = CType(GetFlowerOrderShipmentLinesBoxesByPOLine(FlowerOrderShipmentId, POLineId, PoType, SortBy, SortMode), DataTable)
            Else
                dt = CType(GetFlowerOrderShipmentLinesByPOLine(FlowerOrderShipmentId, POLineId, PoType, SortBy, SortMode), DataTable)
            End If
        Else
            dt = CType(GetFlowerOrderShipmentLinesBoxesByPOLine(FlowerOrderShipmentId, POLineId, PoType, SortBy, SortMode), DataTable)
        End If
        Return GetFlowerOrderShipmentLabelDocument(dt)

    End Function

End Class
