' Runs the stored procedure GetDataOrderCEP with a caller-supplied table of production order data
' and an adjustment flag, then flattens each returned order line into a wide table for production.
' For every order row, the product is loaded through DBManagerProducts by its RecipeId. The rows
' are expanded once per recipe component and again per flower component. Hardgood codes, label
' texts, recipe and flower properties, substitutions and conditions are looked up and written into
' a fixed 106-column schema, which is filled by position. One connection is opened before the
' fill, stays open through the whole expansion, and is closed in the Finally block.
Imports System.Data
Imports System.Data.SqlClient
Imports JalriNo.BusinessEntities
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Common.DataAccess
Imports JalriNo.Enums
Imports JalriNo.Flowers.BusinessEntities
Imports JalriNo.Hardgoods.BusinessEntities
Imports JalriNo.Infra
Imports JalriNo.Products.BusinessEntities
Imports JalriNo.SupplyChain.BusinessEntities


Partial Public Class DBManagerProduction
    Inherits DBManagerCommon


#Region "Production Orders"

    ''' <summary>
    ''' Returns one output row per flower component of every recipe component of each order row's
    ''' product. For example, 2 order rows whose products each have 2 recipe components of 3 flowers
    ''' give 12 rows. If the procedure returns no rows, the result has all its columns and no rows.
    ''' Nothing is caught here, so any failure reaches the caller and no partial table is returned.
    ''' </summary>
    Public Function GetProductionOrdersCEP(ByVal dtProductionOrdersInfo As DataTable, ByVal IsAdjustment As Boolean) As DataTable

        ' Uses the inherited ConnString. The connection is opened explicitly below and held until
        ' the Finally block, so it spans the procedure call and all the row building.
        Dim objConnection As New SqlConnection(ConnString)
        Dim objCommand As New SqlCommand
        ' Stays Nothing until the adapter is built after the connection opens, which is why the
        ' Finally block checks it before calling Dispose.
        Dim adapter As SqlDataAdapter

        Dim objResult As DataTable = New DataTable()
        Dim ds As DataSet = New DataSet()
        Dim FinalObject As DataTable = New DataTable()


        Dim Data As DataTable = New DataTable()

        ' Built from the same connection string. This method keeps no cache of its own, so
        ' GetProduct is called once per order row, even when the same RecipeId appears again.
        Dim objPoordersinfo As JalriNo.Products.DataAccess.DBManagerProducts = New JalriNo.Products.DataAccess.DBManagerProducts(ConnString)

        Try
            objCommand.Connection = objConnection
            objCommand.CommandType = System.Data.CommandType.StoredProcedure
            objCommand.CommandText = "GetDataOrderCEP"

            ' Passing a DataTable to AddWithValue makes a structured, table-valued parameter. The
            ' table's column layout must match the table type that the procedure declares.
            objCommand.Parameters.AddWithValue("@ProductionOrderInfo", dtProductionOrdersInfo)
            objCommand.Parameters.AddWithValue("@IsAdjustment", IsAdjustment)
            ' Always sent as DBNull from this method; callers have no way to supply a status here.
            objCommand.Parameters.AddWithValue("@ProductionPlanningOrderLineStatus", DBNull.Value)

            ' A new connection is always closed at this point. Opening it here means Fill leaves
            ' it open afterwards, because the adapter only closes connections it opened itself.
            If objCommand.Connection.State = ConnectionState.Closed Then
                objCommand.Connection.Open()
            End If

            adapter = New SqlDataAdapter(objCommand)
            ' Data takes its columns from the procedure's result set. The loop reads RecipeId,
            ' BoxAsig, DueDate and others by name, so a missing column throws an ArgumentException
            ' on the first row that reads it.
            adapter.Fill(Data)

            ' Values are added by position in the Rows.Add call inside the loops. The order of
            ' these Add calls must stay in step with that argument list, because inserting or
            ' removing a column here shifts every later value into the wrong column.
            FinalObject.Columns.Add("DueDate", GetType(Date))
            FinalObject.Columns.Add("FechafinPb", GetType(Date))
            FinalObject.Columns.Add("FECHAHORAMODIF", GetType(Date))
            FinalObject.Columns.Add("DeliveryDate", GetType(Date))
            FinalObject.Columns.Add("Comercia", GetType(String)) 'PO MACOLA CODE
            FinalObject.Columns.Add("SOPO", GetType(String)) 'SOPO
            FinalObject.Columns.Add("Cliente", GetType(String)) 'PO MACOLA CODE
            FinalObject.Columns.Add("CustomerName", GetType(String)) 'CUSTOMER NAME
            FinalObject.Columns.Add("Tipo", GetType(String)) 'TYPE
            FinalObject.Columns.Add("ITEM", GetType(String)) 'ITEM
            FinalObject.Columns.Add("Codigo", GetType(String))   'ProductCode
            FinalObject.Columns.Add("Flor", GetType(String))
            FinalObject.Columns.Add("Variedad", GetType(String)) 'VARIETY
            FinalObject.Columns.Add("CCODCOM", GetType(String))
            FinalObject.Columns.Add("Descrip", GetType(String)) 'description
            FinalObject.Columns.Add("TipCaja", GetType(String)) 'BOXID
            FinalObject.Columns.Add("Unitporcaj", GetType(String))
            FinalObject.Columns.Add("BoxAsig", GetType(String))
            FinalObject.Columns.Add("FEQAsig", GetType(String))
            FinalObject.Columns.Add("numreceta", GetType(String))
            FinalObject.Columns.Add("RAMOSXCAJA", GetType(String)) 'STEMQTY
            FinalObject.Columns.Add("TALLOSXUND", GetType(String)) 'BLOOMQTY
            ' The three Capuchon columns receive the Sleeve hardgood codes from arrSleeve. The
            ' Capuchon variables computed from the Assembly properties go into the assembly1 and
            ' assembly2 columns instead.
            FinalObject.Columns.Add("Capuchon1", GetType(String)) 'assembly1
            FinalObject.Columns.Add("Capuchon2", GetType(String)) 'assembly2
            FinalObject.Columns.Add("Capuchon3", GetType(String)) 'assembly3
            FinalObject.Columns.Add("Comida1", GetType(String)) 'fooditem
            FinalObject.Columns.Add("Comida2", GetType(String)) 'fooditem2
            FinalObject.Columns.Add("Comida3", GetType(String)) 'fooditem3
            FinalObject.Columns.Add("Pick1", GetType(String))
            FinalObject.Columns.Add("Pick2", GetType(String))
            FinalObject.Columns.Add("Pick3", GetType(String))
            FinalObject.Columns.Add("tiplabelp", GetType(String))
            FinalObject.Columns.Add("UPC", GetType(String))
            FinalObject.Columns.Add("Nombre", GetType(String))
            FinalObject.Columns.Add("texto1", GetType(String))
            FinalObject.Columns.Add("texto2", GetType(String))
            FinalObject.Columns.Add("texto3", GetType(String))
            FinalObject.Columns.Add("texto4", GetType(String))
            FinalObject.Columns.Add("tiplabel2", GetType(String))
            FinalObject.Columns.Add("texlabel2", GetType(String))
            FinalObject.Columns.Add("tiplabel3", GetType(String))
            FinalObject.Columns.Add("texlabel3", GetType(String))
            FinalObject.Columns.Add("assembly1", GetType(String)) 'assembly1
            FinalObject.Columns.Add("assembly2", GetType(String)) 'assembly2
            FinalObject.Columns.Add("comenline1", GetType(String))
            FinalObject.Columns.Add("comenline2", GetType(String))
            FinalObject.Columns.Add("deshojepin", GetType(String))
            FinalObject.Columns.Add("gramoxramo", GetType(String)) 'GRAMSPERBUNCH
            FinalObject.Columns.Add("totlonramo", GetType(String))
            FinalObject.Columns.Add("FlowerNu", GetType(String)) 'QUANTITY
            FinalObject.Columns.Add("TALLOS", GetType(String)) 'BLOOMQTY
            FinalObject.Columns.Add("blooxtallo", GetType(String))
            FinalObject.Columns.Add("peso", GetType(String))
            FinalObject.Columns.Add("longitud", GetType(String)) 'STEMSIZE
            FinalObject.Columns.Add("codflorcolorp", GetType(String))
            FinalObject.Columns.Add("codflorp", GetType(String)) 'FLOWERCODE
            FinalObject.Columns.Add("codcolorp", GetType(String)) 'COLORCODE
            FinalObject.Columns.Add("codflorcolor1", GetType(String))
            FinalObject.Columns.Add("codflorp1", GetType(String))
            FinalObject.Columns.Add("codcolorp1", GetType(String))
            FinalObject.Columns.Add("codflorcolor2", GetType(String))
            FinalObject.Columns.Add("codflorp2", GetType(String))
            FinalObject.Columns.Add("codcolorp2", GetType(String))
            FinalObject.Columns.Add("codflorcolor3", GetType(String))
            FinalObject.Columns.Add("codflorp3", GetType(String))
            FinalObject.Columns.Add("codcolorp3", GetType(String))
            FinalObject.Columns.Add("codflorcolor4", GetType(String))
            FinalObject.Columns.Add("codflorp4", GetType(String))
            FinalObject.Columns.Add("codcolorp4", GetType(String))
            FinalObject.Columns.Add("codflorcolor5", GetType(String))
            FinalObject.Columns.Add("codflorp5", GetType(String))
            FinalObject.Columns.Add("codcolorp5", GetType(String))
            FinalObject.Columns.Add("codflorcolor6", GetType(String))
            FinalObject.Columns.Add("codflorp6", GetType(String))
            FinalObject.Columns.Add("codcolorp6", GetType(String))
            FinalObject.Columns.Add("comentario", GetType(String))
            FinalObject.Columns.Add("varcolcon1", GetType(String))
            FinalObject.Columns.Add("varcolnum1", GetType(String))
            FinalObject.Columns.Add("varcolcon2", GetType(String))
            FinalObject.Columns.Add("varcolnum2", GetType(String))
            FinalObject.Columns.Add("varcolcon3", GetType(String))
            FinalObject.Columns.Add("varcolnum3", GetType(String))
            FinalObject.Columns.Add("varcolcon4", GetType(String))
            FinalObject.Columns.Add("varcolnum4", GetType(String))
            FinalObject.Columns.Add("varcolcon5", GetType(String))
            FinalObject.Columns.Add("varcolnum5", GetType(String))
            FinalObject.Columns.Add("varcolcon6", GetType(String))
            FinalObject.Columns.Add("varcolnum6", GetType(String))
            ' All three of these columns receive ComeLine1, which is always an empty string.
            FinalObject.Columns.Add("codflorcolorsurt", GetType(String))
            FinalObject.Columns.Add("codflorsurt", GetType(String))
            FinalObject.Columns.Add("codcolorsurt", GetType(String))
            ' TOTALTALLOS and TOTALTALLOSPEND both receive the computed quantitytypeofbloom.
            ' TOTALTALLOSDESP receives the constant "0".
            FinalObject.Columns.Add("TOTALTALLOS", GetType(String))
            FinalObject.Columns.Add("TOTALTALLOSDESP", GetType(String))
            FinalObject.Columns.Add("TOTALTALLOSPEND", GetType(String))
            ' GrupoFlor and TIPOUNIDAD receive Varietyrec and Size1rec, which are always empty
            ' strings.
            FinalObject.Columns.Add("GrupoFlor", GetType(String)) 'TYPEOFBLOOM
            FinalObject.Columns.Add("TIPOUNIDAD", GetType(String)) 'BLOOMTYPE
            FinalObject.Columns.Add("Fecha", GetType(String))
            FinalObject.Columns.Add("Dimemp", GetType(String))
            FinalObject.Columns.Add("OrderId", GetType(String))
            FinalObject.Columns.Add("FlowerRecipeComments", GetType(String))
            ' These typed columns take values copied straight from Data, so those values must
            ' convert to Integer or Date, or the row add fails.
            FinalObject.Columns.Add("Status", GetType(Integer))
            FinalObject.Columns.Add("BoxPlan", GetType(Integer))
            FinalObject.Columns.Add("DatePlanned", GetType(Date))
            FinalObject.Columns.Add("ProductionPlanningOrderLineId", GetType(Integer))
            FinalObject.Columns.Add("LineId", GetType(Integer))
            FinalObject.Columns.Add("PartializationNumber", GetType(Integer))

            ' Each order row is expanded independently. If a product has no recipe components, or
            ' its components have no flower components, that order row contributes nothing to the
            ' result.
            For Each Row As DataRow In Data.Rows
                ' The implicit conversion from the row value throws an InvalidCastException if
                ' RecipeId is DBNull.
                Dim RecipeId As Integer = Row("RecipeId")
                Dim objProduct As Product = objPoordersinfo.GetProduct(RecipeId)

                Dim VendorCode As String
                ' The product must be a ThinProduct with a non-null IntegrationCode of at least 4
                ' characters, or the Substring calls below throw.
                VendorCode = CType(objProduct, ThinProduct).IntegrationCode

                ' For a code such as "ABCD-EFGH", codigo is "ABCD", base is "AB" and form is "CD".
                ' These go to the Codigo, Flor and Variedad columns.
                Dim codigo As String = VendorCode.Substring(0, 4)
                Dim base As String = VendorCode.Substring(0, 2)
                Dim form As String = VendorCode.Substring(2, 2)
                Dim variety As String

                ' Characters 6 to 9 are taken only when the code has at least 9 characters, and
                ' the character at index 4 is never used. For "ABCD-EFGH" this gives "EFGH", and a
                ' 6-character code gives "".
                If VendorCode.Length >= 9 Then
                    variety = VendorCode.Substring(5, 4)
                Else
                    variety = ""
                End If

                Dim BoxCode As String
                ' The product's Box must be set, because BoxCode is read with no null check.
                BoxCode = CType(objProduct, ThinProduct).Box.BoxCode

                For Each recipecomponent As ThinRecipeComponent In objProduct.RecipeComponents
                    Dim unitsperBox As String
                    ' The nested recipe's Quantity is converted to a String and ends up in the
                    ' TALLOSXUND column.
                    unitsperBox = CType(recipecomponent.Recipe, ThinProduct).Quantity

                    ' These label fields stay empty strings when the recipe has no UPC Label
                    ' hardgood.
                    Dim pocode As String = ""
                    Dim upccodeorden As String = ""
                    Dim namecomponent As String = ""
                    Dim pullingdate As String = ""
                    Dim tlabelp As String = ""
                    Dim f7 As String = ""
                    Dim itemcode As String = ""
                    Dim upcvariety As String = ""

                    ' Find returns the first hardgood whose trimmed subtype name exactly matches
                    ' "UPC Label" (case matters), or Nothing. Only that first label is read.
                    Dim UPClabel As ThinHardgoodComponent = recipecomponent.Recipe.HardgoodRecipe.HardgoodComponents.Find(New Predicate(Of ThinHardgoodComponent)(Function(hc As ThinHardgoodComponent) (hc.Hardgood.HardgoodType.HardgoodSubType.Name.Trim() = "UPC Label")))

                    If Not IsNothing(UPClabel) Then

                        pocode = UPClabel.Hardgood.VendorCode.Trim

                        ' Only the UPC property name is compared case-insensitively, through
                        ' ToUpper. The other label properties below need an exact, untrimmed name
                        ' match. Each lookup scans the list twice (Exists, then Find) and takes
                        ' the first match.
                        upccodeorden = If(Not (UPClabel.HardgoodRecipePropertyValues.Exists(
                                               Function(hp As HardgoodRecipePropertyValue) hp.HardgoodRecipeProperty.Name.ToUpper = "UPC")),
                                               "", UPClabel.HardgoodRecipePropertyValues.Find(
                                               Function(hp As HardgoodRecipePropertyValue) hp.HardgoodRecipeProperty.Name.ToUpper = "UPC").Value)



                        namecomponent = If(Not (UPClabel.HardgoodRecipePropertyValues.Exists(
                                           Function(hp As HardgoodRecipePropertyValue) hp.HardgoodRecipeProperty.Name = "Name")),
                                           "", UPClabel.HardgoodRecipePropertyValues.Find(
                                               Function(hp As HardgoodRecipePropertyValue) hp.HardgoodRecipeProperty.Name = "Name").Value)


                        ' The four label texts go to texto1 to texto4 in this order:
                        ' PullDateTitle, PullDate, RetailPrice and AdditionalText.
                        pullingdate = If(Not (UPClabel.HardgoodRecipePropertyValues.Exists(
                                        Function(hp As HardgoodRecipePropertyValue) hp.HardgoodRecipeProperty.Name = "PullDateTitle")),
                                         "", UPClabel.HardgoodRecipePropertyValues.Find(
                                             Function(hp As HardgoodRecipePropertyValue) hp.HardgoodRecipeProperty.Name = "PullDateTitle").Value)

                        tlabelp = If(Not (UPClabel.HardgoodRecipePropertyValues.Exists(
                                     Function(hp As HardgoodRecipePropertyValue) hp.HardgoodRecipeProperty.Name = "PullDate")),
                                     "", UPClabel.HardgoodRecipePropertyValues.Find(
                                         Function(hp As HardgoodRecipePropertyValue) hp.HardgoodRecipeProperty.Name = "PullDate").Value)

                        f7 = If(Not (UPClabel.HardgoodRecipePropertyValues.Exists(
                                    Function(hp As HardgoodRecipePropertyValue) hp.HardgoodRecipeProperty.Name = "RetailPrice")),
                                    "", UPClabel.HardgoodRecipePropertyValues.Find(
                                        Function(hp As HardgoodRecipePropertyValue) hp.HardgoodRecipeProperty.Name = "RetailPrice").Value)

                        itemcode = If(Not (UPClabel.HardgoodRecipePropertyValues.Exists(
                                     Function(hp As HardgoodRecipePropertyValue) hp.HardgoodRecipeProperty.Name = "AdditionalText")),
                                     "", UPClabel.HardgoodRecipePropertyValues.Find(
                                         Function(hp As HardgoodRecipePropertyValue) hp.HardgoodRecipeProperty.Name = "AdditionalText").Value)

                        upcvariety = If(Not (UPClabel.HardgoodRecipePropertyValues.Exists(
                                     Function(hp As HardgoodRecipePropertyValue) hp.HardgoodRecipeProperty.Name = "TagText")),
                                     "", UPClabel.HardgoodRecipePropertyValues.Find(
                                         Function(hp As HardgoodRecipePropertyValue) hp.HardgoodRecipeProperty.Name = "TagText").Value)

                    End If

                    ' Used as an upper index, so loops from 0 to cantpick fill three slots. The
                    ' same bound limits the Food and Sleeve loops below.
                    Dim cantpick As Integer = 2

                    ' Pre-filled with empty strings, so unused slots write "" rather than Nothing.
                    Dim arrpick() As String = {"", "", ""}

                    Dim PickHg As List(Of ThinHardgoodComponent)

                    PickHg = recipecomponent.Recipe.HardgoodRecipe.HardgoodComponents.FindAll(New Predicate(Of ThinHardgoodComponent)(Function(hc As ThinHardgoodComponent) (hc.Hardgood.HardgoodType.HardgoodSubType.Name.Trim() = "Pick")))

                    If (PickHg.Count > 0) Then

                        ' Copies hardgoods in list order and skips indexes past the end. With 2
                        ' picks, the result is {code0, code1, ""}; with 5 picks, only the first
                        ' three are kept.
                        For i As Integer = 0 To cantpick
                            If Not (PickHg.Count < (i + 1)) Then
                                arrpick(i) = PickHg(i).Hardgood.VendorCode
                            End If
                        Next

                    End If

                    Dim arrFood() As String = {"", "", ""}

                    Dim Foodhg As List(Of ThinHardgoodComponent)

                    Foodhg = recipecomponent.Recipe.HardgoodRecipe.HardgoodComponents.FindAll(New Predicate(Of ThinHardgoodComponent)(Function(hc As ThinHardgoodComponent) (hc.Hardgood.HardgoodType.HardgoodSubType.Name.Trim() = "Food")))

                    ' There is no Count guard here, unlike for picks, but the check inside the
                    ' loop gives the same result for an empty list.
                    For i As Integer = 0 To cantpick
                        If Not (Foodhg.Count < (i + 1)) Then
                            arrFood(i) = Foodhg(i).Hardgood.VendorCode
                        End If
                    Next

                    Dim arrSleeve() As String = {"", "", ""}

                    Dim SleeveHg As List(Of ThinHardgoodComponent)

                    ' These sleeve vendor codes feed the Capuchon1 to Capuchon3 output columns.
                    SleeveHg = recipecomponent.Recipe.HardgoodRecipe.HardgoodComponents.FindAll(New Predicate(Of ThinHardgoodComponent)(Function(hc As ThinHardgoodComponent) (hc.Hardgood.HardgoodType.HardgoodSubType.Name.Trim() = "Sleeve")))

                    For i As Integer = 0 To cantpick
                        If Not (SleeveHg.Count < (i + 1)) Then
                            arrSleeve(i) = SleeveHg(i).Hardgood.VendorCode
                        End If
                    Next


                    Dim TagHg As List(Of ThinHardgoodComponent)

                    TagHg = recipecomponent.Recipe.HardgoodRecipe.HardgoodComponents.FindAll(New Predicate(Of ThinHardgoodComponent)(Function(hc As ThinHardgoodComponent) (hc.Hardgood.HardgoodType.HardgoodSubType.Name.Trim() = "Tag")))

                    ' The upper index 1 allows two tags. The array is 2 by 3, and only its first
                    ' two columns are used.
                    Dim canttag As Integer = 1

                    ' Unlike the pick, food and sleeve arrays, this array is not pre-filled. With
                    ' fewer than two tags, the missing tiplabel and texlabel values stay Nothing
                    ' instead of "".
                    Dim arrtag(canttag, 2) As String
                    Dim varieties As String

                    For i As Integer = 0 To canttag
                        If Not (TagHg.Count < (i + 1)) Then

                            ' Both the property name and the TagText value are trimmed. A tag
                            ' without TagText still records its vendor code, with "" as its text.
                            varieties = If(Not (TagHg(i).HardgoodRecipePropertyValues.Exists(
                                                     Function(hpv As HardgoodRecipePropertyValue) hpv.HardgoodRecipeProperty.Name.Trim = "TagText")),
                                                     "", TagHg(i).HardgoodRecipePropertyValues.Find(
                                                     Function(hpv As HardgoodRecipePropertyValue) hpv.HardgoodRecipeProperty.Name.Trim = "TagText").Value.Trim)
                            arrtag(i, 0) = TagHg(i).Hardgood.VendorCode
                            arrtag(i, 1) = varieties
                        End If

                    Next

                    Dim Capuchon1 As String

                    ' For recipe properties the name is trimmed before comparing, but the value is
                    ' kept as stored. A missing property gives "".
                    Capuchon1 = If(Not (recipecomponent.Recipe.RecipePropertyValues.Exists(
                                         Function(rpv As RecipePropertyValue) rpv.RecipeProperty.Name.Trim = "Assembly1")),
                                         "", recipecomponent.Recipe.RecipePropertyValues.Find(
                                         Function(rpv As RecipePropertyValue) rpv.RecipeProperty.Name.Trim = "Assembly1").Value)

                    Dim Capuchon2 As String
                    Capuchon2 = If(Not (recipecomponent.Recipe.RecipePropertyValues.Exists(
                                         Function(rpv As RecipePropertyValue) rpv.RecipeProperty.Name.Trim = "Assembly2")),
                                         "", recipecomponent.Recipe.RecipePropertyValues.Find(
                                         Function(rpv As RecipePropertyValue) rpv.RecipeProperty.Name.Trim = "Assembly2").Value)


                    Dim Capuchon3 As String
                    Capuchon3 = If(Not (recipecomponent.Recipe.RecipePropertyValues.Exists(
                                         Function(rpv As RecipePropertyValue) rpv.RecipeProperty.Name.Trim = "Assembly3")),
                                         "", recipecomponent.Recipe.RecipePropertyValues.Find(
                                         Function(rpv As RecipePropertyValue) rpv.RecipeProperty.Name.Trim = "Assembly3").Value)

                    Dim defoliat As String
                    defoliat = If(Not (recipecomponent.Recipe.RecipePropertyValues.Exists(
                                         Function(rpv As RecipePropertyValue) rpv.RecipeProperty.Name.Trim = "Defoliat")),
                                         "", recipecomponent.Recipe.RecipePropertyValues.Find(
                                         Function(rpv As RecipePropertyValue) rpv.RecipeProperty.Name.Trim = "Defoliat").Value)

                    Dim comments1 As String
                    ' These comments are split further down into the two comenline columns.
                    comments1 = If(Not (recipecomponent.Recipe.RecipePropertyValues.Exists(
                                         Function(rpv As RecipePropertyValue) rpv.RecipeProperty.Name.Trim = "Comments")),
                                         "", recipecomponent.Recipe.RecipePropertyValues.Find(
                                         Function(rpv As RecipePropertyValue) rpv.RecipeProperty.Name.Trim = "Comments").Value)

                    Dim length As String
                    ' The recipe-level Length value goes to totlonramo. The flower-level Length
                    ' read later goes to longitud.
                    length = If(Not (recipecomponent.Recipe.RecipePropertyValues.Exists(
                                         Function(rpv As RecipePropertyValue) rpv.RecipeProperty.Name.Trim = "Length")),
                                "", recipecomponent.Recipe.RecipePropertyValues.Find(
                                         Function(rpv As RecipePropertyValue) rpv.RecipeProperty.Name.Trim = "Length").Value)

                    Dim gramsperbunch As String

                    gramsperbunch = If(Not (recipecomponent.Recipe.RecipePropertyValues.Exists(
                                         Function(rpv As RecipePropertyValue) rpv.RecipeProperty.Name.Trim = "GramsPerBunch")),
                                         "", recipecomponent.Recipe.RecipePropertyValues.Find(
                                         Function(rpv As RecipePropertyValue) rpv.RecipeProperty.Name.Trim = "GramsPerBunch").Value)

                    Dim defaultmanufacture As String

                    defaultmanufacture = If(Not (recipecomponent.Recipe.RecipePropertyValues.Exists(
                                         Function(rpv As RecipePropertyValue) rpv.RecipeProperty.Name.Trim = "DefaultManufacture")),
                                         "", recipecomponent.Recipe.RecipePropertyValues.Find(
                                         Function(rpv As RecipePropertyValue) rpv.RecipeProperty.Name.Trim = "DefaultManufacture").Value)

                    Dim macolacode As String

                    macolacode = If(Not (recipecomponent.Recipe.RecipePropertyValues.Exists(
                                         Function(rpv As RecipePropertyValue) rpv.RecipeProperty.Name.Trim = "Macola Code")),
                                         "", recipecomponent.Recipe.RecipePropertyValues.Find(
                                         Function(rpv As RecipePropertyValue) rpv.RecipeProperty.Name.Trim = "Macola Code").Value)

                    Dim comments1truncado1 As String
                    Dim comments1truncado2 As String

                    ' Splits at 50 characters. A 70-character comment gives 50 and 20 characters,
                    ' while a comment of exactly 50 characters stays whole with "" as the second
                    ' part.
                    comments1truncado1 = If(comments1.Length > 50, comments1.Substring(0, 50), comments1)
                    comments1truncado2 = If(comments1.Length > 50, comments1.Substring(50, comments1.Length - 50), "")


                    Capuchon1 = If(Capuchon1 <> "", Capuchon1, Capuchon2)
                    Capuchon2 = If(Capuchon2 <> "", Capuchon2, Capuchon3)
                    ' Each flower component of the recipe component produces exactly one output
                    ' row.
                    For Each floweritems As ThinFlowerComponent In recipecomponent.Recipe.FlowerRecipe.FlowerComponents

                        ' Multiplies the recipe component quantity, the flower quantity and the
                        ' order's boxes. For example, 2 × 5 × 10 gives 100 stems. BoxAsig is
                        ' converted late-bound, so a DBNull value throws.
                        Dim quantitytypeofbloom As Integer = recipecomponent.Quantity * floweritems.Quantity * Row("BoxAsig")
                        ' Can be Nothing. In that case the flower and color codes stay "".
                        ' Otherwise the code must have at least 4 characters for the two
                        ' substrings.
                        Dim flowercombined = floweritems.Flower.IntegrationCode

                        Dim flowercode As String = ""
                        Dim colorcode As String = ""

                        If Not IsNothing(flowercombined) Then

                            flowercode = flowercombined.Substring(0, 2)
                            colorcode = flowercombined.Substring(2, 2)

                        End If

                        Dim cantvarurt As Integer = 5
                        ' Sized 6 by 3, with indexes 0 to 5 and 0 to 2. Only the first two columns
                        ' are used: the condition type code and the variety name.
                        Dim conditions(cantvarurt, 2) As String


                        ' Keeps only conditions whose component type code is "Flower". The first
                        ' six in list order fill slots 0 to 5, extra conditions are dropped, and
                        ' empty slots become "".
                        Dim flowerConditions As List(Of FlowerRecipeCondition) = floweritems.FlowerRecipeConditions.FindAll(Function(hc As FlowerRecipeCondition) (hc.ProductComponentConditionType.ProductComponentCategory.ProductComponentType.Code = "Flower"))
                        For j As Integer = 1 To (cantvarurt + 1)
                            Dim flower As FlowerRecipeCondition = If(flowerConditions.Count >= j, flowerConditions(j - 1), Nothing)

                            If Not IsNothing(flower) Then

                                Dim conditioncode As String = flower.ProductComponentConditionType.Code
                                conditions(j - 1, 0) = conditioncode
                                conditions(j - 1, 1) = flower.FlowerVariety.Name
                            Else
                                conditions(j - 1, 0) = ""
                                conditions(j - 1, 1) = ""
                            End If

                        Next

                        Dim cantSubst As Integer = 5
                        Dim floweritemsubs(cantSubst, 2) As String

                        Dim NewListSubs = From frs As FlowerRecipeSubstitution In floweritems.FlowerRecipeSubstitutions
                                          Order By frs.SequenceNumber
                        ' Each slot is looked up by SequenceNumber from 1 to 6, not by list
                        ' position. Substitutions numbered outside 1 to 6 are ignored, a gap such
                        ' as a missing 3 leaves slot 2 empty, and duplicate numbers keep the first
                        ' one Find returns.
                        For j As Integer = 1 To (cantSubst + 1)
                            Dim floweritemsub As FlowerRecipeSubstitution = floweritems.FlowerRecipeSubstitutions.Find(Function(hc As FlowerRecipeSubstitution) (hc.SequenceNumber = j))

                            If Not IsNothing(floweritemsub) Then
                                floweritemsubs(j - 1, 0) = floweritemsub.IntegrationCode
                                ' A substitution's IntegrationCode must have at least 4
                                ' characters. It is stored whole and also as its 2-character
                                ' flower and color halves.
                                floweritemsubs(j - 1, 1) = floweritemsub.IntegrationCode.Substring(0, 2)
                                floweritemsubs(j - 1, 2) = floweritemsub.IntegrationCode.Substring(2, 2)
                            Else
                                floweritemsubs(j - 1, 0) = ""
                                floweritemsubs(j - 1, 1) = ""
                                floweritemsubs(j - 1, 2) = ""
                            End If

                        Next

                        ' Pads to three digits, so sequence 7 becomes "007". Longer numbers are
                        ' kept whole, so 1234 stays "1234".
                        Dim numrecipepadded As String = recipecomponent.SequenceNumber.ToString().PadLeft(3, "0")
                        ' This is the recipe component's quantity, not a flower quantity. It goes
                        ' into the RAMOSXCAJA column.
                        Dim strsequenceFlowerQty As String = recipecomponent.Quantity.ToString()
                        Dim flowerpadded As String = floweritems.SequenceNumber.ToString().PadLeft(3, "0")
                        Dim strFlowerQty As String = floweritems.Quantity.ToString()

                        ' The first tag fills tiplabel2 and texlabel2, and the second fills
                        ' tiplabel3 and texlabel3.
                        Dim tiplabel2 As String = arrtag(0, 0)
                        Dim texlabel2 As String = arrtag(0, 1)
                        Dim tiplabel3 As String = arrtag(1, 0)
                        Dim texlabel3 As String = arrtag(1, 1)

                        ' This flower comment is written twice, to both the comentario and
                        ' FlowerRecipeComments columns.
                        Dim flowercomment As String = If(Not (floweritems.FlowerRecipePropertyValues.Exists(
                                            Function(frpv As FlowerRecipePropertyValue) frpv.FlowerRecipeProperty.Name.Trim = "Comments")),
                                            "", floweritems.FlowerRecipePropertyValues.Find(
                                            Function(frpv As FlowerRecipePropertyValue) frpv.FlowerRecipeProperty.Name.Trim = "Comments").Value)

                        ' Flower properties follow the same lookup rule as recipe properties:
                        ' trimmed name, first match, and "" when missing.
                        Dim flowerBloomsPerStem As String = If(Not (floweritems.FlowerRecipePropertyValues.Exists(
                                                Function(frpv As FlowerRecipePropertyValue) frpv.FlowerRecipeProperty.Name.Trim = "Blooms")),
                                                "", floweritems.FlowerRecipePropertyValues.Find(
                                                Function(frpv As FlowerRecipePropertyValue) frpv.FlowerRecipeProperty.Name.Trim = "Blooms").Value)

                        Dim flowerlength As String = If(Not (floweritems.FlowerRecipePropertyValues.Exists(
                                                Function(frpv As FlowerRecipePropertyValue) frpv.FlowerRecipeProperty.Name.Trim = "Length")),
                                                "", floweritems.FlowerRecipePropertyValues.Find(
                                                Function(frpv As FlowerRecipePropertyValue) frpv.FlowerRecipeProperty.Name.Trim = "Length").Value)

                        Dim flowergramsperbunch As String = If(Not (floweritems.FlowerRecipePropertyValues.Exists(
                                                Function(frpv As FlowerRecipePropertyValue) frpv.FlowerRecipeProperty.Name.Trim = "GramsPerBunch")),
                                                "", floweritems.FlowerRecipePropertyValues.Find(
                                                Function(frpv As FlowerRecipePropertyValue) frpv.FlowerRecipeProperty.Name.Trim = "GramsPerBunch").Value)

                        ' These fixed values go to TOTALTALLOSDESP, the three surt columns,
                        ' GrupoFlor and TIPOUNIDAD.
                        Dim QtyCompoFlower As String = "0"
                        Dim ComeLine1 As String = ""
                        Dim ComeLine2 As String = ""
                        Dim Varietyrec As String = ""
                        Dim Size1rec As String = ""


                        ' Supplies the 106 values in column order. DueDate fills both DueDate and
                        ' FechafinPb, Cliente fills both Comercia and Cliente, PONumber goes to
                        ' SOPO, and ExternalSequenceNumber goes to ITEM.
                        FinalObject.Rows.Add(Row("DueDate"), Row("DueDate"), Row("ModificationUTCDate"), Row("DeliveryDate"), Row("Cliente"), Row("PONumber"), Row("Cliente"),
                                        Row("CustomerName"), Row("OrderType"), Row("ExternalSequenceNumber"), codigo, base, form, variety,
                                        Row("Descrip"), BoxCode, Row("Unitporcaj"), Row("BoxAsig"), Row("FEQAsig"), numrecipepadded,
                                        strsequenceFlowerQty, unitsperBox, arrSleeve(0), arrSleeve(1), arrSleeve(2), arrFood(0), arrFood(1), arrFood(2), arrpick(0), arrpick(1), arrpick(2),
                                        pocode, upccodeorden, namecomponent, pullingdate, tlabelp, f7, itemcode, tiplabel2, texlabel2, tiplabel3, texlabel3,
                                        Capuchon1, Capuchon2, comments1truncado1, comments1truncado2, defoliat, gramsperbunch, length, flowerpadded, strFlowerQty, flowerBloomsPerStem,
                                        flowergramsperbunch, flowerlength, flowercombined, flowercode, colorcode,
                                        floweritemsubs(0, 0), floweritemsubs(0, 1), floweritemsubs(0, 2),
                                        floweritemsubs(1, 0), floweritemsubs(1, 1), floweritemsubs(1, 2), floweritemsubs(2, 0), floweritemsubs(2, 1), floweritemsubs(2, 2),
                                        floweritemsubs(3, 0), floweritemsubs(3, 1), floweritemsubs(3, 2), floweritemsubs(4, 0), floweritemsubs(4, 1), floweritemsubs(4, 2),
                                        floweritemsubs(5, 0), floweritemsubs(5, 1), floweritemsubs(5, 2), flowercomment, conditions(0, 0), conditions(0, 1), conditions(1, 0),
                                        conditions(1, 1), conditions(2, 0), conditions(2, 1), conditions(3, 0), conditions(3, 1), conditions(4, 0), conditions(4, 1),
                                        conditions(5, 0), conditions(5, 1), ComeLine1, ComeLine1, ComeLine1, quantitytypeofbloom, QtyCompoFlower, quantitytypeofbloom,
                                        Varietyrec, Size1rec, Row("DateModified"), Row("CompanyCode"), Row("OrderId"), flowercomment, Row("Status"), Row("BoxPlan"), Row("DatePlanned"),
                                        Row("ProductionPlanningOrderLineId"), Row("LineId"), Row("PartializationNumber"))

                    Next
                Next

            Next

        Finally
            ' Runs on success and on failure alike, so the connection is released whether or not
            ' the row building completed.
            If objCommand.Connection.State = ConnectionState.Open Then
                objCommand.Connection.Close()
            End If
            ' The adapter is Nothing if the failure happened before it was created, for example
            ' when opening the connection.
            If adapter IsNot Nothing Then
                adapter.Dispose()
            End If
        End Try
        ' Reached only when every order row expands without an exception. Otherwise the caller
        ' gets the exception instead of a partial table.
        Return FinalObject
    End Function




#End Region

End Class
