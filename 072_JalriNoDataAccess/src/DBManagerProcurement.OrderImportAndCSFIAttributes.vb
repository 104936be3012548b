Imports JalriNo.BusinessEntities
Imports JalriNo.Common.BusinessEntities
Imports System.Data.SqlClient
Imports JalriNo.Integration.Core

Partial Public Class DBManagerProcurement
    Inherits Common.DataAccess.DBManagerCommon

    ''' <summary>
    ''' Turns an imported order into a new, unsaved FlowerPurchaseOrder whose POId and Id are both
    ''' -1 and whose DueWeek is 0. Each imported line becomes one purchase line, and its CostPerUnit
    ''' comes from GetFlowerCostSuggestion, which runs on a connection opened and closed for that
    ''' line alone.
    ''' </summary>
    Private Function BuildFlowerPurchaseOrder(ByVal orderThird As FlowerPurchaseOrderImported) As FlowerPurchaseOrder
        Dim purchaseOrder As FlowerPurchaseOrder = New FlowerPurchaseOrder
        ' A Nothing input returns a newly constructed order with none of the imported fields
        ' copied into it, rather than returning Nothing.
        If (orderThird Is Nothing) Then Return purchaseOrder
        purchaseOrder.POId = -1
        purchaseOrder.VendorId = orderThird.VendorId
        purchaseOrder.DueDate = orderThird.DueDate
        ' TimeRequired is the 24-hour time part of DueDate, so a due date at 14:30 gives "14:30".
        purchaseOrder.TimeRequired = orderThird.DueDate.ToString("HH:mm")
        purchaseOrder.DueWeek = 0
        purchaseOrder.Id = -1
        purchaseOrder.CreatedBy = orderThird.CreatedBy
        For Each lineThird In orderThird.Lines
            Dim purchaseLine As FlowerPurchaseOrderLine = New FlowerPurchaseOrderLine
            purchaseLine.Pack = lineThird.Pack
            purchaseLine.Stems = lineThird.Stems
            purchaseLine.BoxCode = lineThird.BoxCode
            purchaseLine.Boxes = lineThird.Boxes
            ' Every line starts as bunches with Cost 0 and an empty VendorCode, whatever the
            ' imported line holds. CostPerUnit is changed only if a cost suggestion is found
            ' below.
            purchaseLine.CostUnit = EnumPackUnits.Bunches
            purchaseLine.Cost = 0
            purchaseLine.VendorCode = ""
            ' GetOrderLineToImport stores the type id in FlowerId and the tblFlowers id in
            ' VarietyId, so FlowerId goes into both Flower.Id and Type.Id here.
            purchaseLine.Flower.Id = lineThird.FlowerId
            purchaseLine.Flower.Type.Id = lineThird.FlowerId
            ' New Guid is called outside the Try, so a missing or malformed identifier throws
            ' straight out of this method, and no order is returned.
            purchaseLine.Flower.Type.Identifier = New Guid(lineThird.FlowerIdentifier)
            purchaseLine.Flower.Type.Name = lineThird.Flower
            purchaseLine.Flower.Variety.Id = lineThird.VarietyId
            purchaseLine.Flower.Variety.Identifier = New Guid(lineThird.VarietyIdentifier)
            purchaseLine.Flower.Variety.Name = lineThird.Variety
            purchaseLine.Flower.Color.Id = lineThird.ColorId
            purchaseLine.Flower.Color.Identifier = New Guid(lineThird.ColorIdentifier)
            purchaseLine.Flower.Color.Name = lineThird.Color
            ' Grade is optional. With no grade identifier, the grade fields keep whatever the new
            ' line starts with, and the cost lookup below receives that Grade.Id.
            If Not String.IsNullOrEmpty(lineThird.GradeIdentifier) Then
                purchaseLine.Flower.Grade.Id = lineThird.GradeId
                purchaseLine.Flower.Grade.Identifier = New Guid(lineThird.GradeIdentifier)
                purchaseLine.Flower.Grade.Name = lineThird.Grade
            End If
            ' Each iteration creates, opens and disposes its own connection, so a ten-line order
            ' opens ten connections one after another.
            Dim connection = New SqlConnection(Me.ConnString)
            Dim command = New SqlCommand
            command.Connection = connection
            command.CommandType = CommandType.Text
            Try
                connection.Open()
                Dim costSuggestion As Decimal? = Me.GetFlowerCostSuggestion(purchaseLine.Flower.Type.Id, purchaseLine.Flower.Grade.Id, purchaseLine.Flower.Color.Id, purchaseLine.Flower.Variety.Id, purchaseOrder.DueDate, command)
                ' When no suggestion exists, CostPerUnit keeps its default value and the line is
                ' still added.
                If (costSuggestion.HasValue) Then purchaseLine.CostPerUnit = costSuggestion.Value
            Catch ex As Exception
                ' The lookup failure is rethrown after the Finally closes the connection. The
                ' lines built so far are discarded with the order.
                Throw ex
            Finally
                connection.Close()
                command.Dispose()
                connection.Dispose()
            End Try
            purchaseOrder.Lines.Add(purchaseLine)
        Next

        Return purchaseOrder
    End Function

    ''' <summary>
    ''' Resolves a line's text identifiers to database ids and names and returns a deep clone,
    ''' filled in when a match exists. Exist is set to True only when the query finds a row.
    ''' </summary>
    Public Function GetOrderLineToImport(ByVal lineOrder As FlowerPurchaseOrderLineImported) As FlowerPurchaseOrderLineImported
        Dim command = New SqlCommand
        Dim connection = New SqlConnection(Me.ConnString)
        command.Connection = connection
        command.CommandType = CommandType.Text
        ' This runs before the clone, so a blank grade identifier is also overwritten on the
        ' caller's object, not only on the returned copy.
        If String.IsNullOrEmpty(lineOrder.GradeIdentifier) Then lineOrder.GradeIdentifier = Guid.Empty.ToString()

        ' The grade is reached through tblFlowerTypesAndGrades, so a grade matches only when it is
        ' linked to the flower's type. The color must be the flower's primary color.
        Dim sql As String = "SELECT tblFlowers.FlowerId ,tblFlowerColors.ColorId, tblFlowerTypes.TypeId, tblFlowerGrades.GradeId,
                    tblFlowers.Variety ,tblFlowerColors.Name ColorName, tblFlowerTypes.Name FlowerName, tblFlowerGrades.Name GradeName
                    FROM dbo.tblFlowers
                    INNER JOIN dbo.tblFlowerColors ON dbo.tblFlowerColors.ColorId = dbo.tblFlowers.PrimaryColorId 
                    INNER JOIN dbo.tblFlowerTypes ON dbo.tblFlowers.TypeId = dbo.tblFlowerTypes.TypeId 
                    INNER JOIN tblFlowerTypesAndGrades ON tblFlowerTypesAndGrades.TypeId = tblFlowerTypes.TypeId
                    INNER JOIN tblFlowerGrades  ON tblFlowerGrades.GradeId = tblFlowerTypesAndGrades.GradeId 
                    WHERE tblFlowers.Identifier = @VarietyIdentifier AND tblFlowerTypes.Identifier = @FlowerIdentifier
                    AND tblFlowerColors.Identifier = @ColorIdentifier AND tblFlowerGrades.Identifier = @GradeIdentifier"
        ' A Nothing identifier is passed as an empty string, so every parameter gets a string
        ' value.
        command.Parameters.AddWithValue("@VarietyIdentifier", If(lineOrder.VarietyIdentifier, String.Empty))
        command.Parameters.AddWithValue("@FlowerIdentifier", If(lineOrder.FlowerIdentifier, String.Empty))
        command.Parameters.AddWithValue("@ColorIdentifier", If(lineOrder.ColorIdentifier, String.Empty))
        command.Parameters.AddWithValue("@GradeIdentifier", If(lineOrder.GradeIdentifier, String.Empty))
        Dim dtResult As DataTable = GetDataTable(sql, command)

        ' The clone already carries the adjusted grade identifier. When no row matches, it is
        ' returned with the ids and names it came in with.
        Dim flowerLineOrder As FlowerPurchaseOrderLineImported = lineOrder.DeepClone()
        ' If several rows match, only the first is used.
        If dtResult.Rows.Count > 0 Then
            Dim r As DataRow = dtResult.Rows(0)
            ' The type id goes into FlowerId and tblFlowers.FlowerId goes into VarietyId.
            ' BuildFlowerPurchaseOrder relies on this mapping.
            flowerLineOrder.FlowerId = CInt(Common.DataAccess.DBManagerCommon.Cast(r("TypeId"), TypeCode.Int32, False))
            flowerLineOrder.VarietyId = CInt(Common.DataAccess.DBManagerCommon.Cast(r("FlowerId"), TypeCode.Int32, False))
            flowerLineOrder.ColorId = CInt(Common.DataAccess.DBManagerCommon.Cast(r("ColorId"), TypeCode.Int32, False))
            flowerLineOrder.GradeId = CInt(Common.DataAccess.DBManagerCommon.Cast(r("GradeId"), TypeCode.Int32, False))
            flowerLineOrder.Flower = r("FlowerName").ToString()
            flowerLineOrder.Variety = r("Variety").ToString()
            flowerLineOrder.Color = r("ColorName").ToString()
            flowerLineOrder.Grade = r("GradeName").ToString()
            flowerLineOrder.Exist = True
        End If

        Return flowerLineOrder
    End Function

    ''' <summary>
    ''' Copies the header fields as given, resolves the lines by integration code, and saves only
    ''' when every line resolved. It then logs the sale-order link for each saved line. In every
    ''' other case it returns Nothing.
    ''' </summary>
    Public Function SavePurchaseOrderImportedFromSO(ByVal orderImported As FlowerPurchaseOrderImported) As FlowerPurchaseOrder
        If orderImported IsNot Nothing Then
            Dim purchaseOrder As FlowerPurchaseOrder = New FlowerPurchaseOrder
            purchaseOrder.POId = orderImported.POId
            purchaseOrder.VendorId = orderImported.VendorId
            purchaseOrder.DueDate = orderImported.DueDate
            purchaseOrder.TimeRequired = orderImported.TimeRequired
            purchaseOrder.DueWeek = orderImported.DueWeek
            purchaseOrder.Id = orderImported.Id
            purchaseOrder.CreatedBy = orderImported.CreatedBy
            purchaseOrder.Lines = Me.GetOrderLineToImportFromSO(orderImported.Lines)
            ' Partial imports are refused. For example, three imported lines with only two
            ' resolved gives 2 against 3, so nothing is inserted and Nothing is returned. An order
            ' with no lines also returns Nothing.
            If (purchaseOrder.Lines.Count > 0) And (purchaseOrder.Lines.Count = orderImported.Lines.Count) Then
                Dim savedFlowerPurchaseOrder = Me.InsertFlowerPurchaseOrder(purchaseOrder)
                ' The log runs on its own connection and transaction after the insert call
                ' returns, so a logging failure rethrows from here after the insert has already
                ' run.
                Me.SaveLogImportedOrder(orderImported.SaleOrderId, orderImported.GlobalCompanyId, savedFlowerPurchaseOrder)

                Return savedFlowerPurchaseOrder
            Else
            End If
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Writes one tblImportedSaleOrders row per line of the saved order, all in one transaction.
    ''' </summary>
    Private Sub SaveLogImportedOrder(ByVal saleOrderId As Integer, ByVal globalCompanyId As Integer, ByVal savedFlowerPurchaseOrder As FlowerPurchaseOrder)
        Dim sql1 As String = "INSERT INTO [tblImportedSaleOrders] ([SaleOrderId] ,[GlobalCompanyId] ,[FlowerOrderId] ,[POLineId] ,[ReceptionDate]) "
        ' The {4} placeholder receives DueDate formatted by String.Format and wrapped in quotes,
        ' so the text SQL Server parses follows the culture's default date format.
        sql1 += " VALUES ({0} ,{1} ,{2} ,{3} ,'{4}')"

        Dim trn As SqlTransaction = Nothing
        Dim connection As New SqlConnection(Me.ConnString)
        Dim command As New SqlCommand
        command.Connection = connection
        command.CommandType = CommandType.Text
        Try
            connection.Open()
            trn = connection.BeginTransaction()
            command.Transaction = trn
            'Insert Order.
            Dim sql2 As String
            For Each line In savedFlowerPurchaseOrder.Lines
                ' For example, a saved order with two lines gives two inserts that share
                ' SaleOrderId, GlobalCompanyId, FlowerOrderId and ReceptionDate and differ only in
                ' POLineId.
                sql2 = String.Format(sql1, saleOrderId, globalCompanyId, savedFlowerPurchaseOrder.Id, line.Id, savedFlowerPurchaseOrder.DueDate)
                command.CommandText = sql2
                command.ExecuteNonQuery()
            Next
            ' The commit comes after all the inserts, so a failure on any line rolls back the rows
            ' inserted before it.
            trn.Commit()
        Catch ex As Exception
            ' trn is still Nothing when Open or BeginTransaction failed, and then there is nothing
            ' to roll back.
            If trn IsNot Nothing Then trn.Rollback()
            Throw ex
        Finally
            connection.Close()
            command.Dispose()
            connection.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Lines whose FlowerCode does not resolve are dropped without an error.
    ''' SavePurchaseOrderImportedFromSO detects this by comparing counts. Unlike
    ''' BuildFlowerPurchaseOrder, this copies CostUnit and CostPerUnit from the imported line.
    ''' </summary>
    Private Function GetOrderLineToImportFromSO(ByVal linesOrder As List(Of FlowerPurchaseOrderLineImported)) As List(Of FlowerPurchaseOrderLine)
        Dim purchaseLines As List(Of FlowerPurchaseOrderLine) = New List(Of FlowerPurchaseOrderLine)
        Dim dbManagerFlowers As New Flowers.DataAccess.DBManagerFlowers(connectionString)
        For Each line In linesOrder
            Dim purchaseLine As FlowerPurchaseOrderLine = New FlowerPurchaseOrderLine
            Dim flower As Flowers.BusinessEntities.Flower = dbManagerFlowers.GetFlowerFromJalreRiaIntegrationCode(line.FlowerCode, Nothing)
            If (flower IsNot Nothing) Then
                purchaseLine.Pack = line.Pack
                purchaseLine.Stems = line.Stems
                purchaseLine.BoxCode = line.BoxCode
                purchaseLine.Boxes = line.Boxes
                purchaseLine.CostUnit = line.CostUnit
                purchaseLine.CostPerUnit = line.CostPerUnit
                purchaseLine.VendorCode = ""
                purchaseLine.Flower.Id = flower.Type.Id
                purchaseLine.Flower.Type.Id = flower.Type.Id
                purchaseLine.Flower.Type.Identifier = flower.Type.Identifier
                purchaseLine.Flower.Type.Name = flower.Type.Name
                purchaseLine.Flower.Variety.Id = flower.Variety.Id
                purchaseLine.Flower.Variety.Identifier = flower.Variety.Identifier
                purchaseLine.Flower.Variety.Name = flower.Variety.Name
                purchaseLine.Flower.Color.Id = flower.Color.Id
                purchaseLine.Flower.Color.Identifier = flower.Color.Identifier
                purchaseLine.Flower.Color.Name = flower.Color.Name
                purchaseLine.Flower.Grade.Id = flower.Grade.Id
                purchaseLine.Flower.Grade.Identifier = flower.Grade.Identifier
                purchaseLine.Flower.Grade.Name = flower.Grade.Name

                purchaseLines.Add(purchaseLine)
            End If
        Next
        Return purchaseLines
    End Function

    ''' <summary>
    ''' Forwards every argument unchanged to ChangeProcurementBoxSizeOfProduct.
    ''' </summary>
    Public Function ChangeProcurementBoxSizeOfProductInstance(ByVal ParentRecipeId As Integer, ByVal RecipeId As Integer, LineId As Integer, ByVal BoxSize As String,
                                                            ByVal Comments As String, ByVal UserName As String) As Products.BusinessEntities.Product
        Return Me.ChangeProcurementBoxSizeOfProduct(ParentRecipeId, RecipeId, LineId, BoxSize, Comments, UserName)
    End Function

    ''' <summary>
    ''' Rebuilds a product's component quantities from the parent recipe's box-size table for the
    ''' chosen box code. The result is passed to SubstituteProductOrderLine for the given line. A
    ''' missing box code or a changed pack unit throws.
    ''' </summary>
    Public Function ChangeProcurementBoxSizeOfProduct(ByVal ParentRecipeId As Integer, ByVal RecipeId As Integer, LineId As Integer, ByVal BoxSize As String,
                                                            ByVal Comments As String, ByVal UserName As String) As Products.BusinessEntities.Product

        Dim returnProduct As New Products.BusinessEntities.Product
        Dim dtBoxSizes As New DataTable
        Dim totalStems As Integer
        Dim dbManagerProducts As New Products.DataAccess.DBManagerProducts(connectionString)
        Dim dbManagerUsers As New DBManagerUsers(connectionString, "")

        dtBoxSizes = dbManagerProducts.GetComboRecipeBoxSizesDataTable(ParentRecipeId)
        ' This counts the box-size rows whose BoxSizeCode equals the requested code. Zero rows
        ' leads to the exception at the end.
        Dim rows = dtBoxSizes.Select("BoxSizeCode = '" + BoxSize + "'").Count

        If (rows > 0) Then
            returnProduct = dbManagerProducts.GetProduct(RecipeId)
            ' The pack unit is read from the first row of the whole box-size table, not from the
            ' row that matched BoxSize.
            If dtBoxSizes.Rows(0)("PackUnit") = returnProduct.DefaultPackUnit Then

                For Each rec As Products.BusinessEntities.ThinRecipeComponent In returnProduct.RecipeComponents
                    ' Each component needs a row matching both the box code and its
                    ' SequenceNumber. If none exists, indexing the empty result throws.
                    Dim newQuantity = Convert.ToInt32(dtBoxSizes.Select("BoxSizeCode = '" + BoxSize + "' AND SequenceNumber = " + rec.SequenceNumber + "")(0)("BunchesPerBox"))

                    If returnProduct.DefaultPackUnit = EnumPackUnits.Bunches Then
                        If rec.Recipe.Quantity > 0 Then
                            ' newQuantity is an Integer, so the quotient is rounded. For example,
                            ' 30 bunches per box over a recipe quantity of 12 gives 2.5, which is
                            ' stored as 2. A recipe quantity of 0 or less forces 0 instead of
                            ' dividing.
                            newQuantity = newQuantity / rec.Recipe.Quantity
                        Else
                            newQuantity = 0
                        End If
                    End If
                    rec.Quantity = newQuantity
                    ' Stems add up as recipe quantity times the new component quantity. For
                    ' example, 12 stems times 2 adds 24.
                    totalStems += rec.Recipe.Quantity * rec.Quantity

                Next

                returnProduct.Box.BoxCode = BoxSize
                ' Pack is the sum of the new component quantities, and Quantity is the stem total
                ' built in the loop.
                returnProduct.Pack = returnProduct.RecipeComponents.Sum(Function(item) item.Quantity)
                returnProduct.Quantity = totalStems
                returnProduct.ModifiedBy = UserName

                ' The product returned by SubstituteProductOrderLine replaces the locally built
                ' one as the method's result.
                returnProduct = Me.SubstituteProductOrderLine(returnProduct, LineId, Comments)
            Else
                Throw New Exception("Catalog product has a different sell unit now. Box pack cannot be inherited.")
            End If
        Else
            Throw New Exception("Box size " + BoxSize + " not defined for current Product.")
        End If

        Return returnProduct
    End Function

    ''' <summary>
    ''' Runs the GetOrderAttributesForCSFIFile stored procedure with both ids passed as strings. Any
    ''' failure returns Nothing rather than an empty table.
    ''' </summary>
    Public Function GetOrderAttributesForCSFIFile(ByVal FlowerOrderId As Integer, ByVal POLineId As Integer, ByVal Reference As String) As DataTable
        Dim da As New SqlDataAdapter
        Dim dt As New DataTable
        Dim connection As New SqlConnection(ConnString)
        Dim command As New SqlCommand

        Try
            connection.Open()
            command.Connection = connection
            command.CommandType = CommandType.StoredProcedure
            command.CommandText = "GetOrderAttributesForCSFIFile"

            command.Parameters.AddWithValue("@FlowerOrderId", FlowerOrderId.ToString)
            command.Parameters.AddWithValue("@POLineid", POLineId.ToString)
            command.Parameters.AddWithValue("@Reference", Reference)

            da.SelectCommand = command
            da.Fill(dt)
        Catch ex As Exception
            dt = Nothing
        Finally
            connection.Close()
            command.Dispose()
            connection.Dispose()
        End Try

        Return dt
    End Function

    ''' <summary>
    ''' Does the same as GetOrderAttributesForCSFIFile but calls the farm-lines procedure, with the
    ''' same string parameters and the same Nothing on failure.
    ''' </summary>
    Public Function GetOrderAttributesForCSFIFileFromFarmLines(ByVal FlowerOrderId As Integer, ByVal POLineId As Integer, ByVal Reference As String) As DataTable
        Dim da As New SqlDataAdapter
        Dim dt As New DataTable
        Dim connection As New SqlConnection(ConnString)
        Dim command As New SqlCommand

        Try
            connection.Open()
            command.Connection = connection
            command.CommandType = CommandType.StoredProcedure
            command.CommandText = "GetOrderAttributesForCSFIFileFromFarmLines"

            command.Parameters.AddWithValue("@FlowerOrderId", FlowerOrderId.ToString)
            command.Parameters.AddWithValue("@POLineid", POLineId.ToString)
            command.Parameters.AddWithValue("@Reference", Reference)

            da.SelectCommand = command
            da.Fill(dt)
        Catch ex As Exception
            dt = Nothing
        Finally
            connection.Close()
            command.Dispose()
            connection.Dispose()
        End Try

        Return dt
    End Function

    ''' <summary>
    ''' Builds a paged query over reception rows, using optional filters and a temporary table.
    ''' Every row also carries the unpaged total.
    ''' </summary>
    Public Function GetReceptionToImportFromPosco(filters As ReceptionToImportFilters) As DataTable
        Dim whereCondition = String.Empty
        Dim command As New SqlCommand
        command.Connection = New SqlConnection(Me.ConnString)
        command.CommandType = CommandType.Text

        ' An empty value or "-1" means no filter on that field. Each active filter adds one
        ' parameterized AND clause.
        If Not String.IsNullOrEmpty(filters.FlowerId) And filters.FlowerId <> "-1" Then
            whereCondition &= " And TypeIdentifier = @TypeIdentifier "
            command.Parameters.AddWithValue("@TypeIdentifier", filters.FlowerId)
        End If

        If Not String.IsNullOrEmpty(filters.GradeId) And filters.GradeId <> "-1" Then
            whereCondition &= " And GradeIdentifier = @GradeIdentifier "
            command.Parameters.AddWithValue("@GradeIdentifier", filters.GradeId)
        End If

        If Not String.IsNullOrEmpty(filters.ColorId) And filters.ColorId <> "-1" Then
            whereCondition &= " And ColorIdentifier = @ColorIdentifier "
            command.Parameters.AddWithValue("@ColorIdentifier", filters.ColorId)
        End If

        If Not String.IsNullOrEmpty(filters.VarietyId) And filters.VarietyId <> "-1" Then
            ' VarietyId is compared with the Variedad column, not with VarietyIdentifier.
            whereCondition &= " And Variedad = @Variedad "
            command.Parameters.AddWithValue("@Variedad", filters.VarietyId)
        End If

        ' Only entries that parse as Long are kept, and they are written back as numbers. For
        ' example, "5, x,7" gives NOT IN (5,7). If no entry parses, no exclusion clause is added.
        If Not String.IsNullOrEmpty(filters.ReceptionIds) AndAlso filters.ReceptionIds.Length > 0 Then
            Dim receptionIds As New List(Of String)
            For Each receptionIdText As String In filters.ReceptionIds.Split(","c)
                Dim receptionId As Long
                If Long.TryParse(receptionIdText.Trim(), receptionId) Then receptionIds.Add(receptionId.ToString())
            Next
            If receptionIds.Count > 0 Then
                whereCondition &= String.Format(" And FarmHarvestReceptionId NOT IN ({0}) ", String.Join(",", receptionIds))
            End If
        End If

        ' A Nothing date or cooler name is sent as an empty string, so each of the three
        ' parameters always has a value.
        command.Parameters.AddWithValue("@DateFrom", If(CObj(filters.DateFrom), String.Empty))
        command.Parameters.AddWithValue("@DateTo", If(CObj(filters.DateTo), String.Empty))
        command.Parameters.AddWithValue("@CoolerName", If(CObj(filters.CoolerName), String.Empty))

        ' Reception rows are grouped by flower, grade, packing, stems per bunch and bunches per
        ' box, with boxes and stems summed. ROW_NUMBER in date order gives each group its
        ' Identifier. The result goes into #RECEPTIONTOIMPORT.
        Dim sql As String = String.Format("SELECT * INTO #RECEPTIONTOIMPORT FROM(
             SELECT ROW_NUMBER() OVER(ORDER BY FechaRecepcion ASC) AS Identifier,
                FechaRecepcion,Flor,Color,Variedad,Grade,TipoEmpaque,
                TallosRamo AS Tallos, RamosCaja, TypeId, ColorId, FlowerVarietyId, FlowerGradeId,
                Sum(TotalCajas) AS Boxes,
                Sum(TotalTallosCaja) AS TotalTallosCaja,
                dbo.GetConcatenatedPOLineId(TypeId, ColorId, FlowerVarietyId, FlowerGradeId, TallosRamo, RamosCaja, MIN(FechaHoraRecepcion))  AS POLineId
                , TypeIdentifier, ColorIdentifier, GradeIdentifier, VarietyIdentifier
            FROM [dbo].[qryPoscosechaRecepcionFloresAImportar]  
            WHERE FechaHoraRecepcion >= @DateFrom 
            And FechaHoraRecepcion <= @DateTo 
            And Bodega = @CoolerName {0}
            GROUP BY 
                FechaRecepcion, Flor, Color, Variedad, Grade, TipoEmpaque,
                TallosRamo, RamosCaja, TypeId, ColorId, FlowerVarietyId, FlowerGradeId
                , TypeIdentifier, ColorIdentifier, GradeIdentifier, VarietyIdentifier
            ) as TemTable ",
                                      whereCondition)

        ' PageNumber counts from 1. For example, 20 items per page on page 3 skips 40 rows and
        ' fetches 20. Page 0 would give a negative OFFSET, which SQL Server rejects.
        Dim skipRowsCount As Integer = filters.ItemsPage * (filters.PageNumber - 1)

        ' TotalRows counts the whole temporary table before OFFSET is applied, so every returned
        ' row carries the full total for page counts.
        sql &= String.Format("SELECT (SELECT COUNT(1) FROM #RECEPTIONTOIMPORT) As TotalRows, * FROM #RECEPTIONTOIMPORT
                ORDER BY FechaRecepcion ASC
                OFFSET {0} ROWS FETCH NEXT {1} ROWS ONLY ", skipRowsCount, filters.ItemsPage)

        ' Both statements go in one batch on the same command, so the temporary table still exists
        ' when the paging SELECT runs.
        Return GetDataTable(sql, command)
    End Function

End Class
