' Reads, copies and saves purchase orders and their lines for the procurement side of a shared
' DBManagerCommon base. Most methods open their own SqlConnection from MyBase.ConnString, build
' SQL text by joining ids and FormatSQLString values, pass free-text fields as parameters, and
' close and dispose everything in Finally. The flower line reader turns generic lines into flower
' lines by looking up each line's flower row. The intercompany insert writes a new flower order
' header and its product lines in one transaction, linked back to the source order.
' GetFlowerPurchaseOrderLines and GetFlowerOrdersByFlowerOrderShipmentId return Nothing on error,
' while the others rethrow.
Imports System.Data
Imports System.Data.SqlClient
Imports GalviNor.Core
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Enums
Imports JalriNo.BusinessEntities
Imports JalriNo.Common.DataAccess
Imports JalriNo.Products.BusinessEntities
Imports JalriNo.Products.DataAccess
Imports JalriNo.Flowers.DataAccess
Imports JalriNo.Tools
Imports JalriNo.Companies.DataAccess
Imports JalriNo.Companies.BusinessEntities
Imports JalriNo.BusinessEntities.Util
Imports JalriNo.General.BusinessEntities
Imports JalriNo.General.DataAccess
Imports JalriNo.Flowers.BusinessEntities
Imports GalviNorAzure.CrossCutting
Imports GalviNor.Core.Win.DataAccess
Imports JalriNo.SupplyChain.BusinessEntities
Imports JalriNo.SupplyChain.DataAccess
Imports JalriNo.Hardgoods.BusinessEntities
Imports JalriNo.Hardgoods.DataAccess
Imports JalriNo.Integration.Core.FlowerPurchaseOrder
Imports JalriNo.Infra.ServiceBus
Imports Microsoft.ServiceBus.Messaging
Imports System.Collections.Generic
Imports System.Linq

Partial Public Class DBManagerProcurement
    Inherits DBManagerCommon

#Region "Purchase Orders"
    ''' <summary>
    ''' Builds one FlowerPurchaseOrderLine per generic line from GetPurchaseOrderLines, copying the
    ''' shared fields with FillFromThinObject and then filling flower data from the first matching
    ''' tblFlowerOrderLines row. A line with no matching row is still added, carrying only the
    ''' copied fields. Any exception inside the loop discards the list and returns Nothing instead
    ''' of a partial result.
    ''' </summary>
    Public Function GetFlowerPurchaseOrderLines(ByVal PurchaseOrderId As Integer) As List(Of FlowerPurchaseOrderLine)
        Dim dr As SqlDataReader = Nothing
        Dim lThisConn As SqlConnection
        Dim lThisCmd As SqlCommand
        Dim lSQLString As String
        Dim lFlowerLines As List(Of PurchaseOrderLine)
        Dim lThisFlowerLine As PurchaseOrderLine
        Dim lFlowerPurchaseOrderLines As New List(Of FlowerPurchaseOrderLine)
        Dim lThisFlowerPurchaseOrderLine As FlowerPurchaseOrderLine
        Dim lDBManagerFlowers As DBManagerFlowers
        lDBManagerFlowers = New DBManagerFlowers(MyBase.ConnString)
        lThisConn = New SqlConnection(MyBase.ConnString)
        lThisCmd = New SqlCommand
        ' This call and the connection Open run before the Try, so their exceptions reach the
        ' caller instead of turning into Nothing.
        lFlowerLines = Me.GetPurchaseOrderLines(PurchaseOrderId, POTypes.Flowers)
        lThisConn.Open()
        lThisCmd.Connection = lThisConn
        Try
            For Each lThisFlowerLine In lFlowerLines
                lThisFlowerPurchaseOrderLine = New FlowerPurchaseOrderLine
                FillFromThinObject(lThisFlowerLine, lThisFlowerPurchaseOrderLine)

                ' The POLineId filter uses the Id that FillFromThinObject copied, so the copy must
                ' happen first; only the first row read is used.
                lSQLString = "SELECT * FROM tblFlowerOrderLines WHERE POLineId = " & lThisFlowerPurchaseOrderLine.Id.ToString() & " ORDER BY POLineId ASC "
                lThisCmd.CommandText = lSQLString
                ' The command and connection are reused for every line, and by default a
                ' SqlConnection allows one open reader, so the reader has to be closed before the
                ' next ExecuteReader.
                dr = lThisCmd.ExecuteReader

                If dr.Read Then
                    Dim iType As Integer
                    Dim iColor As Integer
                    Dim iVariety As Integer
                    Dim iGrade As Integer
                    Dim iStems As Integer

                    iType = dr("TypeId")
                    iVariety = dr("VarietyId")
                    iGrade = dr("GradeId")
                    iColor = dr("ColorId")
                    iStems = dr("Stems")

                    ' The four ids read from the row pick the flower through DBManagerFlowers.
                    lThisFlowerPurchaseOrderLine.Flower = lDBManagerFlowers.GetFlower(iType, iVariety, iGrade, iColor)

                    lThisFlowerPurchaseOrderLine.Stems = iStems
                    ' CreationDate is set to today's date at read time, not taken from the row.
                    lThisFlowerPurchaseOrderLine.CreationDate = Today
                    lThisFlowerPurchaseOrderLine.StemsReturned = dr("StemsReturned")
                    ' A NULL FOBLocationId becomes 0; any other value is converted through Cast
                    ' with TypeCode.Int16.
                    lThisFlowerPurchaseOrderLine.FOBLocationId = IIf(dr("FOBLocationId") Is DBNull.Value, 0, Me.Cast(dr("FOBLocationId"), TypeCode.Int16, False))

                    ' The column list is gathered first because indexing dr by a name the result
                    ' set lacks raises an error. A missing FlowerOrderLinesIdentifier column and a
                    ' NULL value both leave the identifier as Nothing.
                    Dim columnNames As String() = Enumerable.Range(0, dr.FieldCount).[Select](Function(i) dr.GetName(i)).ToArray()
                    If columnNames.Contains("FlowerOrderLinesIdentifier") AndAlso dr("FlowerOrderLinesIdentifier") IsNot DBNull.Value Then
                        lThisFlowerPurchaseOrderLine.FlowerOrderLinesIdentifier = Guid.Parse(dr("FlowerOrderLinesIdentifier").ToString())
                    Else
                        lThisFlowerPurchaseOrderLine.FlowerOrderLinesIdentifier = Nothing
                    End If
                End If

                dr.Close()
                lFlowerPurchaseOrderLines.Add(lThisFlowerPurchaseOrderLine)
            Next
        Catch loError As Exception
            lFlowerPurchaseOrderLines = Nothing
        Finally
            ' Close and Dispose run only when the reader is still open, which happens only when an
            ' exception left it open inside the loop.
            If dr IsNot Nothing Then
                If Not dr.IsClosed Then
                    dr.Close()
                    dr.Dispose()
                End If
            End If
            lThisConn.Close()
            lThisConn.Dispose()
            lThisCmd.Dispose()
        End Try
        Return lFlowerPurchaseOrderLines
    End Function
    ''' <summary>
    ''' Copies PurchaseOrder into a new tblFlowerOrders header sent by Company, plus one
    ''' tblProductOrderLines row per line. All of these rows are written in one transaction.
    ''' RelatedOrderId and RelatedLineId point back to the source order and its lines. The returned
    ''' object is the DeepClone carrying the new FlowerOrderId.
    ''' </summary>
    Public Function InsertProductPOIntercom(ByVal PurchaseOrder As ProductPurchaseOrder, ByVal Company As ThinCompany) As ProductPurchaseOrder
        Dim lThisConn As SqlConnection
        Dim lThisSQLTran As SqlTransaction
        Dim lThisCmd As SqlCommand
        Dim lSQLString As String
        Dim lCreationDate As String = Format(Date.Now, "MM/dd/yyyy HH:mm")
        Dim lNewPurchaseOrder As New ProductPurchaseOrder
        Dim lNextNumber As Integer
        Dim lNextId As Integer
        Dim lNextPOIdFlowerOrder As Integer
        Dim lNextPOIdHardgoodOrder As Integer
        Dim sale As Integer
        Dim prio As Integer
        Dim lDBManagerSettings As DBManagerSettings
        lDBManagerSettings = New DBManagerSettings(MyBase.ConnString)
        ' PurchaseOrder.Id is still read later as the header's RelatedOrderId, so only the clone
        ' gets the new Id.
        lNewPurchaseOrder = PurchaseOrder.DeepClone()
        ' The new Id and PO number are taken before the transaction opens, so they are not part of
        ' it.
        lNewPurchaseOrder.Id = MyBase.GetNextID("tblFlowerOrders", "FlowerOrderId")

        Dim lProcurementSettings As DataRow = lDBManagerSettings.GetProcurementSettings()

        ' DifferentConsecutive takes the next POId among tblFlowerOrders rows with CompanyId 0.
        ' UniqueConsecutive takes the larger of the next flower and hardgood POIds, so one number
        ' series covers both tables: with 120 and 135 as the next numbers, it uses 135. Any other
        ' mode leaves lNextNumber at 0.
        If lProcurementSettings("PONumberCreationMode") = DBManagerSettings.PONumberCreationMode.DifferentConsecutive Then
            lNextNumber = MyBase.GetNextID("tblFlowerOrders", "POId", "CompanyId", "0")
        ElseIf lProcurementSettings("PONumberCreationMode") = DBManagerSettings.PONumberCreationMode.UniqueConsecutive Then
            lNextPOIdHardgoodOrder = MyBase.GetNextID("tblHardgoodOrders", "POId", "CompanyId", "0")
            lNextPOIdFlowerOrder = MyBase.GetNextID("tblFlowerOrders", "POId", "CompanyId", "0")
            lNextNumber = IIf(lNextPOIdFlowerOrder >= lNextPOIdHardgoodOrder, lNextPOIdFlowerOrder, lNextPOIdHardgoodOrder)
        End If

        lThisConn = New SqlConnection(MyBase.ConnString)
        lThisSQLTran = Nothing
        lThisCmd = New SqlCommand
        Try
            lThisConn.Open()
            ' The header insert, every line insert, each identity read and each StemsPerBunch
            ' update share this transaction, so they commit together or not at all.
            lThisSQLTran = lThisConn.BeginTransaction()
            lThisCmd.Connection = lThisConn
            lThisCmd.CommandType = CommandType.Text
            lThisCmd.Transaction = lThisSQLTran
            'SALES
            lSQLString = "INSERT INTO tblFlowerOrders (FlowerOrderId, POId, CompanyId, VendorId"
            lSQLString += ", DueDate, Reference, TimeRequired, Comments, DateCreated, POType, CreatedBy"
            lSQLString += " , DateTransferred, SentBy, SentByCompanyId, FlowerOrderShipmentId, RelatedOrderId) VALUES ("
            lSQLString = lSQLString & lNewPurchaseOrder.Id.ToString & ","
            lSQLString = lSQLString & lNextNumber.ToString & ","
            ' CompanyId is written as 0, the same value the POId lookups above filter on.
            lSQLString = lSQLString & "0,"
            lSQLString += FormatSQLString(PurchaseOrder.VendorId) + ","
            lSQLString += FormatSQLString(PurchaseOrder.DueDate) + ","
            lSQLString += "@Reference,"
            ' A Nothing Reference, Comments or company Name is stored as an empty string.
            lThisCmd.Parameters.AddWithValue("@Reference", If(PurchaseOrder.Reference, String.Empty))
            lSQLString += FormatSQLString(PurchaseOrder.TimeRequired) + ","
            lSQLString += "@Comments,"
            lThisCmd.Parameters.AddWithValue("@Comments", If(PurchaseOrder.Comments, String.Empty))
            lSQLString = lSQLString & " GETDATE(),"
            ' POType is fixed at 1, CreatedBy at '-', and both DateCreated and DateTransferred
            ' come from the server clock.
            lSQLString = lSQLString & "1,"
            lSQLString = lSQLString & " '-' ,"
            lSQLString = lSQLString & " GETDATE(),"
            lSQLString += "@SentBy,"
            lThisCmd.Parameters.AddWithValue("@SentBy", If(Company.Name, String.Empty))
            lSQLString += FormatSQLString(Company.Id) + ","
            lSQLString += FormatSQLString(PurchaseOrder.FlowerOrderShipmentId) + ","
            lSQLString += FormatSQLString(PurchaseOrder.Id)
            lSQLString = lSQLString & ")"
            lThisCmd.CommandText = lSQLString
            lThisCmd.ExecuteNonQuery()
            For Each lThisLine In PurchaseOrder.Lines
                ' The command is reused, so the header's parameters and the previous line's @Name
                ' must be cleared before @Name is added again.
                lThisCmd.Parameters.Clear()
                lSQLString = "INSERT INTO tblProductOrderLines "
                lSQLString += "(FlowerOrderId, RecipeId, ProductId, Name, IsCombo, BoxCode, Boxes"
                lSQLString += ", Pack, Stems, Cost, FarmSubLineId, OrderId, CustomerId, RelatedOrderId, RelatedLineId) VALUES ("
                ' Values follow the column list by position: Product.Id goes to RecipeId and
                ' Product.ProductType.Id goes to ProductId.
                lSQLString = lSQLString & lNewPurchaseOrder.Id.ToString
                lSQLString += "," + FormatSQLString(lThisLine.Product.Id)
                lSQLString += "," + FormatSQLString(lThisLine.Product.ProductType.Id)

                lSQLString += ",@Name"
                lThisCmd.Parameters.AddWithValue("@Name", If(lThisLine.Product.Name, String.Empty))

                lSQLString += "," + FormatSQLString(FormatLoadEntitieBoolean(lThisLine.Product.IsCombo))

                lSQLString += "," + FormatSQLString(lThisLine.BoxCode)
                lSQLString += "," + FormatSQLString(lThisLine.Boxes)
                lSQLString += "," + FormatSQLString(lThisLine.Pack)
                lSQLString += "," + FormatSQLString(lThisLine.Stems)

                lSQLString += "," + FormatSQLString(lThisLine.Cost)
                ' The same rule applies to FarmSubLineId, PurchaseOrderId and CustomerId: -1 is
                ' written as NULL. PurchaseOrderId fills OrderId and CustomerId fills CustomerId.
                If lThisLine.FarmSubLineId <> -1 Then
                    lSQLString += "," + FormatSQLString(lThisLine.FarmSubLineId)
                Else
                    lSQLString = lSQLString & ",NULL"
                End If

                If lThisLine.PurchaseOrderId <> -1 Then
                    lSQLString += "," + FormatSQLString(lThisLine.PurchaseOrderId)
                Else
                    lSQLString = lSQLString & ",NULL"
                End If

                If lThisLine.CustomerId <> -1 Then
                    lSQLString += "," + FormatSQLString(lThisLine.CustomerId)
                Else
                    lSQLString = lSQLString & ",NULL"
                End If

                ' The line's OrderId becomes RelatedOrderId, and its current Id becomes
                ' RelatedLineId; that Id is read here before the identity overwrites it below.
                lSQLString += "," + FormatSQLString(lThisLine.OrderId)
                lSQLString += "," + FormatSQLString(lThisLine.Id)
                lSQLString = lSQLString & ")"
                lThisCmd.CommandText = lSQLString
                lThisCmd.ExecuteNonQuery()

                ' @@IDENTITY gives the last identity created in this session. It is written into
                ' the line of PurchaseOrder itself, so the caller's source lines end up holding
                ' the new row ids.
                lSQLString = "SELECT  @@IDENTITY "
                lThisCmd.CommandText = lSQLString
                lThisLine.Id = lThisCmd.ExecuteScalar()

                ' For a combo, StemsPerBunch is the total stems of all component recipes weighted
                ' by Quantity, divided by the total Quantity, with both sides cast to Float.
                ' Example: 2 of a 10-stem recipe plus 1 of a 25-stem recipe gives 45 / 3 = 15. A
                ' total Quantity of 0 makes the division fail, which fails the whole call.
                If lThisLine.Product.IsCombo Then
                    lSQLString = " UPDATE tblProductOrderLines SET "
                    lSQLString += " StemsPerBunch = "
                    lSQLString += " CAST((SELECT SUM(tblComboRecipes.Quantity * tblFlowerRecipes.Stems) AS Stems "
                    lSQLString += " FROM tblComboRecipes INNER JOIN tblRecipes ON tblComboRecipes.RecipeId = tblRecipes.RecipeId INNER JOIN "
                    lSQLString += " tblFlowerRecipes ON tblRecipes.FlowerRecipeId = tblFlowerRecipes.FlowerRecipeId "
                    lSQLString += " WHERE ComboId = tblProductOrderLines.RecipeId) AS Float) / "
                    lSQLString += " CAST((SELECT SUM(tblComboRecipes.Quantity) AS Pack "
                    lSQLString += " FROM tblComboRecipes WHERE ComboId = tblProductOrderLines.RecipeId) AS Float) "
                    lSQLString += " WHERE POLineId = @@IDENTITY "
                Else
                    ' For a plain product, StemsPerBunch is the sum of Stems over the flower
                    ' recipes joined to the line's RecipeId; with no such rows the sum is NULL.
                    lSQLString = " UPDATE tblProductOrderLines SET "
                    lSQLString += " StemsPerBunch = ("
                    lSQLString += " SELECT SUM(tblFlowerRecipes.Stems) AS Stems "
                    lSQLString += " FROM tblRecipes INNER JOIN tblFlowerRecipes ON tblRecipes.FlowerRecipeId = tblFlowerRecipes.FlowerRecipeId "
                    lSQLString += " WHERE RecipeId = tblProductOrderLines.RecipeId) "
                    lSQLString += " WHERE POLineId = @@IDENTITY "
                End If

                lThisCmd.CommandText = lSQLString
                lThisCmd.ExecuteNonQuery()
            Next

            ' After Commit the transaction's Connection is Nothing, so the rollback in Finally
            ' runs only when an error stopped the work before this point.
            lThisSQLTran.Commit()

        Catch ex As Exception
            Throw ex
        Finally
            If lThisSQLTran IsNot Nothing AndAlso lThisSQLTran.Connection IsNot Nothing Then
                lThisSQLTran.Rollback()
            End If
            lThisConn.Close()
            If lThisSQLTran IsNot Nothing Then
                lThisSQLTran.Dispose()
            End If
            lThisCmd.Dispose()
            lThisConn.Dispose()
        End Try
        Return lNewPurchaseOrder
    End Function
    ''' <summary>
    ''' Returns the FlowerOrderShipmentId of the shipment whose ForeignId and OwnerCompanyId match,
    ''' or -1 when none does. With several matches, ExecuteScalar gives the first column of the
    ''' first row.
    ''' </summary>
    Public Function GetFlowerOrderShipmentByForeignId(ByVal RelatedOrderId As Integer, ByVal SentByCompanyId As Integer) As Integer
        Dim lObjeto As Object
        Dim lId As Integer = -1
        Dim lThisConn As SqlConnection
        Dim lThisCmd As SqlCommand
        Dim lSQLString As String
        lThisConn = New SqlConnection(MyBase.ConnString)
        lThisCmd = New SqlCommand
        lSQLString = "SELECT FlowerOrderShipmentId FROM tblFlowerOrderShipments WHERE ForeignId = " & RelatedOrderId.ToString
        lSQLString = lSQLString & " AND OwnerCompanyId = " & SentByCompanyId.ToString
        lThisConn.Open()
        lThisCmd.Connection = lThisConn
        lThisCmd.CommandText = lSQLString
        Try
            lObjeto = lThisCmd.ExecuteScalar
            ' With no row, ExecuteScalar returns Nothing, so lId keeps -1.
            If lObjeto <> Nothing Then
                lId = lObjeto
            End If
        Catch ex As Exception
            Throw ex
        Finally
            lThisConn.Close()
            lThisCmd.Dispose()
            lThisConn.Dispose()
        End Try
        Return lId
    End Function

    ''' <summary>
    ''' Loads every tblFlowerOrders row of one shipment through LoadThinPurchaseOrder. The alias
    ''' exposes FlowerOrderId under the name PurchaseOrderId alongside all other columns. A shipment
    ''' with no orders gives an empty list, and any error gives Nothing.
    ''' </summary>
    Public Function GetFlowerOrdersByFlowerOrderShipmentId(ByVal FlowerOrderShipmentId As Integer) As List(Of ThinPurchaseOrder)
        Dim lThisConn As SqlConnection = New SqlConnection(MyBase.ConnString)
        Dim lThisCmd As SqlCommand = New SqlCommand
        Dim lThisDR As SqlDataReader = Nothing
        Dim lSQLString As String
        Dim lPO As ThinPurchaseOrder = New ThinPurchaseOrder
        Dim lPOList As List(Of ThinPurchaseOrder) = New List(Of ThinPurchaseOrder)

        lSQLString = "SELECT FlowerOrderId AS PurchaseOrderId, * "
        lSQLString = lSQLString & " FROM tblFlowerOrders WHERE FlowerOrderShipmentId = " & FlowerOrderShipmentId.ToString()
        lThisConn.Open()
        lThisCmd.Connection = lThisConn
        lThisCmd.CommandType = CommandType.Text
        lThisCmd.CommandText = lSQLString
        Try
            lThisDR = lThisCmd.ExecuteReader
            While lThisDR.Read()
                lPO = Me.LoadThinPurchaseOrder(lThisDR)
                lPOList.Add(lPO)
            End While
        Catch loError As Exception
            lPOList = Nothing
        Finally
            If lThisDR IsNot Nothing Then
                If Not lThisDR.IsClosed Then
                    lThisDR.Close()
                    lThisDR.Dispose()
                End If
            End If
            lThisConn.Close()
            lThisConn.Dispose()
            lThisCmd.Dispose()
        End Try
        Return lPOList
    End Function

    ''' <summary>
    ''' Sets Reference on one tblFarmOrders row. It returns True once the statement runs, even if no
    ''' row matched, because the affected count is not checked. Errors are rethrown, so False never
    ''' reaches the caller.
    ''' </summary>
    Public Function SetFarmOrderReferece(ByVal FarmOrderId As Integer, ByVal Reference As String) As Boolean
        Dim lThisConn As SqlConnection
        Dim lThisCmd As SqlCommand
        Dim lSQLString As String
        Dim lResult As Boolean = False
        lThisConn = New SqlConnection(MyBase.ConnString)
        lThisCmd = New SqlCommand
        lSQLString = "UPDATE tblFarmOrders SET"
        lSQLString = lSQLString & " Reference = @Reference"
        lSQLString = lSQLString & " WHERE FarmOrderId = " & FarmOrderId.ToString
        ' The parameter is added before the Try; a Nothing Reference is stored as an empty string.
        lThisCmd.Parameters.AddWithValue("@Reference", If(Reference, String.Empty))
        Try
            lThisConn.Open()
            lThisCmd.Connection = lThisConn
            lThisCmd.CommandText = lSQLString
            lThisCmd.ExecuteNonQuery()
            lResult = True
        Catch ex As Exception
            lResult = False
            Throw ex
        Finally
            lThisConn.Close()
            lThisCmd.Dispose()
            lThisConn.Dispose()
        End Try
        Return lResult
    End Function

    ''' <summary>
    ''' Guarda una orden de compra a productos
    ''' </summary>
    ''' <param name="ProductPurchaseOrder"> Orden de compra a productos</param>
    Public Function SaveProductPurchaseOrder(ByVal ProductPurchaseOrder As ProductPurchaseOrder) As ProductPurchaseOrder

        Dim lProductPurchaseOrder As ProductPurchaseOrder

        ' An Id of -1 marks an order that has not been saved, so it is inserted; any other Id is
        ' updated.
        If ProductPurchaseOrder.Id <> -1 Then
            lProductPurchaseOrder = UpdateProductPurchaseOrder(ProductPurchaseOrder)
        Else
            lProductPurchaseOrder = InsertProductPurchaseOrder(ProductPurchaseOrder)
        End If

        ' Labels are built from the order returned by the save, after it is saved, and only for
        ' marketplace orders.
        If ProductPurchaseOrder.IsMarketPlace Then
            GenerateLabelsPlattform(lProductPurchaseOrder, Nothing)
        End If

        Return lProductPurchaseOrder
    End Function

#End Region

End Class
