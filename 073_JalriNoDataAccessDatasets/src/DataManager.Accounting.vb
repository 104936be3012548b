' Reads accounting data through the inherited GetScalar and GetDataTable helpers, each call
' sending a SQL string assembled here from the arguments. GetSuggestedCostByFlowers turns a due
' date into a week id on the server, then looks up a weekly flower cost and falls back to a base
' cost table when no weekly row matches. It does this once for a flower order, or once per row of
' a bouquet recipe. The two payable-line methods build the same filtered query over a flower view
' and a product view and join them with UNION ALL; they differ only in which pair of views they
' read. Both check any caller sort text with IsValidSortExpression before appending it as ORDER
' BY.
Imports JalriNo.BusinessEntities
Imports JalriNo.Enums
Imports JalriNo.Tools
Imports System.Drawing.Printing
Imports JalriNo.Accounting.BusinessEntities
Imports GalviNor.Azure.EventGridV4
Imports Newtonsoft.Json
Imports JalriNo.General.DataAccess
Imports JalriNo.Accounting.DataAccess
Imports System.Text.RegularExpressions

Partial Public Class DataManagerAccounting
    Inherits DataManagerCommon

    ''' <summary>
    ''' Returns Nothing when no cost row is found or when POType is neither BouquetRecipePO nor
    ''' Flowers. POType must have a value, because reading Value on an empty Nullable throws before
    ''' any branch is chosen.
    ''' </summary>
    Public Function GetSuggestedCostByFlowers(ByVal DueDate As Date, ByVal FlowerTypeId As Integer?, ByVal FlowerGradeId As Integer?, ByVal FlowerColorId As Integer?, ByVal FlowerVarietyId As Integer?, ByVal POType As Byte?, ByVal CostUnit As Integer?, ByVal Code As String) As Decimal?

        Dim SqlInitialQuery As String = ""
        Dim FlowerCostDt As DataTable
        Dim BaseFlowerCostDt As DataTable
        Dim RecipeDt As DataTable

        Dim SuggestedCost As Decimal? = Nothing

        Dim FlowerCostDr As DataRow = Nothing
        Dim BaseFlowerCostDr As DataRow
        Dim RecipeDr As DataRow

        ' The date is formatted with the invariant culture in the yyyyMMdd HH:mm:ss pattern. This
        ' keeps the string the server receives the same on every machine, whatever the local date
        ' settings are.
        Dim SqlQueryWeekId As String = "SELECT dbo.GetWeeklyCalendarWeekId('" & DueDate.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "') AS WeekId"

        Dim WeekId = Me.GetScalar(SqlQueryWeekId)

        If POType.Value = Enums.POTypes.BouquetRecipePO Then

            ' The second dash-separated segment of Code is read as the recipe id, so a code like
            ' "B-123" gives 123. A code with no dash, or with a non-numeric second segment, makes
            ' CLng or the index throw.
            Dim splits As Array = Code.Split("-"c)

            Dim SqlQueryRecipeId = "SELECT  FlowerRecipeId FROM  tblRecipes WHERE recipeid =" & CLng(splits(1)).ToString()

            Dim RecipeId = Me.GetScalar(SqlQueryRecipeId)

            ' The recipe id is first mapped to its FlowerRecipeId, and that key selects every row
            ' of tblFlowerRecipes belonging to the recipe.
            Dim SqlQueryItemsByRecipe As String = "SELECT * FROM tblFlowerRecipes WHERE FlowerRecipeId=" & RecipeId.ToString()

            'Obtain the recipe elements belongs to the recipeId specified
            RecipeDt = GetDataTable(SqlQueryItemsByRecipe)

            'for each flower inside the recipe with addition to SuggestedCost
            For Each RecipeDr In RecipeDt.Rows

                ' The lookup is built from the method's filter arguments. A missing type, grade or
                ' variety becomes an IS NULL test, and a variety of -1 is treated the same as
                ' missing. Color is always compared with "=".
                SqlInitialQuery = "SELECT Cost FROM  tblWeeklyFlowersCost WHERE  WeekId =" & WeekId & " AND FlowerTypeId " & IIf(FlowerTypeId.HasValue, "=" & FlowerTypeId.ToString(), "Is NULL") & " AND FlowerGradeId " & IIf(FlowerGradeId.HasValue, "=" & FlowerGradeId.ToString(), "Is NULL") & " AND FlowerColorId =" & FlowerColorId.ToString() & " AND FlowerVarietyId " & IIf(FlowerVarietyId.HasValue AndAlso FlowerVarietyId <> -1, "=" & FlowerVarietyId.ToString(), "Is NULL")

                FlowerCostDt = Me.GetDataTable(SqlInitialQuery)


                ' An empty weekly result means no price was set for that week, so the base cost
                ' table is tried instead.
                If FlowerCostDt.Rows.Count() = 0 Then

                    'Search base cost in case has not assigned price.

                    SqlInitialQuery = "SELECT BaseCost FROM  tblBaseFlowersCost WHERE 1=1  AND FlowerTypeId " & IIf(FlowerTypeId.HasValue AndAlso FlowerTypeId <> -1, "=" & FlowerTypeId.ToString(), "Is NULL") & " AND (FlowerGradeId " & IIf(FlowerGradeId.HasValue AndAlso FlowerGradeId <> -1, "=" & FlowerGradeId.ToString() & ")", "Is NULL OR FlowerGradeId= -1)") & " AND FlowerColorId =" & FlowerColorId.ToString() & " AND (FlowerVarietyId " & IIf(FlowerVarietyId.HasValue AndAlso FlowerVarietyId <> -1, "=" & FlowerVarietyId.ToString() & ")", "Is NULL OR FlowerVarietyId=-1)")
                    ' Unlike the weekly query, this one treats a type of -1 as missing. A missing
                    ' grade or variety matches rows stored either as NULL or as -1.
                    BaseFlowerCostDt = Me.GetDataTable(SqlInitialQuery)
                    'If not exists Base cost , we will not count the flower with null cost
                    If BaseFlowerCostDt.Rows.Count > 0 Then
                        ' SuggestedCost starts as Nothing, and VB lifted arithmetic on a Nullable
                        ' Decimal yields Nothing whenever either operand is Nothing.
                        SuggestedCost += BaseFlowerCostDt.Rows(0)("BaseCost")
                    End If

                Else
                    SuggestedCost += FlowerCostDt.Rows(0)("Cost")
                End If


                'Divide the cost between the numbers of elements in order to set the new cost
            Next

            ' An empty recipe never enters the loop, so SuggestedCost stays Nothing and this
            ' division by a zero row count is skipped. Otherwise the divisor is the full recipe
            ' row count, including rows for which no cost was found.
            If SuggestedCost.HasValue Then
                SuggestedCost /= RecipeDt.Rows.Count()
            End If

        ElseIf POType.Value = POTypes.Flowers Then

            ' Same filter rules as the recipe branch, but the result is assigned rather than
            ' added. The value goes through CDec, so a single match gives the cost directly.
            SqlInitialQuery = "SELECT cost FROM  tblWeeklyFlowersCost WHERE  WeekId =" & WeekId & " AND FlowerTypeId " & IIf(FlowerTypeId.HasValue, "=" & FlowerTypeId.ToString(), "Is NULL") & " AND FlowerGradeId " & IIf(FlowerGradeId.HasValue, "=" & FlowerGradeId.ToString(), "Is NULL") & " AND FlowerColorId =" & FlowerColorId.ToString() & " AND FlowerVarietyId " & IIf(FlowerVarietyId.HasValue AndAlso FlowerVarietyId <> -1, "=" & FlowerVarietyId.ToString(), "Is NULL")

            FlowerCostDt = Me.GetDataTable(SqlInitialQuery)


            If FlowerCostDt.Rows.Count() = 0 Then

                'Search base cost in case has not assigned price.

                SqlInitialQuery = "SELECT BaseCost FROM  tblBaseFlowersCost WHERE 1=1  AND FlowerTypeId " & IIf(FlowerTypeId.HasValue AndAlso FlowerTypeId <> -1, "=" & FlowerTypeId.ToString(), "Is NULL") & " AND (FlowerGradeId " & IIf(FlowerGradeId.HasValue AndAlso FlowerGradeId <> -1, "=" & FlowerGradeId.ToString() & ")", "Is NULL OR FlowerGradeId= -1)") & " AND FlowerColorId =" & FlowerColorId.ToString() & " AND (FlowerVarietyId " & IIf(FlowerVarietyId.HasValue AndAlso FlowerVarietyId <> -1, "=" & FlowerVarietyId.ToString() & ")", "Is NULL OR FlowerVarietyId=-1)")
                BaseFlowerCostDt = Me.GetDataTable(SqlInitialQuery)
                'If not exists Base cost , we will not count the flower with null cost
                If Not (BaseFlowerCostDt.Rows.Count < 1) Then
                    SuggestedCost = CDec(BaseFlowerCostDt.Rows(0)("BaseCost"))
                End If
            Else
                ' The first weekly row is taken as-is when the week has more than one matching
                ' row.
                SuggestedCost = CDec(FlowerCostDt.Rows(0)("Cost"))
            End If

        End If

        'Return result
        Return SuggestedCost

    End Function

    ''' <summary>
    ''' Builds one query from two SELECTs over the flower and product views with identical filters.
    ''' A value of -1 means no filter for POId, VendorId and POType, and an empty string means no
    ''' filter for the reference and invoice. Reference and invoice are prefix LIKE matches with
    ''' single quotes doubled. The due-date range applies only when both ends are given, and it runs
    ''' from 00:00 on the first day to 23:59 on the last.
    ''' </summary>
    Public Function GetAccountingPayableLines(CompanyId As Integer, POId As Integer, ByVal ReferenceNumber As String, ByVal InvoiceNumber As String, ByVal VendorId As Integer, ByVal POType As POTypes, ByVal Status As AccountPayableAuditStatus, ByVal DueDateFrom As String, ByVal DueDateTo As String, ByVal SortParameterString As String) As DataTable

        Dim Sql As String

        Sql = "SELECT DateReceived, DateClosed, CompanyId, VendorId, Vendor, POId, POTypeId, POType, Reference, InvoiceNumber, DueDate, DateReceived, " &
            "POLineId, " &
            " TypeId, GradeId, ColorId, Code, Name, BoxCode, Pack, Boxes, " &
            " Stems, UnitsPerBox, " &
            " StemsPerBunch, CostUnit, CostPerUnit, Cost, Amount, BoxesReceived, AccountPayableLineId, ExchangeRate, CurrencyCode, Currency, " &
            " ReturnedUnits, AccountPayableId, AccountPayableInvoice, AccountPayableReference, InvoiceDate, AuditDateClosed, ReferenceCost, " &
            "StemsReturned, (UnitsPerBox * Boxes) - StemsReturned AS NetStems " &
            " FROM qryFlowerOrderLinesAndAccountPayableLines " &
            " WHERE CompanyId = " & CompanyId.ToString() & IIf(POId <> -1, " AND POId = " & POId.ToString(), "") &
            IIf(ReferenceNumber <> "", " AND Reference LIKE '" & Replace(ReferenceNumber, "'", "''") & "%'", "") &
            IIf(InvoiceNumber <> "", " AND AccountPayableInvoice LIKE '" & Replace(InvoiceNumber, "'", "''") & "%'", "") &
            IIf(VendorId <> -1, " AND VendorId = " & VendorId.ToString(), "") &
            IIf(POType <> -1, " AND POTypeId = " & CInt(POType).ToString(), "") &
            IIf(DueDateFrom <> "" AndAlso DueDateTo <> "", " AND (DueDate BETWEEN '" & Replace(DueDateFrom, "'", "''") & " 00:00' AND '" & Replace(DueDateTo, "'", "''") & " 23:59') ", "")

        ' All still requires an accounts-payable line, and WithoutInvoice requires its absence.
        ' Returned and NotReturned split the invoiced lines on whether AuditDateClosed is set. Any
        ' other status adds no condition.
        If Status = AccountPayableAuditStatus.All Then
            Sql &= " AND AccountPayableLineId IS NOT NULL "
        ElseIf Status = AccountPayableAuditStatus.Returned Then
            Sql &= " AND AccountPayableLineId IS NOT NULL AND AuditDateClosed IS NOT NULL "
        ElseIf Status = AccountPayableAuditStatus.NotReturned Then
            Sql &= " AND AccountPayableLineId IS NOT NULL AND AuditDateClosed IS NULL "
        ElseIf Status = AccountPayableAuditStatus.WithoutInvoice Then
            Sql &= " AND AccountPayableLineId IS NULL "
        End If

        ' The product SELECT supplies NULL for TypeId, GradeId and ColorId and 0 for
        ' StemsReturned, so both halves have the same column count and order, which UNION ALL
        ' requires. Duplicate rows across the halves are kept.
        Sql &= " UNION ALL "

        'Append union all with products
        Sql &=
            " SELECT DateReceived, DateClosed, CompanyId, VendorId, Vendor, POId, POTypeId, POType, Reference, InvoiceNumber, DueDate, DateReceived, " &
            "POLineId, " &
            " NULL AS TypeId, NULL AS GradeId, NULL AS ColorId, Code, Name, BoxCode, Pack, Boxes, " &
             " Stems,UnitsPerBox," &
            " StemsPerBunch, CostUnit, CostPerUnit, Cost, Amount, BoxesReceived, AccountPayableLineId, ExchangeRate, CurrencyCode, Currency, " &
            " ReturnedUnits, AccountPayableId, AccountPayableInvoice, AccountPayableReference, InvoiceDate, AuditDateClosed, ReferenceCost, " &
            " 0 AS StemsReturned, (UnitsPerBox * Boxes) - 0 AS NetStems " &
            "FROM qryProductOrderLinesAndAccountPayableLines  " &
            "WHERE CompanyId = " & CompanyId.ToString() & IIf(POId <> -1, " AND POId = " & POId.ToString(), "") &
            IIf(ReferenceNumber <> "", " AND Reference LIKE '" & Replace(ReferenceNumber, "'", "''") & "%'", "") &
            IIf(InvoiceNumber <> "", " AND AccountPayableInvoice LIKE '" & Replace(InvoiceNumber, "'", "''") & "%'", "") &
            IIf(VendorId <> -1, " AND VendorId = " & VendorId.ToString(), "") &
            IIf(POType <> -1, " AND POTypeId = " & CInt(POType).ToString(), "") &
            IIf(DueDateFrom <> "" AndAlso DueDateTo <> "", " AND (DueDate BETWEEN '" & Replace(DueDateFrom, "'", "''") & " 00:00' AND '" & Replace(DueDateTo, "'", "''") & " 23:59') ", "")

        ' Each SELECT in a UNION has its own WHERE clause, so the status condition must be
        ' repeated for the product half.
        If Status = AccountPayableAuditStatus.All Then
            Sql &= " AND AccountPayableLineId IS NOT NULL "
        ElseIf Status = AccountPayableAuditStatus.Returned Then
            Sql &= " AND AccountPayableLineId IS NOT NULL AND AuditDateClosed IS NOT NULL "
        ElseIf Status = AccountPayableAuditStatus.NotReturned Then
            Sql &= " AND AccountPayableLineId IS NOT NULL AND AuditDateClosed IS NULL "
        ElseIf Status = AccountPayableAuditStatus.WithoutInvoice Then
            Sql &= " AND AccountPayableLineId IS NULL "
        End If

        ' The sort text is concatenated into the SQL unchanged, so it is rejected with
        ' ArgumentException unless every term passes IsValidSortExpression. An empty string skips
        ' both the check and the ORDER BY.
        If SortParameterString <> "" AndAlso Not IsValidSortExpression(SortParameterString) Then
            Throw New ArgumentException("Invalid sort expression.", NameOf(SortParameterString))
        End If

        ' ORDER BY placed after the second SELECT sorts the combined union result, not just the
        ' product rows.
        Sql &= IIf(SortParameterString <> "", " ORDER BY " & SortParameterString, "")

        Return GetDataTable(Sql, 600)

    End Function

    ''' <summary>
    ''' Identical to GetAccountingPayableLines except that it reads the qryAll flower and product
    ''' views. A change to any filter, column or status rule in one method needs the same change
    ''' here to keep the two results aligned.
    ''' </summary>
    Public Function GetAllAccountingPayableLines(CompanyId As Integer, POId As Integer, ByVal ReferenceNumber As String, ByVal InvoiceNumber As String, ByVal VendorId As Integer, ByVal POType As POTypes, ByVal Status As AccountPayableAuditStatus, ByVal DueDateFrom As String, ByVal DueDateTo As String, ByVal SortParameterString As String) As DataTable

        Dim Sql As String

        Sql = "SELECT DateReceived, DateClosed, CompanyId, VendorId, Vendor, POId, POTypeId, POType, Reference, InvoiceNumber, DueDate, DateReceived, " &
            "POLineId, " &
            " TypeId, GradeId, ColorId, Code, Name, BoxCode, Pack, Boxes, " &
            " Stems, UnitsPerBox, " &
            " StemsPerBunch, CostUnit, CostPerUnit, Cost, Amount, BoxesReceived, AccountPayableLineId, ExchangeRate, CurrencyCode, Currency, " &
            " ReturnedUnits, AccountPayableId, AccountPayableInvoice, AccountPayableReference, InvoiceDate, AuditDateClosed, ReferenceCost, " &
            "StemsReturned, (UnitsPerBox * Boxes) - StemsReturned AS NetStems " &
            " FROM qryAllFlowerOrderLinesAndAccountPayableLines " &
            " WHERE CompanyId = " & CompanyId.ToString() & IIf(POId <> -1, " AND POId = " & POId.ToString(), "") &
            IIf(ReferenceNumber <> "", " AND Reference LIKE '" & Replace(ReferenceNumber, "'", "''") & "%'", "") &
            IIf(InvoiceNumber <> "", " AND AccountPayableInvoice LIKE '" & Replace(InvoiceNumber, "'", "''") & "%'", "") &
            IIf(VendorId <> -1, " AND VendorId = " & VendorId.ToString(), "") &
            IIf(POType <> -1, " AND POTypeId = " & CInt(POType).ToString(), "") &
            IIf(DueDateFrom <> "" AndAlso DueDateTo <> "", " AND (DueDate BETWEEN '" & Replace(DueDateFrom, "'", "''") & " 00:00' AND '" & Replace(DueDateTo, "'", "''") & " 23:59') ", "")

        If Status = AccountPayableAuditStatus.All Then
            Sql &= " AND AccountPayableLineId IS NOT NULL "
        ElseIf Status = AccountPayableAuditStatus.Returned Then
            Sql &= " AND AccountPayableLineId IS NOT NULL AND AuditDateClosed IS NOT NULL "
        ElseIf Status = AccountPayableAuditStatus.NotReturned Then
            Sql &= " AND AccountPayableLineId IS NOT NULL AND AuditDateClosed IS NULL "
        ElseIf Status = AccountPayableAuditStatus.WithoutInvoice Then
            Sql &= " AND AccountPayableLineId IS NULL "
        End If

        Sql &= " UNION ALL "

        'Append union all with products
        Sql &=
            " SELECT DateReceived, DateClosed, CompanyId, VendorId, Vendor, POId, POTypeId, POType, Reference, InvoiceNumber, DueDate, DateReceived, " &
            "POLineId, " &
            " NULL AS TypeId, NULL AS GradeId, NULL AS ColorId, Code, Name, BoxCode, Pack, Boxes, " &
             " Stems,UnitsPerBox," &
            " StemsPerBunch, CostUnit, CostPerUnit, Cost, Amount, BoxesReceived, AccountPayableLineId, ExchangeRate, CurrencyCode, Currency, " &
            " ReturnedUnits, AccountPayableId, AccountPayableInvoice, AccountPayableReference, InvoiceDate, AuditDateClosed, ReferenceCost, 0 AS StemsReturned, (UnitsPerBox * Boxes) - 0 AS NetStems " &
            " FROM qryAllProductOrderLinesAndAccountPayableLines " &
            " WHERE CompanyId = " & CompanyId.ToString() & IIf(POId <> -1, " AND POId = " & POId.ToString(), "") &
            IIf(ReferenceNumber <> "", " AND Reference LIKE '" & Replace(ReferenceNumber, "'", "''") & "%'", "") &
            IIf(InvoiceNumber <> "", " AND AccountPayableInvoice LIKE '" & Replace(InvoiceNumber, "'", "''") & "%'", "") &
            IIf(VendorId <> -1, " AND VendorId = " & VendorId.ToString(), "") &
            IIf(POType <> -1, " AND POTypeId = " & CInt(POType).ToString(), "") &
            IIf(DueDateFrom <> "" AndAlso DueDateTo <> "", " AND (DueDate BETWEEN '" & Replace(DueDateFrom, "'", "''") & " 00:00' AND '" & Replace(DueDateTo, "'", "''") & " 23:59') ", "")

        ' Repeated for the product half, as in GetAccountingPayableLines.
        If Status = AccountPayableAuditStatus.All Then
            Sql &= " AND AccountPayableLineId IS NOT NULL "
        ElseIf Status = AccountPayableAuditStatus.Returned Then
            Sql &= " AND AccountPayableLineId IS NOT NULL AND AuditDateClosed IS NOT NULL "
        ElseIf Status = AccountPayableAuditStatus.NotReturned Then
            Sql &= " AND AccountPayableLineId IS NOT NULL AND AuditDateClosed IS NULL "
        ElseIf Status = AccountPayableAuditStatus.WithoutInvoice Then
            Sql &= " AND AccountPayableLineId IS NULL "
        End If

        ' Same guard as in GetAccountingPayableLines: nothing unchecked reaches the ORDER BY.
        If SortParameterString <> "" AndAlso Not IsValidSortExpression(SortParameterString) Then
            Throw New ArgumentException("Invalid sort expression.", NameOf(SortParameterString))
        End If

        Sql &= IIf(SortParameterString <> "", " ORDER BY " & SortParameterString, "")

        Return GetDataTable(Sql, 600)

    End Function

    ''' <summary>
    ''' Each comma-separated term must be a plain identifier, or a bracketed name that may contain
    ''' spaces, optionally followed by ASC or DESC in any case, with surrounding whitespace allowed.
    ''' For example, "Vendor DESC, [Due Date] asc" passes, while "Cost + 1" fails.
    ''' </summary>
    Private Shared Function IsValidSortExpression(ByVal SortExpression As String) As Boolean
        ' A trailing or doubled comma produces an empty term, which matches no identifier, so
        ' "Vendor," is rejected.
        For Each Term As String In SortExpression.Split(","c)
            If Not Regex.IsMatch(Term, "^\s*(\[[A-Za-z_][A-Za-z0-9_ ]*\]|[A-Za-z_][A-Za-z0-9_]*)(\s+(ASC|DESC))?\s*\z", RegexOptions.IgnoreCase) Then
                Return False
            End If
        Next
        ' Reached only when every term matched.
        Return True
    End Function

End Class
