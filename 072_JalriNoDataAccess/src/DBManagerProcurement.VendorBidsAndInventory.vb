' Reads vendor bids on farm lines and vendor flower inventory, and turns chosen inventory rows
' into unsaved purchase-order lines. Accepting bids writes an accepted-bid row and raises the farm
' line's negotiated boxes, with all bids sharing one transaction. Boxes still available for an
' inventory row are its Boxes minus the sum of Boxes in
' tblVendorsFlowersInventoryPurchaseOrderLines for that row. SaveVendorInventoryToPO and
' UpdateVendorInventoryToPO write that link table, so they lower the availability that
' GetVendorsInventory and GetVendorFlowersInventoryBoxesAvailable report.
' GetProductLinesFromVendorFlowersInventoryIds loads inventory rows, finds or creates a flower
' recipe for each, and hands each to CreatePurchasOrderLineFromVendorFlowersInventoryIds to build
' a line.
Imports JalriNo.Common.DataAccess
Imports JalriNo.BusinessEntities
Imports JalriNo.BusinessEntities.ExceptionOperations
Imports JalriNo.DataAccessInterfaces
Imports System.Data.SqlClient
Imports GalviNor
Imports JalriNo.Companies.BusinessEntities
Imports JalriNo.Companies.DataAccess
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Flowers.BusinessEntities
Imports JalriNo.Products.DataAccess
Imports JalriNo.Products.BusinessEntities
Imports JalriNo.Flowers.DataAccess
Imports JalriNo.Hardgoods.DataAccess
Imports JalriNo.Hardgoods.BusinessEntities
Imports JalriNo.SupplyChain.DataAccess
Imports JalriNo.SupplyChain.BusinessEntities
Imports JalriNo.Integration.Core
Imports JalriNo.Common
Imports JalriNo.GeneralClasses
Imports JalriNo.Enums
Imports JalriNo.Products.Classes
Imports JalriNo.General.DataAccess
Imports JalriNo.General.BusinessEntities

Partial Public Class DBManagerProcurement
    Inherits DBManagerCommon
#Region "Farm lines"
    ''' <summary>
    ''' Opens its own connection and reads the bid by id. With no matching row it returns the empty
    ''' FarmLinesVendorBids created above, not Nothing. Any exception returns Nothing, so callers
    ''' see three outcomes: a loaded bid, a blank bid or Nothing.
    ''' </summary>
    Public Function GetFarmLinesVendorBids(ByVal FarmLinesVendorBidsId As Integer) As FarmLinesVendorBids
        Dim Connection As New SqlClient.SqlConnection(ConnString)
        Dim Command As New SqlClient.SqlCommand
        Dim DataReader As SqlClient.SqlDataReader
        Dim SPName As String = ""
        Dim FarmLinesVendorBids As New FarmLinesVendorBids
        Try
            Connection.Open()
            Command.Connection = Connection
            Command.CommandType = CommandType.Text
            SPName = "SELECT * FROM tblFarmLinesVendorBids WHERE FarmLineVendorBidId = " & FarmLinesVendorBidsId.ToString
            Command.CommandText = SPName
            DataReader = Command.ExecuteReader

            While DataReader.Read
                FarmLinesVendorBids = New FarmLinesVendorBids
                ' Each row replaces the previous result, so if several rows matched, the last one
                ' read would be returned.
                FarmLinesVendorBids = LoadFarmLinesVendorBids(DataReader)
            End While
        Catch ex As Exception
            FarmLinesVendorBids = Nothing
        Finally
            Connection.Close()
            Connection.Dispose()
            Command.Dispose()
        End Try
        Return FarmLinesVendorBids
    End Function

    ''' <summary>
    ''' Maps the reader's current row, so the caller must already have called Read. CType on a
    ''' DBNull column throws InvalidCastException, so every column read here must be non-null.
    ''' Vendor is not read from the row: it is resolved through DBManagerVendors.GetVendor with the
    ''' row's VendorId.
    ''' </summary>
    Public Function LoadFarmLinesVendorBids(ByVal DataReader As IDataReader) As FarmLinesVendorBids
        Dim DBManagerVendors As New DBManagerVendors(ConnString)
        Dim FarmLinesVendorBids As New FarmLinesVendorBids
        FarmLinesVendorBids.FarmLineVendorBidId = CType(DataReader("FarmLineVendorBidId"), Integer)
        FarmLinesVendorBids.FarmLineId = CType(DataReader("FarmLineId"), Integer)
        FarmLinesVendorBids.Price = CType(DataReader("Price"), Decimal)
        FarmLinesVendorBids.Boxes = CType(DataReader("Boxes"), Integer)
        FarmLinesVendorBids.DateCreated = CType(DataReader("DateCreated"), DateTime)
        FarmLinesVendorBids.Vendor = DBManagerVendors.GetVendor(CType(DataReader("VendorId"), Integer))

        Return FarmLinesVendorBids
    End Function

    ''' <summary>
    ''' Takes a comma-separated list of bid ids, for example "12,15". For each bid it inserts an
    ''' accepted-bid row and adds that bid's Boxes to NegotiatedBoxes on its farm line. Example: bid
    ''' 12 with 5 boxes on FarmLineId 7 inserts (12, 5, GETDATE()) and runs NegotiatedBoxes + 5
    ''' WHERE SubLineId = 7. Returns True only after every bid has been committed.
    ''' </summary>
    Public Function AcceptFarmLinesVendorBid(ByVal FarmLinesVendorBidIds As String) As Boolean
        Dim Connection As New SqlClient.SqlConnection(ConnString)
        Dim Command As New SqlClient.SqlCommand
        Dim Transaction As Data.SqlClient.SqlTransaction
        Dim SPName As String = ""
        ' A trailing comma or blank entry yields an empty string. CType then fails on it at the
        ' lookup below, inside the Try, which rolls back the bids already written and returns
        ' False.
        Dim VendorBidIds() As String = Split(FarmLinesVendorBidIds.ToString(), ",")

        Try
            Connection.Open()
            Transaction = Connection.BeginTransaction
            Command.Connection = Connection
            Command.CommandType = CommandType.Text
            Command.Transaction = Transaction

            Dim VendorBid As FarmLinesVendorBids

            For Each VendorBidId As String In VendorBidIds
                VendorBid = New FarmLinesVendorBids
                ' GetFarmLinesVendorBids opens its own connection, so this read does not run on
                ' the transaction below. A Nothing result makes the next property access throw,
                ' which triggers the rollback.
                VendorBid = GetFarmLinesVendorBids(CType(VendorBidId, Integer))

                '=================================================================
                'Insert record into farm lines accepted bids table
                '=================================================================
                SPName = " INSERT INTO tblFarmLinesAcceptedVendorBids "
                SPName &= "(FarmLineVendorBidId,Boxes,DateCreated) VALUES ("
                SPName &= VendorBid.FarmLineVendorBidId.ToString & ","
                SPName &= VendorBid.Boxes.ToString & ","
                SPName &= "GETDATE()"
                SPName &= ")"
                Command.CommandText = SPName
                Command.ExecuteNonQuery()
                '=================================================================

                '=================================================================
                'Update negotiated boxes 
                '=================================================================
                SPName = " UPDATE tblFarmLines SET " &
                    " NegotiatedBoxes = NegotiatedBoxes + " & VendorBid.Boxes.ToString
                ' The bid's FarmLineId is matched against the SubLineId column of tblFarmLines.
                SPName &= " WHERE SubLineId = " & VendorBid.FarmLineId.ToString
                Command.CommandText = SPName
                Command.ExecuteNonQuery()
                '=================================================================
            Next
            ' Commit happens only after the loop, so either all listed bids are accepted or none
            ' are.
            Transaction.Commit()
        Catch ex As Exception
            ' Transaction is still Nothing if Open or BeginTransaction failed, and then there is
            ' nothing to roll back.
            If Transaction IsNot Nothing Then Transaction.Rollback()
            Return False
        Finally
            Connection.Close()
            Connection.Dispose()
            Command.Dispose()
        End Try
        Return True

    End Function

    ''' <summary>
    ''' Returns inventory rows for one flower type, optionally narrowed to one vendor and one box
    ''' code. Each row carries an Available column computed in SQL. Example: an inventory row with
    ''' 10 boxes and link rows of 3 and 4 gives Available = 3. With no link rows the inner SUM is
    ''' NULL, the ISNULL turns it into 0, and Available = 10. The outer ISNULL returns 0 when the
    ''' inventory Boxes itself is NULL.
    ''' </summary>
    Public Function GetVendorsInventory(ByVal FlowerId As Integer,
                                        ByVal VendorId As Integer?,
                                        ByVal BoxeCode As String) As DataTable
        Dim Filter As String = ""
        Filter = " SELECT ISNULL(qryVendorsFlowersInventory.boxes - "
        Filter &= " (SELECT ISNULL(SUM(Boxes),0) FROM tblVendorsFlowersInventoryPurchaseOrderLines "
        Filter &= " WHERE tblVendorsFlowersInventoryPurchaseOrderLines.VendorFlowerInventoryId = qryVendorsFlowersInventory.VendorFlowerInventoryId),0) AS Available, * "
        Filter &= " FROM qryVendorsFlowersInventory "
        Filter &= " WHERE qryVendorsFlowersInventory.FlowerTypeId = " & FlowerId.ToString
        If VendorId.HasValue Then
            Filter &= " AND qryVendorsFlowersInventory.VendorId = " & VendorId.ToString
        End If
        ' BoxeCode must not be Nothing, because Trim is called on it. Blank or whitespace-only
        ' codes skip the box code filter.
        If BoxeCode.Trim <> "" Then
            ' Doubling single quotes keeps a code such as O'B inside the quoted SQL literal.
            Filter &= " AND qryVendorsFlowersInventory.BoxCode = '" & BoxeCode.Trim.Replace("'", "''") & "'"
        End If

        Return GetDataTable(Filter)
    End Function


    ''' <summary>
    ''' BoxesToPO and VendorFlowerInventoryIds are comma lists. Box counts are paired by position
    ''' with the inventory rows in the order the query returns them, using iCount. For each row an
    ''' existing recipe is reused or a new one is inserted, and a purchase-order line is built but
    ''' not saved. Returns an empty list when no inventory rows come back.
    ''' </summary>
    Public Function GetProductLinesFromVendorFlowersInventoryIds(ByVal BoxesToPO As String, ByVal VendorFlowerInventoryIds As String) As List(Of ProductPurchaseOrderLine)
        Dim ProcurementManager As New DBManagerProcurement(ConnString)
        Dim DbManagerProduct As New JalriNo.Products.DataAccess.DBManagerProducts(ConnString)
        Dim DBManagerFlowers As New DBManagerFlowers(ConnString)
        Dim VendorsFlowersInventories As New List(Of VendorsFlowersInventory)
        Dim ProductPurchaseOrderLines As New List(Of ProductPurchaseOrderLine)

        Dim BoxeCodes As New List(Of String)
        Dim VendorFlowerInventoryIdArray() As String = VendorFlowerInventoryIds.Split(",")
        Dim BoxesToPOArray() As String = BoxesToPO.Split(",")
        Dim BoxesToPOItems As New List(Of String)

        For i = 0 To BoxesToPOArray.Length - 1
            BoxesToPOItems.Add(BoxesToPOArray(i).ToString)
        Next

        For i = 0 To VendorFlowerInventoryIdArray.Length - 1
            BoxeCodes.Add(BoxesToPOArray(i).ToString)
        Next

        ' Left drops the last character, so the id list is expected to end with a comma, for
        ' example "5,9," becomes "5,9". An empty string gives a length of -1, and Left throws
        ' ArgumentException.
        VendorFlowerInventoryIds = Left(VendorFlowerInventoryIds, VendorFlowerInventoryIds.Length - 1)
        ' On a query failure this method returns Nothing rather than an empty list.
        VendorsFlowersInventories = GetFromVendorFlowersInventoryIds(VendorFlowerInventoryIds)

        Dim iCount As Integer = 0

        Dim RecipeId As Integer?
        Dim FlowerRecipeComponents As ThinFlowerComponent
        Dim Flower As Flower
        Dim FlowerGrade As FlowerGrade
        Dim HardgoodComponent As ThinHardgoodComponent
        Dim ProductName As String
        Dim Recipe As Recipe
        Dim BoxesToCreate As Integer

        If VendorsFlowersInventories.Count > 0 Then
            For Each VendorFlowerInventory As VendorsFlowersInventory In VendorsFlowersInventories
                ' Recipes are matched on type, color, grade, variety and stems per bunch. A row
                ' differing in any of these gets its own recipe.
                RecipeId = DbManagerProduct.GetFlowerRecipeId(VendorFlowerInventory.FlowerTypeId,
                                                              VendorFlowerInventory.FlowerColorId,
                                                              VendorFlowerInventory.FlowerGradeId,
                                                              VendorFlowerInventory.FlowerVarietyId,
                                                              VendorFlowerInventory.StemsPerBunch)

                If RecipeId.HasValue Then
                    Recipe = DbManagerProduct.GetRecipe(RecipeId.Value, False)
                Else
                    '====================================================================
                    'The recipe does not exist we need to create it
                    '===================================================================
                    ProductName = ""
                    FlowerRecipeComponents = New ThinFlowerComponent
                    Flower = New Flower
                    FlowerGrade = New FlowerGrade
                    ' The new recipe is named from the flower's complete name for the same type,
                    ' grade, color and variety used in the lookup above.
                    ProductName = DBManagerFlowers.GetFlowerCompleteName(VendorFlowerInventory.FlowerTypeId,
                                                                        VendorFlowerInventory.FlowerGradeId,
                                                                        VendorFlowerInventory.FlowerColorId,
                                                                        VendorFlowerInventory.FlowerVarietyId)

                    Recipe = New Recipe()
                    Recipe.Name = ProductName
                    Recipe.FlowerRecipe = New FlowerRecipe()
                    Recipe.FlowerRecipe.Id = -1
                    Recipe.FlowerRecipe.FlowerComponents = New List(Of ThinFlowerComponent)

                    FlowerRecipeComponents.Flower.Type.Id = VendorFlowerInventory.FlowerTypeId
                    FlowerRecipeComponents.Flower.Grade.Id = VendorFlowerInventory.FlowerGradeId
                    ' Color and variety are nullable on the inventory row and are set on the
                    ' component only when present.
                    If VendorFlowerInventory.FlowerColorId.HasValue Then
                        FlowerRecipeComponents.Flower.Color = New FlowerColor() With {.Id = VendorFlowerInventory.FlowerColorId.Value}
                    End If
                    If VendorFlowerInventory.FlowerVarietyId.HasValue Then
                        FlowerRecipeComponents.Flower.Variety = New FlowerVariety() With {.Id = VendorFlowerInventory.FlowerVarietyId.Value}
                    End If
                    ' The component quantity is the stems in one box, so a 250-stem box gives a
                    ' flower component of 250.
                    FlowerRecipeComponents.Quantity = VendorFlowerInventory.StemsPerBox
                    Recipe.FlowerRecipe.FlowerComponents.Add(FlowerRecipeComponents)

                    HardgoodComponent = New ThinHardgoodComponent()
                    HardgoodComponent.Hardgood = New ThinHardgood
                    Recipe.HardgoodRecipe = New HardgoodRecipe()
                    Recipe.HardgoodRecipe.Id = -1
                    Recipe.ProductType.Id = 4
                    Recipe.Season.Id = 0
                    Recipe.Collection.Id = 0
                    Recipe.LifeCycle = ProductLifeCycle.Active

                    HardgoodComponent.Quantity = 0
                    HardgoodComponent.Hardgood.Name = ""
                    HardgoodComponent.Hardgood.HardgoodType = New HardgoodType()
                    HardgoodComponent.Hardgood.HardgoodType.Name = ""
                    ' The recipe gets one hardgood component with quantity 0, whose hardgood id is
                    ' the one GetHardgoodRecipeId returns for the name "[NO HARDGOOD]".
                    HardgoodComponent.Hardgood.Id = DbManagerProduct.GetHardgoodRecipeId("[NO HARDGOOD]")

                    Recipe.HardgoodRecipe.HardgoodComponents.Add(HardgoodComponent)

                    ' The returned Recipe replaces the local one, and its Id is the one the
                    ' purchase-order line references below.
                    Recipe = DbManagerProduct.InsertNewRecipe(Recipe, Nothing)

                    '==========================================================================================
                End If
                ' A blank or non-numeric box entry makes CType throw here, and nothing in this
                ' method catches it. BoxesToPO needs at least as many entries as rows returned.
                BoxesToCreate = CType(BoxesToPOItems(iCount), Integer)

                ProductPurchaseOrderLines.Add(ProcurementManager.CreatePurchasOrderLineFromVendorFlowersInventoryIds(VendorFlowerInventory,
                                                                                                           BoxesToCreate,
                                                                                                           Recipe.Id))
                ' iCount advances once per returned inventory row, keeping it aligned with the
                ' next box count.
                iCount += 1
            Next
        End If
        Return ProductPurchaseOrderLines
    End Function

    ''' <summary>
    ''' Loads the inventory rows whose ids appear in a comma list. Entries are trimmed, and only
    ''' those that parse as integers are kept, so " 5, x,9" queries "5,9". If none parse, the SQL
    ''' ends with IN ( ), the command fails, and the method returns Nothing. Any other error also
    ''' returns Nothing, while a valid query with no matches returns an empty list.
    ''' </summary>
    Public Function GetFromVendorFlowersInventoryIds(ByVal VendorFlowerInventoryIds As String) As List(Of VendorsFlowersInventory)
        Dim SPName As String = ""
        Dim Connection As New SqlClient.SqlConnection(ConnString)
        Dim Command As New SqlClient.SqlCommand
        Dim DataReader As SqlClient.SqlDataReader
        Dim VendorsFlowersInventory As New VendorsFlowersInventory
        Dim VendorsFlowersInventories As New List(Of VendorsFlowersInventory)

        Try
            Connection.Open()
            Command.Connection = Connection
            Command.CommandType = CommandType.Text

            Dim SafeIds As New List(Of String)
            Dim IdValue As Integer
            For Each IdItem As String In VendorFlowerInventoryIds.Split(","c)
                If Integer.TryParse(IdItem.Trim, IdValue) Then SafeIds.Add(IdValue.ToString)
            Next

            SPName = " SELECT * FROM "
            SPName &= " qryVendorsFlowersInventory WHERE VendorFlowerInventoryId IN ( " & String.Join(",", SafeIds) & ")"

            Command.CommandText = SPName

            DataReader = Command.ExecuteReader

            While DataReader.Read
                VendorsFlowersInventory = New VendorsFlowersInventory
                VendorsFlowersInventory = LoadVendorsFlowersInventory(DataReader)
                VendorsFlowersInventories.Add(VendorsFlowersInventory)
            End While
        Catch ex As Exception
            VendorsFlowersInventories = Nothing
        Finally
            Connection.Close()
            Connection.Dispose()
            Command.Dispose()
        End Try
        Return VendorsFlowersInventories
    End Function


    ''' <summary>
    ''' Builds one purchase-order line in memory from an inventory row, a box count and a recipe id;
    ''' nothing is written to the database. The product is fetched with DBManagerProducts.GetProduct
    ''' using the recipe id. The line's name, box code, pack and stems come from that product and
    ''' the inventory row. Costs and counters start at 0, and the id and link fields start at -1. If
    ''' GetProduct or a later assignment throws, the exception is swallowed and the line is returned
    ''' with only the fields set before the failure.
    ''' </summary>
    Public Function CreatePurchasOrderLineFromVendorFlowersInventoryIds(ByVal VendorFlowerInventory As VendorsFlowersInventory,
                                                                        ByVal AddedBoxes As Integer, ByVal RecipeId As Integer) As ProductPurchaseOrderLine
        Dim SPName As String = ""
        Dim DBManagerProduct As New DBManagerProducts(ConnString)
        Dim Connection As New SqlClient.SqlConnection(ConnString)
        Dim Command As New SqlClient.SqlCommand
        Dim DataReader As SqlClient.SqlDataReader
        Dim ProductPurchaseOrderLine As New ProductPurchaseOrderLine
        Dim ProductPurchaseOrderLines As New List(Of ProductPurchaseOrderLine)
        Dim Recipe As Product
        Dim VendorName As String
        Dim FlowerCompleteName As String
        Try

            ProductPurchaseOrderLine = New ProductPurchaseOrderLine
            Recipe = DBManagerProduct.GetProduct(RecipeId)

            ProductPurchaseOrderLine.Id = -1
            ProductPurchaseOrderLine.PurchaseOrderId = -1
            ProductPurchaseOrderLine.VendorFlowerInventoryId = VendorFlowerInventory.Id
            ProductPurchaseOrderLine.Product = Recipe
            ProductPurchaseOrderLine.Name = Recipe.Name
            ProductPurchaseOrderLine.BoxCode = VendorFlowerInventory.BoxCode
            ProductPurchaseOrderLine.Pack = VendorFlowerInventory.Pack
            ' Stems is the per-box stem count, not a total; the box count goes separately into
            ' Boxes.
            ProductPurchaseOrderLine.Stems = VendorFlowerInventory.StemsPerBox
            ProductPurchaseOrderLine.Boxes = AddedBoxes
            ProductPurchaseOrderLine.CostUnit = 0
            ProductPurchaseOrderLine.CostPerUnit = 0
            ProductPurchaseOrderLine.Cost = 0
            ProductPurchaseOrderLine.CustomerId = -1
            ProductPurchaseOrderLine.DateLabelsPrinted = DBManagerCommon.GetDateNullValue()
            ProductPurchaseOrderLine.LabelsPrinted = 0
            ProductPurchaseOrderLine.BoxesReceived = 0
            ProductPurchaseOrderLine.BoxesInspected = 0
            ProductPurchaseOrderLine.OrderId = -1
            ProductPurchaseOrderLine.RelatedLineId = -1
            ProductPurchaseOrderLine.FarmSubLineId = -1


        Catch ex As Exception
            ProductPurchaseOrderLines = Nothing
        Finally
            Connection.Close()
            Connection.Dispose()
            Command.Dispose()
        End Try
        Return ProductPurchaseOrderLine
    End Function

    ''' <summary>
    ''' Every column passes through Cast with a TypeCode before CType. Color and variety are the
    ''' only columns converted to Integer?, matching the HasValue checks made when building recipes.
    ''' The DateCreated column fills CreationDate.
    ''' </summary>
    Private Function LoadVendorsFlowersInventory(ByVal DataReader As IDataReader) As VendorsFlowersInventory
        Dim VendorsFlowersInventory As New VendorsFlowersInventory
        VendorsFlowersInventory.Id = CType(Cast(DataReader("VendorFlowerInventoryId"), TypeCode.Int32, False), Integer)
        VendorsFlowersInventory.VendorId = CType(Cast(DataReader("VendorId"), TypeCode.Int32, False), Integer)
        VendorsFlowersInventory.FlowerTypeId = CType(Cast(DataReader("FlowerTypeId"), TypeCode.Int32, False), Integer)
        VendorsFlowersInventory.FlowerGradeId = CType(Cast(DataReader("FlowerGradeId"), TypeCode.Int32, False), Integer)
        VendorsFlowersInventory.FlowerColorId = CType(Cast(DataReader("FlowerColorId"), TypeCode.Int32, False), Integer?)
        VendorsFlowersInventory.FlowerVarietyId = CType(Cast(DataReader("FlowerVarietyId"), TypeCode.Int32, False), Integer?)
        VendorsFlowersInventory.StemsPerBox = CType(Cast(DataReader("StemsPerBox"), TypeCode.Int32, False), Integer)


        VendorsFlowersInventory.StemsPerBunch = CType(Cast(DataReader("StemsPerBunch"), TypeCode.Int32, False), Integer)
        VendorsFlowersInventory.TotalStems = CType(Cast(DataReader("TotalStems"), TypeCode.Int32, False), Integer)
        VendorsFlowersInventory.Boxes = CType(Cast(DataReader("Boxes"), TypeCode.Int32, False), Integer)
        VendorsFlowersInventory.BoxCode = CType(Cast(DataReader("BoxCode"), TypeCode.String, False), String)
        VendorsFlowersInventory.CreationDate = CType(Cast(DataReader("DateCreated"), TypeCode.DateTime, False), DateTime)
        VendorsFlowersInventory.PackUnit = CType(Cast(DataReader("PackUnit"), TypeCode.Int32, False), Integer)
        VendorsFlowersInventory.Pack = CType(Cast(DataReader("Pack"), TypeCode.Int32, False), Integer)

        Return VendorsFlowersInventory
    End Function

    ''' <summary>
    ''' Links a number of boxes from an inventory row to a purchase-order line; the new row lowers
    ''' that inventory row's availability. With ContextCommand, the SQL runs on the caller's command
    ''' and transaction, and commit, rollback and disposal are left to the caller. Without it, the
    ''' method opens its own connection and transaction and commits before returning. Errors are
    ''' rethrown after any rollback of its own transaction.
    ''' </summary>
    Public Function SaveVendorInventoryToPO(ByVal VendorFlowerInventoryId As Integer,
                                            ByVal POLineId As Integer,
                                            ByVal POType As Integer,
                                            ByVal Boxes As Integer,
                                            Optional ByVal ContextCommand As SqlCommand = Nothing) As Boolean

        Dim SPName As String = ""
        Dim Connection As New Data.SqlClient.SqlConnection(ConnString)
        Dim Command As New SqlClient.SqlCommand
        Dim Transaction As Data.SqlClient.SqlTransaction
        Dim Success As Boolean = False
        Try

            ' The caller's CommandText is overwritten, so the caller must set its own text again
            ' before reusing the command.
            If Not ContextCommand Is Nothing Then
                Command = ContextCommand
            Else
                Connection = New Data.SqlClient.SqlConnection(ConnString)
                Command = New Data.SqlClient.SqlCommand
                Connection.Open()
                Transaction = Connection.BeginTransaction
                Command.Connection = Connection
                Command.CommandType = Data.CommandType.Text
                Command.Transaction = Transaction
            End If

            SPName = "INSERT INTO tblVendorsFlowersInventoryPurchaseOrderLines " &
                                " (VendorFlowerInventoryId,POLineId,POType,Boxes) VALUES " &
                                " (" & VendorFlowerInventoryId.ToString & "," &
                                POLineId.ToString & "," &
                                POType.ToString & "," &
                                Boxes.ToString &
                                ")"

            Command.CommandText = SPName
            Command.ExecuteNonQuery()
            ' Commit only when this method owns the transaction; a caller's transaction stays open
            ' for its other statements.
            If ContextCommand Is Nothing Then
                Command.Transaction.Commit()
            End If
        Catch ex As Exception
            If ContextCommand Is Nothing Then
                Command.Transaction.Rollback()
            End If
            Throw ex
        Finally
            ' A borrowed command and its connection belong to the caller and are not closed here.
            If ContextCommand Is Nothing Then
                Connection.Close()
                Connection.Dispose()
                Command.Dispose()
            End If
        End Try
        Return Success
    End Function

    ''' <summary>
    ''' Sets Boxes on every link row with this POLineId, replacing the stored count rather than
    ''' adding to it. Example: a link row holding 4 boxes updated with 6 now holds 6, and
    ''' availability for its inventory row drops by 2 more. Ownership of ContextCommand follows the
    ''' same rules as SaveVendorInventoryToPO.
    ''' </summary>
    Public Function UpdateVendorInventoryToPO(ByVal POLineId As Integer,
                                            ByVal Boxes As Integer,
                                            Optional ByVal ContextCommand As SqlCommand = Nothing) As Boolean
        Dim SPName As String = ""
        Dim Connection As New SqlClient.SqlConnection(ConnString)
        Dim Command As New SqlClient.SqlCommand
        Dim Transaction As Data.SqlClient.SqlTransaction
        Dim Success As Boolean = False
        Try

            If Not ContextCommand Is Nothing Then
                Command = ContextCommand
            Else
                Connection = New Data.SqlClient.SqlConnection(ConnString)
                Command = New Data.SqlClient.SqlCommand
                Connection.Open()
                Transaction = Connection.BeginTransaction
                Command.Connection = Connection
                Command.CommandType = Data.CommandType.Text
                Command.Transaction = Transaction
            End If

            SPName = "UPDATE tblVendorsFlowersInventoryPurchaseOrderLines SET " &
                           " Boxes = " & Boxes.ToString &
                           " WHERE POLineId=" & POLineId.ToString
            Command.CommandText = SPName
            Command.ExecuteNonQuery()


            If ContextCommand Is Nothing Then
                Command.Transaction.Commit()
            End If
        Catch ex As Exception
            If ContextCommand Is Nothing Then
                Command.Transaction.Rollback()
            End If
            Throw ex
        Finally
            If ContextCommand Is Nothing Then
                Connection.Close()
                Connection.Dispose()
                Command.Dispose()
            End If
        End Try
        Return Success
    End Function

    ''' <summary>
    ''' Returns one inventory row's Boxes minus the boxes already linked to purchase-order lines.
    ''' Example: 10 boxes with links of 3 and 4 gives 3. When there are no links, ISNULL makes the
    ''' subtracted sum 0.
    ''' </summary>
    Public Function GetVendorFlowersInventoryBoxesAvailable(ByVal VendorFlowerInventoryId As Integer) As Integer
        Dim Filter As String = ""
        Dim Available As Integer = 0

        Filter = "  SELECT Boxes - (SELECT ISNULL(SUM(Boxes),0) FROM tblVendorsFlowersInventoryPurchaseOrderLines "
        Filter &= " WHERE tblVendorsFlowersInventoryPurchaseOrderLines.VendorFlowerInventoryId = " & VendorFlowerInventoryId.ToString & ") AS Available "
        Filter &= " FROM tblVendorsFlowersInventory "
        Filter &= " WHERE VendorFlowerInventoryId = " & VendorFlowerInventoryId.ToString

        Return CInt(GetScalar(Filter))
    End Function

    ''' <summary>
    ''' Takes parallel comma lists of inventory ids and requested box counts. Each request is capped
    ''' at what is still available, and the result is returned as id-boxes pairs. Example: ids
    ''' "5,9", requests "4,12" and availabilities 6 and 10 give "5-4,9-10". The inputs must not end
    ''' with a comma, because an empty entry makes CType throw, and BoxAdds needs at least as many
    ''' entries as the ids.
    ''' </summary>
    Public Function GetVendorFlowersInventoryBoxesAvailable(ByVal VendorFlowerInventoryId As String, ByVal BoxAddeds As String) As String
        Dim VendorFlowerInventoryIdArray() As String = VendorFlowerInventoryId.Split(",")
        Dim BoxAddedArray() As String = BoxAddeds.Split(",")
        Dim BoxAdded As Integer
        Dim Available As Integer
        Dim NewBoxAdded As String

        For i = 0 To VendorFlowerInventoryIdArray.Length - 1
            BoxAdded = CType(BoxAddedArray(i), Integer)
            Available = GetVendorFlowersInventoryBoxesAvailable(CType(VendorFlowerInventoryIdArray(i), Integer))

            If BoxAdded > Available Then
                ' Only downward adjustment happens; a request at or below availability is kept as
                ' given.
                BoxAddedArray(i) = CType(Available, String)
            End If
            ' NewBoxAdded starts as Nothing, which Visual Basic string concatenation treats as an
            ' empty string.
            NewBoxAdded += VendorFlowerInventoryIdArray(i) & "-" & BoxAddedArray(i) & ","
        Next

        ' Drops the trailing comma left by the loop.
        NewBoxAdded = Left(NewBoxAdded, NewBoxAdded.Length - 1)

        Return NewBoxAdded
    End Function

    ''' <summary>
    ''' ExecuteScalar reads the first column of the first matching order. With no match it returns
    ''' Nothing, and ToString then throws, so a missing order and any other error both come back as
    ''' an empty string.
    ''' </summary>
    Public Function GetInvoiceNumberByPOId(ByVal POId As Integer) As String
        Dim Connection As New SqlClient.SqlConnection(ConnString)
        Dim Command As New SqlClient.SqlCommand
        Dim SPName As String = ""
        Dim InvoiceNumber As String
        Try
            Connection.Open()
            Command.Connection = Connection
            Command.CommandType = CommandType.Text
            SPName = "SELECT InvoiceNumber FROM tblFlowerOrders WHERE POId = " & POId.ToString
            Command.CommandText = SPName
            InvoiceNumber = Command.ExecuteScalar.ToString
        Catch ex As Exception
            InvoiceNumber = ""
        Finally
            Connection.Close()
            Connection.Dispose()
            Command.Dispose()
        End Try
        Return InvoiceNumber
    End Function

#End Region

    ''' <summary>
    ''' Returns one InvoiceNumber and POId row per matching order for a comma list of PO ids.
    ''' Entries are trimmed and only those that parse as integers are kept before being joined into
    ''' the IN list.
    ''' </summary>
    Public Function GetPOInvoiceNumbers(ByVal POIds As String) As DataTable
        Dim SPName As String = ""

        Dim SafeIds As New List(Of String)
        Dim IdValue As Integer
        For Each IdItem As String In POIds.Split(","c)
            If Integer.TryParse(IdItem.Trim, IdValue) Then SafeIds.Add(IdValue.ToString)
        Next

        SPName = "SELECT InvoiceNumber, POId FROM tblFlowerOrders WHERE POId IN( " & String.Join(",", SafeIds) & ")"
        Return GetDataTable(SPName)
    End Function
End Class
