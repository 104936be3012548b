' Reads finished production work for employees from three sources and turns it into hours and pay:
' support work rows in tblProductionWork, individual orders from qryWorkOrderEarnings or
' qryProductionWorkOrderLines, and group orders, whose per-employee times are joined to a group
' totals query and tblOrderLines. Pay follows one rule throughout. Rows with an hourly type earn
' hours times Payment. Other rows earn Payment times Boxes times Pack, and for group orders that
' amount is shared by the employee's part of the group's hours. The first overload applies the
' rule in VB over the returned rows, while the string-date methods apply it in SQL through a temp
' table and bind @DateFrom and @DateTo via DateRangeParameters and GetParameterizedDataTable. The
' two update methods rewrite start or finish times in one transaction and re-derive a group
' order's earliest start or latest finish from its member rows.
Imports System.Data.SqlClient
Imports System.Globalization

Partial Public Class DataManagerProduction
    Inherits DataManagerCommon

    ''' <summary>
    ''' Returns every matching work row for one employee and fills the ByRef outputs with total
    ''' hours, total pay, the earliest start and the last finish. All four outputs are reset before
    ''' the loop, so they hold zero or Nothing when no rows match.
    ''' </summary>
    Public Function GetEmployeeWork(ByVal CompanyId As Integer, ByVal EmployeeId As Integer, ByVal DateFrom As Date, ByVal DateTo As Date, ByRef HoursWorked As Single, ByRef Payment As Single, ByRef StartDate As Date, ByRef FinishDate As Date) As DataTable
        Dim sqlSelect As String
        ' The literal columns give support work the same shape as the other two SELECTs so UNION
        ' ALL can stack them; Boxes and Pack are 0 and PaymentTypeId is 1. Hours come from whole
        ' minutes divided by 60 as a float, so 90 minutes gives 1.5.
        sqlSelect = "SELECT WorkId, 'SupportWork' AS WorkType, DateAssigned, DateFinished, '-' AS Name, '-' AS BoxCode, "
        sqlSelect &= " 0 AS Boxes, 0 AS Pack, Payment, 1 AS PaymentTypeId, CAST(DATEDIFF([Minute], DateAssigned, DateFinished) AS FLOAT) / 60 AS HoursWorked, 0 AS TotalHoursWorked, 1 AS Employees"
        sqlSelect &= " FROM tblProductionWork"
        sqlSelect &= " WHERE CompanyId = " & CompanyId.ToString
        sqlSelect &= " AND EmployeeId = " & EmployeeId.ToString
        ' Dates are written as yyyyMMdd with the invariant culture, so the text does not change
        ' with the machine's culture, and the 12:00 AM and 11:59 PM suffixes widen the range to
        ' whole days, inclusive at minute precision.
        sqlSelect &= " AND DateAssigned >= '" & DateFrom.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 12:00 AM'"
        sqlSelect &= " AND DateAssigned <= '" & DateTo.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 11:59 PM'"
        sqlSelect &= " AND DateFinished IS NOT NULL"
        ' Rows that belong to a work group are left to the third branch, so no group work is
        ' counted twice.
        sqlSelect &= " AND WorkGroupId IS NULL"

        sqlSelect &= " UNION ALL "
        ' Individual orders expose their WorkOrderId under the WorkId column so the union keeps
        ' one key column.
        sqlSelect &= "SELECT WorkOrderId AS WorkId, 'IndividualOrder' AS WorkType, DateAssigned, DateFinished, "
        sqlSelect &= " Name, BoxCode, Boxes, Pack, Payment, PaymentTypeId, CAST(DATEDIFF([Minute], DateAssigned, DateFinished) AS FLOAT) / 60 AS HoursWorked, 0 AS TotalHoursWorked, 1 AS Employees"
        sqlSelect &= " FROM qryWorkOrderEarnings"
        sqlSelect &= " WHERE CompanyId = " & CompanyId.ToString
        sqlSelect &= " AND EmployeeId = " & EmployeeId.ToString
        sqlSelect &= " AND DateAssigned >= '" & DateFrom.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 12:00 AM'"
        sqlSelect &= " AND DateAssigned <= '" & DateTo.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 11:59 PM'"
        sqlSelect &= " AND DateFinished IS NOT NULL"
        sqlSelect &= " AND WorkGroupId IS NULL"

        sqlSelect &= " UNION ALL "
        ' Group work takes each employee's own times from tblProductionWork, but Boxes, Payment,
        ' PaymentTypeId, the group's total hours and its head count come from
        ' qryWorkGroupsProduction, and Name, BoxCode and Pack come from the order line.
        sqlSelect &= "SELECT tblProductionWork.WorkId, 'WorkGroupOrder' AS WorkType, tblProductionWork.DateAssigned, tblProductionWork.DateFinished, tblOrderLines.Name,"
        sqlSelect &= " tblOrderLines.BoxCode, qryWorkGroupsProduction.Boxes, tblOrderLines.Pack, qryWorkGroupsProduction.Payment,"
        sqlSelect &= " qryWorkGroupsProduction.PaymentTypeId,"
        sqlSelect &= " CAST(DATEDIFF([Minute], tblProductionWork.DateAssigned, tblProductionWork.DateFinished) AS FLOAT) / 60 AS HoursWorked,"
        sqlSelect &= " qryWorkGroupsProduction.HoursWorked AS TotalHoursWorked, qryWorkGroupsProduction.Employees"
        sqlSelect &= " FROM tblProductionWork INNER JOIN"
        sqlSelect &= " qryWorkGroupsProduction ON tblProductionWork.CompanyId = qryWorkGroupsProduction.CompanyId AND"
        sqlSelect &= " tblProductionWork.WorkOrderId = qryWorkGroupsProduction.WorkOrderId INNER JOIN"
        sqlSelect &= " tblOrderLines ON qryWorkGroupsProduction.LineId = tblOrderLines.LineId"
        sqlSelect &= " WHERE tblProductionWork.CompanyId = " & CompanyId.ToString
        sqlSelect &= " AND tblProductionWork.EmployeeId = " & EmployeeId.ToString
        sqlSelect &= " AND tblProductionWork.DateAssigned >= '" & DateFrom.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 12:00 AM'"
        sqlSelect &= " AND tblProductionWork.DateAssigned <= '" & DateTo.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 11:59 PM'"
        sqlSelect &= " AND tblProductionWork.DateFinished IS NOT NULL"
        ' ORDER BY sorts the whole union. The loop depends on this order: the first row supplies
        ' StartDate and the last row supplies FinishDate.
        sqlSelect &= " ORDER BY DateAssigned, DateFinished"

        Dim dta As DataTable
        dta = GetDataTable(sqlSelect)
        Dim dtr As DataRow
        Dim DateAssigned As Date
        Dim DateFinished As Date
        Dim WorkingTime As TimeSpan

        HoursWorked = 0
        Payment = 0
        StartDate = Nothing
        FinishDate = Nothing
        ' Each row adds its hours to the total and adds pay by the rule that matches its payment
        ' type and work type.
        For Each dtr In dta.Rows
            DateAssigned = dtr("DateAssigned")
            DateFinished = dtr("DateFinished")
            ' StartDate is compared with the default Date, so it is set only once, from the first
            ' row, which is the earliest DateAssigned.
            If StartDate = Nothing Then
                StartDate = dtr("DateAssigned")
            End If
            HoursWorked += dtr("HoursWorked")
            ' Hourly rows pay hours times rate; for example, 1.5 hours at a Payment of 12 adds 18.
            If dtr("PaymentTypeId") = PaymentTypes.Hourly Then
                Payment += dtr("HoursWorked") * dtr("Payment")
            Else
                If dtr("WorkType") = "WorkGroupOrder" Then
                    If dtr("TotalHoursWorked") > 0 Then
                        ' A group's piece amount is shared by hours. For example, Payment 0.5
                        ' times 100 boxes times Pack 6 is 300, and an employee who worked 2 of the
                        ' group's 8 hours adds 75.
                        Payment += dtr("Payment") * dtr("Boxes") * dtr("Pack") * (dtr("HoursWorked") / dtr("TotalHoursWorked"))
                    Else
                        ' When the group has no recorded hours, the amount is split evenly
                        ' instead; 300 shared by 3 employees adds 100 each.
                        Payment += (dtr("Payment") * dtr("Boxes") * dtr("Pack")) / dtr("Employees")
                    End If
                Else
                    ' Individual orders, and support rows that are not hourly, earn the full piece
                    ' amount.
                    Payment += (dtr("Payment") * dtr("Boxes") * dtr("Pack"))
                End If
            End If
        Next
        ' DateFinished still holds the last row's value after the loop. With no rows it is the
        ' default Date, so FinishDate stays at its reset value.
        Try
            FinishDate = DateFinished
        Catch

        End Try
        ' The detail rows are returned alongside the totals so a caller can show what the totals
        ' were built from.
        Return dta

    End Function

    ''' <summary>
    ''' Multi-employee version that prices rows in SQL instead of VB and returns one row per
    ''' employee, or one per employee and day when DailyResults is set. Everything runs as one batch
    ''' on one connection.
    ''' </summary>
    Public Function GetEmployeeWork(ByVal CompanyId As Integer, ByVal EmployeeIds As String, ByVal DateFrom As String, ByVal DateTo As String, ByVal DailyResults As Boolean) As DataTable
        Dim sqlSelect As String
        ' EmployeeIdList is placed inside each IN (...) filter, so all three branches select the
        ' same employees.
        Dim EmployeeIdList As String = ToIdList(EmployeeIds)
        ' The #temp column order matches the column order of each SELECT in the union, because
        ' INSERT INTO #temp SELECT fills by position. TotalPayment starts at 0 and is filled in by
        ' the UPDATEs.
        sqlSelect = " CREATE TABLE #temp (WorkId int, EmployeeId int, WorkType varchar(30), DateAssigned smalldatetime, DateFinished smalldatetime, Name varchar(100), BoxCode varchar(10), "
        sqlSelect &= " Boxes int, Pack int, Payment float, PaymentTypeId int, HoursWorked float, TotalHoursWorked float, Employees int, TotalPayment Float) "
        sqlSelect &= " INSERT INTO #temp "
        sqlSelect &= " SELECT     WorkId, EmployeeId ,  'SupportWork' AS WorkType, DateAssigned, DateFinished, '-' AS Name, '-' AS BoxCode, 0 AS Boxes, 0 AS Pack, Payment, 1 AS PaymentTypeId, "
        sqlSelect &= " CAST(DATEDIFF(Minute, DateAssigned, DateFinished) AS FLOAT) / 60 AS HoursWorked, 0 AS TotalHoursWorked, 1 AS Employees, 0 AS TotalPayment "
        sqlSelect &= " FROM tblProductionWork "
        ' Each date parameter is concatenated with a time as text, and SQL Server converts the
        ' result when comparing it with DateAssigned. DateFrom and DateTo must therefore be date
        ' strings the server can read. Both bounds are inclusive.
        sqlSelect &= " WHERE     (CompanyId = " & CompanyId.ToString & ") AND (DateAssigned >= @DateFrom + ' 00:00') AND (DateAssigned <= @DateTo + ' 23:59') AND "
        sqlSelect &= " (DateFinished IS NOT NULL) AND (WorkGroupId IS NULL)  AND EmployeeId IN (" & EmployeeIdList & ")"
        sqlSelect &= " UNION ALL "
        sqlSelect &= " SELECT WorkOrderId AS WorkId, EmployeeId, 'IndividualOrder' AS WorkType, DateAssigned, DateFinished, Name, BoxCode, Boxes, Pack, Payment, PaymentTypeId, "
        sqlSelect &= " CAST(DATEDIFF(Minute, DateAssigned, DateFinished) AS FLOAT) / 60 AS HoursWorked, 0 AS TotalHoursWorked, 1 AS Employees, 0 AS TotalPayment "
        sqlSelect &= " FROM qryWorkOrderEarnings "
        sqlSelect &= " WHERE     (CompanyId = " & CompanyId.ToString & ") AND (DateAssigned >= @DateFrom + ' 00:00') AND (DateAssigned <= @DateTo + ' 23:59') AND "
        sqlSelect &= " (DateFinished IS NOT NULL) AND (WorkGroupId IS NULL)  AND EmployeeId IN (" & EmployeeIdList & ")"
        sqlSelect &= " UNION ALL "
        sqlSelect &= " SELECT     tblProductionWork.WorkId, tblProductionWork.EmployeeId, 'WorkGroupOrder' AS WorkType, tblProductionWork.DateAssigned, tblProductionWork.DateFinished, tblOrderLines.Name, "
        sqlSelect &= " tblOrderLines.BoxCode, qryWorkGroupsProduction.Boxes, tblOrderLines.Pack, qryWorkGroupsProduction.Payment, "
        sqlSelect &= " qryWorkGroupsProduction.PaymentTypeId, CAST(DATEDIFF(Minute, tblProductionWork.DateAssigned, tblProductionWork.DateFinished) AS FLOAT) "
        sqlSelect &= " / 60 AS HoursWorked, qryWorkGroupsProduction.HoursWorked AS TotalHoursWorked, qryWorkGroupsProduction.Employees, 0 AS TotalPayment "
        sqlSelect &= " FROM  tblProductionWork INNER JOIN "
        sqlSelect &= " qryWorkGroupsProduction ON tblProductionWork.CompanyId = qryWorkGroupsProduction.CompanyId AND "
        sqlSelect &= " tblProductionWork.WorkOrderId = qryWorkGroupsProduction.WorkOrderId INNER JOIN "
        sqlSelect &= " tblOrderLines ON qryWorkGroupsProduction.LineId = tblOrderLines.LineId "
        sqlSelect &= " WHERE     (tblProductionWork.CompanyId = " & CompanyId.ToString & ") AND (tblProductionWork.DateAssigned >= @DateFrom + ' 00:00') AND "
        sqlSelect &= " (tblProductionWork.DateAssigned <= @DateTo + ' 23:59 ') AND (tblProductionWork.DateFinished IS NOT NULL) AND tblProductionWork.EmployeeId IN (" & EmployeeIdList & ")"

        ' The three UPDATEs repeat the VB pay rule of the first overload. Their WHERE clauses do
        ' not overlap (type 1; group and not type 1; non-group and not type 1), so each row is
        ' priced exactly once.
        sqlSelect &= " UPDATE #temp SET "
        sqlSelect &= " TotalPayment = HoursWorked * Payment "
        sqlSelect &= " WHERE PaymentTypeId = 1 "
        sqlSelect &= " UPDATE #temp SET "
        ' Using the same numbers as above, 0.5 times 100 times 6 times 2 hours divided by 8 total
        ' hours gives 75. When TotalHoursWorked is 0, 300 is divided by Employees instead.
        sqlSelect &= " TotalPayment = CASE WHEN TotalHoursWorked > 0 THEN (Payment * Boxes * Pack * HoursWorked) / TotalHoursWorked ELSE  (Payment * Boxes * Pack) / Employees END "
        sqlSelect &= " WHERE WorkType = 'WorkGroupOrder' AND PaymentTypeId <> 1 "
        sqlSelect &= " UPDATE #temp SET "
        sqlSelect &= " TotalPayment = Payment * Boxes * Pack "
        sqlSelect &= " WHERE WorkType <> 'WorkGroupOrder' AND PaymentTypeId <> 1 "
        ' The final SELECT totals pay and hours per employee. Only this SELECT returns rows, so it
        ' is what fills the returned table.
        sqlSelect &= " SELECT EmployeeId, "
        If DailyResults Then
            ' Month, day and year are joined as text and cast back to smalldatetime to drop the
            ' time of day. For example, an entry at 14:30 on the 5th of a month becomes midnight
            ' of the 5th.
            sqlSelect &= " CAST(CAST(MONTH(DateAssigned) AS varchar) + '/' + CAST(DAY(DateAssigned) AS varchar) + '/' + CAST(YEAR(DateAssigned) AS varchar) AS smalldatetime) AS DateAssigned, "
            sqlSelect &= " CAST(CAST(MONTH(DateFinished) AS varchar) + '/' + CAST(DAY(DateFinished) AS varchar) + '/' + CAST(YEAR(DateFinished) AS varchar) AS smalldatetime) AS DateFinished, "
        End If
        sqlSelect &= " SUM(TotalPayment) AS TotalPayment, SUM(HoursWorked) AS HoursWorked "
        sqlSelect &= " FROM #temp "
        ' With DailyResults set, the same day expressions must appear here word for word, because
        ' every column in the SELECT that is not aggregated must be grouped. Work that starts on
        ' one day and finishes on the next forms its own group.
        sqlSelect &= " GROUP BY EmployeeId "
        If DailyResults Then
            sqlSelect &= " ,CAST(CAST(MONTH(DateAssigned) AS varchar) + '/' + CAST(DAY(DateAssigned) AS varchar) + '/' + CAST(YEAR(DateAssigned) AS varchar) AS smalldatetime) "
            sqlSelect &= " ,CAST(CAST(MONTH(DateFinished) AS varchar) + '/' + CAST(DAY(DateFinished) AS varchar) + '/' + CAST(YEAR(DateFinished) AS varchar) AS smalldatetime) "
        End If
        sqlSelect &= " ORDER BY EmployeeId "
        ' The temp table is dropped inside the same batch, after the result has been selected.
        sqlSelect &= " drop table #temp "
        ' The batch runs with @DateFrom and @DateTo bound as parameters, while the company id and
        ' employee list are already part of the SQL text.
        Return GetParameterizedDataTable(sqlSelect, DateRangeParameters(DateFrom, DateTo))
    End Function

    ''' <summary>
    ''' Returns the stored per-employee rows from tblProductionWorkOrderEmployees without re-pricing
    ''' them. It gives day-truncated start and finish columns, the full timestamps under the
    ''' Formated aliases, and the stored rate, hours and payment. No company filter is applied.
    ''' </summary>
    Public Function GetEmployeeWorking(ByVal EmployeeIds As String, ByVal DateFrom As String, ByVal DateTo As String, ByVal DailyResults As Boolean) As DataTable
        Dim sqlSelect As String
        Dim EmployeeIdList As String = ToIdList(EmployeeIds)

        sqlSelect = " SELECT EmployeeId,  CAST(CAST(MONTH(DateAssigned) AS varchar) + '/' + CAST(DAY(DateAssigned) AS varchar) + '/' + CAST(YEAR(DateAssigned) AS varchar) AS smalldatetime) AS DateAssigned,"
        sqlSelect &= "  CAST(CAST(MONTH(DateFinished) AS varchar) + '/' + CAST(DAY(DateFinished) AS varchar) + '/' + CAST(YEAR(DateFinished) AS varchar) AS smalldatetime) AS DateFinished, DateAssigned AS DateAssignedFormated, DateFinished AS DateFinishedFormated, BaseHourlyRate , HoursWorked , PaymentAmount "
        sqlSelect &= " FROM tblProductionWorkOrderEmployees "
        ' The WHERE clause names the table column, so the range test uses the full timestamp
        ' rather than the day-truncated select alias.
        sqlSelect &= " WHERE (tblProductionWorkOrderEmployees.DateAssigned >= @DateFrom + ' 00:00' AND tblProductionWorkOrderEmployees.DateAssigned <= @DateTo + ' 23:59') AND  (tblProductionWorkOrderEmployees.DateFinished IS NOT NULL)  AND tblProductionWorkOrderEmployees.EmployeeId IN (" & EmployeeIdList & ")"
        Return GetParameterizedDataTable(sqlSelect, DateRangeParameters(DateFrom, DateTo))
    End Function

    ''' <summary>
    ''' Same temp-table pricing and grouping as the multi-employee GetEmployeeWork, but drawing on
    ''' the ProductionWorkOrder tables: support work from tblProductionWork, individual lines from
    ''' qryProductionWorkOrderLines, and group work from tblProductionWorkOrderEmployees joined to
    ''' qryWorkGroupsProduction2. No company filter is applied.
    ''' </summary>
    Public Function GetEmployeeWorkTemp(ByVal EmployeeIds As String, ByVal DateFrom As String, ByVal DateTo As String, ByVal DailyResults As Boolean) As DataTable
        Dim sqlSelect As String
        Dim EmployeeIdList As String = ToIdList(EmployeeIds)
        sqlSelect = " CREATE TABLE #temp (ProductionWorkOrderId int, EmployeeId int, WorkType varchar(30), DateAssigned smalldatetime, DateFinished smalldatetime, Name varchar(100), BoxCode varchar(10), "
        sqlSelect &= " Boxes int, Pack int, Payment float, PaymentTypeId int, HoursWorked float, TotalHoursWorked float, Employees int, TotalPayment Float) "
        sqlSelect &= " INSERT INTO #temp "
        sqlSelect &= " SELECT WorkId as ProductionWorkOrderId , EmployeeId ,  'SupportWork' AS WorkType, DateAssigned, DateFinished, '-' AS Name, '-' AS BoxCode, 0 AS Boxes, 0 AS Pack, Payment, 1 AS PaymentTypeId,  CAST(DATEDIFF(Minute, DateAssigned, DateFinished) AS FLOAT) / 60 AS HoursWorked, 0 AS TotalHoursWorked, 1 AS Employees, 0 AS TotalPayment "
        sqlSelect &= " FROM tblProductionWork "
        sqlSelect &= " WHERE (DateAssigned >= @DateFrom + ' 00:00') AND (DateAssigned <= @DateTo + ' 23:59') AND  (DateFinished IS NOT NULL) AND (WorkGroupId IS NULL)  AND EmployeeId IN (" & EmployeeIdList & ")"
        sqlSelect &= " UNION ALL "
        ' Individual lines take HoursWorked straight from the query instead of computing it from
        ' the dates, use BoxesToProduce as Boxes, and leave out lines that have a
        ' ProductionGroupId.
        sqlSelect &= " SELECT ProductionWorkOrderId, EmployeeId, 'IndividualOrder' AS WorkType, DateAssigned, DateFinished, Name, BoxCode, BoxesToProduce as Boxes, Pack, Payment, PaymentTypeId,  HoursWorked, 0 AS TotalHoursWorked, 1 AS Employees, 0 AS TotalPayment  "
        sqlSelect &= " FROM qryProductionWorkOrderLines  "
        sqlSelect &= " WHERE (DateAssigned >= @DateFrom + ' 00:00') AND (DateAssigned <= @DateTo + ' 23:59') AND  (DateFinished IS NOT NULL) AND (ProductionGroupId IS NULL)  AND EmployeeId IN (" & EmployeeIdList & ")"
        sqlSelect &= " UNION ALL "
        ' Group rows compute each employee's hours from their own assigned and finished times, and
        ' take the group's total hours and head count from qryWorkGroupsProduction2, joined on
        ' ProductionWorkOrderId.
        sqlSelect &= " SELECT tblProductionWorkOrderEmployees.ProductionWorkOrderId, tblProductionWorkOrderEmployees.EmployeeId, 'WorkGroupOrder' AS WorkType, tblProductionWorkOrderEmployees.DateAssigned, tblProductionWorkOrderEmployees.DateFinished, tblOrderLines.Name,  tblOrderLines.BoxCode, qryWorkGroupsProduction2.Boxes, tblOrderLines.Pack, qryWorkGroupsProduction2.Payment,  qryWorkGroupsProduction2.PaymentTypeId, CAST(DATEDIFF(Minute, tblProductionWorkOrderEmployees.DateAssigned, tblProductionWorkOrderEmployees.DateFinished) AS FLOAT)  / 60 AS HoursWorked, qryWorkGroupsProduction2.HoursWorked AS TotalHoursWorked, qryWorkGroupsProduction2.Employees, 0 AS TotalPayment  "
        sqlSelect &= " FROM  tblProductionWorkOrderEmployees INNER JOIN  "
        ' vbTab only adds whitespace between SQL tokens.
        sqlSelect &= vbTab & "qryWorkGroupsProduction2 ON  tblProductionWorkOrderEmployees.ProductionWorkOrderId = qryWorkGroupsProduction2.ProductionWorkOrderId INNER JOIN  tblOrderLines "
        sqlSelect &= " ON qryWorkGroupsProduction2.OrderLineId = tblOrderLines.LineId  "
        sqlSelect &= " WHERE (tblProductionWorkOrderEmployees.DateAssigned >= @DateFrom + ' 00:00') AND (tblProductionWorkOrderEmployees.DateAssigned <= @DateTo + ' 23:59') AND  (tblProductionWorkOrderEmployees.DateFinished IS NOT NULL)   AND tblProductionWorkOrderEmployees.EmployeeId IN (" & EmployeeIdList & ")"

        ' Same non-overlapping pricing UPDATEs as the other temp-table batch, applied to the same
        ' column layout.
        sqlSelect &= " UPDATE #temp SET "
        sqlSelect &= " TotalPayment = HoursWorked * Payment "
        sqlSelect &= " WHERE PaymentTypeId = 1 "
        sqlSelect &= " UPDATE #temp SET "
        sqlSelect &= " TotalPayment = CASE WHEN TotalHoursWorked > 0 THEN (Payment * Boxes * Pack * HoursWorked) / TotalHoursWorked ELSE  (Payment * Boxes * Pack) / Employees END "
        sqlSelect &= " WHERE WorkType = 'WorkGroupOrder' AND PaymentTypeId <> 1 "
        sqlSelect &= " UPDATE #temp SET "
        sqlSelect &= " TotalPayment = Payment * Boxes * Pack "
        sqlSelect &= " WHERE WorkType <> 'WorkGroupOrder' AND PaymentTypeId <> 1 "
        sqlSelect &= " SELECT EmployeeId, "
        If DailyResults Then
            sqlSelect &= " CAST(CAST(MONTH(DateAssigned) AS varchar) + '/' + CAST(DAY(DateAssigned) AS varchar) + '/' + CAST(YEAR(DateAssigned) AS varchar) AS smalldatetime) AS DateAssigned, "
            sqlSelect &= " CAST(CAST(MONTH(DateFinished) AS varchar) + '/' + CAST(DAY(DateFinished) AS varchar) + '/' + CAST(YEAR(DateFinished) AS varchar) AS smalldatetime) AS DateFinished, "
        End If
        sqlSelect &= " SUM(TotalPayment) AS TotalPayment, SUM(HoursWorked) AS HoursWorked "
        sqlSelect &= " FROM #temp "
        sqlSelect &= " GROUP BY EmployeeId "
        If DailyResults Then
            sqlSelect &= " ,CAST(CAST(MONTH(DateAssigned) AS varchar) + '/' + CAST(DAY(DateAssigned) AS varchar) + '/' + CAST(YEAR(DateAssigned) AS varchar) AS smalldatetime) "
            sqlSelect &= " ,CAST(CAST(MONTH(DateFinished) AS varchar) + '/' + CAST(DAY(DateFinished) AS varchar) + '/' + CAST(YEAR(DateFinished) AS varchar) AS smalldatetime) "
        End If
        sqlSelect &= " ORDER BY EmployeeId "
        sqlSelect &= " drop table #temp "
        Return GetParameterizedDataTable(sqlSelect, DateRangeParameters(DateFrom, DateTo))
    End Function

    ''' <summary>
    ''' Totals the direct labor cost for the order lines in LineIds. It counts only finished work by
    ''' employees whose SalaryTypeId is 0, and returns zero when nothing matches.
    ''' </summary>
    Public Function GetDirectLabor(ByVal LineIds As String) As Single
        Dim sqlSelect As String
        Dim LineIdList As String = ToIdList(LineIds)
        ' The first branch takes individual work orders that have no work group. The second branch
        ' takes each employee's group work from tblProductionWork, linked to its order through
        ' CompanyId and WorkOrderId.
        sqlSelect = "SELECT tblWorkOrders.EmployeeId, tblWorkOrders.Payment, tblWorkOrders.PaymentTypeId,"
        sqlSelect &= " CAST(DATEDIFF([Minute], tblWorkOrders.DateAssigned, tblWorkOrders.DateFinished) AS FLOAT) / 60 AS HoursWorked,"
        sqlSelect &= " tblEmployees.Salary"
        sqlSelect &= " FROM tblWorkOrders INNER JOIN"
        sqlSelect &= " tblEmployees ON tblWorkOrders.EmployeeId = tblEmployees.EmployeeId"
        sqlSelect &= " WHERE tblWorkOrders.LineId IN (" & LineIdList & ")"
        sqlSelect &= " AND tblWorkOrders.DateFinished IS NOT NULL"
        sqlSelect &= " AND tblWorkOrders.WorkGroupId IS NULL"
        sqlSelect &= " AND tblEmployees.SalaryTypeId = 0"

        sqlSelect &= " UNION ALL "
        ' In the group branch, Payment comes from the employee's own work row, while PaymentTypeId
        ' comes from the work order.
        sqlSelect &= "SELECT tblProductionWork.EmployeeId, tblProductionWork.Payment, tblWorkOrders.PaymentTypeId,"
        sqlSelect &= " CAST(DATEDIFF([Minute], tblProductionWork.DateAssigned, tblProductionWork.DateFinished) AS FLOAT) / 60 AS HoursWorked,"
        sqlSelect &= " tblEmployees.Salary"
        sqlSelect &= " FROM tblProductionWork INNER JOIN"
        sqlSelect &= " tblWorkOrders ON tblProductionWork.CompanyId = tblWorkOrders.CompanyId AND"
        sqlSelect &= " tblProductionWork.WorkOrderId = tblWorkOrders.WorkOrderId INNER JOIN"
        sqlSelect &= " tblEmployees ON tblProductionWork.EmployeeId = tblEmployees.EmployeeId"
        sqlSelect &= " WHERE tblWorkOrders.LineId IN (" & LineIdList & ")"
        sqlSelect &= " AND tblProductionWork.DateFinished IS NOT NULL"
        sqlSelect &= " AND tblEmployees.SalaryTypeId = 0"

        Dim dta As DataTable
        dta = GetDataTable(sqlSelect)
        Dim dtr As DataRow
        Dim Payment As Single

        Payment = 0
        For Each dtr In dta.Rows
            ' Hourly rows cost hours times Payment. Every other row costs hours times the
            ' employee's Salary, so 3 hours at a Salary of 10 adds 30 whatever the piece rate.
            If dtr("PaymentTypeId") = PaymentTypes.Hourly Then
                Payment += dtr("HoursWorked") * dtr("Payment")
            Else
                Payment += dtr("HoursWorked") * dtr("Salary")
            End If
        Next
        Return Payment

    End Function

    ''' <summary>
    ''' Sets new start times for several work items in one transaction. WorkIds, WorkTypes and
    ''' StartDates are parallel arrays read at the same index. If either string array is shorter
    ''' than WorkIds, the index error is caught, everything is rolled back, and the method returns
    ''' False.
    ''' </summary>
    Public Function UpdateEmployeesStartTime(ByVal CompanyId As Integer, ByVal WorkIds As Integer(), ByVal WorkTypes As String(), ByVal StartDates As String()) As Boolean
        Dim sqlUpdate As String
        Dim cnn As New SqlConnection(ConnectionString)
        Dim cmm As New SqlCommand
        Dim tran As SqlTransaction
        Dim Counter As Integer
        Dim WorkId As Integer
        Dim WorkType As String
        Dim StartDate As String
        Dim WorkOrderId As String

        Try
            cnn.Open()
            ' One command is reused for every statement and is enlisted in the transaction, so all
            ' updates commit or roll back together.
            tran = cnn.BeginTransaction
            cmm.Connection = cnn
            cmm.CommandType = CommandType.Text
            cmm.Transaction = tran
            For Counter = 0 To WorkIds.Length - 1
                WorkType = WorkTypes(Counter).Trim
                StartDate = StartDates(Counter).Trim
                WorkId = WorkIds(Counter)
                ' Parameters are cleared on every pass because the command is reused; otherwise
                ' AddWithValue would add @StartDate a second time. The start date is sent as a
                ' string for the server to convert.
                cmm.Parameters.Clear()
                cmm.Parameters.AddWithValue("@StartDate", StartDate)

                If WorkType = "SupportWork" Then
                    sqlUpdate = "UPDATE tblProductionWork SET"
                    sqlUpdate &= " DateAssigned = @StartDate"
                    sqlUpdate &= " WHERE CompanyId = " & CompanyId.ToString
                    sqlUpdate &= " AND WorkId = " & WorkId.ToString
                    cmm.CommandText = sqlUpdate
                    cmm.ExecuteNonQuery()

                    ' WorkOrderId is assigned only in the WorkGroupOrder branch, so this block
                    ' runs only after an earlier item in the same call was a group order. It then
                    ' recomputes that order's start.
                    If WorkOrderId IsNot Nothing Then
                        sqlUpdate = "UPDATE tblWorkOrders SET DateAssigned = ("
                        sqlUpdate &= " SELECT MinDateAssigned = MIN(DateAssigned)"
                        sqlUpdate &= " FROM tblProductionWork WHERE WorkGroupId IS NOT NULL AND WorkOrderId = " & WorkOrderId.ToString & ")"
                        sqlUpdate &= " WHERE WorkGroupId IS NOT NULL AND WorkOrderId = " & WorkOrderId.ToString

                        cmm.CommandText = sqlUpdate
                        cmm.ExecuteNonQuery()
                    End If
                ElseIf WorkType = "IndividualOrder" Then
                    ' For individual orders, the value in WorkIds is a WorkOrderId and is matched
                    ' against tblWorkOrders.
                    sqlUpdate = "UPDATE tblWorkOrders SET"
                    sqlUpdate &= " DateAssigned = @StartDate"
                    sqlUpdate &= " WHERE CompanyId = " & CompanyId.ToString
                    sqlUpdate &= " AND WorkOrderId = " & WorkId.ToString
                    cmm.CommandText = sqlUpdate
                    cmm.ExecuteNonQuery()
                ElseIf WorkType = "WorkGroupOrder" Then
                    ' The member row's work order is looked up first; ExecuteScalar returns the
                    ' first column of the first row, which is converted to the String variable.
                    cmm.CommandText = "SELECT WorkOrderId From tblProductionWork WHERE WorkId = '" & WorkId.ToString & "'"
                    WorkOrderId = cmm.ExecuteScalar()

                    sqlUpdate = "UPDATE tblProductionWork SET"
                    sqlUpdate &= " DateAssigned = @StartDate"
                    sqlUpdate &= " WHERE CompanyId = " & CompanyId.ToString
                    sqlUpdate &= " AND WorkId = " & WorkId.ToString
                    cmm.CommandText = sqlUpdate
                    cmm.ExecuteNonQuery()

                    ' This runs after the member row's update so that MIN sees the new time. For
                    ' example, if members start at 8:00 and 9:00 and the 8:00 member is moved to
                    ' 10:00, the order's start becomes 9:00.
                    sqlUpdate = "UPDATE tblWorkOrders SET DateAssigned = ("
                    sqlUpdate &= " SELECT MinDateAssigned = MIN(DateAssigned)"
                    sqlUpdate &= " FROM tblProductionWork WHERE WorkGroupId IS NOT NULL AND WorkOrderId = " & WorkOrderId.ToString & ")"
                    sqlUpdate &= " WHERE WorkGroupId IS NOT NULL AND WorkOrderId = " & WorkOrderId.ToString

                    cmm.CommandText = sqlUpdate
                    cmm.ExecuteNonQuery()
                End If
            Next
            ' Commit happens only after every item has been applied, so a failure partway through
            ' leaves no changes.
            tran.Commit()
            Return True
        Catch
            ' tran is still Nothing if opening the connection failed, so rollback is attempted
            ' only when a transaction exists.
            If tran IsNot Nothing Then tran.Rollback()
            Return False
        Finally
            ' Finally also runs after either Return, so the connection, transaction and command
            ' are released on both success and failure.
            cnn.Close()
            If tran IsNot Nothing Then tran.Dispose()
            cmm.Dispose()
            cnn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Mirror of UpdateEmployeesStartTime for finish times. It follows the same parallel-array,
    ''' single-transaction and True/False contract, but re-derives a group order's finish as the
    ''' latest member finish. Support work only updates its own row.
    ''' </summary>
    Public Function UpdateEmployeesFinishTime(ByVal CompanyId As Integer, ByVal WorkIds As Integer(), ByVal WorkTypes As String(), ByVal FinishDates As String()) As Boolean
        Dim sqlUpdate As String
        Dim cnn As New SqlConnection(ConnectionString)
        Dim cmm As New SqlCommand
        Dim tran As SqlTransaction
        Dim Counter As Integer
        Dim WorkId As Integer
        Dim WorkType As String
        Dim FinishDate As String
        Dim WorkOrderId As String

        Try
            cnn.Open()
            tran = cnn.BeginTransaction
            cmm.Connection = cnn
            cmm.CommandType = CommandType.Text
            cmm.Transaction = tran
            For Counter = 0 To WorkIds.Length - 1
                WorkType = WorkTypes(Counter).Trim
                FinishDate = FinishDates(Counter).Trim
                WorkId = WorkIds(Counter)
                cmm.Parameters.Clear()
                ' Cleared and re-added on every pass for the same reason as @StartDate.
                cmm.Parameters.AddWithValue("@FinishDate", FinishDate)

                If WorkType = "SupportWork" Then
                    sqlUpdate = "UPDATE tblProductionWork SET"
                    sqlUpdate &= " DateFinished = @FinishDate"
                    sqlUpdate &= " WHERE CompanyId = " & CompanyId.ToString
                    sqlUpdate &= " AND WorkId = " & WorkId.ToString
                    cmm.CommandText = sqlUpdate
                    cmm.ExecuteNonQuery()
                ElseIf WorkType = "IndividualOrder" Then
                    sqlUpdate = "UPDATE tblWorkOrders SET"
                    sqlUpdate &= " DateFinished = @FinishDate"
                    sqlUpdate &= " WHERE CompanyId = " & CompanyId.ToString
                    sqlUpdate &= " AND WorkOrderId = " & WorkId.ToString
                    cmm.CommandText = sqlUpdate
                    cmm.ExecuteNonQuery()
                ElseIf WorkType = "WorkGroupOrder" Then
                    cmm.CommandText = "SELECT WorkOrderID From tblProductionWork WHERE WorkId = '" & WorkId.ToString & "'"
                    WorkOrderId = cmm.ExecuteScalar()

                    sqlUpdate = "UPDATE tblProductionWork SET"
                    sqlUpdate &= " DateFinished = @FinishDate"
                    sqlUpdate &= " WHERE CompanyId = " & CompanyId.ToString
                    sqlUpdate &= " AND WorkId = " & WorkId.ToString
                    cmm.CommandText = sqlUpdate
                    cmm.ExecuteNonQuery()

                    ' For example, if members finish at 16:00 and 17:30 and the 17:30 member is
                    ' moved to 15:00, the order's finish becomes 16:00.
                    sqlUpdate = "UPDATE tblWorkOrders SET DateFinished = ("
                    sqlUpdate &= " SELECT MaxDateFinished = MAX(DateFinished)"
                    sqlUpdate &= " FROM tblProductionWork WHERE WorkGroupId IS NOT NULL AND WorkOrderId = " & WorkOrderId.ToString & ")"
                    sqlUpdate &= " WHERE WorkGroupId IS NOT NULL AND WorkOrderId = " & WorkOrderId.ToString
                    cmm.CommandText = sqlUpdate
                    cmm.ExecuteNonQuery()
                End If
            Next
            tran.Commit()
            Return True
        Catch
            If tran IsNot Nothing Then tran.Rollback()
            Return False
        Finally
            cnn.Close()
            If tran IsNot Nothing Then tran.Dispose()
            cmm.Dispose()
            cnn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Runs the given SQL with the given parameters and returns the filled table. Fill opens and
    ''' closes the connection itself, and the Using blocks dispose the adapter, command and
    ''' connection, while the table, created outside them, is returned.
    ''' </summary>
    Private Function GetParameterizedDataTable(ByVal sqlSelect As String, ByVal ParamArray Parameters As SqlParameter()) As DataTable
        Dim dta As New DataTable
        Using cnn As New SqlConnection(ConnectionString)
            Using cmm As New SqlCommand(sqlSelect, cnn)
                cmm.Parameters.AddRange(Parameters)
                Using dad As New SqlDataAdapter(cmm)
                    dad.Fill(dta)
                End Using
            End Using
        End Using
        Return dta
    End Function

    Private Function DateRangeParameters(ByVal DateFrom As String, ByVal DateTo As String) As SqlParameter()
        ' Nothing is replaced by an empty string so that each parameter carries a value to bind.
        ' The names must match the @DateFrom and @DateTo placeholders in the callers' SQL.
        Return New SqlParameter() {New SqlParameter("@DateFrom", If(DateFrom, String.Empty)), New SqlParameter("@DateTo", If(DateTo, String.Empty))}
    End Function

End Class
