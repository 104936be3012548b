Imports JalriNo.DataAccess
Imports System.Data.SqlClient

''' <summary>
''' Reporting queries for sales lines, production, dumped stock, work orders and hardgood usage,
''' each returning a DataTable. Most methods build SQL text by concatenation and run it through the
''' inherited GetDataTable. The rest hand named parameters to a stored procedure through
''' GetDataTableInStoredProcedure.
''' </summary>
Public Class DataManagerProductionReports : Inherits DataManagerCommon
    Public Sub New(ByVal ConnectionString As String)
        ' Passes the connection string and an empty second argument to DataManagerCommon;
        ' GetBOMStems later reads ConnectionString back from the base to open its own connection.
        MyBase.New(ConnectionString, "")
    End Sub


    ''' <summary>
    ''' Sums box counts and amounts from qrySalesLines, grouped by the caller's column list, for one
    ''' company and an inclusive due-date window. Each id-list filter is skipped when its argument
    ''' is exactly "-1".
    ''' </summary>
    Public Function GetOrders(ByVal CompanyId As Integer, ByVal Columns As String,
                        ByVal SalesPeople As String, ByVal Customers As String,
                        ByVal FinalCustomers As String, ByVal ProductTypes As String,
                        ByVal DueDateFrom As String, ByVal DueDateTo As String, ByVal OnlyProductsPending As Boolean,
                        ByVal SortBy As String, ByVal SortMode As String) As DataTable

        ' Here Columns must not end with a comma, because the next line supplies the separator
        ' before the first SUM. The same text is reused in GROUP BY.
        Dim Query As String = "SELECT " & CheckedList(Columns)
        ' BoxesPending and PendingToProduced are summed per row before grouping. For a line with
        ' Boxes 10, BoxesAssigned 4 and BoxesProduced 2, they add 6 and 8 to the group.
        Query &= ", SUM(Boxes) AS Boxes, SUM(BoxesAssigned) AS BoxesAssigned, SUM(BoxesProduced) AS BoxesProduced "
        Query &= ", SUM(Boxes - BoxesAssigned) AS BoxesPending, SUM(Boxes - BoxesProduced) AS PendingToProduced "
        Query &= ", SUM(TotalAmount) AS TotalAmount   "

        ' CompanyId is an Integer, so ToString yields only digits and needs no quoting.
        Query &= " FROM qrySalesLines WHERE CompanyId = " & CompanyId.ToString

        ' Both date bounds are inclusive string literals. Doubling every single quote keeps the
        ' caller's text inside the literal, so a value like O'x becomes O''x.
        Query &= " AND DueDate >= '" & Replace(DueDateFrom, "'", "''") & "'"
        Query &= " AND DueDate <= '" & Replace(DueDateTo, "'", "''") & "'"

        ' Only rows with SaleTypeId 0 ever reach the totals; no parameter changes this.
        Query &= " AND SaleTypeId = 0 "

        ' The sentinel "-1" means no filter. Any other value is passed through CheckedList with
        ' the pattern -?\d+, a regular expression for optionally negative integers, before going
        ' into the IN list.
        If SalesPeople <> "-1" Then Query &= " AND SalesPersonId IN (" & CheckedList(SalesPeople, "-?\d+") & ")"
        If Customers <> "-1" Then Query &= " AND CustomerId IN (" & CheckedList(Customers, "-?\d+") & ")"
        If FinalCustomers <> "-1" Then Query &= " AND FinalCustomerId IN (" & CheckedList(FinalCustomers, "-?\d+") & ")"
        If ProductTypes <> "-1" Then Query &= " AND ProductId IN (" & CheckedList(ProductTypes, "-?\d+") & ")"
        ' The pending filter runs in WHERE, before grouping. Lines already fully assigned never
        ' contribute to any sum, including TotalAmount.
        If OnlyProductsPending Then Query &= " AND BoxesAssigned < Boxes"

        ' SQL Server rejects the query unless every non-aggregated select column appears here.
        ' Columns must therefore name the same columns as the SELECT list above.
        Query &= " GROUP BY " & Columns
        ' SortBy and SortMode are checked separately, SortMode against the pattern ASC|DESC.
        ' SortBy should name a column or alias present in the result, such as Boxes.
        Query &= " ORDER BY " & CheckedList(SortBy) & " " & CheckedList(SortMode, "ASC|DESC")

        Return GetDataTable(Query)
    End Function

    ''' <summary>
    ''' Same query shape as GetOrders, with an extra TotalPicks sum, read from
    ''' qryProductionTableReportNewProductModel. A change to the filters or aggregates here usually
    ''' has to be repeated in the two sibling methods.
    ''' </summary>
    Public Function GetProductionTableReportNewProductModel(ByVal CompanyId As Integer, ByVal Columns As String,
                        ByVal SalesPeople As String, ByVal Customers As String,
                        ByVal FinalCustomers As String, ByVal ProductTypes As String,
                        ByVal DueDateFrom As String, ByVal DueDateTo As String, ByVal OnlyProductsPending As Boolean,
                        ByVal SortBy As String, ByVal SortMode As String) As DataTable

        Dim Query As String = "SELECT " & CheckedList(Columns)
        Query &= ", SUM(TotalPicks) AS TotalPicks, SUM(Boxes) AS Boxes, SUM(BoxesAssigned) AS BoxesAssigned, SUM(BoxesProduced) AS BoxesProduced "
        Query &= ", SUM(Boxes - BoxesAssigned) AS BoxesPending, SUM(Boxes - BoxesProduced) AS PendingToProduced "
        Query &= ", SUM(TotalAmount) AS TotalAmount   "

        ' Only this view name distinguishes the method from GetProductionTableReport. The view
        ' must expose every column referenced by the filters below.
        Query &= " FROM qryProductionTableReportNewProductModel WHERE CompanyId = " & CompanyId.ToString

        Query &= " AND DueDate >= '" & Replace(DueDateFrom, "'", "''") & "'"
        Query &= " AND DueDate <= '" & Replace(DueDateTo, "'", "''") & "'"

        Query &= " AND SaleTypeId = 0 "

        If SalesPeople <> "-1" Then Query &= " AND SalesPersonId IN (" & CheckedList(SalesPeople, "-?\d+") & ")"
        If Customers <> "-1" Then Query &= " AND CustomerId IN (" & CheckedList(Customers, "-?\d+") & ")"
        If FinalCustomers <> "-1" Then Query &= " AND FinalCustomerId IN (" & CheckedList(FinalCustomers, "-?\d+") & ")"
        If ProductTypes <> "-1" Then Query &= " AND ProductId IN (" & CheckedList(ProductTypes, "-?\d+") & ")"
        If OnlyProductsPending Then Query &= " AND BoxesAssigned < Boxes"

        Query &= " GROUP BY " & Columns
        Query &= " ORDER BY " & CheckedList(SortBy) & " " & CheckedList(SortMode, "ASC|DESC")

        Return GetDataTable(Query)
    End Function

    ''' <summary>
    ''' Identical to GetProductionTableReportNewProductModel except for the source view,
    ''' qryProductionTableReport.
    ''' </summary>
    Public Function GetProductionTableReport(ByVal CompanyId As Integer, ByVal Columns As String,
                        ByVal SalesPeople As String, ByVal Customers As String,
                        ByVal FinalCustomers As String, ByVal ProductTypes As String,
                        ByVal DueDateFrom As String, ByVal DueDateTo As String, ByVal OnlyProductsPending As Boolean,
                        ByVal SortBy As String, ByVal SortMode As String) As DataTable

        Dim Query As String = "SELECT " & CheckedList(Columns)
        Query &= ", SUM(TotalPicks) AS TotalPicks, SUM(Boxes) AS Boxes, SUM(BoxesAssigned) AS BoxesAssigned, SUM(BoxesProduced) AS BoxesProduced "
        Query &= ", SUM(Boxes - BoxesAssigned) AS BoxesPending, SUM(Boxes - BoxesProduced) AS PendingToProduced "
        Query &= ", SUM(TotalAmount) AS TotalAmount   "

        Query &= " FROM qryProductionTableReport WHERE CompanyId = " & CompanyId.ToString

        Query &= " AND DueDate >= '" & Replace(DueDateFrom, "'", "''") & "'"
        Query &= " AND DueDate <= '" & Replace(DueDateTo, "'", "''") & "'"

        Query &= " AND SaleTypeId = 0 "

        If SalesPeople <> "-1" Then Query &= " AND SalesPersonId IN (" & CheckedList(SalesPeople, "-?\d+") & ")"
        If Customers <> "-1" Then Query &= " AND CustomerId IN (" & CheckedList(Customers, "-?\d+") & ")"
        If FinalCustomers <> "-1" Then Query &= " AND FinalCustomerId IN (" & CheckedList(FinalCustomers, "-?\d+") & ")"
        If ProductTypes <> "-1" Then Query &= " AND ProductId IN (" & CheckedList(ProductTypes, "-?\d+") & ")"
        If OnlyProductsPending Then Query &= " AND BoxesAssigned < Boxes"

        Query &= " GROUP BY " & Columns
        Query &= " ORDER BY " & CheckedList(SortBy) & " " & CheckedList(SortMode, "ASC|DESC")

        Return GetDataTable(Query)
    End Function

    ''' <summary>
    ''' All filtering, grouping and sorting happen inside the stored procedure. The method only
    ''' packages its thirteen arguments; it adds no checks of its own.
    ''' </summary>
    Public Function GetProductionTableReportOrderStructureType(ByVal CompanyId As Integer, ByVal Columns As String,
                        ByVal SalesPeople As String, ByVal Customers As String,
                        ByVal FinalCustomers As String, ByVal ProductTypes As String,
                        ByVal DueDateFrom As String, ByVal DueDateTo As String, ByVal OnlyProductsPending As Boolean,
                        ByVal SortBy As String, ByVal SortMode As String, ByVal OrderStructureType As Integer,
                        ByVal NewProductModel As String) As DataTable

        ' The name is sent as the command text; the square brackets are T-SQL identifier quoting.
        Dim StroredProcedureName As String = "[GetProductionTableReportOrderStructureType]"

        ' Each parameter name must match a parameter declared by the procedure. SqlParameter
        ' infers the SQL type from each value's .NET type, so OnlyProductsPending goes as bit and
        ' the ids as int.
        Return GetDataTableInStoredProcedure(StroredProcedureName, New SqlClient.SqlParameter() _
                                             {
                                             New SqlClient.SqlParameter("@CompanyId", CompanyId),
                                             New SqlClient.SqlParameter("@Columns", Columns),
                                             New SqlClient.SqlParameter("@SalesPeople", SalesPeople),
                                             New SqlClient.SqlParameter("@Customers", Customers),
                                             New SqlClient.SqlParameter("@FinalCustomers", FinalCustomers),
                                             New SqlClient.SqlParameter("@ProductTypes", ProductTypes),
                                             New SqlClient.SqlParameter("@DueDateFrom", DueDateFrom),
                                             New SqlClient.SqlParameter("@DueDateTo", DueDateTo),
                                             New SqlClient.SqlParameter("@OnlyProductsPending", OnlyProductsPending),
                                             New SqlClient.SqlParameter("@SortBy", SortBy),
                                             New SqlClient.SqlParameter("@SortMode", SortMode),
                                             New SqlClient.SqlParameter("@OrderStructureType", OrderStructureType),
                                             New SqlClient.SqlParameter("@NewProductModel", NewProductModel)
                                             }
                                             )
    End Function

    ''' <summary>
    ''' Totals boxes, bunch units, stems and amount for work orders assigned in an inclusive date
    ''' window. Each order line's quantities are multiplied by its work order's box count.
    ''' </summary>
    Public Function GetProduction(ByVal CompanyId As Integer, ByVal DateFrom As String, ByVal DateTo As String) As DataTable
        ' SUM over no rows gives NULL; IsNull turns that into 0. The query always returns exactly
        ' one row, with zeros when nothing matches.
        Dim Query As String = "SELECT IsNull(SUM(tblWorkOrders.Boxes), 0) AS Boxes"
        ' Each measure scales per-box line values by boxes. With Bunches 12, StemsPerBunch 10 and
        ' Boxes 3, the row adds Units 36 and Stems 360.
        Query &= " ,IsNull(SUM(tblOrderLines.Bunches * tblWorkOrders.Boxes), 0) AS Units"
        Query &= " ,IsNull(SUM(tblOrderLines.StemsPerBunch * tblOrderLines.Bunches * tblWorkOrders.Boxes),0) AS Stems"
        Query &= " ,IsNull(SUM(tblOrderLines.Pack * tblOrderLines.Price * tblWorkOrders.Boxes), 0) AS Amount "

        Query &= " FROM tblWorkOrders INNER JOIN"
        Query &= " tblOrderLines ON tblWorkOrders.LineId = tblOrderLines.LineId"
        ' BETWEEN includes both ends. A date-only upper bound compares as midnight, so later times
        ' that day fall outside.
        Query &= " WHERE tblWorkOrders.DateAssigned BETWEEN '" & Replace(DateFrom, "'", "''") & "' AND '" & Replace(DateTo, "'", "''") & "'"

        ' Passes 15 * 60 = 900 as GetDataTable's second argument; calls without it use whatever
        ' GetDataTable does by default.
        Return GetDataTable(Query, 15 * 60)
    End Function

    ''' <summary>
    ''' Daily produced totals come from the GetDailySummaryProducedMRP procedure, which receives
    ''' only the two date strings.
    ''' </summary>
    Public Function GetProductionTempMRP(ByVal CompanyId As Integer, ByVal DateFrom As String, ByVal DateTo As String) As DataTable
        Dim StroredProcedureName As String = "[GetDailySummaryProducedMRP]"

        Return GetDataTableInStoredProcedure(StroredProcedureName, New SqlClient.SqlParameter() {
                                       New SqlClient.SqlParameter("@DateFrom", DateFrom),
                                       New SqlClient.SqlParameter("@DateTo", DateTo)
                                       })

    End Function

    ''' <summary>
    ''' Same totals as GetProduction, with a FullBoxesToProduce sum added, taken from
    ''' qryProductionWorkOrderLines using BoxesToProduce as the multiplier.
    ''' </summary>
    Public Function GetProductionTemp(ByVal CompanyId As Integer, ByVal DateFrom As String, ByVal DateTo As String) As DataTable
        Dim Query As String = " SELECT ISNULL(SUM(qryProductionWorkOrderLines.BoxesToProduce), 0) AS Boxes, "
        Query &= " ISNULL(SUM(qryProductionWorkOrderLines.FullBoxesToProduce), 0) AS FullBoxesToProduce,"
        Query &= " ISNULL(SUM(qryProductionWorkOrderLines.Bunches * qryProductionWorkOrderLines.BoxesToProduce), 0) AS Units, "
        ' Stems is stems per bunch times bunches times boxes. For example, 10 × 12 × 3 = 360 for
        ' one row.
        Query &= " ISNULL(SUM(qryProductionWorkOrderLines.Stems * qryProductionWorkOrderLines.Bunches * qryProductionWorkOrderLines.BoxesToProduce), 0) AS Stems, "
        ' Amount is Pack × Price × BoxesToProduce. With Pack 2, Price 1.5 and 4 boxes, a row adds
        ' 12 to the total.
        Query &= " ISNULL(SUM(qryProductionWorkOrderLines.Pack * qryProductionWorkOrderLines.Price * qryProductionWorkOrderLines.BoxesToProduce), 0) AS Amount "
        Query &= " FROM qryProductionWorkOrderLines "
        Query &= " WHERE qryProductionWorkOrderLines.DateAssigned BETWEEN '" & Replace(DateFrom, "'", "''") & "' AND '" & Replace(DateTo, "'", "''") & "'"

        Return GetDataTable(Query, 15 * 60)
    End Function

    ''' <summary>
    ''' Reads packed totals from GetDailySummaryPackedMRP, adds them into the five ByRef totals, and
    ''' also returns the raw table.
    ''' </summary>
    Public Function GetFinalProductInventoryBoxesPackedMRP(ByRef BoxesPacked As Integer, ByRef UnitsPacked As Integer, ByRef StemsPacked As Integer, ByRef AmountPacked As Single, ByRef FullBoxesToProducePacked As Decimal, ByVal DateFrom As String, ByVal DateTo As String) As DataTable
        Dim StroredProcedureName As String = "[GetDailySummaryPackedMRP]"

        ' The procedure's result must carry Boxes, Units, Stems, Amount and FullBoxes columns for
        ' the loop below.
        Dim dtBoxesPacked As DataTable = GetDataTableInStoredProcedure(StroredProcedureName, New SqlClient.SqlParameter() {
                                       New SqlClient.SqlParameter("@DateFrom", DateFrom),
                                       New SqlClient.SqlParameter("@DateTo", DateTo)
                                       })

        ' A Nothing or empty result leaves the ByRef totals exactly as the caller passed them.
        If dtBoxesPacked IsNot Nothing AndAlso dtBoxesPacked.Rows.Count > 0 Then
            For Each dr As DataRow In dtBoxesPacked.Rows
                ' The totals are added to, never reset. A caller wanting fresh figures must pass
                ' zeros; passing earlier results lets two calls accumulate into the same
                ' variables. A DBNull in any column makes its CType throw.
                BoxesPacked += CType(dr("Boxes"), Integer)
                UnitsPacked += CType(dr("Units"), Integer)
                StemsPacked += CType(dr("Stems"), Integer)
                AmountPacked += CType(dr("Amount"), Single)
                FullBoxesToProducePacked += CType(dr("FullBoxes"), Decimal)
            Next
        End If

        Return dtBoxesPacked
    End Function

    ''' <summary>
    ''' Same contract as GetFinalProductInventoryBoxesPackedMRP, but the grouped rows are computed
    ''' here from qryFinalProductInventoryBoxes by the date the box was stored.
    ''' </summary>
    Public Function GetFinalProductInventoryBoxesPacked(ByRef BoxesPacked As Integer, ByRef UnitsPacked As Integer, ByRef StemsPacked As Integer, ByRef AmountPacked As Single, ByRef FullBoxesToProducePacked As Decimal, ByVal DateFrom As String, ByVal DateTo As String) As DataTable
        ' COUNT(*) counts box rows per group of LineId, BoxCode, BoxId, Bunches, Stems, Pack,
        ' Price and Boxes. GetFullEquivalentBoxes converts that count and the BoxCode into
        ' FullBoxes. Units and Amount scale by the same count; for example, Bunches 10 with a
        ' count of 2 gives Units 20.
        Dim query As String = " SELECT LineId, COUNT(*) AS Boxes, [dbo].[GetFullEquivalentBoxes](COUNT(*), BoxCode) AS FullBoxes,  BoxCode, (Bunches * COUNT(*)) AS Units, Stems, (Pack * Price * COUNT(*)) AS Amount  FROM qryFinalProductInventoryBoxes  WHERE qryFinalProductInventoryBoxes.DateStored BETWEEN '" & Replace(DateFrom.ToString().Trim(), "'", "''") & "' AND '" & Replace(DateTo.ToString().Trim(), "'", "''") & "' GROUP BY LineId,BoxCode ,BoxId,Bunches,Stems,Pack,Price,Boxes"

        Dim DT As DataTable = GetDataTable(query)

        ' As in the MRP version, an empty result adds nothing. Every row's values are added onto
        ' the caller's ByRef totals without resetting them.
        If DT IsNot Nothing AndAlso DT.Rows.Count > 0 Then
            For Each dr As DataRow In DT.Rows
                BoxesPacked += CType(dr("Boxes"), Integer)
                UnitsPacked += CType(dr("Units"), Integer)
                StemsPacked += CType(dr("Stems"), Integer)
                AmountPacked += CType(dr("Amount"), Single)
                FullBoxesToProducePacked += CType(dr("FullBoxes"), Decimal)
            Next
        End If

        Return DT
    End Function
    ''' <summary>
    ''' Computes dumped stems, cost and box counts for one company and an inclusive DateOut window,
    ''' then subtracts leftover inventory printed in the same window. The result goes into the ByRef
    ''' arguments, and nothing is returned.
    ''' </summary>
    Public Sub GetStemsOut(ByVal CompanyId As Integer, ByVal DateFrom As String, ByVal DateTo As String, ByVal OutReasons As String, ByRef Stems As Integer, ByRef Cost As Single, ByRef Boxes As Integer)
        Dim Query As String = ""

        ' An aggregate with no GROUP BY always yields one row, so each half of the union
        ' contributes exactly one row even when nothing matches.
        Query &= " SELECT IsNull(SUM(Pack * Stems), 0) AS Stems, IsNull(SUM(Pack * Cost), 0) AS Cost, IsNull(COUNT(*),0) AS Boxes "
        Query &= " FROM qryFlowersDumped"
        Query &= " WHERE CompanyId = " & CompanyId.ToString
        Query &= " AND DateOut BETWEEN '" & Replace(DateFrom, "'", "''") & "' AND '" & Replace(DateTo, "'", "''") & "'"
        ' "-1" skips the dumping-reason filter. Otherwise the list is checked against the integer
        ' pattern -?\d+.
        If OutReasons <> "-1" Then Query &= " AND DumpingReasonId IN (" & CheckedList(OutReasons, "-?\d+") & ")"

        ' UNION ALL keeps both rows. A plain UNION would merge the two rows whenever the flower
        ' and product totals happened to be equal, losing one of them from the sum.
        Query &= " UNION ALL "

        ' Product rows take their stem count from StemsPerBunch, where the flower half uses Stems.
        Query &= " SELECT IsNull(SUM(Pack * StemsPerBunch), 0) AS Stems, IsNull(SUM(Pack * Cost), 0) AS Cost, IsNull(COUNT(*),0) AS Boxes "
        Query &= " FROM qryProductsDumped"
        Query &= " WHERE CompanyId = " & CompanyId.ToString
        Query &= " AND DateOut BETWEEN '" & Replace(DateFrom, "'", "''") & "' AND '" & Replace(DateTo, "'", "''") & "'"
        If OutReasons <> "-1" Then Query &= " AND DumpingReasonId IN (" & OutReasons & ")"


        Dim Dt As DataTable = GetDataTable(Query, 15 * 60)

        ' Unlike the packed-inventory methods, these outputs are reset first. Values passed in by
        ' the caller are discarded.
        Stems = 0
        Cost = 0
        Boxes = 0

        ' Adds the two union rows together. For example, flower rows of 1200 stems plus product
        ' rows of 300 gives 1500.
        For Each Dr As DataRow In Dt.Rows
            Stems += CType(Dr("Stems"), Single)
            Cost += Dr("Cost")
            Boxes += Dr("Boxes")
        Next

        ''Get FinalInventoryDumped
        Query = "  SELECT ISNULL(SUM(Pack * Stems), 0) AS Stems, ISNULL(SUM(Pack * Cost), 0) AS Cost, IsNull(COUNT(*),0) AS Boxes "
        ' The second query reads leftover inventory rows that have no dumping reason, filtered by
        ' the date their labels were printed.
        Query &= " FROM tblFlowersInventoryLeftOver "

        Query &= " WHERE CompanyId = " & CompanyId.ToString & " AND DumpingReasonId IS NULL"
        Query &= " AND DateLabelsPrinted BETWEEN '" & Replace(DateFrom, "'", "''") & "' AND '" & Replace(DateTo, "'", "''") & "'"

        Dt = GetDataTable(Query, 15 * 60)

        ' These totals are subtracted from the dumped figures. Continuing the example, 100
        ' leftover stems brings 1500 down to 1400, and the outputs can go negative.
        For Each Dr As DataRow In Dt.Rows
            Stems -= Dr("Stems")
            Cost -= Dr("Cost")
            Boxes -= Dr("Boxes")
        Next

    End Sub
    ''' <summary>
    ''' Returns produced stems and boxes per flower type, color, grade and variety, with one row per
    ''' day. The Interval argument only picks this overload; without an As clause the declared
    ''' return type is Object.
    ''' </summary>
    Public Function GetProduction(ByVal CompanyId As Integer, ByVal DateFrom As Date, ByVal DateTo As Date,
                        ByVal FlowerTypeId As Integer, ByVal FlowerColorId As Integer,
                        ByVal FlowerGradeId As Integer, ByVal FlowerVariety As String,
                        ByVal DumpingReasonIds As String, ByVal Interval As Boolean)

        ' Year, month and day of assignment are selected and grouped. Each calendar day in the
        ' range therefore gets its own row per flower.
        Dim Query As String = "SELECT  qryFlowersAndComboProduced.TypeId,  qryFlowersAndComboProduced.Flower,  qryFlowersAndComboProduced.ColorId,  "
        Query &= "qryFlowersAndComboProduced.Color ,  qryFlowersAndComboProduced.GradeId,  qryFlowersAndComboProduced.Grade,  "
        Query &= " qryFlowersAndComboProduced.VarietyId,  qryFlowersAndComboProduced.Variety, SUM(qryFlowersAndComboProduced.Boxes) AS Boxes, "
        Query &= " SUM(qryFlowersAndComboProduced.Pack) AS Pack, SUM(qryFlowersAndComboProduced.Stems) AS Stems, SUM(qryFlowersAndComboProduced.TotalStems) AS TotalStems,  "
        Query &= " qryFlowersAndComboProduced.YearAssigned, qryFlowersAndComboProduced.MonthAssigned, qryFlowersAndComboProduced.DayAssigned "
        Query &= " FROM qryFlowersAndComboProduced "

        Query &= " GROUP BY  qryFlowersAndComboProduced.TypeId,  qryFlowersAndComboProduced.Flower,  qryFlowersAndComboProduced.ColorId,  qryFlowersAndComboProduced.Color, "
        Query &= " qryFlowersAndComboProduced.GradeId,   qryFlowersAndComboProduced.Grade, qryFlowersAndComboProduced.VarietyId, qryFlowersAndComboProduced.Variety, qryFlowersAndComboProduced.YearAssigned,  "
        Query &= " qryFlowersAndComboProduced.MonthAssigned, qryFlowersAndComboProduced.DayAssigned "

        ' HAVING is used because the date parts are grouping columns. The date becomes Year ×
        ' 10000 + Month × 100 + Day; month ≤ 12 and day ≤ 31 fill two digits each, so integer
        ' order matches calendar order.
        Query &= " HAVING ((qryFlowersAndComboProduced.YearAssigned * 10000 + qryFlowersAndComboProduced.MonthAssigned * 100 + qryFlowersAndComboProduced.DayAssigned) BETWEEN " & (DateFrom.Year * 10000 + DateFrom.Month * 100 + DateFrom.Day).ToString & " AND " & (DateTo.Year * 10000 + DateTo.Month * 100 + DateTo.Day).ToString & ")"

        ' -1 skips the type filter. The conditions are appended with AND after the HAVING date
        ' range, so they filter grouped rows by grouping columns.
        If FlowerTypeId <> -1 Then
            Query &= " AND (qryFlowersAndComboProduced.TypeId = " & FlowerTypeId.ToString & ") "
        End If
        ' Color uses -100, not -1, as its no-filter sentinel.
        If FlowerColorId <> -100 Then
            Query &= " AND (qryFlowersAndComboProduced.ColorId = " & FlowerColorId.ToString & ") "
        End If

        If FlowerGradeId <> -1 Then
            Query &= " AND (qryFlowersAndComboProduced.GradeId = " & FlowerGradeId.ToString & ")"
        End If
        ' Variety is matched by name rather than by VarietyId, with single quotes doubled so the
        ' name stays inside the literal.
        If FlowerVariety <> "-1" Then
            Query &= " AND (qryFlowersAndComboProduced.Variety = '" & FlowerVariety.ToString.Replace("'", "''") & "') "
        End If

        Return GetDataTable(Query)
    End Function

    ''' <summary>
    ''' Same flower totals as the overload above without per-day columns, so each flower combination
    ''' gets one row for the whole date range.
    ''' </summary>
    Public Function GetProduction(ByVal CompanyId As Integer, ByVal DateFrom As Date, ByVal DateTo As Date,
                        ByVal FlowerTypeId As Integer, ByVal FlowerColorId As Integer,
                        ByVal FlowerGradeId As Integer, ByVal FlowerVariety As String,
                        ByVal DumpingReasonIds As String)

        Dim Query As String = "SELECT  qryFlowersAndComboProduced.TypeId,  qryFlowersAndComboProduced.Flower,  qryFlowersAndComboProduced.ColorId,  "
        Query &= "qryFlowersAndComboProduced.Color ,  qryFlowersAndComboProduced.GradeId,  qryFlowersAndComboProduced.Grade,  "
        Query &= " qryFlowersAndComboProduced.VarietyId,  qryFlowersAndComboProduced.Variety, SUM(qryFlowersAndComboProduced.Boxes) AS Boxes, "
        Query &= " SUM(qryFlowersAndComboProduced.Pack) AS Pack, SUM(qryFlowersAndComboProduced.Stems) AS Stems, SUM(qryFlowersAndComboProduced.TotalStems) AS TotalStems  "
        Query &= " FROM qryFlowersAndComboProduced "

        ' Here the date range and filters sit in WHERE and run before grouping. The date-part
        ' columns need not be selected.
        Query &= " WHERE((qryFlowersAndComboProduced.YearAssigned * 10000 + qryFlowersAndComboProduced.MonthAssigned * 100 + qryFlowersAndComboProduced.DayAssigned) BETWEEN " & (DateFrom.Year * 10000 + DateFrom.Month * 100 + DateFrom.Day).ToString & " AND " & (DateTo.Year * 10000 + DateTo.Month * 100 + DateTo.Day).ToString & ")"

        If FlowerTypeId <> -1 Then
            Query &= " AND (qryFlowersAndComboProduced.TypeId = " & FlowerTypeId.ToString & ") "
        End If
        If FlowerColorId <> -100 Then
            Query &= " AND (qryFlowersAndComboProduced.ColorId = " & FlowerColorId.ToString & ") "
        End If

        If FlowerGradeId <> -1 Then
            Query &= " AND (qryFlowersAndComboProduced.GradeId = " & FlowerGradeId.ToString & ")"
        End If
        If FlowerVariety <> "-1" Then
            Query &= " AND (qryFlowersAndComboProduced.Variety = '" & FlowerVariety.ToString.Replace("'", "''") & "') "
        End If

        ' The GROUP BY comes after the optional AND filters so the appended conditions stay inside
        ' the WHERE clause.
        Query &= " GROUP BY  qryFlowersAndComboProduced.TypeId,  qryFlowersAndComboProduced.Flower,  qryFlowersAndComboProduced.ColorId,  qryFlowersAndComboProduced.Color, "
        Query &= " qryFlowersAndComboProduced.GradeId,   qryFlowersAndComboProduced.Grade, qryFlowersAndComboProduced.VarietyId, qryFlowersAndComboProduced.Variety "

        Return GetDataTable(Query)
    End Function

    ''' <summary>
    ''' Totals dumped stems and boxes per flower type, color, grade and variety id from three
    ''' sources combined with UNION ALL. Interval adds per-day rows. The declared return type is
    ''' Object.
    ''' </summary>
    Public Function GetStemsUsed(ByVal CompanyId As Integer, ByVal DateFrom As Date, ByVal DateTo As Date, ByVal FlowerTypeId As Integer, ByVal FlowerColorId As Integer,
                        ByVal FlowerGradeId As Integer, ByVal FlowerVariety As String, ByVal DumpingReasonIds As String, ByVal Interval As Boolean)

        Dim Query As String = " SELECT qryDetailedFlowersDumped.TypeId, qryDetailedFlowersDumped.Flower, qryDetailedFlowersDumped.ColorId,qryDetailedFlowersDumped.Color, "
        Query &= " qryDetailedFlowersDumped.GradeId, qryDetailedFlowersDumped.Grade, qryDetailedFlowersDumped.VarietyId, "
        ' With Interval the three date-part columns go before the sums. They must also be added to
        ' the GROUP BY and to the other two branches, or the union's column counts differ.
        If Interval Then Query &= " qryDetailedFlowersDumped.YearOut, qryDetailedFlowersDumped.MonthOut, qryDetailedFlowersDumped.DayOut, "
        Query &= " SUM(qryDetailedFlowersDumped.Boxes) AS Boxes, "
        Query &= " SUM(qryDetailedFlowersDumped.Stems) AS Stems, SUM(qryDetailedFlowersDumped.TotalStems) AS TotalStems "
        Query &= " FROM qryDetailedFlowersDumped "
        Query &= " WHERE "
        ' Dates are compared as Year × 10000 + Month × 100 + Day integers, bounds inclusive, as in
        ' GetProduction.
        Query &= " ( (qryDetailedFlowersDumped.YearOut * 10000 + qryDetailedFlowersDumped.MonthOut * 100 + qryDetailedFlowersDumped.DayOut) BETWEEN " & (DateFrom.Year * 10000 + DateFrom.Month * 100 + DateFrom.Day).ToString & " AND " & (DateTo.Year * 10000 + DateTo.Month * 100 + DateTo.Day).ToString & ") "
        ' There is no "-1" bypass here, so the reason filter is always applied. The caller must
        ' pass a non-empty list of reason ids.
        Query &= " AND ( qryDetailedFlowersDumped.DumpingReasonId IN ( " & CheckedList(DumpingReasonIds, "-?\d+") & ") )"

        ' Same sentinels as GetProduction: -1 for type and grade, -100 for color, "-1" for
        ' variety.
        If FlowerTypeId <> -1 Then
            Query &= " AND (qryDetailedFlowersDumped.TypeId = " & FlowerTypeId.ToString & ") "
        End If
        If FlowerColorId <> -100 Then
            Query &= " AND (qryDetailedFlowersDumped.ColorId = " & FlowerColorId.ToString & ") "
        End If
        If FlowerGradeId <> -1 Then
            Query &= " AND (qryDetailedFlowersDumped.GradeId = " & FlowerGradeId.ToString & ")"
        End If
        If FlowerVariety <> "-1" Then
            Query &= " AND (qryDetailedFlowersDumped.Variety = '" & FlowerVariety.ToString.Replace("'", "''") & "') "
        End If

        ' Variety is filtered by name in WHERE but grouped only by VarietyId, so the name column
        ' is absent from the output.
        Query &= " GROUP BY qryDetailedFlowersDumped.TypeId, qryDetailedFlowersDumped.Flower, qryDetailedFlowersDumped.ColorId, qryDetailedFlowersDumped.Color, "
        Query &= " qryDetailedFlowersDumped.GradeId, qryDetailedFlowersDumped.Grade, qryDetailedFlowersDumped.VarietyId "
        If Interval Then Query &= " , qryDetailedFlowersDumped.YearOut, qryDetailedFlowersDumped.MonthOut, qryDetailedFlowersDumped.DayOut "

        ' UNION ALL keeps identical rows from different sources, which a later sum per flower
        ' needs.
        Query &= " UNION ALL "

        ' The products-dumped branch repeats the first branch's filters and column order; UNION
        ' ALL matches columns by position, not by name.
        Query &= " SELECT qryDetailedProductsDumped.TypeId, qryDetailedProductsDumped.Flower, qryDetailedProductsDumped.ColorId,qryDetailedProductsDumped.Color, "
        Query &= " qryDetailedProductsDumped.GradeId, qryDetailedProductsDumped.Grade, qryDetailedProductsDumped.VarietyId, "
        If Interval Then Query &= " qryDetailedProductsDumped.YearOut, qryDetailedProductsDumped.MonthOut, qryDetailedProductsDumped.DayOut, "
        Query &= " SUM(qryDetailedProductsDumped.Boxes) AS Boxes, "
        Query &= " SUM(qryDetailedProductsDumped.Stems) AS Stems, SUM(qryDetailedProductsDumped.TotalStems) AS TotalStems "
        Query &= " FROM qryDetailedProductsDumped "

        Query &= " WHERE "
        Query &= " ( (qryDetailedProductsDumped.YearOut * 10000 + qryDetailedProductsDumped.MonthOut * 100 + qryDetailedProductsDumped.DayOut) BETWEEN " & (DateFrom.Year * 10000 + DateFrom.Month * 100 + DateFrom.Day).ToString & " AND " & (DateTo.Year * 10000 + DateTo.Month * 100 + DateTo.Day).ToString & ") "
        Query &= " AND ( qryDetailedProductsDumped.DumpingReasonId IN ( " & DumpingReasonIds.ToString & ") ) "

        If FlowerTypeId <> -1 Then
            Query &= " AND (qryDetailedProductsDumped.TypeId = " & FlowerTypeId.ToString & ") "
        End If
        If FlowerColorId <> -100 Then
            Query &= " AND (qryDetailedProductsDumped.ColorId = " & FlowerColorId.ToString & ") "
        End If
        If FlowerGradeId <> -1 Then
            Query &= " AND (qryDetailedProductsDumped.GradeId = " & FlowerGradeId.ToString & ")"
        End If

        If FlowerVariety <> "-1" Then
            Query &= " AND (qryDetailedProductsDumped.Variety = '" & FlowerVariety.ToString.Replace("'", "''") & "') "
        End If

        Query &= " GROUP BY qryDetailedProductsDumped.TypeId, qryDetailedProductsDumped.Flower, qryDetailedProductsDumped.ColorId, qryDetailedProductsDumped.Color, "
        Query &= " qryDetailedProductsDumped.GradeId, qryDetailedProductsDumped.Grade, qryDetailedProductsDumped.VarietyId "
        If Interval Then Query &= " , qryDetailedProductsDumped.YearOut, qryDetailedProductsDumped.MonthOut, qryDetailedProductsDumped.DayOut "


        Query &= " UNION ALL "

        ' The third branch reads qryDetailedProductsNoComboDumped with the same shape and filters
        ' as the two above.
        Query &= " SELECT qryDetailedProductsNoComboDumped.TypeId, qryDetailedProductsNoComboDumped.Flower, qryDetailedProductsNoComboDumped.ColorId,qryDetailedProductsNoComboDumped.Color, "
        Query &= " qryDetailedProductsNoComboDumped.GradeId, qryDetailedProductsNoComboDumped.Grade, qryDetailedProductsNoComboDumped.VarietyId, "
        If Interval Then Query &= " qryDetailedProductsNoComboDumped.YearOut, qryDetailedProductsNoComboDumped.MonthOut, qryDetailedProductsNoComboDumped.DayOut, "
        Query &= " SUM(qryDetailedProductsNoComboDumped.Boxes) AS Boxes, "
        Query &= " SUM(qryDetailedProductsNoComboDumped.Stems) AS Stems, SUM(qryDetailedProductsNoComboDumped.TotalStems) AS TotalStems "
        Query &= " FROM qryDetailedProductsNoComboDumped "

        Query &= " WHERE "
        Query &= " ( (qryDetailedProductsNoComboDumped.YearOut * 10000 + qryDetailedProductsNoComboDumped.MonthOut * 100 + qryDetailedProductsNoComboDumped.DayOut) BETWEEN " & (DateFrom.Year * 10000 + DateFrom.Month * 100 + DateFrom.Day).ToString & " AND " & (DateTo.Year * 10000 + DateTo.Month * 100 + DateTo.Day).ToString & ") "
        Query &= " AND ( qryDetailedProductsNoComboDumped.DumpingReasonId IN ( " & DumpingReasonIds.ToString & ") ) "

        If FlowerTypeId <> -1 Then
            Query &= " AND (qryDetailedProductsNoComboDumped.TypeId = " & FlowerTypeId.ToString & ") "
        End If
        If FlowerColorId <> -100 Then
            Query &= " AND (qryDetailedProductsNoComboDumped.ColorId = " & FlowerColorId.ToString & ") "
        End If
        If FlowerGradeId <> -1 Then
            Query &= " AND (qryDetailedProductsNoComboDumped.GradeId = " & FlowerGradeId.ToString & ")"
        End If
        If FlowerVariety <> "-1" Then
            Query &= " AND (qryDetailedProductsNoComboDumped.Variety = '" & FlowerVariety.ToString.Replace("'", "''") & "') "
        End If


        Query &= " GROUP BY qryDetailedProductsNoComboDumped.TypeId, qryDetailedProductsNoComboDumped.Flower, qryDetailedProductsNoComboDumped.ColorId, qryDetailedProductsNoComboDumped.Color, "
        Query &= " qryDetailedProductsNoComboDumped.GradeId, qryDetailedProductsNoComboDumped.Grade, qryDetailedProductsNoComboDumped.VarietyId "
        ' The Interval grouping must be kept consistent across all three branches, just as the
        ' select lists are.
        If Interval Then Query &= " , qryDetailedProductsNoComboDumped.YearOut, qryDetailedProductsNoComboDumped.MonthOut, qryDetailedProductsNoComboDumped.DayOut "

        Return GetDataTable(Query)
    End Function

    ''' <summary>
    ''' Sums hours, boxes, units, stems, payments, sales and employees from qryWorkOrdersReport over
    ''' an inclusive day range. The caller chooses the grouping columns, the date field and the
    ''' filters.
    ''' </summary>
    Public Function GetWorkOrdersReport(ByVal Columns As String, ByVal TaskIds As String, ByVal ProductIds As String,
                ByVal CustomerIds As String, ByVal WorkTypeId As Integer, ByVal DateFrom As String, ByVal DateTo As String,
                ByVal SortBy As String, ByVal SortMode As String, ByVal DateId As Integer) As DataTable

        ' No comma is inserted after the column list, so Columns must end with one, e.g.
        ' "TaskId,ProductId,". An empty Columns gives a single ungrouped total row.
        Dim Query As String = "SELECT " & CheckedList(Columns)

        Query &= " SUM(HoursWorked) AS HoursWorked, SUM(Boxes) AS Boxes, SUM(Units) AS Units, SUM(TotalStems) AS Stems, "
        Query &= " SUM(TotalPayment) AS TotalPayment, SUM(TotalSold) AS TotalSold, SUM(Employees) AS Employees "
        Query &= " FROM qryWorkOrdersReport "

        ' DateId 0 filters on DateAssigned; any other value filters on DueDate.
        If DateId = 0 Then
            ' Appending 00:00 and 23:59 stretches date-only strings across whole days. DateFrom
            ' and DateTo must therefore carry no time part.
            Query &= " WHERE (DateAssigned >= '" & Replace(DateFrom, "'", "''") & " 00:00') AND (DateAssigned <= '" & Replace(DateTo, "'", "''") & " 23:59') "
        Else
            Query &= " WHERE (DueDate >= '" & Replace(DateFrom, "'", "''") & " 00:00') AND (DueDate <= '" & Replace(DateTo, "'", "''") & " 23:59') "
        End If

        ' Each list filter is skipped for "-1" and otherwise checked against the integer pattern.
        If TaskIds <> "-1" Then Query &= " AND TaskId IN (" & CheckedList(TaskIds, "-?\d+") & ") "
        If ProductIds <> "-1" Then Query &= " AND ProductId IN (" & CheckedList(ProductIds, "-?\d+") & ") "
        If CustomerIds <> "-1" Then Query &= " AND CustomerId IN (" & CheckedList(CustomerIds, "-?\d+") & ") "
        ' WorkTypeId -1 means no filter, 0 keeps rows without a work group, and any other value
        ' keeps rows with one.
        If WorkTypeId <> -1 Then
            If WorkTypeId = 0 Then
                Query &= " AND WorkGroupId IS NULL "
            Else
                Query &= " AND WorkGroupId IS NOT NULL "
            End If
        End If

        ' Drops the trailing comma for GROUP BY: "TaskId,ProductId," becomes "TaskId,ProductId".
        ' The length check keeps Substring from failing on an empty string.
        If Columns.Length > 0 Then Query &= " GROUP BY " & Columns.Substring(0, Columns.Length - 1)
        Query &= " ORDER BY " & CheckedList(SortBy) & " " & CheckedList(SortMode, "ASC|DESC")

        Return GetDataTable(Query, 15 * 60)
    End Function
    ''' <summary>
    ''' Runs GetBOMConsumptionsReport on its own connection and keeps only the result columns named
    ''' in the comma-separated columns argument. It returns Nothing on any exception and is declared
    ''' without a return type.
    ''' </summary>
    Public Function GetBOMStems(ByVal columns As String, ByVal CustomersIds As String, ByVal BOMId As Integer, ByVal BatchId As Integer, ByVal DateFrom As String, ByVal DateTo As String)
        Dim DT As New Data.DataTable
        ' This method opens its own SqlConnection from the inherited ConnectionString rather than
        ' going through GetDataTable.
        Dim SQlConecction As New SqlConnection(ConnectionString)
        Dim SQlCommand As New SqlCommand
        Dim SQlDataAdapter As New SqlClient.SqlDataAdapter
        Dim ColumnsList As List(Of String)
        Dim ColumnsArray() As String

        Try
            SQlConecction.Open()
            SQlCommand.Connection = SQlConecction
            SQlCommand.CommandText = ""
            SQlCommand.CommandType = Data.CommandType.StoredProcedure
            SQlCommand.CommandText = "GetBOMConsumptionsReport"
            ' AddWithValue infers each parameter's type from the .NET value, so the date strings
            ' travel as text and the two ids as int.
            SQlCommand.Parameters.AddWithValue("@DatePlannedFrom", DateFrom)
            SQlCommand.Parameters.AddWithValue("@DatePlannedTo", DateTo)
            ' CustomersIds is sent as a single string, and the procedure receives it as
            ' @CustomerId.
            SQlCommand.Parameters.AddWithValue("@CustomerId", CustomersIds.ToString)
            SQlCommand.Parameters.AddWithValue("@BOMId", BOMId)
            SQlCommand.Parameters.AddWithValue("@BatchId", BatchId)
            SQlDataAdapter.SelectCommand = SQlCommand
            SQlDataAdapter.Fill(DT)
            ColumnsList = New List(Of String)
            ' Splitting on "," keeps any spaces, so "Boxes, Stems" yields " Stems", which matches
            ' no column and is dropped below.
            ColumnsArray = columns.Split(","c)
            For ColumnsSelected As Integer = 0 To ColumnsArray.Length - 1
                ColumnsList.Add(ColumnsArray(ColumnsSelected))
            Next
            ' ToArray copies the columns first, because removing from DT.Columns while enumerating
            ' it directly would throw.
            For Each ColumnTemp As DataColumn In DT.Columns.Cast(Of DataColumn)().ToArray()
                ' Matching is exact, and case-sensitive because List.Contains uses string
                ' equality. Every column not named is removed; a column named but absent is
                ' ignored.
                If ColumnsList.Contains(ColumnTemp.ColumnName.ToString) = False Then
                    DT.Columns.Remove(ColumnTemp)
                End If

            Next
            SQlCommand.Parameters.Clear()
            SQlCommand.CommandText = ""
        Catch ex As Exception
            ' Any failure, whether opening, executing or filtering, turns the result into Nothing,
            ' so callers must check for it.
            DT = Nothing
        Finally
            ' The Finally block runs on success and on failure, releasing the connection and
            ' command either way.
            SQlConecction.Close()
            SQlConecction.Dispose()
            SQlCommand.Dispose()
        End Try
        Return DT
    End Function
    ''' <summary>
    ''' Hands work-order report filters to GetProductionWorkOrdersReport. It differs from
    ''' GetWorkOrdersReport by adding final customers, a company code and an additional-tasks flag.
    ''' </summary>
    Public Function GetWorkOrdersReportTemp(ByVal Columns As String, ByVal TaskIds As String, ByVal ProductIds As String,
                        ByVal CustomerIds As String, ByVal FinalCustomerIds As String, ByVal WorkTypeId As Integer, ByVal DateFrom As String, ByVal DateTo As String,
                        ByVal SortBy As String, ByVal SortMode As String, ByVal DateId As Integer, ByVal CompanyCode As String,
                        ByVal HasAddiotalTasks As Integer) As DataTable

        ' As in GetWorkOrdersReport, Columns arrives with a trailing comma, which Remove strips,
        ' e.g. "TaskId," to "TaskId". An empty string is passed unchanged.
        Dim ColumnsIntoSP As String = If(Columns.Length > 0, Columns.Remove(Columns.Length - 1), Columns)

        Dim StroredProcedureName As String = "[GetProductionWorkOrdersReport]"

        ' Parameter names, including the spelling of @HasAddiotalTasks, must match those the
        ' procedure declares.
        Return GetDataTableInStoredProcedure(StroredProcedureName, New SqlClient.SqlParameter() {
                                       New SqlClient.SqlParameter("@Columns", ColumnsIntoSP),
                                       New SqlClient.SqlParameter("@TaskIds", TaskIds),
                                       New SqlClient.SqlParameter("@ProductIds", ProductIds),
                                       New SqlClient.SqlParameter("@CustomerIds", CustomerIds),
                                       New SqlClient.SqlParameter("@FinalCustomerIds", FinalCustomerIds),
                                       New SqlClient.SqlParameter("@WorkTypeId", WorkTypeId),
                                       New SqlClient.SqlParameter("@DateFrom", DateFrom),
                                       New SqlClient.SqlParameter("@DateTo", DateTo),
                                       New SqlClient.SqlParameter("@SortBy", SortBy),
                                       New SqlClient.SqlParameter("@SortMode", SortMode),
                                       New SqlClient.SqlParameter("@DateId", DateId),
                                       New SqlClient.SqlParameter("@CompanyCode", CompanyCode),
                                       New SqlClient.SqlParameter("@HasAddiotalTasks", HasAddiotalTasks)
                                       }
                                         )
    End Function
    ''' <summary>
    ''' Runs one T-SQL batch that gathers hardgood needs for order lines whose production work
    ''' orders were assigned in the window. It aggregates them per day and line, and drops its
    ''' temporary tables at the end.
    ''' </summary>
    Public Function GetProductionUsedHardgoods(ByVal DateFrom As Date, ByVal DateTo As Date) As DataTable
        ' #ProducedOrderLines collects the order line ids first, so the three views below filter
        ' on one shared set. Formatting with InvariantCulture and yyyyMMdd HH:mm keeps the date
        ' literal identical under any current culture.
        Dim Query As String = " CREATE TABLE  #ProducedOrderLines (OrderLineId int NOT NULL) " &
            " INSERT INTO #ProducedOrderLines " &
            "SELECT  OrderLineId FROM tblProductionWorkOrderLines INNER JOIN tblProductionWorkOrders ON tblProductionWorkOrders.ProductionWorkOrderId = tblProductionWorkOrderLines.ProductionWorkOrderId  WHERE tblProductionWorkOrders.DateAssigned BETWEEN '" & DateFrom.ToString("yyyyMMdd HH:mm", System.Globalization.CultureInfo.InvariantCulture) & "' AND '" & DateTo.ToString("yyyyMMdd HH:mm", System.Globalization.CultureInfo.InvariantCulture) & "' "

        ' #HardgoodNeeds holds rows from three sources, so the final grouping can treat them
        ' together.
        Query &= " CREATE TABLE  #HardgoodNeeds (ShortDateAssigned smalldatetime,  LineId INT, ProductId INT, RecipeId INT, ProductName VARCHAR (100),   Bunches INT, BoxesProduced INT,  BoxesToProduce INT, BunchesProduced DECIMAL(18,2), BunchesToProduce  DECIMAL (18,2),  QuantityProduced INT , QuantityToProduce INT , TotalQuantityToProduceCost  DECIMAL (18,2),  TotalQuantityProducedCost DECIMAL (18,2)) "

        ' The three UNION ALL branches read the order, combo and box hardgood-need views with
        ' identical column lists. ShortDateAssigned rebuilds the date from month, day and year,
        ' dropping the time so rows from one day group together.
        Query &= "INSERT INTO  #HardgoodNeeds " & 'Flowers data 
            "   SELECT  CAST(CAST(MONTH(DateAssigned) AS varchar) + '/' + CAST(DAY(DateAssigned) AS varchar)  + '/' + CAST(YEAR(DateAssigned) AS varchar) AS smalldatetime) AS ShortDateAssigned,  LineId, ProductId, RecipeId, ProductName, Bunches, BoxesProduced, BoxesToProduce, Bunches * BoxesProduced AS BunchesProduced, Bunches * BoxesToProduce AS BunchesToProduce,   QuantityProduced , QuantityToProduce , TotalQuantityToProduceCost , TotalQuantityProducedCost  FROM qryProductionOrdersOrderHardgoodNeeds  WHERE LineId IN(SELECT OrderLineId FROM #ProducedOrderLines)  " & 'Combo data 
            " UNION ALL  SELECT  CAST(CAST(MONTH(DateAssigned) AS varchar) + '/' + CAST(DAY(DateAssigned) AS varchar)  + '/' + CAST(YEAR(DateAssigned) AS varchar) AS smalldatetime) AS ShortDateAssigned,  LineId, ProductId, RecipeId, ProductName, Bunches, BoxesProduced, BoxesToProduce, Bunches * BoxesProduced AS BunchesProduced, Bunches * BoxesToProduce AS BunchesToProduce,   QuantityProduced , QuantityToProduce , TotalQuantityToProduceCost , TotalQuantityProducedCost  FROM    qryProductionOrdersComboHardgoodNeeds  WHERE LineId IN(SELECT OrderLineId FROM #ProducedOrderLines)  " & 'Box data 
            " UNION ALL  SELECT  CAST(CAST(MONTH(DateAssigned) AS varchar) + '/' + CAST(DAY(DateAssigned) AS varchar)  + '/' + CAST(YEAR(DateAssigned) AS varchar) AS smalldatetime) AS ShortDateAssigned,  LineId, ProductId, RecipeId, ProductName, Bunches, BoxesProduced, BoxesToProduce, Bunches * BoxesProduced AS BunchesProduced, Bunches * BoxesToProduce AS BunchesToProduce,   QuantityProduced , QuantityToProduce , TotalQuantityToProduceCost , TotalQuantityProducedCost  FROM  qryProductionOrdersBoxesHardgoodNeeds  WHERE LineId IN(SELECT OrderLineId FROM #ProducedOrderLines) "


        ' Quantities and costs are summed per day, line, product and recipe. BunchesProduced and
        ' BunchesToProduce are recomputed from grouped columns rather than summed, so they are not
        ' multiplied by the number of merged rows.
        Query &= " SELECT ShortDateAssigned, LineId, ProductId, RecipeId, ProductName, Bunches, BoxesProduced, BoxesToProduce,  Bunches * BoxesProduced AS BunchesProduced, Bunches * BoxesToProduce AS BunchesToProduce, SUM(QuantityProduced) AS QuantityProduced ,  SUM(QuantityToProduce) AS QuantityToProduce, SUM(TotalQuantityToProduceCost) AS TotalQuantityToProduceCost, SUM(TotalQuantityProducedCost) AS TotalQuantityProducedCost   FROM #HardgoodNeeds " &
            " GROUP BY ShortDateAssigned, LineId, ProductId, RecipeId, ProductName, Bunches, BoxesProduced, BoxesToProduce,  Bunches * BoxesProduced , Bunches * BoxesToProduce "

        ' The temporary tables belong to the connection's session. Dropping them at the end of the
        ' batch leaves nothing behind for the next command on that connection.
        Query &= " DROP TABLE #ProducedOrderLines  DROP TABLE #HardgoodNeeds "

        Return GetDataTable(Query)
    End Function

    ''' <summary>
    ''' Counts tracked hardgood boxes and sums units and cost per ShortDateOut within a DateOut
    ''' window, optionally restricted to dumping reasons.
    ''' </summary>
    Public Function GetHardgoodsUnitsTracking(ByVal DateFrom As Date, ByVal DateTo As Date, ByVal DumpingReasonIds As String) As DataTable

        Dim Query As String
        ' The reason filter is dropped whenever "-1" appears anywhere in DumpingReasonIds, for
        ' example in "4,-1". Otherwise the checked id list is applied. The date bounds use the
        ' same invariant yyyyMMdd HH:mm format as GetProductionUsedHardgoods.
        Query = (" SELECT ShortDateOut, COUNT(*) AS Boxes, SUM(Units) AS Units, SUM(Units * Cost) AS Cost  " &
        " FROM qryHardgoodUnitsTracking  " &
        " WHERE DateOut BETWEEN '" & DateFrom.ToString("yyyyMMdd HH:mm", System.Globalization.CultureInfo.InvariantCulture) & "' AND " &
        "'" & DateTo.ToString("yyyyMMdd HH:mm", System.Globalization.CultureInfo.InvariantCulture) & "' ") +
        IIf(DumpingReasonIds.IndexOf("-1") = -1, "AND DumpingReasonId IN(" & CheckedList(DumpingReasonIds, "-?\d+") & ") ", "") +
        " GROUP BY ShortDateOut "

        Return GetDataTable(Query)
    End Function
    ''' <summary>
    ''' Returns every column of qryProductionOrderLines whose chosen date column falls within whole
    ''' days, optionally filtered by customer and final customer.
    ''' </summary>
    Public Function GetProductionOrderLinesReport(ByVal CustomerIds As String, ByVal FinalCustomerIds As String, ByVal DateColumn As String, ByVal DateFrom As Date, ByVal DateTo As Date) As DataTable
        ' DateColumn is passed through CheckedList because it is a column name, not a value. The
        ' bounds run from 00:00 of DateFrom to 23:59 of DateTo, and each id filter is skipped if
        ' its list contains "-1".
        Dim Query As String = ("SELECT * FROM qryProductionOrderLines WHERE " & CheckedList(DateColumn) & " BETWEEN '" & DateFrom.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 00:00' AND '" & DateTo.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 23:59' ") +
            IIf(CustomerIds.IndexOf("-1") = -1, " AND CustomerId IN(" & CheckedList(CustomerIds, "-?\d+") & ")", "") +
        IIf(FinalCustomerIds.IndexOf("-1") = -1, " AND FinalCustomerId IN(" & CheckedList(FinalCustomerIds, "-?\d+") & ")", "")
        ' Passes 60 * 60 = 3600 as the second argument, four times the 900 used by the other
        ' long-running reports here.
        Return GetDataTable(Query, 60 * 60)
    End Function
    ''' <summary>
    ''' Lists each employee assignment on a production work order, with its rates, break time,
    ''' minutes and hours worked and payment, along with the work order's ProductionGroup.
    ''' </summary>
    Public Function GetProductionWorkOrderReport(ByVal DateFrom As String, ByVal DateTo As String) As DataTable
        Dim Query As String

        Query = "SELECT tblproductionworkorderemployees.ProductionWorkOrderEmployeeId,tblproductionworkorderemployees.ProductionWorkOrderId,tblproductionworkorderemployees.EmployeeId, "
        Query &= "tblproductionworkorderemployees.DateAssigned,tblproductionworkorderemployees.DateFinished,tblproductionworkorderemployees.BaseHourlyRate,tblproductionworkorderemployees.PaymentAmount, "
        Query &= "tblproductionworkorderemployees.HourlyRate,tblproductionworkorderemployees.BreakMinutes,tblproductionworkorderemployees.BreakHours,tblproductionworkorderemployees.MinutesWorked, "
        Query &= "tblproductionworkorderemployees.HoursWorked,tblproductionworkorders.ProductionGroup FROM tblproductionworkorderemployees INNER JOIN tblproductionworkorders "
        ' The date range sits in the INNER JOIN's ON clause. For an inner join this filters
        ' exactly as a WHERE clause would.
        Query &= "ON tblproductionworkorderemployees.ProductionWorkOrderId = tblproductionworkorders.ProductionWorkOrderId and tblproductionworkorderemployees.dateassigned >= '" & Replace(DateFrom, "'", "''") & " 00:00:00' "
        ' 23:59:59 on the closing day keeps assignments made at any second of that day.
        Query &= "AND tblproductionworkorderemployees.dateassigned <= '" & Replace(DateTo, "'", "''") & " 23:59:59'"
        Return GetDataTable(Query, 60 * 60)
    End Function

End Class
