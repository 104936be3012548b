Imports System.Data.Common
Imports System.Data.DataSet
Imports System.Data.SqlClient
Imports System.Net.Mail
Imports System.Data.SqlTypes
Imports JalriNo.Enums


Partial Public Class DataManagerProcurement

    Inherits DataManagerCommon


#Region "Get"


    ''' <summary>
    ''' Builds one SQL string against qrySingleProductsPurchased and returns one row per ProductId,
    ''' RecipeId and Name whose inventory total is positive. ProductIds, CustomerIds and
    ''' CustomerGroupIds are comma-separated lists spliced directly into IN(...) clauses. In each of
    ''' them, the value "-1" means that column is not filtered. SelectedPOAnalysisMethod is an
    ''' integer that is read as one of two enums, depending on SelectedCustomerFilter.
    ''' </summary>
    Public Function GetProductsInventory(ByVal CompanyId As Integer, _
                                  ByVal ProductIds As String, _
                                  ByVal CustomerIds As String, _
                                  ByVal CustomerGroupIds As String, _
                                  ByVal SelectedCustomerFilter As CustomerFilter, _
                                  ByVal SelectedPOAnalysisMethod As Integer, _
                                  ByVal ExcludedProductRecipeIds As List(Of Integer), _
                                  ByVal InventoryStatus As InventoryStatus) As DataTable

        Dim SQL As String
        Dim RecipeIdsExcluded As String = ""
        Dim AuxEnum As [Enum]
        Dim ContainsNullLocalGroup As Boolean = False
        Dim WhereClause As String = ""

        ' Joins the excluded recipe ids with commas. For example, {12, 7} gives "12,7," and the
        ' trim below turns it into "12,7". An empty list leaves the string empty, which is why the
        ' NOT IN clause further down is only added when the list has items.
        For Each RecipeId As Integer In ExcludedProductRecipeIds
            RecipeIdsExcluded = RecipeIdsExcluded + RecipeId.ToString + ","
        Next

        If RecipeIdsExcluded.Length > 0 Then
            RecipeIdsExcluded = RecipeIdsExcluded.Substring(0, RecipeIdsExcluded.Length - 1)
        End If

        ' The same integer is reinterpreted as either a single-customer method or a group method.
        ' The Select Case blocks below compare the enum's member name as text. A value that is not
        ' a defined member prints as digits, matches no Case, and leaves WhereClause empty, so no
        ' customer or group filter is applied.
        If SelectedCustomerFilter = CustomerFilter.CustomerFlower Then
            AuxEnum = CType(SelectedPOAnalysisMethod, POSingleCustomerAnalysisMethod)
        Else
            AuxEnum = CType(SelectedPOAnalysisMethod, POCustomerGroupAnalysisMethod)
        End If

        If SelectedCustomerFilter = CustomerFilter.CustomerFlower Then
            Select Case AuxEnum.ToString
                ' WithLocalCustomer limits rows to the listed customers. With "-1" it adds
                ' nothing, so every customer is kept.
                Case POSingleCustomerAnalysisMethod.WithLocalCustomer.ToString

                    If Not CustomerIds = "-1" Then
                        WhereClause = WhereClause + " AND CustomerId IN(" + CustomerIds + ") "
                    End If

                ' WithLocalAndMainCustomer always keeps rows with no CustomerId. With "-1" the
                ' clause becomes only "AND ( CustomerId IS NULL )", so here -1 does not mean all
                ' customers.
                Case POSingleCustomerAnalysisMethod.WithLocalAndMainCustomer.ToString

                    WhereClause = WhereClause + " AND ("
                    If Not CustomerIds = "-1" Then
                        WhereClause = WhereClause + " CustomerId IN(" + CustomerIds + ") OR "
                    End If
                    WhereClause = WhereClause + " CustomerId IS NULL )"

            End Select
        Else

            Select Case AuxEnum.ToString
                ' The literal NULL stays inside the IN list. Because IN never matches a NULL
                ' column value, the parenthesised "OR GroupId IS NULL" is what picks up ungrouped
                ' rows. For example, "4,NULL" yields " AND (GroupId IN(4,NULL)  OR GroupId IS NULL
                ' )".
                Case POCustomerGroupAnalysisMethod.LocalGroupWMainCustomerParent.ToString

                    If Not CustomerGroupIds = "-1" Then

                        If Not CustomerGroupIds.IndexOf("NULL") = -1 Then
                            ContainsNullLocalGroup = True
                        End If

                        WhereClause = WhereClause + " AND "
                        If ContainsNullLocalGroup Then WhereClause = WhereClause + "("
                        WhereClause = WhereClause + "GroupId IN(" + CustomerGroupIds + ") "

                        If ContainsNullLocalGroup Then WhereClause = WhereClause + " OR GroupId IS NULL )"
                    End If

                ' This method always includes ungrouped rows, so NULL tokens are first removed
                ' from the list. "3,NULL,5" becomes "3,5". A list holding only "NULL" becomes
                ' empty, leaving just "( GroupId IS NULL )".
                Case POCustomerGroupAnalysisMethod.GroupWMainCustomerParent.ToString

                    If Not CustomerGroupIds = "-1" Then

                        If Not CustomerGroupIds.IndexOf("NULL") = -1 Then
                            ' The three replaces handle NULL at the start or middle, at the end,
                            ' and on its own, so no stray comma is left inside the IN list.
                            CustomerGroupIds = CustomerGroupIds.Replace("NULL,", "").Replace(",NULL", "").Replace("NULL", "")
                        End If

                        WhereClause = WhereClause + " AND ("
                        If CustomerGroupIds <> "" Then
                            WhereClause = WhereClause + "GroupId IN(" + CustomerGroupIds + ") OR "
                        End If
                        WhereClause = WhereClause + " GroupId IS NULL )"
                    End If

            End Select

        End If

        ' OnHand sums only BunchesInInventoryOnHand; any other InventoryStatus also adds the
        ' on-hold bunches. The HAVING clause below repeats the same expression, so the two must be
        ' changed together. BunchesFromBalance is a constant zero column in every row.
        SQL = " SELECT ProductId, RecipeId, Name, SUM(" & IIf(InventoryStatus = Enums.InventoryStatus.OnHand, "BunchesInInventoryOnHand", "BunchesInInventoryOnHand + BunchesInInventoryOnHold") & ") AS BunchesInInventory, 0 AS BunchesFromBalance "

        SQL = SQL & " FROM qrySingleProductsPurchased "
        ' CompanyId is the first WHERE condition because every clause appended after it starts
        ' with " AND".
        SQL = SQL & " WHERE CompanyId = " & CompanyId.ToString

        If ExcludedProductRecipeIds.Count > 0 Then
            SQL = SQL & " AND RecipeId NOT IN(" & RecipeIdsExcluded & ") "
        End If

        ' WhereClause must come after a WHERE condition, since each of its variants begins with "
        ' AND".
        SQL = SQL & WhereClause

        If Not ProductIds = "-1" Then
            SQL = SQL & " AND ProductId IN(" & ProductIds & ") "
        End If

        ' The HAVING clause drops products whose summed quantity is zero or negative, so only
        ' stock that actually exists is listed.
        SQL = SQL & " GROUP BY ProductId, RecipeId, Name "
        SQL = SQL & " HAVING SUM(" & IIf(InventoryStatus = Enums.InventoryStatus.OnHand, "BunchesInInventoryOnHand", "BunchesInInventoryOnHand + BunchesInInventoryOnHold") & ") > 0 "
        SQL = SQL & " ORDER BY Name ASC "

        ' The finished SQL text and the number 3600 are handed to the inherited GetDataTable,
        ' which produces the returned table.
        Return GetDataTable(SQL, 3600)

    End Function
    ''' <summary>
    ''' Returns inventory per product split by Age from qrySingleProductsInventory, limited to the
    ''' given recipes. It uses the same customer and group filtering as GetProductsInventory, but it
    ''' has no company condition.
    ''' </summary>
    Public Function GetProductsInventoryAging(ByVal RecipeIds As List(Of Integer),
                                  ByVal CustomerIds As String,
                                  ByVal CustomerGroupIds As String,
                                  ByVal SelectedCustomerFilter As CustomerFilter,
                                  ByVal SelectedPOAnalysisMethod As Integer) As DataTable

        Dim SQL As String
        Dim RecipeIdsIncluded As String = ""
        Dim AuxEnum As [Enum]
        Dim WhereClause As String = String.Empty
        Dim ContainsNullLocalGroup As Boolean = False

        ' Builds the recipe list the same way as the exclusion list elsewhere; {3, 9} becomes
        ' "3,9". Here it is an inclusion filter.
        For Each RecipeId As Integer In RecipeIds
            RecipeIdsIncluded = RecipeIdsIncluded + RecipeId.ToString + ","
        Next

        If RecipeIdsIncluded.Length > 0 Then
            RecipeIdsIncluded = RecipeIdsIncluded.Substring(0, RecipeIdsIncluded.Length - 1)
        End If

        ' Resolves the analysis method with the same name-based matching as GetProductsInventory.
        If SelectedCustomerFilter = CustomerFilter.CustomerFlower Then
            AuxEnum = CType(SelectedPOAnalysisMethod, POSingleCustomerAnalysisMethod)
        Else
            AuxEnum = CType(SelectedPOAnalysisMethod, POCustomerGroupAnalysisMethod)
        End If

        If SelectedCustomerFilter = CustomerFilter.CustomerFlower Then
            Select Case AuxEnum.ToString
                Case POSingleCustomerAnalysisMethod.WithLocalCustomer.ToString

                    If Not CustomerIds = "-1" Then
                        WhereClause = WhereClause + " AND CustomerId IN(" + CustomerIds + ") "
                    End If

                ' As in the other methods, rows without a CustomerId are always kept here.
                Case POSingleCustomerAnalysisMethod.WithLocalAndMainCustomer.ToString

                    WhereClause = WhereClause + " AND ("
                    If Not CustomerIds = "-1" Then
                        WhereClause = WhereClause + " CustomerId IN(" + CustomerIds + ") OR "
                    End If
                    WhereClause = WhereClause + " CustomerId IS NULL )"

            End Select
        Else

            Select Case AuxEnum.ToString
                Case POCustomerGroupAnalysisMethod.LocalGroupWMainCustomerParent.ToString

                    If Not CustomerGroupIds = "-1" Then

                        If Not CustomerGroupIds.IndexOf("NULL") = -1 Then
                            ContainsNullLocalGroup = True
                        End If

                        WhereClause = WhereClause + " AND "
                        If ContainsNullLocalGroup Then WhereClause = WhereClause + "("
                        WhereClause = WhereClause + "GroupId IN(" + CustomerGroupIds + ") "

                        If ContainsNullLocalGroup Then WhereClause = WhereClause + " OR GroupId IS NULL )"
                    End If

                ' NULL tokens are removed because " GroupId IS NULL" is always appended in this
                ' case.
                Case POCustomerGroupAnalysisMethod.GroupWMainCustomerParent.ToString

                    If Not CustomerGroupIds = "-1" Then

                        If Not CustomerGroupIds.IndexOf("NULL") = -1 Then
                            CustomerGroupIds = CustomerGroupIds.Replace("NULL,", "").Replace(",NULL", "").Replace("NULL", "")
                        End If

                        WhereClause = WhereClause + " AND ("
                        If CustomerGroupIds <> "" Then
                            WhereClause = WhereClause + "GroupId IN(" + CustomerGroupIds + ") OR "
                        End If
                        WhereClause = WhereClause + " GroupId IS NULL )"
                    End If

            End Select

        End If

        ' Grouping by Age gives one row per product per age value. Ordering by RecipeId keeps all
        ' ages of a recipe next to each other.
        SQL = " SELECT ProductId, RecipeId, Name, SUM(BunchesInInventory) AS BunchesInInventory, Age "
        SQL = SQL & " FROM qrySingleProductsInventory "
        ' RecipeId is the first condition, so WhereClause, which starts with " AND", can follow it
        ' directly.
        SQL = SQL & " WHERE RecipeId IN(" & RecipeIdsIncluded & ") "
        SQL = SQL & WhereClause
        SQL = SQL & " GROUP BY ProductId, RecipeId, Name, Age "
        SQL = SQL & " HAVING SUM(BunchesInInventory) > 0 "
        SQL = SQL & " Order by RecipeId ASC "

        Return GetDataTable(SQL, 3600)
    End Function
    ''' <summary>
    ''' Computes a net in-transit balance per product. It takes bunches on open purchase lines due
    ''' from today to the day before DateTo, and subtracts bunches still pending on sales whose
    ''' DateColumn falls in that same window. DateColumn is a column name inserted verbatim into
    ''' both the subquery and nothing else. DateTo must be text that CDate can parse under the
    ''' current culture.
    ''' </summary>
    Public Function GetProductNeedsAndIntransitBalance(ByVal DateColumn As String, _
                                                       ByVal DateTo As String, _
                                                       ByVal ProductIds As String, _
                                                       ByVal CustomerIds As String, _
                                                       ByVal CustomerGroupIds As String, _
                                                       ByVal SelectedCustomerFilter As CustomerFilter, _
                                                       ByVal SelectedPOAnalysisMethod As Integer, _
                                                       ByVal ExcludedProductsRecipeIds As List(Of Integer)) As DataTable
        Dim SQL As String
        Dim RecipeIdsExcluded As String = ""
        Dim AuxEnum As [Enum]
        Dim ContainsNullLocalGroup As Boolean = False
        Dim CustomerGroupIdsForPOs As String = CustomerGroupIds
        Dim WhereClause As String = ""

        ' Exclusion list, for example {12, 7} gives "12,7". It is only used when the list has
        ' items.
        For Each RecipeId As Integer In ExcludedProductsRecipeIds
            RecipeIdsExcluded = RecipeIdsExcluded + RecipeId.ToString + ","
        Next

        If RecipeIdsExcluded.Length > 0 Then
            RecipeIdsExcluded = RecipeIdsExcluded.Substring(0, RecipeIdsExcluded.Length - 1)
        End If

        ' Same enum selection as the other methods; an undefined value produces no customer or
        ' group filter.
        If SelectedCustomerFilter = CustomerFilter.CustomerFlower Then
            AuxEnum = CType(SelectedPOAnalysisMethod, POSingleCustomerAnalysisMethod)
        Else
            AuxEnum = CType(SelectedPOAnalysisMethod, POCustomerGroupAnalysisMethod)
        End If

        If SelectedCustomerFilter = CustomerFilter.CustomerFlower Then
            Select Case AuxEnum.ToString
                Case POSingleCustomerAnalysisMethod.WithLocalCustomer.ToString

                    If Not CustomerIds = "-1" Then
                        WhereClause = WhereClause + " AND CustomerId IN(" + CustomerIds + ") "
                    End If

                Case POSingleCustomerAnalysisMethod.WithLocalAndMainCustomer.ToString

                    WhereClause = WhereClause + " AND ("
                    If Not CustomerIds = "-1" Then
                        WhereClause = WhereClause + " CustomerId IN(" + CustomerIds + ") OR "
                    End If
                    WhereClause = WhereClause + " CustomerId IS NULL )"

            End Select
        Else

            Select Case AuxEnum.ToString
                Case POCustomerGroupAnalysisMethod.LocalGroupWMainCustomerParent.ToString

                    If Not CustomerGroupIds = "-1" Then

                        If Not CustomerGroupIds.IndexOf("NULL") = -1 Then
                            ContainsNullLocalGroup = True
                        End If

                        WhereClause = WhereClause + " AND "
                        If ContainsNullLocalGroup Then WhereClause = WhereClause + "("
                        WhereClause = WhereClause + "GroupId IN(" + CustomerGroupIds + ") "

                        If ContainsNullLocalGroup Then WhereClause = WhereClause + " OR GroupId IS NULL )"
                    End If

                Case POCustomerGroupAnalysisMethod.GroupWMainCustomerParent.ToString

                    If Not CustomerGroupIds = "-1" Then

                        If Not CustomerGroupIds.IndexOf("NULL") = -1 Then
                            ' The cleaned list is used for both the subquery and the outer query,
                            ' because both use the same WhereClause.
                            CustomerGroupIds = CustomerGroupIds.Replace("NULL,", "").Replace(",NULL", "").Replace("NULL", "")
                        End If

                        WhereClause = WhereClause + " AND ("
                        If CustomerGroupIds <> "" Then
                            WhereClause = WhereClause + "GroupId IN(" + CustomerGroupIds + ") OR "
                        End If
                        WhereClause = WhereClause + " GroupId IS NULL )"
                    End If

            End Select

        End If

        ' The correlated subquery sums pending sold bunches for the outer row's RecipeId, and
        ' ISNULL turns "no matching sales" into 0. HAVING only requires in-transit bunches above
        ' zero. So the resulting Bunches can be zero or negative when pending sales exceed what is
        ' in transit.
        SQL = " SELECT ProductId, RecipeId, Name, (SUM(BunchesInTransit) - "
        SQL = SQL & " ISNULL(( "
        SQL = SQL & " SELECT SUM(BunchesPending) "
        SQL = SQL & " FROM qrySingleProductSold "
        ' The window runs from today at 00:00 to DateTo minus one day at 23:59. Both dates are
        ' formatted as yyyyMMdd with the invariant culture, so the literal does not depend on
        ' locale. If DateTo is five days after today, the window covers today and the next four
        ' days.
        SQL = SQL & " WHERE (" & DateColumn & " >= '" & Now.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 00:00' AND " & DateColumn & " <= '" & CDate(DateTo).AddDays(-1).ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 23:59') "
        SQL = SQL & " AND RecipeId = qrySingleProductsPurchased.RecipeId "
        ' The subquery reuses the same WhereClause. Its unqualified CustomerId and GroupId resolve
        ' against qrySingleProductSold, so sales are filtered by the same customers or groups as
        ' the purchases.
        SQL = SQL & WhereClause
        SQL = SQL & " ), 0)) AS Bunches "
        SQL = SQL & " FROM qrySingleProductsPurchased "
        ' The outer window matches the subquery window, but it is applied to DueDate. DateClosed
        ' IS NULL keeps only lines that are still open.
        SQL = SQL & " WHERE (DueDate >= '" & Now.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 00:00' AND DueDate <= '" & CDate(DateTo).AddDays(-1).ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 23:59') AND DateClosed IS NULL "

        If ExcludedProductsRecipeIds.Count > 0 Then
            SQL = SQL & " AND RecipeId NOT IN (" & RecipeIdsExcluded & ") "
        End If

        If Not ProductIds = "-1" Then
            SQL = SQL & " AND ProductId IN(" & ProductIds & ") "
        End If

        SQL = SQL & WhereClause
        ' Grouping by RecipeId matches the subquery's RecipeId correlation, so each group
        ' subtracts only its own recipe's pending sales.
        SQL = SQL & " GROUP BY RecipeId, ProductId, Name "
        SQL = SQL & " HAVING (SUM(BunchesInTransit) > 0) "
        SQL = SQL & " ORDER BY Name ASC "

        Return GetDataTable(SQL, 3600)
    End Function
    ''' <summary>
    ''' Follows the same balance idea as GetProductNeedsAndIntransitBalance, but counts stems
    ''' instead of bunches. It groups by the caller-chosen FlowerGroupingFields rather than by
    ''' product, reading from qryFlowersInTransit.
    ''' </summary>
    Public Function GetFlowerNeedsAndIntransitBalance(ByVal DateColumn As String, _
                                                      ByVal DateTo As String, _
                                                      ByVal CustomerIds As String, _
                                                      ByVal CustomerGroupIds As String, _
                                                      ByVal SelectedCustomerFilter As CustomerFilter, _
                                                      ByVal SelectedPOAnalysisMethod As Integer, _
                                                      ByVal FlowerGroupingFields As List(Of String)) As DataTable
        Dim SQL As String
        Dim GroupingFields As String
        Dim GroupingFieldsAlias As String
        Dim JoinFields As String
        Dim AuxEnum As [Enum]
        Dim ContainsNullLocalGroup As Boolean = False
        Dim CustomerGroupIdsForPOs As String = CustomerGroupIds
        Dim WhereClause As String = ""

        ' Each field produces three pieces. GroupingFields keeps its trailing comma so the alias
        ' list can follow it directly. The alias replaces "TypeId" with "Flower" and then drops
        ' "Id". JoinFields pairs each subquery column with the same outer column. For example,
        ' {ColorId, GradeId} gives "ColorId,GradeId,", "Color,Grade," and "ColorId =
        ' qryFlowersInTransit.ColorId AND GradeId = qryFlowersInTransit.GradeId AND ".
        For Each Field As String In FlowerGroupingFields
            GroupingFields = GroupingFields + Field + ","
            GroupingFieldsAlias = GroupingFieldsAlias + Field.Replace("TypeId", "Flower").Replace("Id", "") + ","
            JoinFields = JoinFields + Field + " = qryFlowersInTransit." + Field + " AND "
        Next

        ' Cutting four characters removes the final "AND " and leaves a trailing space, because
        ' each join term ends in " AND ".
        If JoinFields.Length > 0 Then
            JoinFields = JoinFields.Substring(0, JoinFields.Length - 4)
        End If

        If GroupingFieldsAlias.Length > 0 Then
            GroupingFieldsAlias = GroupingFieldsAlias.Substring(0, GroupingFieldsAlias.Length - 1)
        End If

        ' Same enum selection as the other methods; an undefined value leaves WhereClause empty.
        If SelectedCustomerFilter = CustomerFilter.CustomerFlower Then
            AuxEnum = CType(SelectedPOAnalysisMethod, POSingleCustomerAnalysisMethod)
        Else
            AuxEnum = CType(SelectedPOAnalysisMethod, POCustomerGroupAnalysisMethod)
        End If

        If SelectedCustomerFilter = CustomerFilter.CustomerFlower Then
            Select Case AuxEnum.ToString
                Case POSingleCustomerAnalysisMethod.WithLocalCustomer.ToString

                    If Not CustomerIds = "-1" Then
                        WhereClause = WhereClause + " AND CustomerId IN(" + CustomerIds + ") "
                    End If

                Case POSingleCustomerAnalysisMethod.WithLocalAndMainCustomer.ToString

                    WhereClause = WhereClause + " AND ("
                    If Not CustomerIds = "-1" Then
                        WhereClause = WhereClause + " CustomerId IN(" + CustomerIds + ") OR "
                    End If
                    WhereClause = WhereClause + " CustomerId IS NULL )"

            End Select
        Else

            Select Case AuxEnum.ToString
                Case POCustomerGroupAnalysisMethod.LocalGroupWMainCustomerParent.ToString

                    If Not CustomerGroupIds = "-1" Then

                        If Not CustomerGroupIds.IndexOf("NULL") = -1 Then
                            ContainsNullLocalGroup = True
                        End If

                        WhereClause = WhereClause + " AND "
                        If ContainsNullLocalGroup Then WhereClause = WhereClause + "("
                        WhereClause = WhereClause + "GroupId IN(" + CustomerGroupIds + ") "

                        If ContainsNullLocalGroup Then WhereClause = WhereClause + " OR GroupId IS NULL )"
                    End If

                Case POCustomerGroupAnalysisMethod.GroupWMainCustomerParent.ToString

                    If Not CustomerGroupIds = "-1" Then

                        If Not CustomerGroupIds.IndexOf("NULL") = -1 Then
                            CustomerGroupIds = CustomerGroupIds.Replace("NULL,", "").Replace(",NULL", "").Replace("NULL", "")
                        End If

                        WhereClause = WhereClause + " AND ("
                        If CustomerGroupIds <> "" Then
                            WhereClause = WhereClause + "GroupId IN(" + CustomerGroupIds + ") OR "
                        End If
                        WhereClause = WhereClause + " GroupId IS NULL )"
                    End If

            End Select

        End If

        ' With the example fields, the select list starts "ColorId,GradeId,Color,Grade". The same
        ' list is used in GROUP BY, so the two stay in step.
        SQL = " SELECT " & GroupingFields & GroupingFieldsAlias
        ' In-transit stems per line are unreceived boxes × Pack × Stems. For example, 10 boxes
        ' with 4 received, Pack 12 and Stems 25 gives 6 × 12 × 25 = 1800 stems.
        SQL = SQL & " ,SUM((Boxes - BoxesReceived) * Pack * Stems)  -  "
        SQL = SQL & " ISNULL(( "
        SQL = SQL & " SELECT SUM(StemsPending) AS Stems "
        SQL = SQL & " FROM qrySingleProductSoldStems "
        ' The date condition ends with " AND ", so JoinFields must follow it. JoinFields ties the
        ' subquery to the current group, so each group subtracts only the pending stems sold for
        ' the same field values.
        SQL = SQL & " WHERE " & DateColumn & " >='" & Now.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 00:00' and " & DateColumn & " <= '" & CDate(DateTo).AddDays(-1).ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 23:59' AND "
        SQL = SQL & JoinFields
        SQL = SQL & WhereClause
        SQL = SQL & " ), 0) AS StemsFromBalance "
        SQL = SQL & " FROM qryFlowersInTransit "
        ' The DueDate window matches the sales window. There is no HAVING here, so groups whose
        ' balance is zero or negative are still returned.
        SQL = SQL & " WHERE DueDate >='" & Now.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 00:00' and DueDate <= '" & CDate(DateTo).AddDays(-1).ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 23:59' "
        SQL = SQL & WhereClause
        SQL = SQL & " GROUP BY " & GroupingFields & GroupingFieldsAlias

        Return GetDataTable(SQL, 3600)

    End Function
    ''' <summary>
    ''' Returns open purchase lines per product and due date between DateFrom and DateTo, covering
    ''' whole days. DateFrom and DateTo are inserted verbatim before " 00:00" and " 23:59", so they
    ''' must already be in a date format the database accepts; they are not reformatted here.
    ''' </summary>
    Public Function GetProductsInTransit(ByVal DateFrom As String, _
                                         ByVal DateTo As String, _
                                         ByVal ProductTypeIds As String, _
                                         ByVal CustomerIds As String, _
                                         ByVal CustomerGroupIds As String, _
                                         ByVal SelectedCustomerFilter As CustomerFilter, _
                                         ByVal SelectedPOAnalysisMethod As Integer, _
                                         ByVal ExcludedProductsRecipeId As List(Of Integer), _
                                         ByVal IsRequest As Boolean?) As DataTable


        Dim SQL As String
        Dim WhereClause As String = String.Empty
        Dim RecipeIdsExcluded As String = ""
        Dim AuxEnum As [Enum]
        Dim ContainsNullLocalGroup As Boolean = False

        ' The analysis method is resolved before the SQL is built. It is matched by member name,
        ' as in the other methods.
        If SelectedCustomerFilter = CustomerFilter.CustomerFlower Then
            AuxEnum = CType(SelectedPOAnalysisMethod, POSingleCustomerAnalysisMethod)
        Else
            AuxEnum = CType(SelectedPOAnalysisMethod, POCustomerGroupAnalysisMethod)
        End If

        ' Exclusion list, for example {12, 7} gives "12,7". It is used only when the list has
        ' items.
        For Each RecipeId As Integer In ExcludedProductsRecipeId
            RecipeIdsExcluded = RecipeIdsExcluded + RecipeId.ToString + ","
        Next

        If RecipeIdsExcluded.Length > 0 Then
            RecipeIdsExcluded = RecipeIdsExcluded.Substring(0, RecipeIdsExcluded.Length - 1)
        End If

        'Create SQL sentence
        SQL = " SELECT   DueDate, RecipeId, ProductId, Name, SUM(BunchesInTransit) AS BunchesInTransit "
        SQL = SQL & " FROM qrySingleProductsPurchased "
        SQL = SQL & " WHERE DueDate >= '" & DateFrom & " 00:00' AND "
        SQL = SQL & " DueDate  <= '" & DateTo & " 23:59' AND DateClosed IS NULL "

        If ExcludedProductsRecipeId.Count > 0 Then
            SQL += " AND RecipeId NOT IN(" & RecipeIdsExcluded & ") "
        End If

        ' When IsRequest is Nothing, no filter is applied. True restricts rows to IsRequest = 1
        ' and False to IsRequest = 0.
        If IsRequest.HasValue Then
            SQL += " AND IsRequest = " & IIf(IsRequest, "1", "0")
        End If

        ' The customer and group branches follow the same rules as GetProductsInventory: "-1"
        ' means no filter, and NULL in the group list means ungrouped rows.
        If SelectedCustomerFilter = CustomerFilter.CustomerFlower Then
            Select Case AuxEnum.ToString
                Case POSingleCustomerAnalysisMethod.WithLocalCustomer.ToString

                    If Not CustomerIds = "-1" Then
                        WhereClause = WhereClause + " AND CustomerId IN(" + CustomerIds + ") "
                    End If

                Case POSingleCustomerAnalysisMethod.WithLocalAndMainCustomer.ToString

                    WhereClause = WhereClause + " AND ("
                    If Not CustomerIds = "-1" Then
                        WhereClause = WhereClause + " CustomerId IN(" + CustomerIds + ") OR "
                    End If
                    WhereClause = WhereClause + " CustomerId IS NULL )"
            End Select

        Else

            Select Case AuxEnum.ToString
                Case POCustomerGroupAnalysisMethod.LocalGroupWMainCustomerParent.ToString

                    If Not CustomerGroupIds = "-1" Then

                        If Not CustomerGroupIds.IndexOf("NULL") = -1 Then
                            ContainsNullLocalGroup = True
                        End If

                        WhereClause = WhereClause + " AND "
                        If ContainsNullLocalGroup Then WhereClause = WhereClause + "("
                        WhereClause = WhereClause + "GroupId IN(" + CustomerGroupIds + ") "

                        If ContainsNullLocalGroup Then WhereClause = WhereClause + " OR GroupId IS NULL )"
                    End If

                Case POCustomerGroupAnalysisMethod.GroupWMainCustomerParent.ToString

                    If Not CustomerGroupIds = "-1" Then

                        If Not CustomerGroupIds.IndexOf("NULL") = -1 Then
                            CustomerGroupIds = CustomerGroupIds.Replace("NULL,", "").Replace(",NULL", "").Replace("NULL", "")
                        End If

                        WhereClause = WhereClause + " AND ("
                        If CustomerGroupIds <> "" Then
                            WhereClause = WhereClause + "GroupId IN(" + CustomerGroupIds + ") OR "
                        End If
                        WhereClause = WhereClause + " GroupId IS NULL )"
                    End If

            End Select

        End If

        ' WhereClause is appended after the date, exclusion and IsRequest conditions; each of its
        ' pieces begins with " AND".
        SQL = SQL & WhereClause


        ' Despite its name, ProductTypeIds is matched against ProductId; "-1" skips this filter.
        If Not ProductTypeIds = "-1" Then
            SQL = SQL & " AND ProductId IN(" & ProductTypeIds & ") "
        End If

        ' Including DueDate in the grouping makes a product appear once per due date rather than
        ' once overall.
        SQL = SQL & " GROUP BY RecipeId, ProductId, Name,  DueDate "
        SQL = SQL & " HAVING (SUM(BunchesInTransit) > 0) "
        SQL = SQL & " ORDER BY Name ASC "

        Return GetDataTable(SQL, 3600)
    End Function
    ''' <summary>
    ''' Returns distinct sold-stem rows for a set of recipes within a DateColumn window, with the
    ''' date shifted back by HMDaysInAdvance days. Unlike the other methods, it takes no
    ''' analysis-method enum; the group list, when given, replaces the customer filter.
    ''' </summary>
    Public Function GetSingleProductSoldStems(ByVal DateColumn As String, ByVal DateFrom As String, ByVal DateTo As String, ByVal CustomerIds As String, ByVal CustomerGroupIds As String, ByVal HMDaysInAdvance As Integer, ByVal RecipeIds As List(Of Integer), ByVal FlowerGroupingFields As List(Of String)) As DataTable
        Dim SQL As String
        Dim RecipeIdFilter As String = ""
        Dim GroupingFields As String
        Dim GroupingFieldsAlias As String
        Dim ContainsNullLocalGroup As Boolean = False

        ' Comma-joins the recipe ids, for example {3, 9} gives "3,9". The result feeds the IN
        ' clause below.
        For Each RecipeId As Integer In RecipeIds
            RecipeIdFilter = RecipeIdFilter + RecipeId.ToString + ","
        Next

        If RecipeIdFilter.Length > 0 Then
            RecipeIdFilter = RecipeIdFilter.Substring(0, RecipeIdFilter.Length - 1)
        End If

        ' Builds the same id and alias lists as GetFlowerNeedsAndIntransitBalance. For example,
        ' {ColorId} gives "ColorId," and "Color", and the select list then continues with ",
        ' RecipeStems".
        For Each Field As String In FlowerGroupingFields
            GroupingFields = GroupingFields + Field + ","
            GroupingFieldsAlias = GroupingFieldsAlias + Field.Replace("TypeId", "Flower").Replace("Id", "") + ","
        Next

        If GroupingFieldsAlias.Length > 0 Then
            GroupingFieldsAlias = GroupingFieldsAlias.Substring(0, GroupingFieldsAlias.Length - 1)
        End If


        ' Create SQL sentence
        SQL = "SELECT DISTINCT DATEADD(DAY, " & (HMDaysInAdvance * -1).ToString & ", " & DateColumn & " ) AS DueDate, ProductId, RecipeId, Name, " & GroupingFields & GroupingFieldsAlias & ", RecipeStems "
        ' The select above moves DateColumn back by HMDaysInAdvance days. For example, a value of
        ' 3 produces DATEADD(DAY, -3, column), so a sale is reported as due three days earlier.
        ' DISTINCT removes identical rows instead of summing them, because there is no aggregate.
        SQL = SQL & " FROM qrySingleProductSoldStems "

        ' The window is applied to the unshifted DateColumn. DateFrom and DateTo are inserted
        ' verbatim, so the caller supplies them in a database-readable format.
        SQL = SQL & " WHERE " & DateColumn & " >='" & DateFrom & " 00:00' AND " & DateColumn & "  <='" & DateTo & " 23:59' "
        SQL = SQL & " AND RecipeId IN(" & RecipeIdFilter & ")"

        ' When a group list is given, CustomerIds is ignored entirely. A NULL token is handled as
        ' in the local-group case elsewhere: it stays inside IN and adds "OR GroupId IS NULL".
        If Not CustomerGroupIds = "-1" Then

            If Not CustomerGroupIds.IndexOf("NULL") = -1 Then
                ContainsNullLocalGroup = True
            End If

            SQL = SQL & " AND "
            If ContainsNullLocalGroup Then SQL = SQL & "("
            SQL = SQL & "GroupId IN(" & CustomerGroupIds & ") "

            If ContainsNullLocalGroup Then SQL = SQL & " OR GroupId IS NULL )"

        Else

            ' Only reached when CustomerGroupIds is "-1". If CustomerIds is also "-1", the rows
            ' are not filtered by customer at all.
            If Not CustomerIds = "-1" Then
                SQL = SQL & " AND CustomerId IN(" & CustomerIds & ") "
            End If

        End If

        Return GetDataTable(SQL, 3600)

    End Function

#End Region

End Class
