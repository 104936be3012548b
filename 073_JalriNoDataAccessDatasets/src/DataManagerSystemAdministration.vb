' Reads and edits sale order lines for administration screens: it returns filtered, sorted line
' lists and changes a line's recipe, box, pack, slot and label values (UPC, pull date, retail
' price, names). Most writers open their own connection and transaction, run a series of text
' statements on one shared SqlCommand, commit, and return 1, a row count or -1. Helpers such as
' ExecuteChanged, RegisterChangeds and UpdateProductInstanceFromLine receive that command, so
' their statements join the caller's transaction. Combo lines keep one value per member joined by
' '¦' in tblOrderLines, a single box-level value in the matching *Box column, and per-member
' copies in tblorderlinesproducts.
Imports JalriNo.Enums
Imports JalriNo.Products.BusinessEntities
Imports JalriNo.Products.DataAccess
Imports JalriNo.SupplyChain.BusinessEntities
Imports JalriNo.BusinessEntities
Imports System.Data.SqlClient
''' <summary>
''' Instances keep no fields of their own. Each writer builds a new SqlConnection from the inherited
''' ConnectionString and disposes it before returning, so one instance can be reused across calls.
''' </summary>
Public Class DataManagerSystemAdministration
    Inherits DataManagerCommon

    Sub New(ByVal ConnectionString As String)
        MyBase.New(ConnectionString, "")

    End Sub

    ''' <summary>
    ''' Reads qryOrderLines due from DateFrom 00:00 to DateTo 23:59. CustomerIds "-1" and
    ''' RecipeId -1 mean no filter.
    ''' </summary>
    Public Function GetOrderLines(ByVal CustomerIds As String, ByVal RecipeId As Integer, ByVal DateFrom As Date, ByVal DateTo As Date, _
                                  ByVal SortBy As String, ByVal SortMode As String) As DataTable

        Dim strQuery As String

        strQuery = "  SELECT * "
        strQuery = strQuery & " FROM qryOrderLines "
        ' The lower bound is the DateFrom day in compact yyyyMMdd form followed by 00:00. The
        ' invariant culture keeps the digits and their order independent of the thread's culture
        ' settings.
        strQuery = strQuery & " WHERE (DueDate >= '" & DateFrom.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 00:00') "
        ' A Date compared with Nothing is compared with the default Date value, so a caller that
        ' leaves DateTo unset gets no upper bound at all.
        If DateTo <> Nothing Then
            ' The upper bound uses 23:59 so that rows due later on the DateTo day are still
            ' included, not only those due at midnight.
            strQuery = strQuery & " AND (DueDate <= '" & DateTo.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 23:59') "
        End If

        ' ToIdList rebuilds the list from parsed integers before it goes into the IN clause, so
        ' only integer text reaches the SQL. For example, ' 4, 12' becomes '4,12', while 'a,1'
        ' throws FormatException before any query runs.
        If CustomerIds <> "-1" Then strQuery = strQuery & " AND CustomerId IN (" & ToIdList(CustomerIds) & ") "
        If Not RecipeId = -1 Then strQuery = strQuery & " AND RecipeId = " & RecipeId.ToString

        ' Rows come back in database order. SortTable then applies SortBy and SortMode in memory.
        Dim dt As DataTable = GetDataTable(strQuery)
        Return SortTable(dt, SortBy, SortMode)
    End Function

    ''' <summary>
    ''' Parses each comma-separated piece as an Integer and joins the pieces back with commas. An
    ''' empty piece, such as the one left by a trailing comma, fails Integer.Parse, so the caller
    ''' gets a FormatException instead of a query.
    ''' </summary>
    Private Shared Function ToIdList(ByVal Ids As String) As String
        Return String.Join(",", Ids.Split(","c).Select(Function(id) Integer.Parse(id.Trim).ToString))
    End Function

    ''' <summary>
    ''' Sorts through the table's DefaultView. SortBy 'Name' with SortMode 'DESC' gives the sort
    ''' 'Name DESC'. When both are empty the text trims to '', and the rows keep their original
    ''' order. A Nothing table is passed straight back.
    ''' </summary>
    Private Shared Function SortTable(ByVal dt As DataTable, ByVal SortBy As String, ByVal SortMode As String) As DataTable
        If dt Is Nothing Then Return dt
        dt.DefaultView.Sort = (SortBy & " " & SortMode).Trim
        ' ToTable copies the rows in view order into a new table. The input table keeps its rows,
        ' and its DefaultView keeps the sort that was set on it.
        Return dt.DefaultView.ToTable()
    End Function

    ''' <summary>
    ''' Trims the name, wraps it in brackets and doubles any ']' inside it, so the text stays one
    ''' identifier. For example, ' Price ' gives '[Price]' and 'a]b' gives '[a]]b]'. Used wherever
    ''' FieldName is placed in a column position of generated SQL.
    ''' </summary>
    Private Shared Function QuoteColumnName(ByVal Name As String) As String
        Return "[" & Name.Trim.Replace("]", "]]") & "]"
    End Function


    ''' <summary>
    ''' Matches the ProductId argument against tblOrderLines.RecipeId, whatever the parameter name
    ''' says. It reads the table directly rather than the qryOrderLines view used by the list
    ''' methods.
    ''' </summary>
    Public Function GetOrderLineByProductId(ByVal ProductId As Integer) As DataTable

        Dim strQuery As String

        strQuery = "  SELECT * "

        strQuery = strQuery & " FROM tblOrderLines"

        strQuery = strQuery & " WHERE RecipeId = " & ProductId.ToString

        Return GetDataTable(strQuery)
    End Function

    ''' <summary>
    ''' Applies the same customer filter and in-memory sort as GetOrderLines, with two differences.
    ''' The date bounds are bare yyyyMMdd strings with no time of day. The recipe filter is on
    ''' OriginalRecipeId, which ApplyGeneralChangeds sets to the chosen parent product, while
    ''' RecipeId holds its instance.
    ''' </summary>
    Public Function GetOrderLinesForNewProductModel(ByVal CustomerIds As String, ByVal RecipeId As Integer, ByVal DateFrom As Date, ByVal DateTo As Date, _
                                                    ByVal SortBy As String, ByVal SortMode As String) As DataTable

        Dim strQuery As String

        strQuery = "  SELECT * "
        strQuery = strQuery & " FROM qryOrderLines "
        ' No time part is appended here, so each bound is only the date string.
        strQuery = strQuery & " WHERE (DueDate >= '" & DateFrom.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & "') "
        If DateTo <> Nothing Then
            strQuery = strQuery & " AND (DueDate <= '" & DateTo.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & "') "
        End If

        If CustomerIds <> "-1" Then strQuery = strQuery & " AND CustomerId IN (" & ToIdList(CustomerIds) & ") "
        If Not RecipeId = -1 Then strQuery = strQuery & " AND OriginalRecipeId = " & RecipeId.ToString

        Dim dt As DataTable = GetDataTable(strQuery)
        Return SortTable(dt, SortBy, SortMode)
    End Function


    ''' <summary>
    ''' Moves one order line to another recipe and rewrites its pack and label columns to fit. All
    ''' lookups run first through other managers; five statements then run in one transaction: set
    ''' RecipeId, set Pack and reset PackUnit, write the label strings, recompute ProductId,
    ''' IsCombo, Stems and Roses, and log the change. Returns the recompute's row count (1 when the
    ''' line exists). Returns -1 for a quote-linked line, pack sizes that do not divide, a pack-unit
    ''' line moving to a combo, or any failed statement.
    ''' </summary>
    Public Function ChangeSaleOrderRecipeIdFieldValue(ByVal CompanyId As Integer, ByVal NewRecipeIdFieldValue As Object, ByVal LineId As Integer, ByVal changedBy As String) As Integer
        Dim strQuery As String
        Dim ConnectionStringItemSales As SqlConnection = New SqlConnection(ConnectionString)
        Dim MgrProduct As New DataManagerProducts(ConnectionString)
        Dim MgrSales As New DataManagerSales(ConnectionString)
        Dim cmd As New SqlCommand
        Dim transac As SqlTransaction
        Dim rowsAffected As Integer = -1
        Dim oldUPC As String = ""
        Dim oldRetailPrice As String = ""
        Dim oldprice As String = ""
        Dim oldPullDate As String = ""
        Dim isValid As Boolean = False
        Dim i As Integer
        Dim k As Integer
        Dim strPropertyName As String = ""

        Dim OldPack As String = ""
        Dim NewPack As String = ""
        Dim oldPackUnit As String = ""
        Dim NewPackUnit As String = ""

        Dim nRow As DataRow

        ' Each Rows(0) assumes the lookup found a row. An empty result throws
        ' IndexOutOfRangeException here, before the Try, so the exception reaches the caller
        ' rather than becoming -1.
        Dim CurrentNewPack As System.Data.DataRow = MgrProduct.GetRecipe(CompanyId, NewRecipeIdFieldValue).Rows(0)
        Dim CurrentSale As System.Data.DataRow = MgrSales.GetOrderLines(LineId.ToString).Rows(0)
        Dim CurrentOldPack As System.Data.DataRow = MgrProduct.GetRecipe(CompanyId, CurrentSale("RecipeId")).Rows(0)

        ' A line tied to a quote line keeps its recipe. The method returns -1 before any
        ' connection is opened.
        If CurrentSale("QuoteLineId") IsNot DBNull.Value Then
            Return -1
        End If

        ' The four branches cover each single/combo pairing of the current line and the target
        ' recipe. Each branch prepares oldPackUnit (written to UPCName), oldUPC, oldRetailPrice
        ' and oldPullDate. IsCombo values outside 0 and 1 match no branch and leave all four as
        ' empty strings.
        If CurrentSale("IsCombo") = 0 And CurrentNewPack("IsCombo") = 0 Then

            Dim NewPackQuantity As Integer = CurrentNewPack("Pack")
            Dim OldPackQuantity As Integer = CurrentOldPack("Pack")

            If CurrentSale("PackUnit") = 1 Then
                ' For a line sold per pack unit, the larger pack must be a whole multiple of the
                ' smaller. For example, old 12 and new 6 gives 12 Mod 6 = 0 and the change
                ' continues, while old 12 and new 8 gives 12 Mod 8 = 4 and returns -1.
                Dim Division As Integer = Math.Max(OldPackQuantity, NewPackQuantity) Mod Math.Min(OldPackQuantity, NewPackQuantity)
                If Not Division = 0 Then
                    isValid = False
                    Return -1
                End If
            End If
            ' Single to single: UPC, retail price and pull date carry over unchanged, and
            ' oldPackUnit is left as Nothing for the UPCName column.
            oldPackUnit = Nothing
            oldUPC = CurrentSale("UPC").ToString
            oldRetailPrice = CurrentSale("RetailPrice").ToString
            oldPullDate = CurrentSale("PullDate").ToString

        ElseIf CurrentSale("IsCombo") = 0 And CurrentNewPack("IsCombo") = 1 Then

            ' A line counted in pack units cannot become a combo, so the change is refused with
            ' -1.
            If CurrentSale("PackUnit") = 1 Then
                isValid = False
                Return -1
            End If
            ' Builds one '¦'-terminated segment per new combo member, taking names from the combo
            ' items and repeating the single line's values. With members A, B and C and UPC '123',
            ' oldPackUnit becomes 'A¦B¦C¦' and oldUPC becomes '123¦123¦123¦'.
            Dim NewPackComboItems As DataTable = MgrProduct.GetComboRecipe(NewRecipeIdFieldValue)
            For Each nRow In NewPackComboItems.Rows
                oldPackUnit = oldPackUnit & nRow("Name").ToString & "¦"
                oldUPC = oldUPC & CurrentSale("UPC").ToString.Trim & "¦"
                oldRetailPrice = oldRetailPrice & CurrentSale("RetailPrice").ToString.Trim & "¦"
                oldPullDate = oldPullDate & CurrentSale("PullDate").ToString.Trim & "¦"
            Next
        ElseIf CurrentSale("IsCombo") = 1 And CurrentNewPack("IsCombo") = 0 Then
            ' Combo to single keeps only the first '¦' segment of each value, so 'x¦y¦' yields
            ' 'x'.
            oldPackUnit = Nothing
            oldUPC = CurrentSale("UPC").ToString.Split("¦")(0).Trim
            oldRetailPrice = CurrentSale("RetailPrice").ToString.Split("¦")(0).Trim
            oldPullDate = CurrentSale("PullDate").ToString.Split("¦")(0).Trim()
        ElseIf CurrentSale("IsCombo") = 1 And CurrentNewPack("IsCombo") = 1 Then
            ' i counts the new combo members and selects the matching segment of each current
            ' value.
            i = 0
            Dim NewPackComboItems As DataTable = MgrProduct.GetComboRecipe(NewRecipeIdFieldValue)
            For Each nRow In NewPackComboItems.Rows
                oldPackUnit = oldPackUnit & nRow("Name").ToString & "¦"
                ' Splitting a '¦'-terminated value leaves one empty trailing element, so Length -
                ' 2 is the last real index. For 'a¦b¦' (Length 3), members 0 and 1 get 'a' and
                ' 'b', and a third member (i = 2 > 1) falls back to segment 0, 'a'.
                If Not i > CurrentSale("UPC").ToString.Split("¦").Length - 2 Then
                    oldUPC = oldUPC & CurrentSale("UPC").ToString.Split("¦")(i).Trim & "¦"
                Else
                    oldUPC = oldUPC & CurrentSale("UPC").ToString.Split("¦")(0).Trim() & "¦"
                End If
                If Not i > CurrentSale("RetailPrice").ToString.Split("¦").Length - 2 Then
                    oldRetailPrice = oldRetailPrice & CurrentSale("RetailPrice").ToString.Split("¦")(i).Trim & "¦"
                Else
                    oldRetailPrice = oldRetailPrice & CurrentSale("RetailPrice").ToString.Split("¦")(0).Trim() & "¦"
                End If
                If Not i > CurrentSale("PullDate").ToString.Split("¦").Length - 2 Then
                    oldPullDate = oldPullDate & CurrentSale("PullDate").ToString.Split("¦")(i).Trim & "¦"
                Else
                    oldPullDate = oldPullDate & CurrentSale("PullDate").ToString.Split("¦")(0).Trim() & "¦"
                End If
                i = i + 1
            Next
        End If


        ' Everything below shares one connection and transaction. The Catch rolls back, so a new
        ' RecipeId is never left next to the old pack or label values.
        Try
            ConnectionStringItemSales.Open()
            transac = ConnectionStringItemSales.BeginTransaction
            cmd.Connection = ConnectionStringItemSales
            cmd.CommandType = CommandType.Text
            cmd.Transaction = transac

            ' OrderId and the old recipe id for the log come from the rows read before the
            ' transaction.
            Dim OrderId As Integer = CType(CurrentSale("OrderId"), Integer)
            Dim OldPackId As Integer = CType(CurrentOldPack("RecipeId"), Integer)

            strQuery = " UPDATE tblOrderLines SET "
            strQuery = strQuery & "RecipeId = " & DataManagerGeneral.FormatSQLFieldValue(NewRecipeIdFieldValue)
            strQuery = strQuery & " WHERE LineId = " & LineId.ToString

            cmd.CommandText = strQuery
            cmd.ExecuteNonQuery()

            'Part added in case of change the Recipe
            strQuery = " UPDATE tblOrderLines SET "
            ' Pack is copied from the target recipe, and PackUnit becomes 0 whatever the line had.
            ' This is why the pack-unit checks had to run before any write.
            strQuery = strQuery & "Pack = " & DataManagerGeneral.FormatSQLFieldValue(CurrentNewPack("Pack")) & ","
            strQuery = strQuery & "PackUnit = 0 "
            strQuery = strQuery & " WHERE LineId = " & LineId.ToString
            cmd.CommandText = strQuery
            cmd.ExecuteNonQuery()

            ' The four label columns are replaced together with the strings built before the Try.
            strQuery = "UPDATE tblOrderLines SET "
            strQuery = strQuery & " UPCName = " & DataManagerCommon.FormatSQLString(oldPackUnit) & ","
            strQuery = strQuery & " UPC = " & DataManagerCommon.FormatSQLString(oldUPC) & ","
            strQuery = strQuery & " PullDate = " & DataManagerCommon.FormatSQLString(oldPullDate) & ","
            strQuery = strQuery & " RetailPrice = " & DataManagerCommon.FormatSQLString(oldRetailPrice)
            strQuery = strQuery & " WHERE LineId = " & LineId.ToString
            cmd.CommandText = strQuery
            cmd.ExecuteNonQuery()


            ' ProductId and IsCombo are looked up by the line's new RecipeId in tblRecipes and in
            ' tblCombos. The UNION gives one row when the id is in only one table: 0 for a recipe,
            ' 1 for a combo. If an id is in both tables with different values, two rows come back,
            ' SQL Server raises an error and the change rolls back.
            strQuery = "UPDATE tblOrderLines SET "
            strQuery = strQuery & "  ProductId = (SELECT ProductId FROM tblRecipes WHERE RecipeId = tblOrderLines.RecipeId "
            strQuery = strQuery & "               UNION "
            strQuery = strQuery & "               SELECT ProductId FROM tblCombos WHERE ComboId = tblOrderLines.RecipeId) "
            strQuery = strQuery & ", IsCombo = (SELECT 0 FROM tblRecipes WHERE RecipeId = tblOrderLines.RecipeId "
            strQuery = strQuery & "               UNION "
            strQuery = strQuery & "               SELECT 1 FROM tblCombos WHERE ComboId = tblOrderLines.RecipeId) "
            ' Stems and Roses come from DataManagerProducts for the new recipe and are written as
            ' literal numbers.
            strQuery = strQuery & ", Stems = " & MgrProduct.GetStems(NewRecipeIdFieldValue).ToString
            strQuery = strQuery & ", Roses = " & MgrProduct.GetRoseStems(NewRecipeIdFieldValue).ToString
            strQuery = strQuery & " WHERE LineId = " & LineId.ToString

            cmd.CommandText = strQuery
            ' This statement's row count becomes the method's result.
            rowsAffected = cmd.ExecuteNonQuery

            ' The log row stores the old and new recipe ids as text, the old recipe's description
            ' from dbo.GetProductFormat, the server time and the line. Only ChangedBy is passed as
            ' a parameter.
            strQuery = " INSERT INTO tblOrdersAndChanges  "
            strQuery = strQuery & " (OrderId, ChangedBy, FieldName, OldValue, NewValue, Product, LogDate, LineId) "
            strQuery = strQuery & " VALUES ( "
            strQuery = strQuery & OrderId.ToString & ","
            strQuery = strQuery & "@ChangedBy,"
            strQuery = strQuery & "'" & "RecipeId" & "',"
            strQuery = strQuery & DataManagerGeneral.FormatSQLFieldValue(OldPackId.ToString) & ","
            strQuery = strQuery & DataManagerGeneral.FormatSQLFieldValue(NewRecipeIdFieldValue.ToString) & ","
            strQuery = strQuery & "dbo.GetProductFormat(" & OldPackId.ToString & ", 5)" & ","
            strQuery = strQuery & "GETDATE()" & ","
            strQuery = strQuery & LineId.ToString
            strQuery = strQuery & ")"

            cmd.CommandText = strQuery
            cmd.Parameters.AddWithValue("@ChangedBy", changedBy.ToString)
            cmd.ExecuteNonQuery()

            ' The commit comes after the log insert, so the recipe change and its log row succeed
            ' or fail together.
            transac.Commit()
        Catch ex As Exception
            If transac IsNot Nothing Then transac.Rollback()
            ' rowsAffected is reset so that a failure after the recompute statement still returns
            ' -1.
            rowsAffected = -1
        Finally
            ConnectionStringItemSales.Close()
            If transac IsNot Nothing Then transac.Dispose()
            cmd.Dispose()
            ConnectionStringItemSales.Dispose()
        End Try
        Return rowsAffected
    End Function

    ''' <summary>
    ''' Applies a single-field edit to an order line, with the field chosen by FieldName. RecipeId
    ''' and two other names go to methods with their own transactions; every other field runs in one
    ''' transaction here. ProductId serves as the combo id for label lookups, the Name rename and
    ''' per-product rows. Returns 1 after a label or generic write, 1 or -1 from a box change, 0 for
    ''' Boxes and Price or when no UPC labels exist, and -1 on error.
    ''' </summary>
    Public Function ChangeSaleOrderFieldValue(ByVal CompanyId As Integer, ByVal FieldName As String, ByVal FieldValue As Object, ByVal LineId As Integer, ByVal ChangedBy As String, ByVal ProductId As Integer) As Integer
        Dim Result As Integer
        If FieldName = "RecipeId" Then
            ' CInt throws on a non-numeric value before any connection opens, so that exception
            ' reaches the caller.
            Result = ChangeSaleOrderRecipeIdFieldValue(CompanyId, CInt(FieldValue), LineId, ChangedBy)
            Return Result
        End If

        If FieldName = "MacolaCode" Then
            Result = ChangeMacolaCode(ProductId, CStr(FieldValue))
            Return Result
        End If

        If FieldName = "SalesComment" Then
            Result = ChangeSalesCommmet(ProductId, CStr(FieldValue), LineId)
            Return Result
        End If

        Dim strQuery As String
        Dim ConnectionStringItemSales As SqlConnection = New SqlConnection(ConnectionString)
        Dim MgrProduct As New DataManagerProducts(ConnectionString)
        Dim MgrSales As New DataManagerSales(ConnectionString)
        Dim mgrSalesDB As New DBManagerSales(ConnectionString)
        Dim cmd As New SqlCommand
        Dim transac As SqlTransaction
        Dim rowsAffected As Integer = -1
        Dim dtCombo As DataTable
        Dim irow As DataRow
        Dim i, k As Integer
        Dim k1, j As Integer
        Dim ItemIndex As Object = 0
        Dim isValid As Boolean
        Dim strPropertyName As String = ""
        Dim productbox As Product = Nothing
        Dim PackQty As String
        Try
            ConnectionStringItemSales.Open()
            transac = ConnectionStringItemSales.BeginTransaction()
            cmd.Connection = ConnectionStringItemSales
            cmd.CommandType = CommandType.Text
            cmd.Transaction = transac

            ' Pack values arrive as 'pack|unit', for example '6|1', and the part after the pipe is
            ' kept in PackQty. A value without a pipe makes arr(1) throw, and the Catch turns that
            ' into -1.
            If FieldName = "Pack" Then
                Dim arr() As String = FieldValue.ToString.Split("|")
                FieldValue = arr(0)
                PackQty = arr(1)

            End If

            ' For these three fields the recipe label property is updated first.
            ' UpdateRecipeUPCLabelsPropertyValue opens its own connection, so this write is not
            ' undone if the transaction below rolls back.
            If FieldName.ToUpper = "UPC" Or FieldName = "RetailPrice" Or FieldName = "PullDate" Then
                Dim mgrdb = New JalriNo.Products.DataAccess.DBManagerProducts(ConnectionString)
                UpdateRecipeUPCLabelsPropertyValue(ProductId, FieldName, CType(FieldValue, String))
            End If

            Dim RecipeId As Integer
            Dim OrderId As Integer
            Dim RecipeInstanceId As Integer
            Dim CurrentOrderHossId As Integer
            Dim CurrentRecipeId As Integer

            ' The three scalar reads give the line's OriginalRecipeId, OrderId and current
            ' RecipeId, which the box change and the change log need. A missing line returns
            ' Nothing, which CType turns into 0.
            strQuery = " SELECT OriginalRecipeId FROM tblOrderLines "
            strQuery = strQuery & " WHERE LineId = " & LineId.ToString
            cmd.CommandText = strQuery
            CurrentOrderHossId = CType(cmd.ExecuteScalar, Integer)

            strQuery = " SELECT OrderId FROM tblOrderLines "
            strQuery = strQuery & " WHERE LineId = " & LineId.ToString
            cmd.CommandText = strQuery
            OrderId = CType(cmd.ExecuteScalar, Integer)

            strQuery = " SELECT RecipeId FROM tblOrderLines "
            strQuery = strQuery & " WHERE LineId = " & LineId.ToString
            cmd.CommandText = strQuery
            RecipeInstanceId = CType(cmd.ExecuteScalar, Integer)

            ' A box size change goes to DBManagerSales on the same command, so it joins this
            ' transaction. The result is 1 when a product comes back and -1 otherwise, and this
            ' method writes no change row for it.
            If FieldName = "BoxCode" Then
                Dim productbox2 = mgrSalesDB.ChangeBoxSizeOfProduct(CurrentOrderHossId, RecipeInstanceId, LineId, CStr(FieldValue), "", ChangedBy, cmd)
                ItemIndex = IIf(productbox2 IsNot Nothing, 1, -1)
            Else
                Dim CurrentOldPack As System.Data.DataRow = MgrProduct.GetRecipe(CompanyId, RecipeInstanceId).Rows(0)


                ' The old value is read before any update so the log can show it. QuoteColumnName
                ' keeps FieldName a single bracketed column.
                strQuery = " SELECT " & QuoteColumnName(FieldName) & " FROM tblOrderLines "
                strQuery = strQuery & " WHERE LineId = " & LineId.ToString
                cmd.CommandText = strQuery
                Dim OldFieldValue = cmd.ExecuteScalar

                ' Boxes and Price are written, as a parameter, only for lines that
                ' IsMultiStoreOrder reports as single-store. ItemIndex is not raised for them, so
                ' success returns 0. The parameter is cleared because later statements on the same
                ' command add @ChangedBy and @FieldName.
                If FieldName = "Boxes" Or FieldName = "Price" Then
                    If MgrSales.IsMultiStoreOrder(LineId, False) = False Then
                        strQuery = " UPDATE tblOrderLines SET "
                        strQuery = strQuery & QuoteColumnName(FieldName) & " = @FieldValue"
                        strQuery = strQuery & " WHERE LineId = " & LineId.ToString
                        cmd.CommandText = strQuery
                        cmd.Parameters.AddWithValue("@FieldValue", FieldValue.ToString)
                        cmd.ExecuteNonQuery()
                        cmd.Parameters.Clear()
                    End If
                Else

                    Dim NewFieldValue As Object = String.Empty

                    ' Label fields: the three main names compare without regard to case, the box
                    ' and name variants compare exactly.
                    If FieldName.Trim.ToUpper = "RETAILPRICE" Or FieldName.Trim.ToUpper = "PULLDATE" Or FieldName.Trim.ToUpper = "UPC" _
                                Or FieldName.Trim = "UPCName" _
                                Or FieldName.Trim = "UPCBox" Or FieldName.Trim = "PullDateBox" Or FieldName.Trim = "RetailPriceBox" Then
                        ' HasHargoodTypeUpcLabel returns the product's label property rows.
                        ' Filtering by Name ignores case and surrounding spaces.
                        Dim productHasTypeUPC = HasHargoodTypeUpcLabel(ProductId)

                        Dim currentHargoods = productHasTypeUPC _
                                                        .AsEnumerable _
                                                        .Where(Function(x) x.Field(Of String)("Name").Trim.ToUpper = FieldName.Trim.ToUpper).ToList


                        Dim nameLabes As List(Of String) = currentHargoods _
                                                        .Select(Function(x) x.Field(Of String)("Value")) _
                                                        .ToList

                        ' The line column gets the matching label values joined by '¦'. For
                        ' example, two labels with UPC values 111 and 222 give '111¦222'.
                        NewFieldValue = String.Join("¦", nameLabes)
                        Dim total As New DataTable
                        total = CountHargoodTypeUpcLabel(ProductId)
                        ' CountHargoodTypeUpcLabel runs an aggregate with no GROUP BY, so it
                        ' returns one row whose Number is the count of UPC-label members.
                        Dim cantityUpcLabels = 0
                        If total.Rows.Count > 0 Then
                            cantityUpcLabels = Integer.Parse(total.Rows(0).Item("Number"))
                        End If
                        ' With no UPC-label member the method returns 0. The transaction is then
                        ' disposed in Finally without Commit, so nothing from this call is kept
                        ' there.
                        If cantityUpcLabels > 0 Then
                            ' The box-level and name fields take FieldValue as given instead of
                            ' the joined label values.
                            If FieldName.Trim = "UPCName" Or FieldName.Trim = "UPCBox" Or FieldName.Trim = "PullDateBox" Or FieldName.Trim = "RetailPriceBox" Then
                                NewFieldValue = FieldValue
                            End If
                            strQuery = " UPDATE tblOrderLines SET "
                            strQuery = strQuery & FieldName & " = " & DataManagerGeneral.FormatSQLFieldValue(NewFieldValue)
                            strQuery = strQuery & " WHERE LineId = " & LineId.ToString
                            cmd.CommandText = strQuery
                            cmd.ExecuteNonQuery()


                            ' Each per-product row of this combo whose sequence has the property
                            ' then gets the raw FieldValue. The column is UpcName for Name,
                            ' UpcNumber for UPC, and the field name otherwise.
                            Dim orderLineProducts As New DataTable
                            orderLineProducts = GetOrderLinesProducts(ProductId, cmd)
                            For Each row As DataRow In orderLineProducts.Rows
                                Dim SequenceNumber = Integer.Parse(row("SequenceNumber").ToString)
                                Dim labelHasProperty As Boolean = False
                                Dim nameProperty As String
                                Dim message As String
                                labelHasProperty = GetUPCLabelPropertyBySequenceNumber(ProductId, FieldName, "", SequenceNumber)
                                If labelHasProperty Then
                                    If FieldName = "Name" Then
                                        nameProperty = "UpcName"
                                    Else
                                        If FieldName.ToUpper = "UPC" Then
                                            nameProperty = "UpcNumber"
                                        Else
                                            nameProperty = FieldName
                                        End If
                                    End If


                                    ' The update is also limited to this LineId, because
                                    ' GetOrderLinesProducts returns the rows of every line that
                                    ' uses the combo.
                                    strQuery = " UPDATE tblorderlinesproducts Set "
                                    strQuery = strQuery & nameProperty & " = " & DataManagerGeneral.FormatSQLFieldValue(FieldValue)
                                    strQuery = strQuery & " WHERE LineId = " & LineId.ToString & " AND ComboId = " & ProductId.ToString & " AND SequenceNumber = " & SequenceNumber.ToString
                                    cmd.CommandText = strQuery
                                    cmd.ExecuteNonQuery()
                                    strQuery = ""
                                End If
                            Next
                            ' ItemIndex is an Object, so += 1 makes it 1, and CInt returns that at
                            ' the end.
                            ItemIndex += 1
                        Else
                            Return 0
                        End If

                    Else
                        ' Any other field is written straight to tblOrderLines under its bracketed
                        ' name.
                        NewFieldValue = FieldValue
                        strQuery = " UPDATE tblOrderLines SET "
                        strQuery = strQuery & QuoteColumnName(FieldName) & " = " & DataManagerGeneral.FormatSQLFieldValue(NewFieldValue)
                        strQuery = strQuery & " WHERE LineId = " & LineId.ToString
                        cmd.CommandText = strQuery
                        cmd.ExecuteNonQuery()
                        ItemIndex += 1
                    End If
                    ' A slot change is also copied to SlotNumber on every tblOrderLinesProducts
                    ' row of the line.
                    If FieldName = "Slot" Then
                        strQuery = " UPDATE tblOrderLinesProducts SET "
                        strQuery = strQuery & " SlotNumber = " & DataManagerGeneral.FormatSQLFieldValue(NewFieldValue)
                        strQuery = strQuery & " WHERE LineId = " & LineId.ToString
                        cmd.CommandText = strQuery
                        cmd.ExecuteNonQuery()
                    End If
                End If
                ' Name also renames the combo record identified by ProductId in tblCombos.
                If FieldName = "Name" Then
                    strQuery = " UPDATE tblCombos SET "
                    strQuery = strQuery & FieldName & " = " & DataManagerGeneral.FormatSQLFieldValue(FieldValue)
                    strQuery = strQuery & " WHERE ComboId = " & ProductId.ToString
                    cmd.CommandText = strQuery
                    cmd.ExecuteNonQuery()
                End If
                ' RecipeId is read again so that the Stems and Roses counts below match the line's
                ' recipe as it stands now.
                strQuery = " SELECT RecipeId FROM tblOrderLines "
                strQuery = strQuery & " WHERE LineId = " & LineId.ToString
                cmd.CommandText = strQuery
                RecipeId = CType(cmd.ExecuteScalar, Integer)

                Dim BoxQuantity = 1
                If BoxQuantity = 0 Then
                    If FieldName = "Name" Then
                        strQuery = " UPDATE tblOrderLines SET "
                        strQuery = strQuery & "UPCName = " & DataManagerGeneral.FormatSQLFieldValue(FieldValue)
                        strQuery = strQuery & " WHERE LineId = " & LineId.ToString
                        cmd.CommandText = strQuery
                        cmd.ExecuteNonQuery()
                    ElseIf FieldName = "Pack" Then
                        Dim OldPackUnit As Integer
                        strQuery = " SELECT PackUnit FROM tblOrderLines "
                        strQuery = strQuery & " WHERE LineId = " & LineId.ToString
                        cmd.CommandText = strQuery
                        OldPackUnit = CType(cmd.ExecuteScalar, Integer)

                        strQuery = " UPDATE tblOrderLines SET "
                        strQuery = strQuery & "PackUnit = " & PackQty
                        strQuery = strQuery & " WHERE LineId = " & LineId.ToString
                        cmd.CommandText = strQuery
                        cmd.ExecuteNonQuery()

                        RegisterChangeds(OrderId, ChangedBy, "PackUnit", OldPackUnit, PackQty, LineId, RecipeInstanceId, cmd)

                    End If
                End If
                ' ProductId and IsCombo are recomputed from tblCombos; a RecipeId that is not a
                ' combo id keeps the line's current values for both.
                strQuery = "UPDATE tblOrderLines SET "
                strQuery = strQuery & "  ProductId = ISNULL((SELECT ProductId FROM tblCombos WHERE ComboId = tblOrderLines.RecipeId), ProductId) "
                strQuery = strQuery & ", IsCombo = ISNULL((Select 1 FROM tblCombos WHERE ComboId = tblOrderLines.RecipeId), IsCombo) "
                strQuery = strQuery & ", Stems = " & MgrProduct.GetStems(RecipeId).ToString
                strQuery = strQuery & ", Roses = " & MgrProduct.GetRoseStems(RecipeId).ToString
                strQuery = strQuery & " WHERE LineId = " & LineId.ToString
                cmd.CommandText = strQuery
                rowsAffected = cmd.ExecuteNonQuery
                ' The change is logged with the value read before the update. RegisterChangeds
                ' writes no row when the old and new text are equal.
                rowsAffected = RegisterChangeds(OrderId, ChangedBy, FieldName, OldFieldValue, FieldValue, LineId, RecipeInstanceId, cmd)

            End If
            transac.Commit()
            isValid = True
        Catch ex As Exception
            If transac IsNot Nothing Then transac.Rollback()
            isValid = False
            ' -1 covers every failure, including a Pack value without a pipe and a missing line.
            ItemIndex = -1
        Finally
            ConnectionStringItemSales.Close()
            If transac IsNot Nothing Then transac.Dispose()
            cmd.Dispose()
            ConnectionStringItemSales.Dispose()
        End Try
        ' CInt converts ItemIndex: 1 after a label or generic write, 0 for Boxes and Price, 1 or
        ' -1 from a box change, and -1 after any error.
        Return CInt(ItemIndex)
    End Function

    ''' <summary>
    ''' Runs the stored procedure ChangeSalesCommmet with the product, the comment text and the line
    ''' inside its own transaction. Returns ExecuteNonQuery's count, or -1 on error. ExecuteNonQuery
    ''' also returns -1 when a procedure suppresses row counts, so -1 by itself does not prove a
    ''' failure.
    ''' </summary>
    Private Function ChangeSalesCommmet(ByVal productId As Integer, ByVal fieldValue As String, ByVal lineId As Integer) As Integer
        Dim ConnectionStringItemSales As SqlConnection = New SqlConnection(ConnectionString)
        Dim cmd As New SqlCommand
        Dim transac As SqlTransaction
        Dim affectedRows As Integer = 0
        Try
            ConnectionStringItemSales.Open()
            cmd.Connection = ConnectionStringItemSales
            transac = ConnectionStringItemSales.BeginTransaction()
            cmd.CommandType = CommandType.Text
            cmd.Transaction = transac

            ' CommandType was set to Text above; only this StoredProcedure setting takes effect.
            cmd.CommandType = CommandType.StoredProcedure
            cmd.CommandText = "ChangeSalesCommmet"
            cmd.Parameters.AddWithValue("@ProductId", productId)
            cmd.Parameters.AddWithValue("@FieldValue", fieldValue)
            cmd.Parameters.AddWithValue("@LineId", lineId)

            affectedRows = cmd.ExecuteNonQuery
            cmd.Parameters.Clear()
            cmd.CommandText = ""
            transac.Commit()
        Catch ex As Exception
            If transac IsNot Nothing Then transac.Rollback()
            affectedRows = -1
        Finally
            ConnectionStringItemSales.Close()
            cmd.Dispose()
            ConnectionStringItemSales.Dispose()
        End Try

        Return affectedRows
    End Function

    ''' <summary>
    ''' Loads the line through DataManagerProduction.GetOrderLine and copies nine columns into a new
    ''' OrderLineSpecification. When no row comes back, the object is returned unfilled. The change
    ''' methods use this result as the old values in their change logs.
    ''' </summary>
    Public Function GetOrderLineSpecification(ByVal LineId As Integer) As DataManagerProducts.OrderLineSpecification

        Dim MgrProduction As New DataManagerProduction(ConnectionString)
        Dim orderLineSpecification As New DataManagerProducts.OrderLineSpecification
        Dim ds As String

        Dim dt As New DataTable
        dt = MgrProduction.GetOrderLine(LineId)


        If dt.Rows.Count > 0 Then
            Dim dr As DataRow = dt.Rows(0)
            orderLineSpecification.Name = dr("Name")
            orderLineSpecification.UPC = dr("UPC")
            orderLineSpecification.PullDate = dr("PullDate")
            orderLineSpecification.RetailPrice = dr("RetailPrice")
            orderLineSpecification.Slot = dr("Slot")
            orderLineSpecification.UPCName = dr("UPCName")
            orderLineSpecification.UPCBox = dr("UPCBox")
            orderLineSpecification.PullDateBox = dr("PullDateBox")
            orderLineSpecification.RetailPriceBox = dr("RetailPriceBox")
        End If

        Return orderLineSpecification
    End Function

    ''' <summary>
    ''' Builds a fresh specification from the five string arguments and applies it to the line in
    ''' one transaction. An empty or 'NotChanging' argument marks that field as skipped. Label
    ''' values also need at least one UPC-label member on the line's recipe, and are then repeated
    ''' once per label. Returns 1 when any field was processed, 0 when all were skipped, and -1 on
    ''' error.
    ''' </summary>
    Public Function ChangeSaleOrderPropertyValues(ByVal CompanyId As Integer, ByVal orderLineSpecification As DataManagerProducts.OrderLineSpecification, ByVal LineId As Integer,
                                                  ByVal OldRecipeId As Integer, ByVal NewRecipeId As Integer, ByVal ChangedBy As String,
                                                  ByVal UPC As String, ByVal PullDate As String, ByVal RetailPrice As String, ByVal Name As String, ByVal Slot As String) As Integer


        Dim strQuery As String
        Dim ConnectionStringItemSales As SqlConnection = New SqlConnection(ConnectionString)
        Dim MgrProduct As New DataManagerProducts(ConnectionString)
        Dim cmd As New SqlCommand
        Dim transac As SqlTransaction
        Dim rowsAffected As Integer = -1
        ' The incoming specification is replaced, so only the string arguments decide what
        ' changes. The current values are read before the transaction so the log can show them.
        orderLineSpecification = New DataManagerProducts.OrderLineSpecification
        Dim LineSpecification As DataManagerProducts.OrderLineSpecification = GetOrderLineSpecification(LineId)

        Try
            ConnectionStringItemSales.Open()
            transac = ConnectionStringItemSales.BeginTransaction
            cmd.Connection = ConnectionStringItemSales
            cmd.CommandType = CommandType.Text
            cmd.Transaction = transac

            strQuery = " Select RecipeId FROM tblOrderLines "
            strQuery = strQuery & " WHERE LineId = " & LineId.ToString()
            cmd.CommandText = strQuery
            ' The line's RecipeId and OrderId are read inside the transaction with the same
            ' command that later runs the updates.
            Dim RecipeInstanceId As Integer = CType(cmd.ExecuteScalar(), Integer)

            strQuery = " Select OrderId FROM tblOrderLines "
            strQuery = strQuery & " WHERE LineId = " & LineId.ToString()
            cmd.CommandText = strQuery
            Dim OrderId As Integer = CType(cmd.ExecuteScalar(), Integer)

            Dim dt As New DataTable
            Dim totalLabels As Integer = 0
            ' The line's RecipeId is used as the combo id when counting UPC-label members.
            dt = CountHargoodTypeUpcLabel(RecipeInstanceId)
            If dt.Rows.Count > 0 Then
                totalLabels = Integer.Parse(dt.Rows(0).Item("Number"))
            End If

            ' With totalLabels = 2 and UPC ' 123 ', UPCBox becomes '123' and UPC becomes
            ' '123¦123¦'. The += starts from Nothing, which VB concatenation treats as an empty
            ' string.
            If UPC <> "" And UPC <> "NotChanging" Then
                If totalLabels > 0 Then
                    Dim i As Integer = 0
                    orderLineSpecification.UPCBox = UPC.Trim
                    For i = 0 To totalLabels - 1
                        orderLineSpecification.UPC += UPC.Trim + "¦"
                    Next
                Else
                    ' With no label members the field is marked 'NotChanging', so ExecuteChanged
                    ' skips it even though a value was given.
                    orderLineSpecification.UPC = "NotChanging"
                    orderLineSpecification.UPCBox = "NotChanging"
                End If
            Else
                orderLineSpecification.UPC = "NotChanging"
                orderLineSpecification.UPCBox = "NotChanging"
            End If

            If PullDate <> "" And PullDate <> "NotChanging" Then
                If totalLabels > 0 Then
                    Dim i As Integer = 0
                    orderLineSpecification.PullDateBox = PullDate.Trim
                    For i = 0 To totalLabels - 1
                        orderLineSpecification.PullDate += PullDate.Trim + "¦"
                    Next
                Else
                    orderLineSpecification.PullDate = "NotChanging"
                    orderLineSpecification.PullDateBox = "NotChanging"
                End If
            Else
                orderLineSpecification.PullDate = "NotChanging"
                orderLineSpecification.PullDateBox = "NotChanging"
            End If

            If RetailPrice <> "" And RetailPrice <> "NotChanging" Then
                If totalLabels > 0 Then
                    Dim i As Integer = 0
                    orderLineSpecification.RetailPriceBox = RetailPrice.Trim
                    For i = 0 To totalLabels - 1
                        orderLineSpecification.RetailPrice += RetailPrice.Trim + "¦"
                    Next
                Else
                    orderLineSpecification.RetailPrice = "NotChanging"
                    orderLineSpecification.RetailPriceBox = "NotChanging"
                End If
            Else
                orderLineSpecification.RetailPrice = "NotChanging"
                orderLineSpecification.RetailPriceBox = "NotChanging"
            End If

            ' Name follows the same pattern, but the single value goes to Name and the repeated
            ' one to UPCName.
            If Name <> "" And Name <> "NotChanging" Then
                If totalLabels > 0 Then
                    Dim i As Integer = 0
                    orderLineSpecification.Name = Name.Trim
                    For i = 0 To totalLabels - 1
                        orderLineSpecification.UPCName += Name.Trim + "¦"
                    Next
                Else
                    orderLineSpecification.UPCName = "NotChanging"
                    orderLineSpecification.Name = "NotChanging"
                End If
            Else
                orderLineSpecification.UPCName = "NotChanging"
                orderLineSpecification.Name = "NotChanging"
            End If

            ' Slot does not depend on labels and is applied whenever it is given.
            If Slot <> "" And Slot <> "NotChanging" Then
                orderLineSpecification.Slot = Slot.Trim
            Else
                orderLineSpecification.Slot = "NotChanging"
            End If

            ' The line's RecipeId is passed both as the recipe for the log description and as the
            ' product for label lookups.
            rowsAffected = ApplyChangeds(orderLineSpecification, LineSpecification, OrderId, LineId, RecipeInstanceId, ChangedBy, cmd, RecipeInstanceId)

            transac.Commit()
        Catch ex As Exception
            If transac IsNot Nothing Then transac.Rollback()
            rowsAffected = -1
        Finally
            ConnectionStringItemSales.Close()
            If transac IsNot Nothing Then transac.Dispose()
            cmd.Dispose()
            ConnectionStringItemSales.Dispose()
        End Try

        Return rowsAffected
    End Function
    ''' <summary>
    ''' Switches a line to NewRecipeId through a product instance returned by DBManagerProducts,
    ''' built for a box code when one is given. In one transaction it updates the recipe fields,
    ''' applies the specification values, copies pack, stems and box data for the instance, and
    ''' handles pack values for combos. After commit, FixUPCProperties pushes the box-level label
    ''' values to the instance's recipe labels on its own connection. Returns 1 or 0 from
    ''' ApplyChangeds, or -1 when anything fails before commit.
    ''' </summary>
    Public Function ChangeSaleOrderRecipeId(ByVal CompanyId As Integer, ByVal orderLineSpecification As DataManagerProducts.OrderLineSpecification, ByVal LineId As Integer,
                                                ByVal OldRecipeId As Integer, ByVal NewRecipeId As Integer, ByVal ChangedBy As String, ByVal _BoxCode As String) As Integer

        Dim strQuery As String
        Dim ConnectionStringSales As SqlConnection = New SqlConnection(ConnectionString)
        Dim MgrProduct As New DataManagerProducts(ConnectionString)
        Dim cmd As New SqlCommand
        Dim transac As SqlTransaction
        Dim applied As Integer = -1
        Dim committed As Boolean = False
        Const Function_Name As String = "ChangeSaleOrderRecipeId"
        ' Current values are read before the transaction and serve as the old side of every change
        ' logged below.
        Dim LineSpecification As DataManagerProducts.OrderLineSpecification = GetOrderLineSpecification(LineId)
        Try
            ConnectionStringSales.Open()
            transac = ConnectionStringSales.BeginTransaction
            cmd.Connection = ConnectionStringSales
            cmd.CommandType = CommandType.Text
            cmd.Transaction = transac

            strQuery = " Select OrderId FROM tblOrderLines "
            strQuery = strQuery & " WHERE LineId = " & LineId.ToString()
            cmd.CommandText = strQuery
            Dim OrderId As Integer = CType(cmd.ExecuteScalar(), Integer)
            Dim BoxCode As String

            Dim mgr = New JalriNo.Products.DataAccess.DBManagerProducts(ConnectionString)
            Dim listProduct As New List(Of Product)
            Dim ParentProductInstances As New List(Of Integer)
            Dim ProductId As Integer
            ParentProductInstances.Add(NewRecipeId)
            ' With a box code, the request is a single ExpandoObject that carries ProductId and
            ' BoxCode.
            If Not String.IsNullOrEmpty(_BoxCode) Then
                Dim BoxCodes As New List(Of Dynamic.ExpandoObject)
                Dim e As Object = New Dynamic.ExpandoObject
                e.ProductId = ParentProductInstances(0)
                e.BoxCode = _BoxCode
                BoxCodes.Add(e)
                listProduct = mgr.GetProductInstancesWithBoxSize(BoxCodes, ChangedBy)
            Else
                listProduct = mgr.GetProductInstances(ParentProductInstances, ChangedBy)
            End If
            ' listProduct(0) throws when the manager returns no instance. The Catch then rolls
            ' back and returns -1.
            ProductId = listProduct(0).Id

            ' The order matters. ApplyGeneralChangeds first points the line at the parent and the
            ' instance. ApplyChangeds then writes label and slot values against the instance.
            ' UpdateProductInstanceFromLine then recomputes pack and stems from the parent's
            ' members for the chosen box. Passing this method's name keeps that helper's pull-date
            ' step from running.
            ApplyGeneralChangeds(LineId, NewRecipeId, OldRecipeId, cmd, ChangedBy, ProductId)
            applied = ApplyChangeds(orderLineSpecification, LineSpecification, OrderId, LineId, OldRecipeId, ChangedBy, cmd, ProductId)
            UpdateProductInstanceFromLine(OrderId, LineId, NewRecipeId, _BoxCode, ProductId, cmd, Function_Name)

            ' Only a target that GetIsCombo reports as a combo goes through the pack and pack-unit
            ' steps.
            If MgrProduct.GetIsCombo(NewRecipeId) = 1 Then
                Dim NewPackQuantity As Integer
                Dim OldPackQuantity As Integer
                ' A combo's pack is the sum of its member quantities. For an old recipe with no
                ' combo rows the SUM is NULL, and the DBNull test leaves OldPackQuantity at 0.
                strQuery = " Select SUM(Quantity) FROM tblComboRecipes WHERE ComboId = " & NewRecipeId.ToString()
                cmd.CommandText = strQuery
                NewPackQuantity = CType(cmd.ExecuteScalar(), Integer)

                strQuery = " Select SUM(Quantity) FROM tblComboRecipes WHERE ComboId = " & OldRecipeId.ToString()
                cmd.CommandText = strQuery
                If Not cmd.ExecuteScalar() Is DBNull.Value Then
                    OldPackQuantity = CType(cmd.ExecuteScalar(), Integer)
                End If
                ExecuteChanged("Pack", NewPackQuantity, OldPackQuantity, OrderId, LineId, OldRecipeId, ChangedBy, cmd, ProductId)

                strQuery = " Select PackUnit FROM tblOrderLines "
                strQuery = strQuery & " WHERE LineId = " & LineId.ToString()
                cmd.CommandText = strQuery
                Dim PackUnit As Integer

                PackUnit = CType(cmd.ExecuteScalar(), Integer)

                ExecuteChanged("PackUnit", 0, PackUnit, OrderId, LineId, OldRecipeId, ChangedBy, cmd, ProductId)
            End If
            transac.Commit()
            ' committed marks the point after which a failure, which can only come from
            ' FixUPCProperties, must not call Rollback. The Catch then leaves applied as it was,
            ' so the caller still gets the committed result.
            committed = True
            FixUPCProperties(ProductId, orderLineSpecification)
        Catch ex As Exception
            If Not committed Then
                If transac IsNot Nothing Then transac.Rollback()
                applied = -1
            End If
        Finally
            ConnectionStringSales.Close()
            If transac IsNot Nothing Then transac.Dispose()
            cmd.Dispose()
            ConnectionStringSales.Dispose()
        End Try

        Return applied
    End Function

    ''' <summary>
    ''' Pushes the first '¦' segment of Name, UPCBox, PullDateBox and RetailPriceBox to the
    ''' product's recipe label properties through the UpdateRecipeUPCLabelsPropertyValue procedure,
    ''' one call per field. A field is skipped when it is empty or 'NotChanging'. VB compares
    ''' Nothing as equal to '', so unset fields are skipped as well. Errors are rethrown as a plain
    ''' Exception that carries only the message.
    ''' </summary>
    Private Sub FixUPCProperties(ByVal ProductId As String, ByVal orderLineSpecification As DataManagerProducts.OrderLineSpecification)

        Dim ConnectionStringDatabase As SqlConnection = New SqlConnection(ConnectionString)
        Dim cmdDatabase As New SqlCommand
        Dim dt As DataTable
        ConnectionStringDatabase.Open()
        cmdDatabase.Connection = ConnectionStringDatabase
        cmdDatabase.CommandType = CommandType.Text

        Try
            If orderLineSpecification.Name <> "" And orderLineSpecification.Name <> "NotChanging" Then
                cmdDatabase.CommandType = CommandType.StoredProcedure
                cmdDatabase.CommandText = "UpdateRecipeUPCLabelsPropertyValue"
                cmdDatabase.Parameters.AddWithValue("@ProductBoxId", ProductId)
                cmdDatabase.Parameters.AddWithValue("@PropertyName", "Name")

                Dim newValuesArray As String = orderLineSpecification.Name.ToString.Trim
                Dim valuesObject = newValuesArray.Split("¦")

                cmdDatabase.Parameters.AddWithValue("@value", valuesObject(0).Trim)
                cmdDatabase.ExecuteNonQuery()
                ' Parameters are cleared after each call because the next block adds the same
                ' names again.
                cmdDatabase.Parameters.Clear()
                cmdDatabase.CommandText = ""
            End If

            ' The box UPC is sent under the property name 'Upc', while the other fields use their
            ' own names.
            If orderLineSpecification.UPCBox <> "" And orderLineSpecification.UPCBox <> "NotChanging" Then
                cmdDatabase.CommandType = CommandType.StoredProcedure
                cmdDatabase.CommandText = "UpdateRecipeUPCLabelsPropertyValue"
                cmdDatabase.Parameters.AddWithValue("@ProductBoxId", ProductId)
                cmdDatabase.Parameters.AddWithValue("@PropertyName", "Upc")

                Dim newValues As String = orderLineSpecification.UPCBox.ToString.Trim
                Dim valuesObject = newValues.Split("¦")

                cmdDatabase.Parameters.AddWithValue("@value", valuesObject(0).Trim)
                cmdDatabase.ExecuteNonQuery()
                cmdDatabase.Parameters.Clear()
                cmdDatabase.CommandText = ""
            End If
            If orderLineSpecification.PullDateBox <> "" And orderLineSpecification.PullDateBox <> "NotChanging" Then
                cmdDatabase.CommandType = CommandType.StoredProcedure
                cmdDatabase.CommandText = "UpdateRecipeUPCLabelsPropertyValue"
                cmdDatabase.Parameters.AddWithValue("@ProductBoxId", ProductId)
                cmdDatabase.Parameters.AddWithValue("@PropertyName", "PullDate")

                Dim newValues As String = orderLineSpecification.PullDateBox.ToString.Trim
                Dim valuesObject = newValues.Split("¦")

                cmdDatabase.Parameters.AddWithValue("@value", valuesObject(0).Trim)
                cmdDatabase.ExecuteNonQuery()
                cmdDatabase.Parameters.Clear()
                cmdDatabase.CommandText = ""
            End If
            If orderLineSpecification.RetailPriceBox <> "" And orderLineSpecification.RetailPriceBox <> "NotChanging" Then
                cmdDatabase.CommandType = CommandType.StoredProcedure
                cmdDatabase.CommandText = "UpdateRecipeUPCLabelsPropertyValue"
                cmdDatabase.Parameters.AddWithValue("@ProductBoxId", ProductId)
                cmdDatabase.Parameters.AddWithValue("@PropertyName", "RetailPrice")

                Dim newValues As String = orderLineSpecification.RetailPriceBox.ToString.Trim
                Dim valuesObject = newValues.Split("¦")

                cmdDatabase.Parameters.AddWithValue("@value", valuesObject(0).Trim)
                cmdDatabase.ExecuteNonQuery()
                cmdDatabase.Parameters.Clear()
                cmdDatabase.CommandText = ""
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            ConnectionStringDatabase.Close()
            cmdDatabase.Dispose()
            ConnectionStringDatabase.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Points the line at a new product in one statement on the caller's command: OriginalRecipeId
    ''' gets the parent newRecipeId, and RecipeId gets the instance passed as RecipeInstanceId.
    ''' ProductId and IsCombo come from tblCombos by the parent id; an id with no combo row makes
    ''' both subqueries NULL. Stems and Roses are computed from the parent through
    ''' DataManagerProducts.
    ''' </summary>
    Private Sub ApplyGeneralChangeds(ByVal lineId As Integer, ByVal newRecipeId As Integer, ByVal oldRecipeId As Integer, ByVal Command As SqlCommand, ByVal CreatedBy As String, ByVal RecipeInstanceId As Integer)

        Dim dbMgrProduct As New DataManagerProducts(ConnectionString)
        Dim strQuery As String
        strQuery = "UPDATE tblOrderLines Set "
        strQuery = strQuery & " OriginalRecipeId = " & newRecipeId.ToString & ","
        strQuery = strQuery & " RecipeId = " & RecipeInstanceId.ToString & ", "
        strQuery = strQuery & "  ProductId = ( Select ProductId FROM tblCombos WHERE ComboId = " & newRecipeId.ToString & ") "
        strQuery = strQuery & ", IsCombo = ( Select 1 FROM tblCombos WHERE ComboId = " & newRecipeId.ToString & ") "
        strQuery = strQuery & ", Stems = " & dbMgrProduct.GetStems(newRecipeId).ToString
        strQuery = strQuery & ", Roses = " & dbMgrProduct.GetRoseStems(newRecipeId).ToString
        strQuery = strQuery & " WHERE LineId = " & lineId.ToString
        Command.CommandText = strQuery
        Command.ExecuteNonQuery()
    End Sub

    ''' <summary>
    ''' Writes a line's UPC string after turning every '?' into the '¦' separator, so 'a?b?' is
    ''' stored as 'a¦b¦'. UPCBox is written only when AllowUPCEdition is False. The update runs on
    ''' its own connection with no transaction, and any error is rethrown as a plain Exception with
    ''' only the message.
    ''' </summary>
    Public Sub UpdateUPCLine(ByVal lineId As Integer, ByVal UPCLine As String, ByVal UPCBox As String, Optional ByVal AllowUPCEdition As Boolean = False)
        Dim strQuery As String

        Dim ConnectionStringDatabase As SqlConnection = New SqlConnection(ConnectionString)
        Dim cmdDatabase As New SqlCommand
        ConnectionStringDatabase.Open()
        cmdDatabase.Connection = ConnectionStringDatabase
        cmdDatabase.CommandType = CommandType.Text
        UPCLine = UPCLine.Replace("?", "¦")

        Try
            strQuery = "UPDATE tblOrderLines Set "
            strQuery = strQuery & " UPC = " & DataManagerCommon.FormatSQLString(UPCLine)
            If Not AllowUPCEdition Then
                strQuery = strQuery & ", UPCBox = " & DataManagerCommon.FormatSQLString(UPCBox.ToString)
            End If
            strQuery = strQuery & " WHERE LineId = " & lineId.ToString
            cmdDatabase.CommandText = strQuery
            cmdDatabase.ExecuteNonQuery()
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            ConnectionStringDatabase.Close()
            cmdDatabase.Dispose()
            ConnectionStringDatabase.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Writes a line's pull-date string, with '?' turned into '¦', together with PullDateBox. The
    ''' update runs on its own connection with no transaction, and errors are rethrown with only
    ''' their message.
    ''' </summary>
    Public Sub UpdatePullDateLine(ByVal lineId As Integer, ByVal PullDateLine As String, ByVal PullDateBox As String)
        Dim strQuery As String

        Dim ConnectionStringDatabase As SqlConnection = New SqlConnection(ConnectionString)
        Dim cmdDatabase As New SqlCommand
        ConnectionStringDatabase.Open()
        cmdDatabase.Connection = ConnectionStringDatabase
        cmdDatabase.CommandType = CommandType.Text
        PullDateLine = PullDateLine.Replace("?", "¦")
        Try
            strQuery = "UPDATE tblOrderLines Set "
            strQuery = strQuery & " PullDate = " & DataManagerCommon.FormatSQLString(PullDateLine) & ","
            strQuery = strQuery & " PullDateBox = " & DataManagerCommon.FormatSQLString(PullDateBox.ToString)
            strQuery = strQuery & " WHERE LineId = " & lineId.ToString
            cmdDatabase.CommandText = strQuery
            cmdDatabase.ExecuteNonQuery()
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            ConnectionStringDatabase.Close()
            cmdDatabase.Dispose()
            ConnectionStringDatabase.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Writes a line's retail-price string, with '?' turned into '¦', together with RetailPriceBox.
    ''' The update runs on its own connection with no transaction, and errors are rethrown with only
    ''' their message.
    ''' </summary>
    Public Sub UpdateRetailPriceLine(ByVal lineId As Integer, ByVal RetailPriceLine As String, ByVal RetailPriceBox As String)
        Dim strQuery As String

        Dim ConnectionStringDatabase As SqlConnection = New SqlConnection(ConnectionString)
        Dim cmdDatabase As New SqlCommand
        ConnectionStringDatabase.Open()
        cmdDatabase.Connection = ConnectionStringDatabase
        cmdDatabase.CommandType = CommandType.Text
        RetailPriceLine = RetailPriceLine.Replace("?", "¦")
        Try
            strQuery = "UPDATE tblOrderLines Set "
            strQuery = strQuery & " RetailPrice = " & DataManagerCommon.FormatSQLString(RetailPriceLine) & ","
            strQuery = strQuery & " RetailPriceBox = " & DataManagerCommon.FormatSQLString(RetailPriceBox.ToString)
            strQuery = strQuery & " WHERE LineId = " & lineId.ToString
            cmdDatabase.CommandText = strQuery
            cmdDatabase.ExecuteNonQuery()
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            ConnectionStringDatabase.Close()
            cmdDatabase.Dispose()
            ConnectionStringDatabase.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Runs ExecuteChanged for nine fields in a fixed order on the caller's command. Each call adds
    ''' 1 unless its value was skipped, and the sum is capped at 1; for example, three processed
    ''' fields give 3, which is returned as 1. An exception from any field stops the remaining
    ''' fields and reaches the caller, whose transaction then rolls back.
    ''' </summary>
    Private Function ApplyChangeds(ByVal orderLineSpecification As DataManagerProducts.OrderLineSpecification, ByVal oldOrderLineSpecification As DataManagerProducts.OrderLineSpecification, _
                                   ByVal orderId As Integer, ByVal lineId As Integer, ByVal oldRecipeId As Integer, ByVal changedBy As String, _
                                   ByVal command As SqlCommand, ByVal ProductId As Integer) As Integer
        Dim applied As Integer = 0
        applied += ExecuteChanged("Name", orderLineSpecification.Name, oldOrderLineSpecification.Name, orderId, lineId, oldRecipeId, changedBy, command, ProductId)
        applied += ExecuteChanged("UPC", orderLineSpecification.UPC, oldOrderLineSpecification.UPC, orderId, lineId, oldRecipeId, changedBy, command, ProductId)
        applied += ExecuteChanged("PullDate", orderLineSpecification.PullDate, oldOrderLineSpecification.PullDate, orderId, lineId, oldRecipeId, changedBy, command, ProductId)
        applied += ExecuteChanged("RetailPrice", orderLineSpecification.RetailPrice, oldOrderLineSpecification.RetailPrice, orderId, lineId, oldRecipeId, changedBy, command, ProductId)
        applied += ExecuteChanged("Slot", orderLineSpecification.Slot, oldOrderLineSpecification.Slot, orderId, lineId, oldRecipeId, changedBy, command, ProductId)
        applied += ExecuteChanged("UPCName", orderLineSpecification.UPCName, oldOrderLineSpecification.UPCName, orderId, lineId, oldRecipeId, changedBy, command, ProductId)
        applied += ExecuteChanged("UPCBox", orderLineSpecification.UPCBox, oldOrderLineSpecification.UPCBox, orderId, lineId, oldRecipeId, changedBy, command, ProductId)
        applied += ExecuteChanged("PullDateBox", orderLineSpecification.PullDateBox, oldOrderLineSpecification.PullDateBox, orderId, lineId, oldRecipeId, changedBy, command, ProductId)
        applied += ExecuteChanged("RetailPriceBox", orderLineSpecification.RetailPriceBox, oldOrderLineSpecification.RetailPriceBox, orderId, lineId, oldRecipeId, changedBy, command, ProductId)
        If applied > 1 Then applied = 1
        Return applied
    End Function
    ''' <summary>
    ''' Writes one field of a line and logs it. Label fields are pushed to recipe labels and
    ''' per-product rows as their first segment, then written to tblOrderLines when the product has
    ''' any UPC-label property rows. Slot is written to the line and to its per-product rows.
    ''' Returns 1 once a value is processed, and rethrows errors so the caller can roll back.
    ''' </summary>
    Private Function ExecuteChanged(ByVal fieldName As String, ByVal fieldValue As Object,
                           ByVal oldFieldValue As Object, ByVal orderId As Integer, ByVal lineId As Integer,
                           ByVal oldRecipeId As Integer, ByVal changedBy As String, ByVal command As SqlCommand, ByVal ProductId As Integer) As Integer

        Dim Applied As Integer = 0
        Dim AllowUPCEdition As Boolean = False
        ' A 'NotChanging' or blank value returns 0 before any database work.
        If fieldValue.ToString = "NotChanging" Or String.IsNullOrEmpty(fieldValue.ToString.Trim) Then Return Applied
        Try

            Dim strMessage As String = String.Empty
            Dim productHasTypeUPC = HasHargoodTypeUpcLabel(ProductId)
            ' AllowUPCEdition is read per order through a database function. When it is True, UPC
            ' values stay out of both the recipe labels and the line column.
            AllowUPCEdition = GetAllowUPCEditionByOrder(orderId)

            If fieldName.ToUpper = "UPC" Or fieldName = "RetailPrice" Or fieldName = "PullDate" Or fieldName = "UPCBox" Or fieldName = "PullDateBox" Or fieldName = "RetailPriceBox" Or fieldName = "UPCName" Or fieldName = "Name" Then
                Dim mgrdb = New JalriNo.Products.DataAccess.DBManagerProducts(ConnectionString)
                ' '?' is turned into the '¦' separator before the value is split or stored.
                fieldValue = fieldValue.ToString.Replace("?", "¦")
                If fieldName.ToUpper = "UPC" Or fieldName = "RetailPrice" Or fieldName = "PullDate" Or fieldName = "Name" Then
                    Dim ProductInfo = fieldValue.ToString.Trim
                    Dim splitedInfo = ProductInfo.Split("¦")
                    ' VB's And binds more tightly than Or, so the test reads (field is neither UPC
                    ' nor UPCBOX) Or (edition is not allowed). Name, RetailPrice and PullDate
                    ' always pass; UPC passes only when the order does not allow UPC edition.
                    If fieldName.ToUpper <> "UPC" And fieldName.ToUpper <> "UPCBOX" Or Not AllowUPCEdition Then
                        ' Only the first segment is used: 'x¦y¦' pushes 'x' to the recipe label,
                        ' through a separate connection.
                        UpdateRecipeUPCLabelsPropertyValue(ProductId, fieldName, splitedInfo(0))
                        Dim orderLineProducts As DataTable = GetOrderLinesProducts(ProductId, command)
                        For Each row As DataRow In orderLineProducts.Rows
                            Dim labelHasProperty As Boolean = False

                            Dim SequenceNumber = Integer.Parse(row("SequenceNumber").ToString)

                            ' A per-product row is updated only when its sequence carries the
                            ' property.
                            labelHasProperty = GetUPCLabelPropertyBySequenceNumber(ProductId, fieldName, "", SequenceNumber)

                            If labelHasProperty Then
                                Dim nameProperty As String
                                If fieldName = "Name" Then
                                    nameProperty = "UpcName"
                                Else
                                    If fieldName.ToUpper = "UPC" Then
                                        nameProperty = "UpcNumber"
                                    Else
                                        nameProperty = fieldName
                                    End If
                                End If


                                strMessage = " UPDATE tblorderlinesproducts Set "
                                strMessage = strMessage & nameProperty & " = " & DataManagerGeneral.FormatSQLFieldValue(splitedInfo(0))
                                strMessage = strMessage & " WHERE LineId = " & lineId.ToString & " AND ComboId = " & ProductId.ToString & " AND SequenceNumber = " & SequenceNumber.ToString
                                command.CommandText = strMessage
                                command.ExecuteNonQuery()
                                strMessage = ""
                            End If
                        Next
                    End If
                End If
                ' Name is excluded, so a Name change through this method updates only label data
                ' and writes no log row. The statement is only built here; it runs and is logged
                ' after the If.
                If fieldName <> "Name" And (fieldName.ToUpper <> "UPC" Or Not AllowUPCEdition) Then
                    Dim currentHargoods = productHasTypeUPC

                    ' The line column is written only when the product has at least one label
                    ' property row.
                    If currentHargoods.Rows.Count > 0 Then
                        strMessage = " UPDATE tblOrderLines Set "
                        strMessage = strMessage & fieldName & " = " & DataManagerGeneral.FormatSQLFieldValue(fieldValue)
                        strMessage = strMessage & " WHERE LineId = " & lineId.ToString
                    End If
                End If
            Else
                If fieldName = "Name" Then
                    strMessage = " UPDATE tblOrderLines Set "
                    strMessage = strMessage & fieldName & " = " & DataManagerGeneral.FormatSQLFieldValue(fieldValue)
                    strMessage = strMessage & " WHERE LineId = " & lineId.ToString
                Else
                    ' Slot runs at once and clears strMessage. It updates the line and every
                    ' per-product row of this combo on the line, but it is not logged.
                    If fieldName = "Slot" Then
                        strMessage = " UPDATE tblOrderLines Set "
                        strMessage = strMessage & fieldName & " = " & DataManagerGeneral.FormatSQLFieldValue(fieldValue)
                        strMessage = strMessage & " WHERE LineId = " & lineId.ToString
                        command.CommandText = strMessage
                        command.ExecuteNonQuery()
                        strMessage = ""

                        Dim orderLineProducts As DataTable = GetOrderLinesProducts(ProductId, command)
                        For Each row As DataRow In orderLineProducts.Rows
                            Dim y = False
                            Dim SequenceNumber = Integer.Parse(row("SequenceNumber").ToString)
                            strMessage = " UPDATE tblorderlinesproducts Set "
                            strMessage = strMessage & " SlotNumber = " & DataManagerGeneral.FormatSQLFieldValue(fieldValue)
                            strMessage = strMessage & " WHERE LineId = " & lineId.ToString & " AND ComboId = " & ProductId.ToString & " AND SequenceNumber = " & SequenceNumber.ToString
                            command.CommandText = strMessage
                            command.ExecuteNonQuery()
                            strMessage = ""
                        Next
                    End If
                End If
            End If

            ' Only a statement built above is executed and logged, and RegisterChangeds adds no
            ' row when the old and new text are equal.
            If Not String.IsNullOrEmpty(strMessage) Then
                command.CommandText = strMessage
                command.ExecuteNonQuery()
                RegisterChangeds(orderId, changedBy, fieldName, oldFieldValue, fieldValue, lineId, oldRecipeId, command)
            End If
            Applied = 1
        Catch ex As Exception
            ' Errors are passed on to the caller, which rolls back its transaction.
            Applied = 0
            Throw
        End Try
        Return Applied
    End Function

    ''' <summary>
    ''' Returns every tblorderlinesproducts row with this ComboId, across all lines. Callers
    ''' therefore add LineId to their updates.
    ''' </summary>
    Private Function GetOrderLinesProducts(ByVal ProductId As Integer, ByRef Command As SqlCommand) As DataTable

        Dim strQuery As String = " SELECT * FROM tblorderlinesproducts WHERE ComboId = " & _
               DataManagerCommon.FormatSQLString(ProductId)

        Return GetDataTable(strQuery)
    End Function

    ''' <summary>
    ''' For each label property value of the combo named PullDate, removes every '¦' and writes the
    ''' value back with a parameterized update on its own connection. For example, 'AB¦' becomes
    ''' 'AB'. Other property names are left as they are.
    ''' </summary>
    Private Sub FixProperties(ByVal ProductId As String)

        Dim ConnectionStringDatabase As SqlConnection = New SqlConnection(ConnectionString)
        Dim cmdDatabase As New SqlCommand
        ConnectionStringDatabase.Open()
        cmdDatabase.Connection = ConnectionStringDatabase
        cmdDatabase.CommandType = CommandType.Text

        Try
            Dim dt As DataTable = HasHargoodTypeUpcLabel(ProductId)
            Dim dr1 As SqlDataReader
            If dt.Rows.Count > 0 Then
                Dim valorpropiedadhargoodrecetarecipient As String
                Dim splitedbyspace() As String
                Dim HardgoodRecipePropertyValueId As Integer
                Dim newvalue As String
                Dim strQuery As String
                For Each row As DataRow In dt.Rows
                    HardgoodRecipePropertyValueId = Convert.ToInt32(row("HardgoodRecipePropertyValueId"))
                    valorpropiedadhargoodrecetarecipient = row("Value").ToString.Trim
                    If row("Name") = "PullDate" Then
                        valorpropiedadhargoodrecetarecipient = valorpropiedadhargoodrecetarecipient.Replace("¦", String.Empty)
                        newvalue = valorpropiedadhargoodrecetarecipient
                        strQuery = "UPDATE tblHardgoodRecipePropertyValues SET " & _
                        "Value = @Value " & _
                        "WHERE HardgoodRecipePropertyValueId = @Id"
                        cmdDatabase.Parameters.AddWithValue("@Value", newvalue)
                        cmdDatabase.Parameters.AddWithValue("@Id", HardgoodRecipePropertyValueId)
                        cmdDatabase.CommandText = strQuery

                        cmdDatabase.ExecuteNonQuery()

                        ' Parameters are cleared so the next PullDate row can add @Value and @Id
                        ' again.
                        cmdDatabase.Parameters.Clear()
                    End If
                Next
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            ConnectionStringDatabase.Close()
            cmdDatabase.Dispose()
            ConnectionStringDatabase.Dispose()
        End Try

    End Sub
    ''' <summary>
    ''' Inserts one tblOrdersAndChanges row on the caller's command, or returns 0 without writing
    ''' when the old and new values have the same text. Because DBNull.ToString gives '', DBNull and
    ''' '' count as equal. Returns ExecuteNonQuery's count.
    ''' </summary>
    Private Function RegisterChangeds(ByVal orderId As Integer, ByVal changedBy As String, ByVal fieldName As String, ByVal oldFieldValue As Object,
    ByVal fieldValue As Object, ByVal lineId As Integer, ByVal oldRecipeId As Integer, ByVal command As SqlCommand) As Integer

        If oldFieldValue.ToString = fieldValue.ToString Then Return 0

        Dim strQuery As String = " INSERT INTO tblOrdersAndChanges  "
        strQuery = strQuery & " (OrderId, ChangedBy, FieldName, OldValue, NewValue, Product, LogDate, LineId) "
        strQuery = strQuery & " VALUES ( "
        strQuery = strQuery & orderId.ToString & ","
        strQuery = strQuery & "@ChangedBy,"
        strQuery = strQuery & "@FieldName,"
        strQuery = strQuery & DataManagerGeneral.FormatSQLFieldValue(oldFieldValue.ToString) & ","
        strQuery = strQuery & DataManagerGeneral.FormatSQLFieldValue(fieldValue.ToString) & ","
        strQuery = strQuery & "dbo.GetProductFormat(" & oldRecipeId.ToString & ", 5)" & ","
        strQuery = strQuery & "GETDATE()" & ","
        strQuery = strQuery & lineId.ToString
        strQuery = strQuery & ")"
        command.CommandText = strQuery
        ' ChangedBy and FieldName go in as parameters, while the other values are formatted into
        ' the SQL text.
        Dim changedByParameter As SqlParameter = command.Parameters.AddWithValue("@ChangedBy", changedBy.ToString)
        Dim fieldNameParameter As SqlParameter = command.Parameters.AddWithValue("@FieldName", fieldName)
        Try
            Return command.ExecuteNonQuery
        Finally
            ' Only these two parameters are removed, in Finally, so the next call can add the same
            ' names again on this shared command and any parameters the caller added stay in
            ' place.
            command.Parameters.Remove(changedByParameter)
            command.Parameters.Remove(fieldNameParameter)
        End Try

    End Function

    ''' <summary>
    ''' Runs the stored procedure UpdateRecipeUPCLabelsPropertyValue for one product and property on
    ''' its own connection, with no transaction and a 100-second timeout. Returns True when the call
    ''' ran and False on any error, which is swallowed here.
    ''' </summary>
    Public Function UpdateRecipeUPCLabelsPropertyValue(ByVal ProductId As Integer, ByVal PropertyName As String, ByVal Value As String) As Boolean
        Dim strQuery As String

        Dim ConnectionStringItemSales As SqlConnection = New SqlConnection(ConnectionString)
        Dim cmd As New SqlCommand
        Dim result As Boolean

        Try
            ConnectionStringItemSales.Open()
            cmd.Connection = ConnectionStringItemSales
            cmd.CommandTimeout = 100

            cmd.CommandType = CommandType.StoredProcedure
            cmd.CommandText = "UpdateRecipeUPCLabelsPropertyValue"
            cmd.Parameters.AddWithValue("@ProductBoxId", ProductId)
            cmd.Parameters.AddWithValue("@PropertyName", PropertyName)
            cmd.Parameters.AddWithValue("@value", Value)

            ' The procedure's scalar result is stored only in the local copy of ProductId and is
            ' not returned.
            ProductId = cmd.ExecuteScalar

            cmd.Parameters.Clear()
            cmd.CommandText = ""

            result = True

        Catch ex As Exception
            result = False
        Finally
            ConnectionStringItemSales.Close()
            cmd.Dispose()
            ConnectionStringItemSales.Dispose()
        End Try
        Return result
    End Function
    ''' <summary>
    ''' Runs the by-sequence label procedure inside its own transaction. For UPC, PullDate and
    ''' RetailPrice it then copies the value into the tblOrderLinesProducts rows with that ComboId
    ''' and SequenceNumber, on every line. Other property names only run the procedure. Errors roll
    ''' back and are rethrown as a plain Exception that carries the message.
    ''' </summary>
    Public Function UpdateRecipeUPCLabelsPropertyValueBySequenceNumber(ByVal ProductId As Integer, ByVal PropertyName As String, ByVal Value As String, ByVal SequenceNumber As Integer) As Boolean
        Dim strQuery As String

        Dim ConnectionStringItemSales As SqlConnection = New SqlConnection(ConnectionString)
        Dim cmd As New SqlCommand
        Dim transac As SqlTransaction
        Dim result As Boolean

        Try
            ConnectionStringItemSales.Open()
            transac = ConnectionStringItemSales.BeginTransaction()
            cmd.Connection = ConnectionStringItemSales
            cmd.CommandType = CommandType.Text
            cmd.Transaction = transac

            cmd.CommandType = CommandType.StoredProcedure
            cmd.CommandText = "UpdateRecipeUPCLabelsPropertyValueBySequenceNumber"
            cmd.Parameters.AddWithValue("@ProductBoxId", ProductId)
            cmd.Parameters.AddWithValue("@PropertyName", PropertyName)
            cmd.Parameters.AddWithValue("@value", Value)
            cmd.Parameters.AddWithValue("@SequenceNumber", SequenceNumber)

            Dim ReturnedId As Integer = cmd.ExecuteScalar
            cmd.Parameters.Clear()

            cmd.CommandText = ""
            ' The command switches back to Text so the copy below runs as plain SQL in the same
            ' transaction.
            cmd.CommandType = CommandType.Text

            If PropertyName = "UPC" Then
                cmd.CommandText = " UPDATE tblOrderLinesProducts"
                cmd.CommandText = cmd.CommandText & " SET UpcNumber = " & DataManagerCommon.FormatSQLString(Value)
                cmd.CommandText = cmd.CommandText & " WHERE ComboId = " & DataManagerCommon.FormatSQLString(ProductId) & " AND SequenceNumber = " & DataManagerCommon.FormatSQLString(SequenceNumber)
                cmd.ExecuteScalar()
            ElseIf PropertyName = "PullDate" Then
                cmd.CommandText = " UPDATE tblOrderLinesProducts"
                cmd.CommandText = cmd.CommandText & " SET PullDate = " & DataManagerCommon.FormatSQLString(Value)
                cmd.CommandText = cmd.CommandText & " WHERE ComboId = " & DataManagerCommon.FormatSQLString(ProductId) & " AND SequenceNumber = " & DataManagerCommon.FormatSQLString(SequenceNumber)
                cmd.ExecuteScalar()
            ElseIf PropertyName = "RetailPrice" Then
                cmd.CommandText = " UPDATE tblOrderLinesProducts"
                cmd.CommandText = cmd.CommandText & " SET RetailPrice = " & DataManagerCommon.FormatSQLString(Value)
                cmd.CommandText = cmd.CommandText & " WHERE ComboId = " & DataManagerCommon.FormatSQLString(ProductId) & " AND SequenceNumber = " & DataManagerCommon.FormatSQLString(SequenceNumber)
                cmd.ExecuteScalar()
            End If
            result = True

            transac.Commit()
        Catch ex As Exception
            result = False
            If transac IsNot Nothing Then transac.Rollback()
            Throw New Exception(ex.Message)
        Finally
            ConnectionStringItemSales.Close()
            If transac IsNot Nothing Then transac.Dispose()
            cmd.Dispose()
            ConnectionStringItemSales.Dispose()
        End Try
        Return result
    End Function
    ''' <summary>
    ''' True when the procedure's first value is non-zero. Errors are passed on to the caller.
    ''' </summary>
    Public Function GetUPCLabelPropertyBySequenceNumber(ByVal ProductId As Integer, ByVal PropertyName As String, ByVal Value As String, ByVal SequenceNumber As Integer) As Boolean
        Dim strQuery As String

        Dim ConnectionStringItemSales As SqlConnection = New SqlConnection(ConnectionString)
        Dim cmd As New SqlCommand
        Dim result As Boolean

        Try
            ConnectionStringItemSales.Open()
            cmd.Connection = ConnectionStringItemSales

            cmd.CommandTimeout = 100
            cmd.CommandType = CommandType.StoredProcedure
            cmd.CommandText = "[GetRecipeUPCLabelsPropertyBySequenceNumber]"
            cmd.Parameters.AddWithValue("@ProductBoxId", ProductId)
            cmd.Parameters.AddWithValue("@PropertyName", PropertyName)
            cmd.Parameters.AddWithValue("@value", Value)
            cmd.Parameters.AddWithValue("@SequenceNumber", SequenceNumber)

            Dim Number As Integer

            Number = cmd.ExecuteScalar
            cmd.Parameters.Clear()
            cmd.CommandText = ""

            ' A Return inside the Try still runs Finally, so the connection closes on this path as
            ' well. A first value of 3, for example, yields True.
            If Number = 0 Then Return False
            result = True

        Catch ex As Exception
            result = False
            Throw
        Finally
            ConnectionStringItemSales.Close()
            cmd.Dispose()
            ConnectionStringItemSales.Dispose()
        End Try

        Return result
    End Function
    ''' <summary>
    ''' Counts the combo's members whose recipe uses a hardgood of recipe type 'Other' with hardgood
    ''' type 'UPC Label', after trailing spaces are trimmed. The result is a one-row table with the
    ''' column Number. Callers treat Number &gt; 0 as having UPC labels and use it as the number of
    ''' label segments to write.
    ''' </summary>
    Public Function CountHargoodTypeUpcLabel(ByVal ProductId As Integer) As DataTable
        Dim strQuery As String
        ' strQuery starts as Nothing, and += treats it as '', so the first piece stands alone.
        strQuery += " Select ISNULL(COUNT(*), 0) As Number"
        strQuery += " From tblComboRecipes INNER Join tblRecipes On"
        strQuery += " tblComboRecipes.RecipeId = tblRecipes.RecipeId INNER Join tblHardgoodRecipes On"
        strQuery += "  tblRecipes.HardgoodRecipeId = tblHardgoodRecipes.HardgoodRecipeId INNER Join tblHardgoods On"
        strQuery += " tblHardgoodRecipes.Type = 'Other' AND tblHardgoodRecipes.HardgoodId = tblHardgoods.HardgoodId INNER JOIN tblHardgoodTypes ON"
        strQuery += " tblHardgoods.TypeId = tblHardgoodTypes.TypeId "
        strQuery = strQuery & " WHERE tblComboRecipes.ComboId =" & ProductId.ToString & " And RTrim(tblHardgoodTypes.Name) = 'UPC Label'"
        Return GetDataTable(strQuery)
    End Function
    ''' <summary>
    ''' Returns rows rather than a flag: the property Name plus every value column for each property
    ''' value attached to the combo's UPC-label hardgood recipes. The inner query finds those value
    ''' ids, with GROUP BY removing duplicates caused by the joins. The outer query reads the values
    ''' with their property names. An empty table means no labels.
    ''' </summary>
    Private Function HasHargoodTypeUpcLabel(ByVal ProductId As Integer) As DataTable

        Dim strQuery As String

        strQuery += " Select tblHardgoodRecipeProperties.Name,tblHardgoodRecipePropertyValues.* FROM tblHardgoodRecipePropertyValues "
        strQuery += " INNER JOIN tblHardgoodRecipeProperties On tblHardgoodRecipePropertyValues.HardgoodRecipePropertyId = tblHardgoodRecipeProperties.HardgoodRecipePropertyId"
        strQuery += " WHERE HardgoodRecipePropertyValueId In("

        strQuery += " Select  Properties.HardgoodRecipePropertyValueId"
        strQuery += " FROM tblComboRecipes INNER JOIN tblRecipes On"
        strQuery += " tblComboRecipes.RecipeId = tblRecipes.RecipeId INNER JOIN tblHardgoodRecipes On"
        strQuery += " tblRecipes.HardgoodRecipeId = tblHardgoodRecipes.HardgoodRecipeId INNER JOIN tblHardgoods On"
        strQuery += " tblHardgoodRecipes.Type = 'Other' AND tblHardgoodRecipes.HardgoodId = tblHardgoods.HardgoodId INNER JOIN tblHardgoodTypes ON"
        strQuery += " tblHardgoods.TypeId = tblHardgoodTypes.TypeId LEFT OUTER JOIN tblHardgoodRecipePropertyValues ON"
        strQuery += " tblHardgoodRecipes.Id = tblHardgoodRecipePropertyValues.HardgoodRecipeId LEFT OUTER JOIN tblHardgoodRecipePropertyValues As Properties ON"
        strQuery += " tblHardgoodRecipes.Id = Properties.HardgoodRecipeId "

        strQuery = strQuery & " WHERE tblComboRecipes.ComboId=" & ProductId.ToString & " And RTRIM(tblHardgoodTypes.Name) = 'UPC Label'"
        strQuery += " GROUP BY tblHardgoodRecipes.Id, Properties.HardgoodRecipePropertyValueId)"

        Return GetDataTable(strQuery)
    End Function
    ''' <summary>
    ''' Returns the same set of values as HasHargoodTypeUpcLabel, joined back through
    ''' tblComboRecipes to add each member's SequenceNumber as ComboSequenceNumber.
    ''' ChangeDifferentRecipe pairs that number with each pull date.
    ''' </summary>
    Private Function GetHardgoodsTypeUpcLabel(ByVal ProductId As Integer) As DataTable

        Dim strQuery As String

        strQuery = " Select  tblHardgoodRecipeProperties.Name,tblHardgoodRecipePropertyValues.*,"
        strQuery += "  tblComboRecipes.SequenceNumber As ComboSequenceNumber"
        strQuery += " From tblHardgoodRecipePropertyValues "
        strQuery += " INNER Join tblHardgoodRecipeProperties On tblHardgoodRecipePropertyValues.HardgoodRecipePropertyId = tblHardgoodRecipeProperties.HardgoodRecipePropertyId"
        strQuery += " inner Join tblHardgoodRecipes on tblHardgoodRecipePropertyValues.HardgoodRecipeID = tblHardgoodRecipes.Id"
        strQuery += " INNER Join tblRecipes On tblRecipes.HardgoodRecipeId = tblHardgoodRecipes.HardgoodRecipeId"
        strQuery += " INNER Join tblComboRecipes ON tblComboRecipes.RecipeId = tblRecipes.RecipeId"
        strQuery += " WHERE HardgoodRecipePropertyValueId In("

        strQuery += " Select  Properties.HardgoodRecipePropertyValueId"
        strQuery += " FROM tblComboRecipes INNER JOIN tblRecipes On"
        strQuery += " tblComboRecipes.RecipeId = tblRecipes.RecipeId INNER JOIN tblHardgoodRecipes On"
        strQuery += " tblRecipes.HardgoodRecipeId = tblHardgoodRecipes.HardgoodRecipeId INNER JOIN tblHardgoods On"
        strQuery += " tblHardgoodRecipes.Type = 'Other' AND tblHardgoodRecipes.HardgoodId = tblHardgoods.HardgoodId INNER JOIN tblHardgoodTypes ON"
        strQuery += " tblHardgoods.TypeId = tblHardgoodTypes.TypeId LEFT OUTER JOIN tblHardgoodRecipePropertyValues ON"
        strQuery += " tblHardgoodRecipes.Id = tblHardgoodRecipePropertyValues.HardgoodRecipeId LEFT OUTER JOIN tblHardgoodRecipePropertyValues As Properties ON"
        strQuery += " tblHardgoodRecipes.Id = Properties.HardgoodRecipeId "

        strQuery = strQuery & " WHERE tblComboRecipes.ComboId=" & ProductId.ToString & " And RTRIM(tblHardgoodTypes.Name) = 'UPC Label'"
        strQuery += " GROUP BY tblHardgoodRecipes.Id, Properties.HardgoodRecipePropertyValueId)"

        Return GetDataTable(strQuery)
    End Function

    ''' <summary>
    ''' Writes the combo's code property in its own transaction. It looks up the property id by
    ''' name, the combo's first SequenceNumber, and any existing value row, then updates that row or
    ''' inserts a new one. Returns the affected row count, or -1 on error.
    ''' </summary>
    Private Function ChangeMacolaCode(ByVal ProductId As Integer, ByVal FieldValue As String) As Integer
        Dim strQuery As String
        Dim ConnectionStringUpdateProduct As SqlConnection = New SqlConnection(ConnectionString)
        Dim cmd As New SqlCommand
        Dim transac As SqlTransaction

        Dim AffectedRows As Integer = 0
        Dim result As Boolean


        Try
            ConnectionStringUpdateProduct.Open()
            transac = ConnectionStringUpdateProduct.BeginTransaction
            cmd.Connection = ConnectionStringUpdateProduct
            cmd.CommandType = CommandType.Text
            cmd.Transaction = transac

            strQuery = " SELECT ComboPropertyId FROM tblComboProperties "
            strQuery += " WHERE Name = 'Macola Code'"
            cmd.CommandText = strQuery
            Dim MacolaCodeId As Integer = CType(cmd.ExecuteScalar(), Integer)

            strQuery = " SELECT TOP 1 SequenceNumber FROM tblComboRecipes "
            strQuery = strQuery & " WHERE ComboId = " & ProductId.ToString
            cmd.CommandText = strQuery
            Dim Sequence As Integer = CType(cmd.ExecuteScalar(), Integer)

            strQuery = " SELECT TOP 1 ComboPropertyValueId FROM tblComboPropertyValues WHERE ComboId = " & ProductId.ToString & " AND ComboPropertyId = " & MacolaCodeId.ToString
            cmd.CommandText = strQuery
            Dim MacolaCode? As Integer = CType(cmd.ExecuteScalar(), Integer)


            ' ExecuteScalar returns Nothing when no value row matches, and CType makes that 0, so
            ' a missing row leads to the insert.
            If MacolaCode = 0 Then

                strQuery = "INSERT INTO tblComboPropertyValues(SequenceNumber,ComboId,ComboPropertyId,Value)"
                strQuery = strQuery & "VALUES(" & Sequence.ToString & "," & ProductId.ToString & "," & MacolaCodeId.ToString & ",@Value)"
                cmd.CommandText = strQuery
                cmd.Parameters.AddWithValue("@Value", FieldValue.ToString)
                AffectedRows = cmd.ExecuteNonQuery
            Else
                strQuery = " UPDATE tblComboPropertyValues "
                strQuery = strQuery & " SET Value = @Value"
                strQuery = strQuery & " WHERE ComboPropertyValueId = " & MacolaCode.ToString
                cmd.CommandText = strQuery
                cmd.Parameters.AddWithValue("@Value", FieldValue.ToString)
                AffectedRows = cmd.ExecuteNonQuery
            End If
            transac.Commit()

            result = True

        Catch ex As Exception
            If transac IsNot Nothing Then transac.Rollback()
            result = False
            AffectedRows = -1
        Finally
            ConnectionStringUpdateProduct.Close()
            If transac IsNot Nothing Then transac.Dispose()
            cmd.Dispose()
            ConnectionStringUpdateProduct.Dispose()
        End Try

        Return AffectedRows
    End Function

    ''' <summary>
    ''' Recomputes a line's pack, stems, name and cost unit from the members of the parent combo for
    ''' the chosen box code. It copies the totals and per-member quantities onto the instance combo
    ''' ProductId, and sets one member recipe's Pack. All statements run on the caller's command, so
    ''' they join its transaction. Errors are rethrown after the reader is closed and the parameters
    ''' cleared.
    ''' </summary>
    Private Sub UpdateProductInstanceFromLine(ByVal OrderId As Integer, ByVal LineId As Integer, ByVal ParentProductId As Integer, ByVal _BoxCode As String, ByVal ProductId As Integer, ByVal command As System.Data.SqlClient.SqlCommand, ByVal FunctionName As String)
        Dim BoxCode As String
        Dim qcode As String
        Dim PackUnit As Integer
        Dim ProductName As String
        Dim LocalProducts As DataTable
        Dim strQuery As String
        Dim Pack As Integer
        Dim Pack1 As Integer
        Dim stems As Integer
        Dim BunchesPerBox As Integer
        Dim CostUnit As Integer
        Dim rowF As SqlDataReader
        Dim Pullrows As DataTable


        Dim Sequence As Integer
        Dim PackCombo As Integer
        Dim PullDate As String

        Dim ComboQuantityValue As Integer
        Dim ComboRecipeValue As Integer

        Try

            ' Returns one row per member and box size: the member recipe's Pack, the combo's
            ' PackUnit, bunches per box, stems per box, the box size code and the member's
            ' SequenceNumber. Stems per box is stems × bunches when PackUnit is 0, for example 10
            ' × 4 = 40, and bunches alone otherwise.
            strQuery = "SELECT tblRecipes.Pack, tblCombos.PackUnit,"
            strQuery += "CASE WHEN tblcombos.packunit = 0 THEN tblComboRecipeBoxSizes.bunchesPerBox Else tblComboRecipeBoxSizes.bunchesPerBox  END AS BunchesPerBox, "
            strQuery += "CASE WHEN tblcombos.packunit = 0 THEN (tblrecipes.stems*tblComboRecipeBoxSizes.bunchesPerBox) ELSE tblComboRecipeBoxSizes.bunchesPerBox END AS StemsPerBox, "
            strQuery += "tblComboRecipeBoxSizes.BoxSizeCode  , tblComboRecipes.SequenceNumber "
            strQuery += "FROM tblCombos "
            strQuery += "INNER JOIN tblcomboRecipes ON tblCombos.ComboId = tblcomboRecipes.comboId "
            strQuery += "INNER JOIN tblrecipes On tblrecipes.recipeid = tblcomborecipes.recipeid "
            strQuery += "INNER JOIN tblComboRecipeBoxSizes ON tblComboRecipeBoxSizes.ComborecipeId = tblRecipes.RecipeId  "
            strQuery = strQuery & "WHERE tblCombos.ComboId IN (" & ParentProductId.ToString & ") "
            strQuery += "GROUP BY tblRecipes.Pack,tblCombos.PackUnit,"
            strQuery += "CASE WHEN tblcombos.packunit = 0 THEN tblComboRecipeBoxSizes.bunchesPerBox ELSE tblComboRecipeBoxSizes.bunchesPerBox  END, "
            strQuery += "CASE WHEN tblcombos.packunit = 0 THEN (tblrecipes.stems * tblComboRecipeBoxSizes.bunchesPerBox) ELSE tblComboRecipeBoxSizes.bunchesPerBox END, "
            strQuery += "tblComboRecipeBoxSizes.BoxSizeCode, tblComboRecipes.SequenceNumber"

            LocalProducts = GetDataTable(strQuery, command)


            command.Parameters.Clear()
            ' The box code comes from the argument or, when that is empty, from the line's current
            ' BoxCode, trimmed.
            If String.IsNullOrEmpty(_BoxCode) Then
                strQuery = ""
                strQuery = " SELECT BoxCode FROM tblOrderLines WHERE LineId = " & LineId.ToString
                command.CommandText = strQuery
                rowF = command.ExecuteReader()
                If rowF.HasRows Then
                    While rowF.Read
                        BoxCode = rowF.GetString(0).Trim
                    End While
                    rowF.Close()
                End If
            Else
                BoxCode = _BoxCode
            End If

            command.Parameters.Clear()
            strQuery = ""
            strQuery = " SELECT Name FROM tblCombos WHERE comboId =  " & ParentProductId.ToString
            command.CommandText = strQuery
            rowF = command.ExecuteReader()
            If rowF.HasRows Then
                While rowF.Read
                    ProductName = rowF.GetString(0).Trim
                End While
                rowF.Close()
            End If

            command.Parameters.Clear()
            strQuery = " SELECT PullDate,BoxCode FROM tblOrderLines WHERE OrderId = @_OrderId AND LineId = @_LineId "
            command.Parameters.AddWithValue("@_OrderId", OrderId)
            command.Parameters.AddWithValue("@_LineId", LineId)
            command.CommandText = strQuery
            rowF = command.ExecuteReader()

            ' Everything below runs only when the line exists for this order. The PullDate read
            ' here is kept for the step after the Try.
            If rowF.HasRows Then
                While rowF.Read
                    If rowF.IsDBNull(0) Then
                        PullDate = String.Empty
                    Else
                        PullDate = rowF.GetString(0)
                    End If
                End While
                rowF.Close()

                'get totals
                PackUnit = (From tbl In LocalProducts Where tbl.Field(Of String)("BoxSizeCode").Trim = BoxCode Select tbl.Field(Of Integer)("PackUnit")).FirstOrDefault
                ' PackUnit is taken from the first member with this box code, or 0 when none
                ' matches, and Pack is the number of matching members.
                Pack = Convert.ToInt32((From tbl In LocalProducts Where tbl.Field(Of String)("BoxSizeCode").Trim = BoxCode Select tbl.Field(Of Integer)("PackUnit")).Count)

                ' With PackUnit 0, members with 4, 5 and 6 bunches give Pack1 = 15. Otherwise the
                ' first member's bunches are divided by the member count: 12 / 3 = 4. The implicit
                ' conversion to Integer rounds half to even, so 10 / 4 = 2.5 becomes 2.
                If PackUnit = 0 Then
                    Pack1 = (From tbl In LocalProducts Where tbl.Field(Of String)("BoxSizeCode").Trim = BoxCode Select tbl.Field(Of Integer)("BunchesPerBox")).Sum
                Else
                    Pack1 = (From tbl In LocalProducts Where tbl.Field(Of String)("BoxSizeCode").Trim = BoxCode Select tbl.Field(Of Integer)("BunchesPerBox")).FirstOrDefault
                    Pack1 = Pack1 / Pack
                End If
                ' Stems is the sum of StemsPerBox over the matching members.
                stems = (From tbl In LocalProducts Where tbl.Field(Of String)("BoxSizeCode").Trim = BoxCode Select tbl.Field(Of Decimal)("StemsPerBox")).Sum

                command.Parameters.Clear()
                ' The line gets the computed pack and stems, the parent's name, and PackUnit
                ' stored as CostUnit.
                strQuery = " UPDATE tblOrderLines "
                strQuery += " SET Pack = @Pack "
                strQuery += " ,stems = @stems "
                strQuery += " ,Name = @ProductName "
                strQuery += " ,CostUnit = @CostUnit "
                strQuery += " WHERE OrderId = @OrderId AND LineId = @LineId "
                command.Parameters.AddWithValue("@Pack", Pack1)
                command.Parameters.AddWithValue("@stems", stems)
                command.Parameters.AddWithValue("@OrderId", OrderId)
                command.Parameters.AddWithValue("@LineId", LineId)
                command.Parameters.AddWithValue("@ProductName", ProductName)
                command.Parameters.AddWithValue("@CostUnit", PackUnit)
                command.CommandText = strQuery
                command.ExecuteNonQuery()
                command.Parameters.Clear()


                ' The instance combo ProductId stores the same totals and the box code.
                strQuery = " UPDATE tblCombos "
                strQuery += " SET bunchesperbox = @bunchesperbox "
                strQuery += " ,stemsperbox = @stemsperbox "
                strQuery += " ,boxCode = @boxCode "
                strQuery += " WHERE ComboId = @ComboId "
                command.Parameters.AddWithValue("@bunchesperbox", Pack1)
                command.Parameters.AddWithValue("@stemsperbox", stems)
                command.Parameters.AddWithValue("@boxCode", BoxCode)
                command.Parameters.AddWithValue("@ComboId", ProductId)
                command.CommandText = strQuery
                command.ExecuteNonQuery()

                ' CopyToDataTable throws InvalidOperationException when no row has the box
                ' code, and the Catch below passes it on to the caller.
                Dim Products = (From tbl In LocalProducts Where tbl.Field(Of String)("BoxSizeCode").Trim = BoxCode).CopyToDataTable()
                ' Each matching member's quantity on the instance is its bunches per box when
                ' PackUnit is 0, and its recipe Pack otherwise, matched by SequenceNumber.
                For Each itemProduct As DataRow In Products.Rows
                    If PackUnit = 0 Then
                        Pack1 = itemProduct.Item("BunchesPerBox")
                    Else
                        Pack1 = itemProduct.Item("pack")
                    End If
                    Sequence = CInt(itemProduct.Item("SequenceNumber"))

                    command.Parameters.Clear()
                    strQuery = " UPDATE tblComboRecipes "
                    strQuery += " SET Quantity = @Quantity "
                    strQuery += " WHERE ComboId = @ComboId "
                    strQuery += " AND SequenceNumber = @SequenceNumber "
                    command.Parameters.AddWithValue("@Quantity", Pack1)
                    command.Parameters.AddWithValue("@ComboId", ProductId)
                    command.Parameters.AddWithValue("@SequenceNumber", Sequence)
                    command.CommandText = strQuery
                    command.ExecuteNonQuery()
                Next


                command.Parameters.Clear()
                ' The loop keeps only the last row the reader returns, so exactly one member
                ' recipe's Pack is set to its quantity.
                strQuery = " SELECT Quantity, RecipeId FROM tblComboRecipes WHERE ComboId = @ComboId "
                command.Parameters.AddWithValue("@ComboId", ProductId)
                command.CommandText = strQuery
                rowF = command.ExecuteReader()
                If rowF.HasRows Then

                    While rowF.Read
                        ComboQuantityValue = rowF.GetInt32(0)
                        ComboRecipeValue = rowF.GetInt32(1)
                    End While
                    rowF.Close()
                    command.Parameters.Clear()
                    strQuery = " UPDATE tblRecipes "
                    strQuery += " SET Pack = @Quantity "
                    strQuery += " WHERE RecipeId = @RecipeId "
                    command.Parameters.AddWithValue("@Quantity", ComboQuantityValue)
                    command.Parameters.AddWithValue("@RecipeId", ComboRecipeValue)
                    command.CommandText = strQuery
                    command.ExecuteNonQuery()
                End If
            End If
        Catch ex As Exception
            ' Before rethrowing, the reader is closed and the shared command's parameters are
            ' cleared.
            PullDate = String.Empty
            If rowF IsNot Nothing Then rowF.Close()
            command.Parameters.Clear()
            Throw
        End Try

        ' This step runs only when the caller passes 'ChangeDifferentRecipe', the line had a pull
        ' date, and the instance has UPC-label properties. The write goes through a separate
        ' connection.
        If FunctionName = "ChangeDifferentRecipe" Then
            If Not String.IsNullOrEmpty(PullDate) Then
                Dim hasTypeUPC As DataTable = HasHargoodTypeUpcLabel(ProductId)
                If hasTypeUPC.Rows.Count > 0 Then

                    UpdateRecipeUPCLabelsPropertyValue(ProductId, "PullDate", PullDate)

                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Moves a line to another parent product, or gives it a fresh instance of the same one, in a
    ''' single transaction. Returns a status message, or 'Error: ' with the exception text after
    ''' rolling back. It gets a product instance and clears the box-level label columns. It then
    ''' either substitutes the line (same box code) or changes its box size, and updates the recipe
    ''' fields and vendor code. When the parent equals OldRecipeId, it carries the old pull dates
    ''' over.
    ''' </summary>
    Public Function ChangeDifferentRecipe(ByVal ChangedBy As String, ByVal ParentProductId As String, ByVal OldRecipeId As Integer, ByVal LineId As String, ByVal IsChangedProduct As Boolean, ByVal _BoxCode As String) As String

        Dim itemChanged As Boolean = False

        Dim ConnectionStringSales As SqlConnection = New SqlConnection(ConnectionString)

        Dim MgrSales As New DBManagerSales(ConnectionString)
        Dim cmd As New SqlCommand
        Dim transac As SqlTransaction
        Dim AffectedRows As Integer
        Dim pullDateValue As String
        Dim pullDateBoxValue As String
        Dim pullDateKey As Integer

        Dim ProductName As String
        Dim strQuery As String

        Dim line As DataRow
        Dim Countries() = New String() {}
        Dim Pack As String

        Dim OrderId As Integer
        Dim _OriginalRecipeId As Integer
        Dim VendorCode As String

        Dim BoxCode As String

        Dim ProductOriginalInstanceId As New Integer


        Dim ListOfValuesToChange As New List(Of String)

        Dim productbox As Product
        Dim ProductInstance As String
        Dim activeProductInstanceId As ActiveProductModel
        Dim ActiveInstance As String
        Dim AlreadyciycleDone As Integer
        Dim recipeInstanceDefaultId As String
        Try
            ConnectionStringSales.Open()
            transac = ConnectionStringSales.BeginTransaction()
            cmd.Connection = ConnectionStringSales
            cmd.CommandType = CommandType.Text
            cmd.Transaction = transac
            ' The round trip through CInt rejects a non-numeric LineId before any SQL is built,
            ' since the text is concatenated into every query that follows.
            LineId = CInt(LineId).ToString
            Dim mgr = New JalriNo.Products.DataAccess.DBManagerProducts(ConnectionString)
            Dim newParentProductInstances As New List(Of Product)

            Dim ParentProductInstances As New List(Of Integer)
            Dim ProductInstanceId As Integer
            Const Function_Name = "ChangeDifferentRecipe"

            ParentProductInstances.Add(CInt(ParentProductId))

            ListOfValuesToChange = New List(Of String)


            If Not String.IsNullOrEmpty(_BoxCode) Then
                BoxCode = _BoxCode

                Dim BoxCodes As New List(Of Dynamic.ExpandoObject)
                Dim e As Object = New Dynamic.ExpandoObject
                e.ProductId = ParentProductInstances(0)
                e.BoxCode = _BoxCode
                BoxCodes.Add(e)
                ' When the product stays the same, the current instance's pull dates are collected
                ' so that the new instance is requested with them. For example, members with
                ' values 'P1¦' and 'P2' give the list 'P1', 'P2', each paired with its combo
                ' sequence number.
                If Int32.Parse(ParentProductId.ToString) = Int32.Parse(OldRecipeId.ToString) Then
                    Dim ListOfValues As New List(Of Integer)

                    strQuery = ""
                    strQuery = " SELECT RecipeId FROM tblOrderLines "
                    strQuery = strQuery & " WHERE LineId = " & LineId.ToString
                    cmd.CommandText = strQuery
                    Dim _recipeId As Integer = Int32.Parse(cmd.ExecuteScalar.ToString())

                    AlreadyciycleDone = _recipeId
                    ' The line's current RecipeId is the instance whose label values are read.
                    ' AlreadyciycleDone keeps it for the copy step at the end.
                    Dim hardtype As DataTable = GetHardgoodsTypeUpcLabel(_recipeId)
                    Dim haspropiertyvalues As Integer
                    If hardtype.Rows.Count > 0 Then
                        Dim PropertyId As Integer
                        For Each row As DataRow In hardtype.Rows
                            haspropiertyvalues = Convert.ToInt32(row("HardgoodRecipePropertyValueId"))
                            ' Only rows named PullDate set pullDateValue and are added to the
                            ' two lists, so after the loop it holds the last pull date read.
                            If row("Name") = "PullDate" Then
                                pullDateValue = row("Value").ToString.Trim
                                pullDateValue = pullDateValue.Replace("¦", String.Empty)

                                ListOfValuesToChange.Add(pullDateValue)
                                ListOfValues.Add(Int32.Parse(row("ComboSequenceNumber").ToString))
                            End If
                        Next
                    End If

                    ' pullDateValue stays Nothing when no PullDate property is found, and VB
                    ' evaluates Nothing <> '' as False, so the plain box-size request is used.
                    If pullDateValue <> "" Then
                        newParentProductInstances = mgr.GetProductInstancesWithBoxSizeAndAllProperties(BoxCodes, ChangedBy, "PullDate", pullDateValue, ListOfValuesToChange, ListOfValues)
                    Else
                        newParentProductInstances = mgr.GetProductInstancesWithBoxSize(BoxCodes, ChangedBy)
                    End If

                Else

                    newParentProductInstances = mgr.GetProductInstancesWithBoxSize(BoxCodes, ChangedBy)
                End If

            Else
                ' Same pull-date collection as above, for the path with no box code.
                If Int32.Parse(ParentProductId.ToString) = Int32.Parse(OldRecipeId.ToString) Then
                    Dim ListOfValues As New List(Of Integer)

                    strQuery = ""
                    strQuery = " SELECT RecipeId FROM tblOrderLines "
                    strQuery = strQuery & " WHERE LineId = " & LineId.ToString
                    cmd.CommandText = strQuery
                    Dim _recipeId As Integer = Int32.Parse(cmd.ExecuteScalar.ToString())

                    AlreadyciycleDone = _recipeId
                    Dim hardtype As DataTable = GetHardgoodsTypeUpcLabel(_recipeId)
                    Dim haspropiertyvalues As Integer
                    If hardtype.Rows.Count > 0 Then
                        Dim PropertyId As Integer
                        For Each row As DataRow In hardtype.Rows
                            haspropiertyvalues = Convert.ToInt32(row("HardgoodRecipePropertyValueId"))
                            If row("Name") = "PullDate" Then
                                pullDateValue = row("Value").ToString.Trim
                                pullDateValue = pullDateValue.Replace("¦", String.Empty)

                                ListOfValuesToChange.Add(pullDateValue)
                                ListOfValues.Add(Int32.Parse(row("ComboSequenceNumber").ToString))
                            End If
                        Next
                    End If

                    If pullDateValue <> "" Then
                        newParentProductInstances = mgr.GetProductInstancesWithAllProperties(ParentProductInstances, ChangedBy, "PullDate", pullDateValue, ListOfValuesToChange, ListOfValues)
                    Else
                        newParentProductInstances = mgr.GetProductInstances(ParentProductInstances, ChangedBy)
                    End If

                Else

                    newParentProductInstances = mgr.GetProductInstances(ParentProductInstances, ChangedBy)
                End If
            End If


            ' Index 0 throws when the manager returns no instance, and the Catch turns that into
            ' the 'Error: ' message.
            ProductInstanceId = newParentProductInstances(0).Id

            productbox = newParentProductInstances(0)
            productbox.ModifiedBy = ChangedBy


            ProductOriginalInstanceId = ProductInstanceId
            ProductInstance = pullDateValue

            ' The box-level label columns are cleared first. CopyPullDateProperty refills
            ' PullDateBox later when the product does not change.
            strQuery = " UPDATE  tblOrderLines "
            strQuery += " SET UPCBox = NULL,"
            strQuery += " PullDateBox = NULL, "
            strQuery += " RetailPriceBox = NULL"
            strQuery += " WHERE LineId = " & LineId.ToString

            cmd.CommandText = strQuery
            cmd.ExecuteNonQuery()


            strQuery = ""
            strQuery = " Select OrderId FROM tblOrderLines "
            strQuery = strQuery & " WHERE LineId = " & LineId.ToString
            cmd.CommandText = strQuery
            OrderId = CType(cmd.ExecuteScalar(), Integer)


            ' BoxCode starts as the parent combo's box code. boxcodeBoxSize keeps that value even
            ' when _BoxCode later replaces BoxCode for the comparison below.
            strQuery = " SELECT BoxCode FROM tblCombos WHERE comboId = " & ParentProductId
            cmd.CommandText = strQuery
            BoxCode = CStr(cmd.ExecuteScalar)
            Dim boxcodeBoxSize As String = BoxCode

            strQuery = " SELECT BoxCode FROM TblOrderLines WHERE LineId = " & LineId
            cmd.CommandText = strQuery
            Dim OldBoxCode As String = CStr(cmd.ExecuteScalar)


            activeProductInstanceId = mgr.GetActiveProductModel()
            If Not String.IsNullOrEmpty(_BoxCode) Then
                BoxCode = _BoxCode
            End If
            ' With the same box code as the line, only the recipe fields and the line substitution
            ' are applied. Otherwise the box size changes first, using the instance id under the
            ' main product model and the old recipe under any other, and then the recipe fields
            ' are updated.
            If BoxCode.Trim = OldBoxCode.Trim Then
                ActiveInstance = "All lines were updated with the new product. No box changes made."
                ApplyGeneralChangeds(CInt(LineId), ParentProductId, OldRecipeId, cmd, ChangedBy, ProductInstanceId)
                productbox = MgrSales.SubstituteSaleOrderLine(productbox, LineId, "", cmd)

            Else
                ActiveInstance = "All lines were updated with the new product. Some box changes were made. "
                If activeProductInstanceId = Enums.ActiveProductModel.MainModel Then
                    MgrSales.ChangeBoxSizeOfProduct(ParentProductId, ProductInstanceId, LineId, boxcodeBoxSize.Trim, "", ChangedBy, cmd)
                Else
                    MgrSales.ChangeBoxSizeOfProduct(ParentProductId, OldRecipeId, LineId, boxcodeBoxSize.Trim, "", ChangedBy, cmd)
                End If

                ApplyGeneralChangeds(CInt(LineId), ParentProductId, OldRecipeId, cmd, ChangedBy, ProductInstanceId)
            End If



            ' The line's VendorCode is refreshed from the parent's IntegrationCode.
            strQuery = " Select IntegrationCode FROM tblCombos "
            strQuery = strQuery & " WHERE ComboId = " & ParentProductId.ToString
            cmd.CommandText = strQuery
            VendorCode = cmd.ExecuteScalar().ToString()


            strQuery = " UPDATE tblOrderLines SET VendorCode = " & DataManagerCommon.FormatSQLString(VendorCode)
            strQuery = strQuery & " WHERE LineId = " & LineId.ToString

            cmd.CommandText = strQuery
            cmd.ExecuteNonQuery()

            ' Pull dates are copied only when the product stays the same, first into the line's
            ' PullDate column and then into PullDateBox.
            If Int32.Parse(ParentProductId.ToString) = Int32.Parse(OldRecipeId.ToString) Then
                CopyPullDateProperty(ProductOriginalInstanceId, ProductInstance, "PullDate", CInt(LineId), cmd, AlreadyciycleDone, ListOfValuesToChange)
                CopyPullDateProperty(ProductOriginalInstanceId, ProductInstance, "PullDateBox", CInt(LineId), cmd, AlreadyciycleDone, ListOfValuesToChange)

            End If

            transac.Commit()

        Catch ex As Exception
            If transac IsNot Nothing Then transac.Rollback()
            ActiveInstance = "Error: " & ex.Message
        Finally
            ConnectionStringSales.Close()
            If transac IsNot Nothing Then transac.Dispose()
            cmd.Dispose()
            ConnectionStringSales.Dispose()
        End Try

        Return ActiveInstance
    End Function
    ''' <summary>
    ''' Writes a pull-date field onto a line after it moves to a new instance. The line column gets
    ''' either the new instance's label values or a single box value. The collected old values are
    ''' then written position by position onto the per-product rows listed under the old instance.
    ''' It does nothing when the product has no UPC-label member, and it returns Nothing on every
    ''' path.
    ''' </summary>
    Protected Function CopyPullDateProperty(ByVal ProductId As Integer, ByVal FieldValue As String, ByVal FieldName As String, ByVal LineId As Integer, ByRef Command As SqlCommand, ByVal OldProductLineId As Integer, ByVal ListOfValuesToChange As List(Of String)) As Object

        Dim RecipeWithOldName As Integer

        Dim result As Object
        Dim strQuery As String
        Dim productHasTypeUPC = HasHargoodTypeUpcLabel(ProductId)
        Dim currentHargoods = productHasTypeUPC _
                                                        .AsEnumerable _
                                                        .Where(Function(x) x.Field(Of String)("Name").Trim.ToUpper = FieldName.Trim.ToUpper).ToList


        Dim nameLabes As List(Of String) = currentHargoods _
                                        .Select(Function(x) x.Field(Of String)("Value")) _
                                        .ToList

        Dim NewFieldValue As String

        Dim total As New DataTable
        total = CountHargoodTypeUpcLabel(ProductId)
        Dim cantityUpcLabels As Integer = 0
        If total.Rows.Count > 0 Then
            cantityUpcLabels = Integer.Parse(total.Rows(0).Item("Number"))
        End If

        ' For PullDate, the line gets the new instance's values joined by '¦'; for example, 'A'
        ' and 'B' give 'A¦B'.
        NewFieldValue = String.Join("¦", nameLabes)
        If cantityUpcLabels > 0 Then
            If FieldName.Trim = "UPCName" Or FieldName.Trim = "UPCBox" Or FieldName.Trim = "PullDateBox" Or FieldName.Trim = "RetailPriceBox" Then
                NewFieldValue = FieldValue
            End If
            ' PullDateBox gets a value only when all collected pull dates agree. 'A', 'A' gives
            ' 'A', while 'A', 'B' or an empty list sets the column to NULL.
            If FieldName.Trim = "PullDateBox" Then
                If ListOfValuesToChange.Count = 1 Then
                    NewFieldValue = ListOfValuesToChange.Item(0).Trim()
                Else

                    Dim tempList As New List(Of String)
                    tempList.AddRange(ListOfValuesToChange.Distinct())

                    If tempList.Count = 1 Then
                        NewFieldValue = ListOfValuesToChange.Item(0).Trim()
                    Else
                        NewFieldValue = ""
                    End If
                End If
                If NewFieldValue = "" Then
                    strQuery = " UPDATE tblOrderLines SET "
                    strQuery = strQuery & " PullDateBox = NULL"
                    strQuery = strQuery & " WHERE LineId = " & LineId.ToString
                    Command.CommandText = strQuery
                    Command.ExecuteNonQuery()
                Else
                    strQuery = " UPDATE tblOrderLines SET "
                    strQuery = strQuery & FieldName & " = " & DataManagerGeneral.FormatSQLFieldValue(NewFieldValue)
                    strQuery = strQuery & " WHERE LineId = " & LineId.ToString
                    Command.CommandText = strQuery
                    Command.ExecuteNonQuery()
                End If

            Else
                strQuery = " UPDATE tblOrderLines SET "
                strQuery = strQuery & FieldName & " = " & DataManagerGeneral.FormatSQLFieldValue(NewFieldValue)
                strQuery = strQuery & " WHERE LineId = " & LineId.ToString
                Command.CommandText = strQuery
                Command.ExecuteNonQuery()
            End If


            Dim orderLineProducts As New DataTable
            ' Rows are listed under the old instance (the line's previous RecipeId). The property
            ' check and the update use the new ProductId with the same SequenceNumber.
            orderLineProducts = GetOrderLinesProducts(OldProductLineId, Command)
            Dim firsIteration As Integer = 0
            ' Values are matched by position: the n-th row takes the n-th collected pull date, or
            ' '' when the list is shorter.
            For Each row As DataRow In orderLineProducts.Rows
                Dim labelHasProperty = False
                Dim propertyName As String
                Dim SequenceNumber = Integer.Parse(row("SequenceNumber").ToString)
                Dim newValue As String
                Try
                    newValue = ListOfValuesToChange.Item(firsIteration)
                Catch ex As Exception
                    newValue = ""
                End Try

                labelHasProperty = GetUPCLabelPropertyBySequenceNumber(ProductId, FieldName, "", SequenceNumber)
                If labelHasProperty Then
                    If FieldName = "Name" Then
                        propertyName = "UpcName"
                    Else
                        If FieldName.ToUpper = "UPC" Then
                            propertyName = "UpcNumber"
                        Else
                            propertyName = FieldName
                        End If
                    End If


                    strQuery = " UPDATE tblorderlinesproducts Set "
                    strQuery = strQuery & propertyName & " = " & DataManagerGeneral.FormatSQLFieldValue(newValue)
                    strQuery = strQuery & " WHERE LineId = " & LineId.ToString & " AND ComboId = " & ProductId.ToString & " AND SequenceNumber = " & SequenceNumber.ToString
                    Command.CommandText = strQuery
                    Command.ExecuteNonQuery()
                    strQuery = ""
                End If
                firsIteration = firsIteration + 1
            Next
        End If

        Return result
    End Function
    ''' <summary>
    ''' Calls the GetAllowUPCEditionByOrder database function for the order, and the scalar result
    ''' is converted to Boolean on return.
    ''' </summary>
    Public Function GetAllowUPCEditionByOrder(ByVal OrderId As Integer) As Boolean
        Return GetScalar(String.Format("SELECT [dbo].[GetAllowUPCEditionByOrder]({0})", OrderId.ToString))
    End Function

End Class
