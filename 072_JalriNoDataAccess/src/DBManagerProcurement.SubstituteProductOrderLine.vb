' Data access for replacing the product on procurement order lines and standing order lines,
' storing a product snapshot for an order line, and small lookups for an order line. The
' substitution methods first save the product through DBManagerProducts, outside any transaction
' here. They then rewrite the line's product, recipe, stem and pack columns on their own
' connection inside one transaction. For order lines, that same transaction also writes a
' change-log row and, when enabled, recalculates the linked farm order line. The lookup methods
' open their own short-lived connections, except GetOrderPONumber, which runs on the caller's
' command.
Imports GalviNor.Core
Imports GalviNor.Core.Win.DataAccess
Imports System.Data.SqlClient
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.BusinessEntities
Imports JalriNo.Common.DataAccess
Imports JalriNo.Companies.BusinessEntities
Imports JalriNo.Products.DataAccess
Imports Newtonsoft.Json
Imports JalriNo.Tools
Imports JalriNo.Enums
Imports JalriNo.Products.BusinessEntities

Partial Public Class DBManagerProcurement
    Inherits JalriNo.Common.DataAccess.DBManagerCommon

#Region "Public SubstituteProductOrderLine Function"

    ''' <summary>
    ''' Returns the Product as saved by SaveProduct, whose Id becomes the line's RecipeId;
    ''' exceptions inside the transaction are rolled back and rethrown.
    ''' </summary>
    Public Function SubstituteProductOrderLine(Product As Products.BusinessEntities.Product, POLineId As Int32, Comments As String) As Products.BusinessEntities.Product
        Dim cn As New SqlConnection(ConnString),
            cmd As New SqlCommand,
            trans As SqlTransaction
        Dim DM As New DBManagerProducts(ConnString)
        Dim DMSettings As New DBManagerSettings(ConnString)

        ' The product's ModifiedBy is logged below as the ChangedBy of the change-log row.
        Dim UserAccessedOn As String = Product.ModifiedBy
        Dim order As New ProductPurchaseOrder
        Dim POLine As New ProductPurchaseOrderLine

        Dim ReplacedRecipeId As Int32, ReplacedRecipeName As String
        Dim ProcurementSettings As DataRow

        Dim ApproveFarmOrder As Boolean = False

        ' A -1 line id with a product already in Modification only saves the product, with no line
        ' update and no log row.
        If POLineId = -1 And Product.LifeCycle = ProductLifeCycle.Modification Then
            Product = DM.SaveProduct(Product)
            Return Product
        End If

        ' These reads each use their own connection before the transaction opens, so the name and
        ' recipe id logged below come from before the substitution.
        POLine = GetProductPurchaseOrderLine(POLineId)
        ReplacedRecipeId = GetRecipeIdFromPOLineId(POLineId)
        ReplacedRecipeName = GetProductNameFromPOLineId(POLineId)
        order = GetProductPurchaseOrder(POLine.PurchaseOrderId)

        If POLine Is Nothing Then Return Nothing

        ' An approved product is passed to SaveProduct with its Id and every component recipe's Id
        ' set to -1 and all lifecycles set to Modification.
        If Product.LifeCycle = ProductLifeCycle.Approved Then
            Product.Id = -1
            Product.LifeCycle = ProductLifeCycle.Modification
            For Each recComp As ThinRecipeComponent In Product.RecipeComponents
                recComp.Recipe.Id = -1
                recComp.Recipe.LifeCycle = ProductLifeCycle.Modification
            Next
        End If
        ' This save happens before the transaction below is opened and on another manager, so a
        ' rollback there does not cover it.
        Product = DM.SaveProduct(Product)

        ProcurementSettings = DMSettings.GetProcurementSettings()
        ' Farm order lines are recalculated further down only when this procurement setting is
        ' true.
        ApproveFarmOrder = ProcurementSettings("ApproveFarmOrder")

        Dim sqlstr As String

        cn.Open()
        trans = cn.BeginTransaction
        cmd.Connection = cn
        cmd.Transaction = trans
        Try
            If Product.IsCombo Then
                If Product IsNot Nothing Then
                    ' For a combo, the line points at the combo's saved Id and product type, and
                    ' OriginalRecipeId is taken from ParentId unless it is -1. Stems and Pack are
                    ' summed over the combo's recipes: 3 × a 10-stem recipe plus 2 × a 5-stem
                    ' recipe gives Stems 40 and Pack 5, and 0 for both when the combo has no rows.
                    cmd.CommandText = "UPDATE tblProductOrderLines SET ProductId = " & Product.ProductType.Id.ToString & _
                                                                      IIf(Comments <> "", ", Comments = " & DBManagerCommon.FormatSQLString(Comments), ", Comments = NULL ") & _
                                                                      IIf(Product.ParentId <> -1, ", OriginalRecipeId = " & DBManagerCommon.FormatSQLString(Product.ParentId), ", OriginalRecipeId = NULL ") & _
                                                                      ", RecipeId = " & Product.Id.ToString & _
                                        ", Name = " & DBManagerCommon.FormatSQLString(Product.Name) & _
                                        ", IsCombo = 1" & _
                                        ", BoxCode = " & DBManagerCommon.FormatSQLString(Product.Box.BoxCode) & _
                                        ", Stems = ISNULL((SELECT SUM(tblComboRecipes.Quantity * tblFlowerRecipes.Stems) " & _
                                            " FROM tblComboRecipes INNER JOIN tblRecipes ON tblComboRecipes.RecipeId = tblRecipes.RecipeId INNER JOIN " & _
                                            " tblFlowerRecipes ON tblRecipes.FlowerRecipeId = tblFlowerRecipes.FlowerRecipeId " & _
                                        " WHERE ComboId = " & Product.Id.ToString & "),0) " & _
                                        ", Pack = ISNULL((SELECT SUM(tblComboRecipes.Quantity) " & _
                                        " FROM tblComboRecipes WHERE ComboId = " & Product.Id.ToString & "),0) " & _
                                     " WHERE POLineId = " & POLineId.ToString
                    cmd.ExecuteNonQuery()

                    ' Runs after the first update because it reads the RecipeId just written; it
                    ' divides total stems by total quantity as floats, so the example above gives
                    ' 40 / 5 = 8.0, and a combo with no recipe rows yields NULL rather than 0.
                    cmd.CommandText = " UPDATE tblProductOrderLines SET "
                    cmd.CommandText &= " StemsPerBunch = "
                    cmd.CommandText &= " CAST((SELECT SUM(tblComboRecipes.Quantity * tblFlowerRecipes.Stems) AS Stems "
                    cmd.CommandText &= " FROM tblComboRecipes INNER JOIN tblRecipes ON tblComboRecipes.RecipeId = tblRecipes.RecipeId INNER JOIN "
                    cmd.CommandText &= " tblFlowerRecipes ON tblRecipes.FlowerRecipeId = tblFlowerRecipes.FlowerRecipeId "
                    cmd.CommandText &= " WHERE ComboId = tblProductOrderLines.RecipeId) AS Float) / "
                    cmd.CommandText &= " CAST((SELECT SUM(tblComboRecipes.Quantity) AS Pack "
                    cmd.CommandText &= " FROM tblComboRecipes WHERE ComboId = tblProductOrderLines.RecipeId) AS Float) "
                    cmd.CommandText &= " WHERE POLineId = " & POLineId.ToString
                    cmd.ExecuteNonQuery()
                End If
            Else
                ' A non-combo product is written from its first recipe component only; with no
                ' components the line is left as it was, but the log row below is still written.
                If Product.RecipeComponents.Count > 0 AndAlso Product.RecipeComponents(0).Recipe IsNot Nothing Then
                    Dim productPack As Int32

                    ' When the recipe's default pack unit is stems, Pack is converted to bunches:
                    ' 24 / 12 gives 2. The Double result is rounded into an Int32, so 30 / 12 =
                    ' 2.5 becomes 2.
                    If Product.RecipeComponents(0).Recipe.DefaultPackUnit = JalriNo.Common.BusinessEntities.EnumPackUnits.Stems Then
                        productPack = Product.Pack / Product.RecipeComponents(0).Recipe.Quantity
                    Else
                        productPack = Product.Pack
                    End If

                    ' Product type, recipe id and name come from the first component's recipe,
                    ' while BoxCode comes from the product itself; Stems is that recipe's
                    ' flower-recipe stem count, or 0 if none.
                    cmd.CommandText = "UPDATE tblProductOrderLines SET ProductId = " & Product.RecipeComponents(0).Recipe.ProductType.Id.ToString & _
                                                                      IIf(Comments <> "", ", Comments = " & DBManagerCommon.FormatSQLString(Comments), ", Comments = NULL ") & _
                                    ", tblProductOrderLines.RecipeId = " & Product.RecipeComponents(0).Recipe.Id.ToString & _
                                    ", Pack = " & productPack.ToString & _
                                    ", BoxCode = " & DBManagerCommon.FormatSQLString(Product.Box.BoxCode) & _
                                    ", Name = " & DBManagerCommon.FormatSQLString(Product.RecipeComponents(0).Recipe.Name) & _
                                    ", Stems = ISNULL((SELECT SUM(tblFlowerRecipes.Stems) AS Stems " & _
                                            " FROM tblRecipes INNER JOIN tblFlowerRecipes ON tblRecipes.FlowerRecipeId = tblFlowerRecipes.FlowerRecipeId " & _
                                            " WHERE tblRecipes.RecipeId = " & Product.RecipeComponents(0).Recipe.Id.ToString & "), 0) " & _
                                " WHERE POLineId = " & POLineId.ToString
                    cmd.ExecuteNonQuery()

                    ' Runs after the update above, since it reads the line's new RecipeId; unlike
                    ' Stems it has no ISNULL, so a recipe without a flower recipe leaves
                    ' StemsPerBunch NULL.
                    cmd.CommandText = " UPDATE tblProductOrderLines SET "
                    cmd.CommandText &= " StemsPerBunch = ("
                    cmd.CommandText &= " SELECT SUM(tblFlowerRecipes.Stems) AS Stems "
                    cmd.CommandText &= " FROM tblRecipes INNER JOIN tblFlowerRecipes ON tblRecipes.FlowerRecipeId = tblFlowerRecipes.FlowerRecipeId "
                    cmd.CommandText &= " WHERE tblRecipes.RecipeId = tblProductOrderLines.RecipeId) "
                    cmd.CommandText &= " WHERE POLineId = " & POLineId.ToString
                    cmd.ExecuteNonQuery()
                End If
            End If

            If Product IsNot Nothing Then
                ' Logs the substitution against the purchase order. OldValue and NewValue hold
                ' "Recipe: " plus the old and new recipe ids, and the Product column gets the
                ' replaced product name.
                sqlstr = "INSERT INTO tblFlowerOrdersAndChanges (FlowerOrderId, ChangedBy, " & _
                         "FieldName, OldValue, NewValue, Product, LogDate) VALUES ("
                sqlstr &= DBManagerCommon.FormatSQLString(POLine.PurchaseOrderId) & ","
                sqlstr &= DBManagerCommon.FormatSQLString(UserAccessedOn) & ","
                sqlstr &= "'Product Order Line Substituted',"
                sqlstr &= "'Recipe: " & ReplacedRecipeId.ToString & "',"
                sqlstr &= "'Recipe: " & Product.Id.ToString & "',"
                sqlstr &= DBManagerCommon.FormatSQLString(ReplacedRecipeName) & ","
                sqlstr &= "GETDATE()"
                sqlstr &= ")"
                cmd.CommandText = sqlstr
                cmd.ExecuteNonQuery()

                ' Only lines tied to a farm sub-line, with -1 meaning none, are recalculated, and
                ' only when the setting read above allows it.
                If POLine.FarmSubLineId <> -1 And ApproveFarmOrder Then
                    Dim farmLine As New FarmOrderLine

                    ' Passing cmd keeps the farm read and recalculation on this connection and
                    ' inside this transaction, so they commit or roll back with the line update.
                    farmLine = GetFarmOrderLine(POLine.FarmSubLineId, cmd)

                    RecalculateFarmOrderLines(farmLine, order, POLine, cmd)
                End If
            End If


            ' Committing here makes the line update, the log row and any farm recalculation
            ' durable together.
            trans.Commit()
        Catch ex As Exception
            trans.Rollback()
            Throw ex
        Finally
            cn.Close()
            cn.Dispose()
            cmd.Dispose()
        End Try

        Return Product
    End Function

    ''' <summary>
    ''' Reports success or failure as a string beginning "Success" or "Error - " instead of
    ''' throwing; callers must inspect the text.
    ''' </summary>
    Public Function SaveSubstituteProductOrderLineSnapshot(CompressedProduct As String, POLineId As Int32,
                                                           ModifiedBy As String, PageCaller As String) As String

        Dim cn As New SqlConnection(ConnString),
            cmd As New SqlCommand,
            trans As SqlTransaction
        Dim response As String = ""
        Dim serializedProduct As String = ""

        cn.Open()
        trans = cn.BeginTransaction
        cmd.Connection = cn
        cmd.Transaction = trans
        Try
            ' A null or empty input skips all database work and returns "Error - No Product Was
            ' Supplied".
            If CompressedProduct IsNot Nothing AndAlso CompressedProduct <> String.Empty Then
                ' The input is LZString text encoded for URIs; it is decompressed to JSON,
                ' deserialized into a Product and serialized again, so the stored JSON has the
                ' shape of Product.
                Dim decompressedProduct = LZStringCSharp.LZString.DecompressFromEncodedURIComponent(CompressedProduct)
                Dim deserializedProdu = JsonConvert.DeserializeObject(Of Products.BusinessEntities.Product)(decompressedProduct)
                serializedProduct = JsonConvert.SerializeObject(deserializedProdu)

                ' Only the "ProductOrderLine" caller stores a snapshot; each call inserts a new
                ' row, stamped with the UTC time.
                If PageCaller = "ProductOrderLine" AndAlso
                    PageCaller <> String.Empty AndAlso serializedProduct <> String.Empty Then
                    cmd.CommandText = String.Format(" INSERT INTO tblPOLinesProductSnapshot (LineId, SerializedProduct, ModificationUtcDate, ModifiedBy) VALUES (
                                          {0}, @SerializedProduct, GetUtcDate(), {2})", POLineId, serializedProduct,
                                                    IIf(ModifiedBy <> String.Empty, DBManagerCommon.FormatSQLString(ModifiedBy), "NULL"))
                    ' The product JSON goes in as a parameter value, not as text in the statement.
                    cmd.Parameters.AddWithValue("@SerializedProduct", serializedProduct)
                    cmd.ExecuteNonQuery()
                    response = "Success"
                Else
                    ' The message picks the first cause found: an empty PageCaller, then an empty
                    ' serialized product, else the generic text, so a caller of "StandingOrder"
                    ' with a valid product gets "Page Caller Or Serialized Product Are Wrong".
                    response = "Error - " & IIf(PageCaller = String.Empty, "Page Caller Is Empty",
                                                IIf(serializedProduct = String.Empty, "Serialized Product Is Empty",
                                                    "Page Caller Or Serialized Product Are Wrong")) & ""
                End If

            Else
                response = "Error - No Product Was Supplied"
            End If

            ' Commit also runs on the error branches, where nothing was written.
            trans.Commit()
        Catch ex As Exception
            trans.Rollback()
            ' Any failure, including bad compressed input or JSON, is rolled back and returned as
            ' "Error - " plus the exception message.
            response = "Error - " & ex.Message
        Finally
            cn.Close()
            cn.Dispose()
            cmd.Dispose()
            trans.Dispose()
        End Try

        Return response
    End Function


    ''' <summary>
    ''' Works like SubstituteProductOrderLine for standing order lines, but writes no log row, does
    ''' no farm recalculation and has no shortcut for a -1 line id. With no declared return type,
    ''' the saved Product is returned as Object.
    ''' </summary>
    Public Function SubstituteProductStandingOrderLine(Product As Products.BusinessEntities.Product, PurchaseStandingOrderLineId As Int32, Comments As String)
        Dim cn As New SqlConnection(ConnString),
            cmd As New SqlCommand,
            trans As SqlTransaction
        Dim DM As New DBManagerProducts(ConnString)

        If Product.LifeCycle = ProductLifeCycle.Approved Then
            Product.Id = -1
            Product.LifeCycle = ProductLifeCycle.Modification
            For Each recComp As ThinRecipeComponent In Product.RecipeComponents
                recComp.Recipe.Id = -1
                recComp.Recipe.LifeCycle = ProductLifeCycle.Modification
            Next
        End If
        Product = DM.SaveProduct(Product)

        cn.Open()
        trans = cn.BeginTransaction
        cmd.Connection = cn
        cmd.Transaction = trans
        Try
            ' The combo branch computes Stems and Pack the same way as for order lines but sets no
            ' StemsPerBunch, name or box code.
            If Product.IsCombo Then
                If Product IsNot Nothing Then
                    cmd.CommandText = "UPDATE tblProductPurchaseStandingOrderLines SET ProductId = " & Product.ProductType.Id.ToString & _
                                                                      IIf(Comments <> "", ", Comments = " & DBManagerCommon.FormatSQLString(Comments), ", Comments = NULL ") & _
                                        ", RecipeId = " & Product.Id.ToString & _
                                        ", IsCombo = 1" & _
                                        ", Stems = ISNULL((SELECT SUM(tblComboRecipes.Quantity * tblFlowerRecipes.Stems) " & _
                                            " FROM tblComboRecipes INNER JOIN tblRecipes ON tblComboRecipes.RecipeId = tblRecipes.RecipeId INNER JOIN " & _
                                            " tblFlowerRecipes ON tblRecipes.FlowerRecipeId = tblFlowerRecipes.FlowerRecipeId " & _
                                        " WHERE ComboId = " & Product.Id.ToString & "),0) " & _
                                        ", Pack = ISNULL((SELECT SUM(tblComboRecipes.Quantity) " & _
                                        " FROM tblComboRecipes WHERE ComboId = " & Product.Id.ToString & "),0) " & _
                                     " WHERE PurchaseStandingOrderLineId = " & PurchaseStandingOrderLineId.ToString
                    cmd.ExecuteNonQuery()
                End If
            Else
                ' For a single recipe, IsCombo is set to 0 and Stems is recomputed, but Pack is
                ' left unchanged.
                If Product.RecipeComponents.Count > 0 AndAlso Product.RecipeComponents(0).Recipe IsNot Nothing Then
                    cmd.CommandText = "UPDATE tblProductPurchaseStandingOrderLines SET ProductId = " & Product.RecipeComponents(0).Recipe.ProductType.Id.ToString & _
                                                                      IIf(Comments <> "", ", Comments = " & DBManagerCommon.FormatSQLString(Comments), ", Comments = NULL ") & _
                                    ", tblProductPurchaseStandingOrderLines.RecipeId = " & Product.RecipeComponents(0).Recipe.Id.ToString & _
                                    ", IsCombo = 0" & _
                                    ", Stems = ISNULL((SELECT SUM(tblFlowerRecipes.Stems) AS Stems " & _
                                            " FROM tblRecipes INNER JOIN tblFlowerRecipes ON tblRecipes.FlowerRecipeId = tblFlowerRecipes.FlowerRecipeId " & _
                                            " WHERE tblRecipes.RecipeId = " & Product.RecipeComponents(0).Recipe.Id.ToString & "), 0) " & _
                                " WHERE PurchaseStandingOrderLineId = " & PurchaseStandingOrderLineId.ToString
                    cmd.ExecuteNonQuery()
                End If
            End If
            trans.Commit()
        Catch ex As Exception
            trans.Rollback()
            Throw ex
        Finally
            cn.Close()
            cn.Dispose()
            cmd.Dispose()
        End Try
        Return Product
    End Function

    ''' <summary>
    ''' Returns the line's RecipeId, or 0 when no row matches or any error occurs, since both end as
    ''' Nothing in an Integer.
    ''' </summary>
    Function GetRecipeIdFromPOLineId(POLineId As Int32) As Int32
        Dim cn As New SqlConnection(ConnString),
            cmd As New SqlCommand, sqlstr As String, response As Integer

        Try
            cn.Open()
            cmd.Connection = cn
            cmd.CommandType = CommandType.Text
            cmd.CommandText = sqlstr

            sqlstr = " SELECT RecipeId FROM qryProductOrderLines"
            sqlstr &= " WHERE POLineId  = " & POLineId.ToString
            cmd.CommandText = sqlstr
            response = cmd.ExecuteScalar()
        Catch ex As Exception
            response = Nothing

        Finally
            cn.Close()
            cn.Dispose()
            cmd.Dispose()
        End Try

        Return response
    End Function

    ''' <summary>
    ''' Returns the line's name, or an empty string when no row matches, the value is NULL or the
    ''' query fails.
    ''' </summary>
    Function GetProductNameFromPOLineId(POLineId As Int32) As String
        Dim cn As New SqlConnection(ConnString),
            cmd As New SqlCommand, sqlstr As String, response As String

        Try
            cn.Open()
            cmd.Connection = cn
            cmd.CommandType = CommandType.Text
            cmd.CommandText = sqlstr

            sqlstr = " SELECT Name FROM qryProductOrderLines"
            sqlstr &= " WHERE POLineId  = " & POLineId.ToString
            cmd.CommandText = sqlstr
            response = cmd.ExecuteScalar.ToString()
        Catch ex As Exception
            response = ""

        Finally
            cn.Close()
            cn.Dispose()
            cmd.Dispose()
        End Try

        Return response
    End Function

    ''' <summary>
    ''' Runs on the caller's command, and so on its connection and any transaction, and overwrites
    ''' its CommandText. It returns an empty string when the order is missing or the query fails.
    ''' </summary>
    Function GetOrderPONumber(OrderId As Int32, command As SqlCommand) As String
        Dim response As String

        command.CommandText = "SELECT PONumber FROM tblOrders WHERE OrderId = " & OrderId.ToString
        Try
            response = command.ExecuteScalar.ToString()
        Catch ex As Exception
            response = ""
        End Try

        Return response
    End Function

#End Region

End Class
