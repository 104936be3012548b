Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports GalviNor.Core.Text
Imports JalriNo.DataAccess
Imports JalriNo.BusinessEntities
Imports JalriNo.Flowers.BusinessEntities
Imports JalriNo.Enums
Imports JalriNo.Tools
Imports JalriNo.Hardgoods.BusinessEntities
Imports System.Collections.Generic
Imports JalriNo.Hardgoods.DataAccess
Imports GalviNor.Core
Imports JalriNo.Inventory.BusinessEntities

Partial Public Class DataManagerProcurement
    Inherits DataManagerCommon

#Region "Reportes"

    'PRESENTACIÓN rpFlowerInventory(s). para GetFlowersInventory(CustomerFilter)
    Public Function GetFlowersInventory(ByVal CustomerIds As String, ByVal CustomerGroupIds As String, ByVal SelectedCustomerFilter As CustomerFilter, ByVal SelectedPOAnalysisMethod As Integer, ByVal FlowerGroupingFields As List(Of String), ByVal InventoryStatus As InventoryStatus) As DataTable
        ' Builds one aggregate query over qryFlowersInventory and returns the result. Each
        ' grouping field is used twice, once as an id column and once as a derived name column. A
        ' customer or customer-group predicate is added, and stems are summed per group.
        ' StemsFromBalance always comes back as 0, so the table already has that column for the
        ' caller to fill.
        Dim Sentence As String
        Dim SelectFields As String
        Dim GroupFields As String
        Dim FilterByGroupNulls As Boolean = False
        Dim FilterPredicate As String = ""
        Dim SelectedPOCustomersAnalysisMethod As System.Enum


        ' Each field adds itself to SelectFields and a derived name to GroupFields. "TypeId"
        ' becomes "Flower" and every "Id" is removed, so "FlowerTypeId" becomes "Flower" and
        ' "ColorId" becomes "Color". SelectFields keeps its trailing comma so GroupFields can
        ' follow it directly.
        SelectFields = "" : GroupFields = ""
        For Each Field In FlowerGroupingFields
            SelectFields &= Field & ","
            GroupFields &= Field.Replace("TypeId", "Flower").Replace("Id", "") & ","
        Next
        ' Only GroupFields loses its last comma. The query needs at least one grouping field,
        ' because SELECT, GROUP BY and ORDER BY take their columns only from these strings.
        If GroupFields.Length > 0 Then
            GroupFields = GroupFields.Substring(0, GroupFields.Length - 1)
        End If


        ' The same integer is read against a different enum depending on the filter, so a given
        ' number can mean different methods for single customers and for customer groups. A number
        ' that is not defined in the enum parses to itself. Its ToString then matches no Case
        ' below, and no customer predicate is added.
        If SelectedCustomerFilter = CustomerFilter.SingleCustomer Then
            SelectedPOCustomersAnalysisMethod = DirectCast([Enum].Parse(GetType(POSingleCustomerAnalysisMethod), SelectedPOAnalysisMethod), POSingleCustomerAnalysisMethod)
        Else
            SelectedPOCustomersAnalysisMethod = DirectCast([Enum].Parse(GetType(POCustomerGroupAnalysisMethod), SelectedPOAnalysisMethod), POCustomerGroupAnalysisMethod)
        End If

        If SelectedCustomerFilter = Enums.CustomerFilter.SingleCustomer Then
            ' The variable is typed System.Enum, so each Case compares enum names as strings
            ' rather than values.
            Select Case SelectedPOCustomersAnalysisMethod.ToString()
                Case POSingleCustomerAnalysisMethod.IncludeEqual.ToString()
                    ' A CustomerIds value of "-1" means all customers. Under IncludeEqual it adds
                    ' nothing, so every customer, including rows with no customer, is returned.
                    If CustomerIds <> "-1" Then
                        FilterPredicate &= " AND CustomerId IN(" & CustomerIds & ") "
                    End If
                ' CustomerIds "5,7" gives " AND ( CustomerId IN(5,7) OR  CustomerId IS NULL )".
                ' With "-1" the result shrinks to " AND ( CustomerId IS NULL )", which keeps only
                ' rows with no customer.
                Case POSingleCustomerAnalysisMethod.IncludeEqualAndNull.ToString()
                    FilterPredicate &= " AND ("
                    If CustomerIds <> "-1" Then
                        FilterPredicate &= " CustomerId IN(" & CustomerIds & ") OR "
                    End If
                    FilterPredicate &= " CustomerId IS NULL )"
            End Select
        Else
            Select Case SelectedPOCustomersAnalysisMethod.ToString()
                Case POCustomerGroupAnalysisMethod.IncludeEqual.ToString()
                    If CustomerGroupIds <> "-1" Then
                        ' CustomerGroupIds may carry a literal NULL token to ask for ungrouped
                        ' rows. Here the token stays inside the IN list, where it matches nothing,
                        ' and an explicit IS NULL test is added in parentheses. For example,
                        ' "3,NULL" gives " AND (CustomerGroupId IN(3,NULL)  OR CustomerGroupId IS
                        ' NULL )".
                        If CustomerGroupIds.IndexOf("NULL") <> -1 Then
                            FilterByGroupNulls = True
                        End If
                        FilterPredicate &= " AND "
                        If FilterByGroupNulls Then
                            FilterPredicate &= "("
                        End If
                        FilterPredicate &= "CustomerGroupId IN(" & CustomerGroupIds & ") "
                        If FilterByGroupNulls Then
                            FilterPredicate &= " OR CustomerGroupId IS NULL )"
                        End If
                    End If
                ' IncludeByCustomerMembers always adds the IS NULL test, so rows with no group are
                ' kept even when the NULL token was not passed.
                Case POCustomerGroupAnalysisMethod.IncludeByCustomerMembers.ToString()
                    If CustomerGroupIds <> "-1" Then
                        If CustomerGroupIds.IndexOf("NULL") <> -1 Then
                            ' The replacements run in this order so the token is removed in any
                            ' position without leaving a stray comma: "NULL,3" becomes "3",
                            ' "3,NULL" becomes "3", and "NULL" becomes "".
                            CustomerGroupIds = CustomerGroupIds.Replace("NULL,", "").Replace(",NULL", "").Replace("NULL", "")
                        End If
                        FilterPredicate &= " AND ("
                        ' When only the NULL token was passed, the string is now empty and the
                        ' predicate reduces to " AND ( CustomerGroupId IS NULL )".
                        If CustomerGroupIds <> "" Then
                            FilterPredicate &= "CustomerGroupId IN(" & CustomerGroupIds & ") OR "
                        End If
                        FilterPredicate &= " CustomerGroupId IS NULL )"
                    End If
            End Select
        End If

        ' Fields and names join into one column list. For example, ["FlowerTypeId","ColorId"]
        ' gives "FlowerTypeId,ColorId,Flower,Color".
        Sentence = " SELECT " & SelectFields & GroupFields
        Sentence &= " ,SUM(Pack * Stems) AS Stems, 0 AS StemsFromBalance "
        Sentence &= " FROM qryFlowersInventory"
        Sentence &= " WHERE InPhysicalInventory = 1 "
        ' An InventoryStatus cast to -1 means any status, so no StatusId test is added.
        If CInt(InventoryStatus) <> -1 Then
            Sentence &= " AND StatusId = " & CInt(InventoryStatus).ToString()
        End If
        ' A non-empty FilterPredicate always starts with AND, so it can only follow an existing
        ' WHERE condition such as the InPhysicalInventory test.
        Sentence &= FilterPredicate
        Sentence &= " GROUP BY  " & SelectFields & GroupFields

        ' Rows are sorted only by the derived name columns, ascending, in the order the fields
        ' were given.
        Sentence &= " ORDER BY " & GroupFields & " ASC "
        GetFlowersInventory = GetDataTable(Sentence, 3600)
    End Function

    ''' <summary>
    ''' This overload builds the same field lists and customer predicate as the first one, but takes
    ''' its parameters in a different order. It keeps only the flower combinations listed in
    ''' dtFlowers and splits stems by age in days instead of sorting them. It applies no inventory
    ''' status filter.
    ''' </summary>
    Public Function GetFlowersInventory(ByVal FlowerGroupingFields As List(Of String), ByVal CustomerIds As String, ByVal CustomerGroupIds As String, ByVal SelectedCustomerFilter As CustomerFilter, ByVal SelectedPOAnalysisMethod As Integer, ByVal dtFlowers As DataTable) As DataTable
        Dim Sentence As String
        Dim SelectFields As String
        Dim GroupFields As String
        Dim FilterPredicate As String = ""
        Dim SelectedPOCustomersAnalysisMethod As System.Enum
        Dim FilterByGroupNulls As Boolean = False

        SelectFields = "" : GroupFields = ""
        For Each Field In FlowerGroupingFields
            SelectFields &= Field & ","
            GroupFields &= Field.Replace("TypeId", "Flower").Replace("Id", "") & ","
        Next
        If GroupFields.Length > 0 Then
            GroupFields = GroupFields.Substring(0, GroupFields.Length - 1)
        End If

        If SelectedCustomerFilter = CustomerFilter.SingleCustomer Then
            SelectedPOCustomersAnalysisMethod = DirectCast([Enum].Parse(GetType(POSingleCustomerAnalysisMethod), SelectedPOAnalysisMethod), POSingleCustomerAnalysisMethod)
        Else
            SelectedPOCustomersAnalysisMethod = DirectCast([Enum].Parse(GetType(POCustomerGroupAnalysisMethod), SelectedPOAnalysisMethod), POCustomerGroupAnalysisMethod)
        End If

        If SelectedCustomerFilter = Enums.CustomerFilter.SingleCustomer Then
            Select Case SelectedPOCustomersAnalysisMethod.ToString()
                Case POSingleCustomerAnalysisMethod.IncludeEqual.ToString()
                    If CustomerIds <> "-1" Then
                        FilterPredicate &= " AND CustomerId IN(" & CustomerIds & ") "
                    End If
                Case POSingleCustomerAnalysisMethod.IncludeEqualAndNull.ToString()
                    FilterPredicate &= " AND ("
                    If CustomerIds <> "-1" Then
                        FilterPredicate &= " CustomerId IN(" & CustomerIds & ") OR "
                    End If
                    FilterPredicate &= " CustomerId IS NULL )"
            End Select
        Else
            Select Case SelectedPOCustomersAnalysisMethod.ToString()
                Case POCustomerGroupAnalysisMethod.IncludeEqual.ToString()
                    If CustomerGroupIds <> "-1" Then
                        If CustomerGroupIds.IndexOf("NULL") <> -1 Then
                            FilterByGroupNulls = True
                        End If
                        FilterPredicate &= " AND "
                        If FilterByGroupNulls Then
                            FilterPredicate &= "("
                        End If
                        FilterPredicate &= "CustomerGroupId IN(" & CustomerGroupIds & ") "
                        If FilterByGroupNulls Then
                            FilterPredicate &= " OR CustomerGroupId IS NULL )"
                        End If
                    End If
                Case POCustomerGroupAnalysisMethod.IncludeByCustomerMembers.ToString()
                    If CustomerGroupIds <> "-1" Then
                        If CustomerGroupIds.IndexOf("NULL") <> -1 Then
                            CustomerGroupIds = CustomerGroupIds.Replace("NULL,", "").Replace(",NULL", "").Replace("NULL", "")
                        End If
                        FilterPredicate &= " AND ("
                        If CustomerGroupIds <> "" Then
                            FilterPredicate &= "CustomerGroupId IN(" & CustomerGroupIds & ") OR "
                        End If
                        FilterPredicate &= " CustomerGroupId IS NULL )"
                    End If
            End Select
        End If

        ' Each dtFlowers row becomes a parenthesised AND of field = value, and the rows are joined
        ' with OR. With fields FlowerTypeId,ColorId and rows (4,9),(4,11), the result is
        ' "(FlowerTypeId = 4 AND ColorId = 9 ) OR(FlowerTypeId = 4 AND ColorId = 11 )". Values are
        ' written unquoted, so dtFlowers needs a numeric column for every grouping field.
        Dim flowerFilter As String = ""
        For Each row As DataRow In dtFlowers.Rows
            flowerFilter &= "("
            For Each Field In FlowerGroupingFields
                flowerFilter &= Field & " = " & row.Item(Field).ToString() & " AND "
            Next
            ' This drops the final "AND " (four characters) and keeps the space before it. It
            ' relies on at least one grouping field having been appended for the row.
            flowerFilter = flowerFilter.Substring(0, flowerFilter.Length - 4)
            flowerFilter &= ") OR"
        Next

        ' Removing three characters strips the last " OR". An empty dtFlowers gives "1 = 0", so
        ' the query returns no rows instead of the whole inventory.
        If flowerFilter.Length > 0 Then
            flowerFilter = flowerFilter.Substring(0, flowerFilter.Length - 3)
        Else
            flowerFilter = "1 = 0"
        End If

        Sentence = " SELECT " & SelectFields & GroupFields
        ' Age is the number of days from DateCreated to the server's current date, so the same
        ' stock moves to an older age bucket each day.
        Sentence &= " ,DATEDIFF(Day, DateCreated, GETDATE()) AS Age, SUM(Pack * Stems) AS Stems "
        Sentence &= " FROM qryFlowersInventory"
        Sentence &= " WHERE InPhysicalInventory = 1 "
        Sentence &= " AND (" & flowerFilter & ") "
        Sentence &= FilterPredicate
        ' The DATEDIFF expression is repeated because SQL Server cannot group by the Age alias.
        ' Each age therefore forms its own row per flower combination. No ORDER BY is applied.
        Sentence &= " GROUP BY DATEDIFF(Day, DateCreated, GETDATE()), " & SelectFields & GroupFields
        GetFlowersInventory = GetDataTable(Sentence, 3600)
    End Function

    ''' <summary>
    ''' Uses the same field and customer-filter logic as the inventory queries, but reads
    ''' qryFlowersInTransit and tests GroupId instead of CustomerGroupId. It sums the stems still to
    ''' arrive for each due date and flower combination.
    ''' </summary>
    Public Function GetFlowersInTransit(ByVal DueDateFrom As String, ByVal DueDateTo As String, ByVal CustomerIds As String, ByVal CustomerGroupIds As String, ByVal SelectedCustomerFilter As CustomerFilter, ByVal SelectedPOAnalysisMethod As Integer, ByVal FlowerGroupingFields As List(Of String), ByVal IsRequest As Boolean?) As DataTable
        Dim Sentence As String
        Dim SelectFields As String
        Dim GroupFields As String
        Dim FilterByGroupNulls As Boolean = False
        Dim FilterPredicate As String = ""
        Dim SelectedPOCustomersAnalysisMethod As System.Enum

        SelectFields = "" : GroupFields = ""
        For Each Field In FlowerGroupingFields
            SelectFields &= Field & ","
            GroupFields &= Field.Replace("TypeId", "Flower").Replace("Id", "") & ","
        Next
        If GroupFields.Length > 0 Then
            GroupFields = GroupFields.Substring(0, GroupFields.Length - 1)
        End If


        If SelectedCustomerFilter = CustomerFilter.SingleCustomer Then
            SelectedPOCustomersAnalysisMethod = DirectCast([Enum].Parse(GetType(POSingleCustomerAnalysisMethod), SelectedPOAnalysisMethod), POSingleCustomerAnalysisMethod)
        Else
            SelectedPOCustomersAnalysisMethod = DirectCast([Enum].Parse(GetType(POCustomerGroupAnalysisMethod), SelectedPOAnalysisMethod), POCustomerGroupAnalysisMethod)
        End If

        If SelectedCustomerFilter = Enums.CustomerFilter.SingleCustomer Then
            Select Case SelectedPOCustomersAnalysisMethod.ToString()
                Case POSingleCustomerAnalysisMethod.IncludeEqual.ToString()
                    If CustomerIds <> "-1" Then
                        FilterPredicate &= " AND CustomerId IN(" & CustomerIds & ") "
                    End If
                Case POSingleCustomerAnalysisMethod.IncludeEqualAndNull.ToString()
                    FilterPredicate &= " AND ("
                    If CustomerIds <> "-1" Then
                        FilterPredicate &= " CustomerId IN(" & CustomerIds & ") OR "
                    End If
                    FilterPredicate &= " CustomerId IS NULL )"
            End Select
        Else
            Select Case SelectedPOCustomersAnalysisMethod.ToString()
                Case POCustomerGroupAnalysisMethod.IncludeEqual.ToString()
                    If CustomerGroupIds <> "-1" Then
                        If CustomerGroupIds.IndexOf("NULL") <> -1 Then
                            FilterByGroupNulls = True
                        End If
                        FilterPredicate &= " AND "
                        If FilterByGroupNulls Then
                            FilterPredicate &= "("
                        End If
                        ' The NULL-token handling matches the inventory query. Only the column
                        ' name differs, because this view exposes the group as GroupId.
                        FilterPredicate &= "GroupId IN(" & CustomerGroupIds & ") "
                        If FilterByGroupNulls Then
                            FilterPredicate &= " OR GroupId IS NULL )"
                        End If
                    End If
                Case POCustomerGroupAnalysisMethod.IncludeByCustomerMembers.ToString()
                    If CustomerGroupIds <> "-1" Then
                        If CustomerGroupIds.IndexOf("NULL") <> -1 Then
                            CustomerGroupIds = CustomerGroupIds.Replace("NULL,", "").Replace(",NULL", "").Replace("NULL", "")
                        End If
                        FilterPredicate &= " AND ("
                        If CustomerGroupIds <> "" Then
                            FilterPredicate &= "GroupId IN(" & CustomerGroupIds & ") OR "
                        End If
                        FilterPredicate &= " GroupId IS NULL )"
                    End If
            End Select
        End If

        ' DueDate is both selected and grouped, so each date yields a separate row per flower
        ' combination.
        Sentence = " SELECT DueDate, " & SelectFields & GroupFields
        ' Stems in transit count only boxes not yet received. For example, 10 boxes with 4
        ' received, a pack of 12 and 10 stems per bunch give (10-4)*12*10 = 720.
        Sentence &= ", SUM((Boxes - BoxesReceived) * Pack * Stems) AS StemsInTransit "
        Sentence &= " FROM qryFlowersInTransit "
        ' Time suffixes are appended to the dates, so DueDateFrom and DueDateTo must be date-only
        ' text the server can read. The range then covers whole days from 00:00 to 23:59.
        Sentence &= " WHERE DueDate >='" & DueDateFrom & " 00:00' AND "
        Sentence &= " DueDate <= '" & DueDateTo & " 23:59' "
        ' When IsRequest is Nothing, both request and non-request rows are returned. Otherwise the
        ' flag is written as 1 or 0.
        If IsRequest.HasValue Then Sentence &= " AND IsRequest = " & IIf(IsRequest, "1", "0")
        Sentence &= FilterPredicate
        Sentence &= " GROUP BY DueDate, " & SelectFields & GroupFields
        ' Groups whose remaining stems sum to zero or less are dropped, so fully received
        ' combinations do not appear.
        Sentence &= " HAVING (SUM((Boxes - BoxesReceived) * Pack * Stems) > 0) "
        Sentence &= " ORDER BY " & GroupFields & " ASC"
        GetFlowersInTransit = GetDataTable(Sentence, 3600)
    End Function

    ''' <summary>
    ''' Returns each customer once who bought any of the given recipes in the date range. DateColumn
    ''' is inserted verbatim as a column name, so it chooses which date column of
    ''' qrySingleProductSoldStems the range applies to.
    ''' </summary>
    Public Function GetOrderCustomers(ByVal DateColumn As String, ByVal DateFrom As String, ByVal DateTo As String, ByVal RecipeIds As List(Of Integer)) As DataTable
        Dim Sentence As String
        Dim SelectedRecipes As String = ""

        For Each item As Integer In RecipeIds
            SelectedRecipes &= item.ToString() & ","
        Next

        ' An empty RecipeIds list would leave "RecipeId IN()", which SQL Server rejects, so
        ' callers need at least one recipe.
        If SelectedRecipes.Length > 0 Then
            SelectedRecipes = SelectedRecipes.Substring(0, SelectedRecipes.Length - 1)
        End If

        Sentence = "SELECT DISTINCT CustomerId, Customer "
        Sentence &= " FROM qrySingleProductSoldStems "
        Sentence &= " WHERE " & DateColumn & " >='" & DateFrom & " 00:00' AND " & DateColumn & " <='" & DateTo & " 23:59' "
        Sentence &= " AND RecipeId IN(" & SelectedRecipes & ")"
        GetOrderCustomers = GetDataTable(Sentence, 3600)
    End Function

    Public Function GetSoldProductsSummary(ByVal SaleOrderTypes As String, ByVal ProductTypeIds As String, ByVal DueDateFrom As String, _
        ByVal DueDateTo As String, ByVal CutoffTime As String, ByVal ExpectedDataTableColumns As String, ByVal SortBy As String, ByVal SortMode As String) As DataTable
        ' Sends one batch that creates #tempCombos, fills it with outstanding bunches, reads
        ' caller-chosen columns from it and drops it. Because everything goes through a single
        ' GetDataTable call, the temp table is created, read and dropped on one connection.
        Dim Sql As String

        Sql = " CREATE TABLE #tempCombos(ProductId int, Name varchar(50), ComboRecipeId int, DueDate smalldatetime, OrderId int , CustomerId int, " & _
              " IsCombo bit, RecipeId int, Bunches int, TaskId int) "
        Sql &= " INSERT INTO #tempCombos(ProductId, Name, ComboRecipeId, DueDate, OrderId, CustomerId, IsCombo, RecipeId, Bunches, TaskId) "

        ' An order whose CutoffTime is later than the given CutoffTime is moved to the next day.
        ' For example, with CutoffTime '14:00', an order with cutoff 16:30 due on the 5th counts
        ' as due on the 6th.
        Sql &= " SELECT tblOrderLines.ProductId, tblRecipes.Name, ComboRecipeId = tblOrderLines.RecipeId, DueDate =  CASE WHEN CAST(tblOrders.CutoffTime AS smalldatetime)  > CAST('" & CutoffTime & "' AS smalldatetime) THEN DATEADD(Day, 1,tblOrders.DueDate) ELSE tblOrders.DueDate END,  "
        Sql &= " tblOrders.OrderId, tblOrders.CustomerId, IsCombo = 0, "
        ' Outstanding bunches equal bunches per box times boxes not yet assigned, with a NULL
        ' BoxesAssigned treated as 0. For example, 5 × (8 − 3) = 25.
        Sql &= " tblOrderLines.RecipeId, SUM(tblOrderLines.Bunches * (tblOrderLines.Boxes - ISNULL(tblOrderLines.BoxesAssigned, 0))) AS Bunches, "
        ' TaskId is NULL in both halves of the union. The column exists in #tempCombos only so it
        ' can be selected.
        Sql &= " NULL AS TaskId "
        Sql &= " FROM tblOrders INNER JOIN  tblOrderLines ON tblOrders.OrderId = tblOrderLines.OrderId "
        Sql &= " INNER JOIN tblRecipes ON tblRecipes.RecipeId = tblOrderLines.RecipeId "
        Sql &= " WHERE (tblOrders.DueDate >= '" & DueDateFrom & " 00:00' AND tblOrders.DueDate <= '" & DueDateTo & " 23:59') "
        ' "-1" means no sale-type filter. ProductTypeIds uses the same convention below.
        If SaleOrderTypes <> "-1" Then
            Sql &= " AND tblOrders.SaleTypeId IN(" & SaleOrderTypes & ") "
        End If
        If ProductTypeIds <> "-1" Then
            Sql &= " AND tblOrderLines.ProductId IN(" & ProductTypeIds & ") "
        End If
        ' The first half covers only non-combo lines that still have unassigned boxes.
        Sql &= " AND tblOrderLines.IsCombo = 0 AND (tblOrderLines.Boxes - ISNULL(tblOrderLines.BoxesAssigned, 0) ) > 0 "
        ' The CASE expression is repeated because its DueDate alias cannot be used in GROUP BY.
        Sql &= " GROUP BY tblOrderLines.ProductId, tblRecipes.Name, tblOrderLines.RecipeId, CASE WHEN CAST(tblOrders.CutoffTime AS smalldatetime)  > CAST('" & CutoffTime & "' AS smalldatetime) THEN DATEADD(Day, 1,tblOrders.DueDate) ELSE tblOrders.DueDate END, tblOrders.OrderId, tblOrders.CustomerId "

        ' UNION removes duplicate rows. IsCombo is 0 in one half and 1 in the other, so rows from
        ' the two halves never merge.
        Sql &= " UNION "
        ' Each combo line is expanded into its component recipes through tblComboRecipes.
        ' ProductId and Name come from the component recipe, while ComboRecipeId keeps the recipe
        ' of the ordered combo.
        Sql &= " SELECT  tblRecipes.ProductId, tblRecipes.Name, ComboRecipeId = tblOrderLines.RecipeId, DueDate =  CASE WHEN CAST(tblOrders.CutoffTime AS smalldatetime)  > CAST('" & CutoffTime & "' AS smalldatetime) THEN DATEADD(Day, 1,tblOrders.DueDate) ELSE tblOrders.DueDate END, "
        Sql &= " tblOrders.OrderId, tblOrders.CustomerId, IsCombo = 1, tblComboRecipes.RecipeId, "
        ' A component with quantity 3 per box on a combo line with 4 unassigned boxes gives 12
        ' bunches.
        Sql &= " SUM(tblComboRecipes.Quantity * (tblOrderLines.Boxes - ISNULL(tblOrderLines.BoxesAssigned, 0))) AS Bunches, NULL AS TaskId "
        Sql &= " FROM tblOrders INNER JOIN "
        Sql &= " tblOrderLines ON tblOrders.OrderId = tblOrderLines.OrderId INNER JOIN "
        Sql &= " tblComboRecipes ON tblOrderLines.RecipeId = tblComboRecipes.ComboId INNER JOIN tblRecipes ON "
        Sql &= " tblComboRecipes.RecipeId = tblRecipes.RecipeId "
        Sql &= " WHERE (tblOrders.DueDate >= '" & DueDateFrom & " 00:00' AND tblOrders.DueDate <= '" & DueDateTo & " 23:59') "
        If SaleOrderTypes <> "-1" Then
            Sql &= " AND tblOrders.SaleTypeId IN(" & SaleOrderTypes & ") "
        End If
        If ProductTypeIds <> "-1" Then
            ' In this half, the product filter tests the ProductId of the combo line, not the
            ' component ProductId that is returned.
            Sql &= " AND tblOrderLines.ProductId IN(" & ProductTypeIds & ") "
        End If
        Sql &= " AND tblOrderLines.IsCombo = 1 AND (tblOrderLines.Boxes - ISNULL(tblOrderLines.BoxesAssigned, 0) ) > 0 "
        Sql &= " GROUP BY tblRecipes.ProductId, tblRecipes.Name, tblOrderLines.RecipeId, tblComboRecipes.RecipeId,CASE WHEN CAST(tblOrders.CutoffTime AS smalldatetime)  > CAST('" & CutoffTime & "' AS smalldatetime) THEN DATEADD(Day, 1,tblOrders.DueDate) ELSE tblOrders.DueDate END, tblOrders.OrderId, tblOrders.CustomerId "

        ' ExpectedDataTableColumns serves as both the select list and the group list, so it may
        ' name only plain #tempCombos columns. SortBy must be one of those columns. A listed
        ' Bunches column is grouped as a value, not summed.
        Sql &= " SELECT " & ExpectedDataTableColumns & " FROM #tempCombos "
        Sql &= " GROUP BY " & ExpectedDataTableColumns
        Sql &= " ORDER BY " & SortBy & " " & SortMode
        ' The temp table is dropped at the end of the same batch, after the final SELECT has
        ' produced the result.
        Sql &= " DROP TABLE #tempCombos "

        GetSoldProductsSummary = GetDataTable(Sql, 3600)
    End Function

    ''' <summary>
    ''' Only builds script text that creates #ProductionPlan and adds one INSERT per row. Nothing is
    ''' executed here, so the caller decides which batch and connection run it.
    ''' </summary>
    Public Function GetTemporalProductionPlanTableScript(ByVal dtProductionPlan As DataTable) As String
        Dim Sentence As String
        Sentence = " CREATE TABLE #ProductionPlan (RecipeId int, DueDate smalldatetime, Bunches int , TaskId int) "

        For Each rowDetail As DataRow In dtProductionPlan.Rows
            Sentence &= " INSERT INTO #ProductionPlan(RecipeId, DueDate, Bunches,TaskId) VALUES ( "
            Sentence &= rowDetail("RecipeId").ToString() & ","
            ' DueDate is quoted in MM/dd/yyyy HH:mm format. RecipeId, Bunches and TaskId are
            ' written as bare values through ToString.
            Sentence &= "'" & Format(rowDetail("DueDate"), "MM/dd/yyyy HH:mm") & "',"
            Sentence &= rowDetail("Bunches").ToString() & ","
            Sentence &= rowDetail("TaskId").ToString() & ")"
        Next

        Return Sentence
    End Function

    Public Function GetFlowerOrdersAndBoxes(ByVal OrderIds As String, ByVal POType As POTypes, ByVal VendorId As Integer, _
        ByVal DueDateFrom As String, ByVal DueDateTo As String) As DataTable
        ' Returns flower purchase orders with vendor name, sent-to company, shipment date and
        ' total boxes, one row per order. The inner join on lines excludes orders that have no
        ' lines, so the ISNULL covers only NULL Boxes values.
        Dim Sentence As String

        Sentence = " SELECT tblFlowerOrders.FlowerOrderId, tblFlowerOrders.POId, tblFlowerOrders.CompanyId, tblFlowerOrders.VendorId, tblFlowerOrders.Reference, "
        Sentence &= " tblFlowerOrders.DueDate, tblFlowerOrders.Comments, tblFlowerOrders.TimeRequired, tblFlowerOrders.DateCreated, tblFlowerOrders.CreatedBy, "
        Sentence &= " tblVendors.Name AS Vendor, tblFlowerOrders.DateReceived, tblFlowerOrders.POType, tblFlowerOrders.WeekId, tblFlowerOrders.ShipToId, "
        Sentence &= " tblFlowerOrders.DateClosed, ISNULL(SUM(dbo.tblFlowerOrderLines.Boxes), 0) AS TotalBoxes, tblFlowerOrders.RelatedOrderId, tblFlowerOrders.FlowerOrderShipmentId, "
        Sentence &= " tblGlobalCompanies.Name AS SentTo, tblFlowerOrderShipments.ShipmentDate, tblFlowerOrders.DateTransferred"
        Sentence &= " FROM tblFlowerOrders INNER JOIN"
        Sentence &= " tblFlowerOrderLines ON tblFlowerOrders.FlowerOrderId = tblFlowerOrderLines.FlowerOrderId INNER JOIN"
        ' The outer joins keep orders that have no sent-to company or no shipment; those orders
        ' return NULL for SentTo and ShipmentDate.
        Sentence &= " tblVendors ON tblFlowerOrders.VendorId = tblVendors.VendorId LEFT OUTER JOIN tblGlobalCompanies ON "
        Sentence &= " tblFlowerOrders.SentToCompanyId = tblGlobalCompanies.GlobalCompanyId LEFT OUTER JOIN tblFlowerOrderShipments ON "
        Sentence &= " tblFlowerOrders.FlowerOrderShipmentId = tblFlowerOrderShipments.FlowerOrderShipmentId "
        ' DueDateFrom is always applied, while the upper date bound is added only when DueDateTo
        ' is not empty.
        Sentence &= " WHERE DueDate >= '" & DueDateFrom & " 00:00'"

        ' TypeFlor filters on stored POType 0 and TypeSpecial on 1. Any other value adds no filter
        ' and returns both kinds.
        If POType = POTypes.TypeFlor Then
            Sentence &= " AND dbo.tblFlowerOrders.POType = 0"
        ElseIf POType = POTypes.TypeSpecial Then
            Sentence &= " AND dbo.tblFlowerOrders.POType = 1"
        End If

        ' OrderIds is matched against POId, the purchase-order number, not FlowerOrderId. An empty
        ' string returns all orders.
        If OrderIds <> "" Then
            Sentence &= " AND dbo.tblFlowerOrders.POId IN (" & OrderIds.ToString() & ")"
        End If
        If DueDateTo <> "" Then
            Sentence &= " AND dbo.tblFlowerOrders.DueDate <= '" & DueDateTo & " 23:59'"
        End If
        ' A VendorId of -1 means any vendor.
        If VendorId <> -1 Then
            Sentence &= " AND dbo.tblFlowerOrders.VendorId = " & VendorId.ToString()
        End If

        ' Every non-aggregated selected column is repeated so that SUM yields one row per flower
        ' order.
        Sentence &= "  GROUP BY dbo.tblFlowerOrders.FlowerOrderId, dbo.tblFlowerOrders.POId, dbo.tblFlowerOrders.CompanyId, dbo.tblFlowerOrders.VendorId, "
        Sentence &= " dbo.tblFlowerOrders.Reference, dbo.tblFlowerOrders.DueDate, dbo.tblFlowerOrders.Comments, dbo.tblFlowerOrders.TimeRequired,"
        Sentence &= " dbo.tblFlowerOrders.DateCreated, dbo.tblFlowerOrders.CreatedBy, dbo.tblVendors.Name, dbo.tblFlowerOrders.DateReceived, "
        Sentence &= " dbo.tblFlowerOrders.POType, dbo.tblFlowerOrders.WeekId, dbo.tblFlowerOrders.ShipToId, dbo.tblFlowerOrders.DateClosed, tblFlowerOrders.RelatedOrderId, tblFlowerOrders.FlowerOrderShipmentId, "
        Sentence &= " dbo.tblGlobalCompanies.Name, dbo.tblFlowerOrderShipments.ShipmentDate,tblFlowerOrders.DateTransferred "
        ' This call omits the 3600 argument that the report queries in this region pass to
        ' GetDataTable.
        Return GetDataTable(Sentence)
    End Function

    Public Function GetHardgoodOrders(ByVal OrderIds As String, ByVal VendorId As Integer, ByVal DueDateFrom As String, ByVal DueDateTo As String) As DataTable
        Dim Sentence As String

        ' This is the hardgood counterpart of the flower order list. It has no PO type filter and
        ' no shipment join, and inner joins on vendor and lines, so orders without lines are
        ' excluded.
        Sentence = " SELECT dbo.tblHardgoodOrders.HardgoodOrderId, dbo.tblHardgoodOrders.POId, dbo.tblHardgoodOrders.CompanyId, dbo.tblHardgoodOrders.VendorId, "
        Sentence &= " dbo.tblHardgoodOrders.Reference, dbo.tblHardgoodOrders.DueDate, dbo.tblHardgoodOrders.TimeRequired, dbo.tblHardgoodOrders.DateCreated, "
        Sentence &= " dbo.tblHardgoodOrders.CreatedBy, dbo.tblHardgoodOrders.DateReceived, dbo.tblHardgoodOrders.Comments, dbo.tblVendors.Name AS Vendor, "
        Sentence &= " dbo.tblHardgoodOrders.DateClosed, ISNULL(SUM(dbo.tblHardgoodOrderLines.Boxes), 0) AS TotalBoxes, tblHardgoodOrders.RelatedOrderId, "
        Sentence &= " tblHardgoodOrders.DateTransferred, tblGlobalCompanies.Name AS SentTo "
        Sentence &= " FROM dbo.tblHardgoodOrders INNER JOIN"
        Sentence &= " dbo.tblVendors ON dbo.tblHardgoodOrders.VendorId = dbo.tblVendors.VendorId INNER JOIN"
        Sentence &= " dbo.tblHardgoodOrderLines ON dbo.tblHardgoodOrders.HardgoodOrderId = dbo.tblHardgoodOrderLines.HardgoodOrderId LEFT OUTER JOIN tblGlobalCompanies ON "
        Sentence &= " tblHardgoodOrders.SentToCompanyId = tblGlobalCompanies.GlobalCompanyId "
        Sentence &= " WHERE dbo.tblHardgoodOrders.DueDate >= '" & DueDateFrom & " 00:00'"

        ' OrderIds is matched against POId. As with the other filters, an empty string or -1
        ' leaves that filter out.
        If OrderIds <> "" Then
            Sentence &= " AND dbo.tblHardgoodOrders.POId IN (" & OrderIds.ToString() & ")"
        End If
        If DueDateTo <> "" Then
            Sentence &= " AND dbo.tblHardgoodOrders.DueDate <= '" & DueDateTo & " 23:59'"
        End If
        If VendorId <> -1 Then
            Sentence &= " AND dbo.tblHardgoodOrders.VendorId = " & VendorId.ToString()
        End If
        ' The group list repeats every selected column except the summed Boxes, so there is one
        ' row per hardgood order.
        Sentence &= " GROUP BY dbo.tblHardgoodOrders.HardgoodOrderId, dbo.tblHardgoodOrders.POId, dbo.tblHardgoodOrders.CompanyId, dbo.tblHardgoodOrders.VendorId, "
        Sentence &= " dbo.tblHardgoodOrders.Reference, dbo.tblHardgoodOrders.DueDate, dbo.tblHardgoodOrders.TimeRequired, dbo.tblHardgoodOrders.DateCreated, "
        Sentence &= " dbo.tblHardgoodOrders.CreatedBy, dbo.tblHardgoodOrders.DateReceived, dbo.tblHardgoodOrders.Comments, dbo.tblVendors.Name, "
        Sentence &= " dbo.tblHardgoodOrders.DateClosed, tblHardgoodOrders.RelatedOrderId, tblHardgoodOrders.DateTransferred, tblGlobalCompanies.Name"
        Return GetDataTable(Sentence)
    End Function

#End Region

End Class
