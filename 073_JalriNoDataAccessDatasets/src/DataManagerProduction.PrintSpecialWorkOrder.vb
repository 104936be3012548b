' Builds an HTML fragment for one work order that a caller can show or print as a production
' sheet. A header table comes first, with the bouquet code, the package count, the food type, the
' cut length and a fixed leaf-stripping value. After it comes one section per row that the product
' data manager returns for the work order's recipe. A plain recipe lists its own flower lines in
' one table. A combo recipe is expanded into one table per component, each with its own package
' count. Each flower line is turned into a readable name and, through DataManagerJalreRia, an
' optional flower-plus-color code.
Imports System.Data.SqlClient
Imports JalriNo.BusinessEntities
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.DataAccess
Imports JalriNo.DataAccess.ExportFiles
Imports JalriNo.DataAccess.NoSql
Imports JalriNo.Enums
Imports JalriNo.Flowers.DataAccess
Imports JalriNo.General.BusinessEntities
Imports JalriNo.Hardgoods.DataAccess
Imports JalriNo.Integration.Core
Imports JalriNo.SupplyChain.BusinessEntities
Imports JalriNo.SupplyChain.DataAccess
Imports JalriNo.Tools.Exportation

Partial Public Class DataManagerProduction
    Inherits DataManagerCommon


#Region " Work Orderss"

    ''' <summary>
    ''' drWorkOrder must hold Boxes, Bunches, Pack and RecipeId as non-null whole numbers, because a
    ''' DBNull or non-numeric value fails on the implicit conversions below. VendorCode, FoodCode
    ''' and Length may be null, and each then prints as "-".
    ''' </summary>
    Public Function PrintSpecialWorkOrder(ByVal CompanyId As Integer, ByVal drWorkOrder As DataRow) As String

        Dim _conn As New SqlClient.SqlConnection(strConn)
        Dim dtFlowerRecipe As New DataTable
        Dim message As String = ""
        Dim recipeId As Integer
        Dim isComboRecipe As Boolean
        Dim flowerRecipeId As Integer
        Dim dmJalreRia As New DataManagerJalreRia(strConn)
        Dim flowerCode As String
        Dim colorCode As String
        Dim gchiaCode As String
        Dim dmSales As New DataManagerSales(strConn)
        Dim productCode As String
        Dim dmProduct As New DataManagerProducts(strConn)
        Dim TypeId As Integer
        Dim GradeId As Integer
        Dim ColorId As Integer
        Dim VarietyId As Integer
        Dim ProductName As String
        Dim rowsOrderRecipe As New DataTable
        Dim Pack As Integer

        ' The package count for the header and for plain recipes is boxes times bunches per box.
        ' For example, 4 boxes of 12 bunches give 48 Paquetes.
        Dim Boxes As Integer = drWorkOrder("Boxes")
        Dim Bunches As Integer = drWorkOrder("Bunches")
        Dim ItemQuantity As Integer = (Boxes * Bunches)

        Pack = drWorkOrder("Pack")
        recipeId = drWorkOrder("RecipeId")
        message += "<table cellspacing='1'>"
        message += "<tr class='items' >"
        message += "<td  class='items' style='font-size:20px;background-color:rgb(235,235,235);font-family:Verdana'><b>Bouquet:</b></td>"
        If drWorkOrder("VendorCode") IsNot DBNull.Value Then
            message += "<td style='font-size:20px;font-family:Verdana' width='120px'>" + drWorkOrder("VendorCode") + "</td>"
        Else
            message += "<td style='font-size:20px;font-family:Verdana' width='120px'>-</td>"
        End If
        ' This empty cell spans the header rows, which leaves a blank block to the right of the
        ' label and value columns.
        message += "<td style='font-size:20px;font-family:Verdana' width='265px' rowspan=5></td>"
        message += "</tr>"

        message += "<tr>"
        message += "<td style='font-size:20px;background-color:rgb(235,235,235);font-family:Verdana' class='items'><b>Paquetes:</b></td>"
        message += "<td style='font-size:20px;font-family:Verdana'>" + ItemQuantity.ToString + "</td>"
        message += "</tr>"

        message += "<tr>"
        message += "<td style='font-size:20px;background-color:rgb(235,235,235);font-family:Verdana' class='items'><b>Tipo Comida:</b></td>"
        If drWorkOrder("FoodCode") IsNot DBNull.Value Then
            message += "<td style='font-size:20px;font-family:Verdana'>" + drWorkOrder("FoodCode") + "</td>"
        Else
            message += "<td style='font-size:20px;font-family:Verdana'>-</td>"
        End If
        message += "</tr>"

        message += "<td style='font-size:20px;background-color:rgb(235,235,235);font-family:Verdana' class='items'><b>Altura Corte:</b></td>"
        If drWorkOrder("Length") IsNot DBNull.Value Then
            message += "<td style='font-size:20px;font-family:Verdana'>" + drWorkOrder("Length") + "</td>"
        Else
            message += "<td style='font-size:20px;font-family:Verdana'>-</td>"
        End If
        message += "</tr>"

        message += "<td style='font-size:20px;background-color:rgb(235,235,235);font-family:Verdana'><b>Deshoje:</b></td>"
        ' The leaf-stripping value is a literal and is not read from the work order.
        message += "<td style='font-size:20px;font-family:Verdana'>0cm</td>"
        message += "</tr>"
        message += "</table>"
        message += "</br>"


        ' Each returned row is either a plain recipe, with IsCombo equal to 0 and its own
        ' FlowerRecipeId, or a combo whose components are loaded separately by recipe id.
        rowsOrderRecipe = dmProduct.GetRecipe(CompanyId, recipeId, Nothing)
        For Each itemRecipe As DataRow In rowsOrderRecipe.Rows
            If itemRecipe("IsCombo") = 0 Then 'NO ES UNA COMBO RECIPE
                isComboRecipe = False
                flowerRecipeId = itemRecipe("FlowerRecipeId")
                dtFlowerRecipe = dmProduct.GetFlowerRecipe(flowerRecipeId)

                ' Name, Grade, Color, Variety and Stems are read with CStr, so a null in any of
                ' them raises a cast error instead of printing.
                productCode = CStr(itemRecipe("Name")).Trim
                message += "<table cellspacing='1'>"
                message += "<tr>"
                message += "<td style='font-size:20px;background-color:rgb(235,235,235);font-family:Verdana'  width='335px'  class='items' colspan=2><b> Receta: " & productCode & " (" + ItemQuantity.ToString + " Paquetes )</b></td>"
                message += "</tr>"
                message += "<tr>"
                message += "<td width='120px' style='font-size:20px;background-color:rgb(235,235,235);font-family:Verdana' align='center'>Tallos</td>"
                message += "<td width='420px' style='font-size:20px;background-color:rgb(235,235,235);font-family:Verdana'>Flor Grado Color Variedad</td>"
                message += "</tr>"
                For Each Item As DataRow In dtFlowerRecipe.Rows
                    ' The id columns are turned into strings and then converted to Integer on
                    ' assignment, so each must hold a whole number.
                    TypeId = Item("TypeId").ToString()
                    ColorId = Item("ColorId").ToString()
                    GradeId = Item("GradeId").ToString()
                    VarietyId = Item("VarietyId").ToString()
                    ' The code shown beside the name is the flower code followed by the color
                    ' code. When both lookups come back blank, only the name is printed.
                    flowerCode = dmJalreRia.GetJalreRiaFlowersFlowerCode(TypeId, GradeId, ColorId, VarietyId)
                    colorCode = dmJalreRia.GetJalreRiaFlowersColorCode(TypeId, GradeId, ColorId, VarietyId)
                    gchiaCode = flowerCode & colorCode

                    ' The name starts with the flower name and always includes the color. Grade
                    ' and variety are added only when they are not "-". For example, Rose, "-",
                    ' Red, Freedom gives "Rose Red Freedom", shown as "Rose Red Freedom (XY)" when
                    ' the combined code is XY.
                    ProductName = CStr(Item("Name")).Trim()
                    If Not CStr(Item("Grade")).Trim = "-" Then ProductName += " " & CStr(Item("Grade")).Trim()
                    ProductName += " " & CStr(Item("Color")).Trim()
                    If Not CStr(Item("Variety")).Trim = "-" Then ProductName += " " & CStr(Item("Variety")).Trim()

                    message += "<tr class='title'>"
                    message += "<td align='center' style='font-size:20px;font-family:Verdana'>" & CStr(Item("Stems")) & "</td>"
                    If gchiaCode.Trim <> "" Then
                        message += "<td style='font-size:20px;font-family:Verdana'>" + ProductName + " (" + gchiaCode + ") </td>"
                    Else
                        message += "<td style='font-size:20px;font-family:Verdana'>" + ProductName + "</td>"
                    End If
                    message += "</tr>"
                Next
                message += "</table>"
            Else 'ES UNA COMBO
                Dim drComboRecipes As New Data.DataTable
                isComboRecipe = True
                ' Components are fetched with the current recipeId. The loop below then replaces
                ' recipeId with each component's own id, so after this branch recipeId no longer
                ' holds the work order's recipe.
                drComboRecipes = dmProduct.GetComboRecipe(recipeId)
                For Each itemCombo As DataRow In drComboRecipes.Rows

                    recipeId = itemCombo("RecipeId")
                    productCode = dmProduct.GetRecipeName(CompanyId, recipeId)
                    flowerRecipeId = itemCombo("FlowerRecipeId")
                    ' In a combo, each component's package count replaces boxes times bunches and
                    ' becomes Boxes times the component's Quantity. For example, 4 boxes with
                    ' Quantity 6 give 24 Paquetes in that component's heading. Quantity goes
                    ' through CStr and then CInt, so it must read as a whole number.
                    Pack = CInt(CStr(itemCombo("Quantity")))
                    ItemQuantity = (Boxes * Pack)
                    dtFlowerRecipe = dmProduct.GetFlowerRecipe(flowerRecipeId)

                    message += "<table cellspacing='1'>"
                    message += "<tr>"
                    message += "<td style='font-size:20px;background-color:rgb(235,235,235);font-family:Verdana' style='font-size:20px' class='items' colspan=2><b> Receta: " & productCode & " (" + ItemQuantity.ToString + " Paquetes )</b></td>"
                    message += "</tr>"
                    message += "<tr>"
                    message += "<td width='120px' style='font-size:20px;background-color:rgb(235,235,235);font-family:Verdana' class='items' align='center'>Tallos</td>"
                    message += "<td width='420px' style='font-size:20px;background-color:rgb(235,235,235);font-family:Verdana' class='items''>Flor Grado Color Variedad</td>"
                    message += "</tr>"
                    For Each Item As DataRow In dtFlowerRecipe.Rows
                        ' Each line is built the same way as for plain recipes, so a line reads
                        ' the same in both branches.
                        ProductName = CStr(Item("Name")).Trim()
                        TypeId = Item("TypeId").ToString()
                        ColorId = Item("ColorId").ToString()
                        GradeId = Item("GradeId").ToString()
                        VarietyId = Item("VarietyId").ToString()
                        flowerCode = dmJalreRia.GetJalreRiaFlowersFlowerCode(TypeId, GradeId, ColorId, VarietyId)
                        colorCode = dmJalreRia.GetJalreRiaFlowersColorCode(TypeId, GradeId, ColorId, VarietyId)
                        gchiaCode = flowerCode & colorCode
                        If Not CStr(Item("Grade")).Trim = "-" Then ProductName += " " & CStr(Item("Grade")).Trim()
                        ProductName += " " & CStr(Item("Color")).Trim()
                        If Not CStr(Item("Variety")).Trim = "-" Then ProductName += " " & CStr(Item("Variety")).Trim()
                        message += "<tr class='title'>"
                        message += "<td align='center' style='font-size:20px'>" & CStr(Item("Stems")) & "</td>"
                        If gchiaCode.Trim <> "" Then
                            message += "<td style='font-size:20px;font-family:Verdana'>" + ProductName + " (" + gchiaCode + ") </td>"
                        Else
                            message += "<td style='font-size:20px;font-family:Verdana'>" + ProductName + "</td>"
                        End If
                        message += "</tr>"
                    Next
                    message += "</table>"
                    ' Each combo component table is followed by a line break, so consecutive
                    ' components are spaced apart. Plain recipe tables get no break after them.
                    message += "</br>"
                Next


            End If
        Next

        ' The markup is returned as a bare fragment with no surrounding document or styles, so the
        ' items and title classes only take effect in a page that defines them.
        Return message
    End Function

#End Region

End Class
