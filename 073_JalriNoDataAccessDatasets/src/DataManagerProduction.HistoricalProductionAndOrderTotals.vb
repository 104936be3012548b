' Builds SQL text for production reporting and runs it through the inherited GetDataTable. The
' work-group methods also fold the returned rows into totals that they hand back through ByRef
' parameters. The historical-production methods find the distinct production groups that have
' finished work in a date window, then read each group's work-order lines and sum boxes, bunches,
' stems, hours, sales and pay, with a second query per work order for its employee rows. The order
' methods return either a one-row SUM of box counts or one page of orders, built through a
' temporary table in a single batch. The shared helpers at the end reshape caller input before it
' is spliced into SQL, and filters use "-1" (or the integer -1) to mean no filter.
Imports JalriNo.Tools
Imports System.Data.SqlClient
Imports JalriNo.DataAccess
Imports JalriNo.BusinessEntities
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Inventory.BusinessEntities
Imports JalriNo.SupplyChain.BusinessEntities
Imports JalriNo.SupplyChain.DataAccess
Imports JalriNo.Flowers.BusinessEntities
Imports JalriNo.Common.DataAccess
Imports itextsharp.text
Imports itextsharp.text.pdf
Imports Microsoft.Reporting.WebForms
Imports JalriNo.Edi.DataAccess
Imports JalriNo.EntityBase
Imports System.Text.RegularExpressions
Imports JalriNo.Enums
Imports JalriNo.Products.BusinessEntities
Imports System.Drawing.Printing
Imports JalriNo.DataAccess.Dtos.Products.ProductInventory
Imports JalriNo.DataAccess.Dtos.Flowers
Imports JalriNo.DataAccess.Dtos.DesignRecipes
Imports JalriNo.DataAccess.Dtos.Sales
Imports JalriNo.Edi.BusinessEntities
Imports JalriNo.BusinessEntities.Dtos
Imports JalriNo.BusinessEntities.Dtos.CustomerGroup
Imports JalriNo.SupplyChain.BusinessEntities.Dtos.Vendors
Imports JalriNo.General.BusinessEntities.Dtos
Imports JalriNo.Common.BusinessEntities.Dtos.AppModuleConfig
Imports GalviNor.Core.Attributes
Imports JalriNo.DataAccess.Dtos.Hardgoods.ProductType
Imports GalviNor.Core.Services.Establishment
Imports JalriNo.DataAccess.Dtos
Imports JalriNo.Products.DataAccess
Imports JalriNo.SupplyChain.DataAccess.Dtos.PurchaseOrderDtos

Partial Public Class DataManagerProduction
    Inherits DataManagerCommon

#Region "Historical Production"

    ''' <summary>
    ''' Each DatesFrom(i) pairs with DatesTo(i), and each pair becomes one whole-day window ORed
    ''' with the others, so two pairs give "(window1) OR (window2)". The elements are expected to be
    ''' date strings without a time part, because " 00:00" and " 23:59" are appended to them.
    ''' </summary>
    Public Function GetWorkGroupsIdsTemp(ByVal DatesFrom As ArrayList, ByVal DatesTo As ArrayList, ByVal WorkGroupIds As String) As DataTable
        Dim sqlTxt As String
        Dim DatesTxt As String
        Dim drWorkGroups As DataTable
        Dim i As Integer

        drWorkGroups = New DataTable

        ' The ranges are matched by index, so lists of unequal length cannot be paired and the
        ' method returns Nothing rather than an empty table.
        If DatesFrom.Count <> DatesTo.Count Then Return Nothing

        DatesTxt = ""

        ' The OR separator is added only between windows, never after the last one, so the
        ' parenthesised group stays valid SQL.
        For i = 0 To DatesFrom.Count - 1
            DatesTxt += " (DateAssigned >= '" + SqlTextValue(DatesFrom(i)) + " 00:00' AND DateAssigned <= '" + SqlTextValue(DatesTo(i)) + " 23:59') "
            If i < DatesFrom.Count - 1 Then
                DatesTxt += " OR "
            End If
        Next

        sqlTxt = "SELECT DISTINCT ProductionGroupId, ProductionGroup  FROM tblProductionWorkOrders "

        ' With no ranges the loop leaves DatesTxt empty, which would give "WHERE ()". The
        ' always-false 1 = 0 keeps the statement valid and returns no groups.
        If DatesFrom.Count = 0 Then DatesTxt = " 1 = 0 "

        sqlTxt += " WHERE (" + DatesTxt + ") AND (ProductionGroupId IS NOT NULL) AND (DateFinished IS NOT NULL)"

        ' "-1" means every production group. Any other value is reduced by SqlIdList to digits,
        ' commas, minus signs and whitespace before it goes inside IN.
        If WorkGroupIds <> "-1" Then
            sqlTxt += " AND ProductionGroupId IN (" + SqlIdList(WorkGroupIds) + ")"
        End If


        drWorkGroups = Me.GetDataTable(sqlTxt)


        Return drWorkGroups
    End Function


    ''' <summary>
    ''' This single-range overload formats both dates as yyyyMMdd under the invariant culture, so
    ''' the literal does not depend on the thread's culture. Only groups with at least one finished
    ''' work order (DateFinished set) in the window are listed.
    ''' </summary>
    Public Function GetWorkGroupsIdsTemp(ByVal DateFrom As Date, ByVal DateTo As Date, ByVal WorkGroupIds As String) As DataTable
        Dim sqlTxt As String
        Dim drWorkGroups As DataTable


        drWorkGroups = New DataTable

        sqlTxt = "SELECT DISTINCT ProductionGroupId, ProductionGroup  FROM tblProductionWorkOrders "

        sqlTxt += " WHERE (DateAssigned >= '" + DateFrom.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) + " 00:00'"
        sqlTxt += " AND DateAssigned <= '" + DateTo.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) + " 23:59') AND (ProductionGroupId IS NOT NULL) "
        sqlTxt += " AND (DateFinished IS NOT NULL)"

        If WorkGroupIds <> "-1" Then
            sqlTxt += " AND ProductionGroupId IN (" + SqlIdList(WorkGroupIds) + ")"
        End If

        drWorkGroups = Me.GetDataTable(sqlTxt)


        Return drWorkGroups
    End Function

    ''' <summary>
    ''' Returns the finished work-order lines of one work group in the window and sums them into the
    ''' ByRef totals. Bunches and stems are scaled by boxes in SQL: Boxes 4, Bunches 10,
    ''' StemsPerBunch 25 gives TotalBunches 40 and TotalStems 1000. Each work order then gets its
    ''' own query on tblProductionWork for employee pay and the distinct-employee count.
    ''' </summary>
    Public Function GetWorkGroupWork(ByVal WorkGroupId As Integer, ByVal TaskIds As String, ByVal ProductTypes As String,
                                    ByVal DateFrom As Date, ByVal DateTo As Date,
                                    ByRef StartDate As Date, ByRef FinishDate As Date,
                                    ByRef Boxes As Integer, ByRef Bunches As Integer, ByRef Stems As Integer,
                                    ByRef HoursWorked As Single, ByRef Payment As Single, ByRef Sales As Single, ByRef Employees As Integer) As DataTable
        Dim sqlTxt As String
        Dim dt As DataTable
        Dim dtWorkFlow As DataTable
        Dim dr As DataRow
        Dim drWorkFlow As DataRow
        Dim htEmployees As New ArrayList

        sqlTxt = "SELECT tblWorkOrders.WorkOrderId, tblWorkOrders.DateAssigned, tblWorkOrders.DateFinished, tblWorkOrders.LineId, tblWorkOrders.TaskId, "
        ' Hours are computed as minutes divided by 60 after a cast to FLOAT, so 90 minutes gives
        ' 1.5 rather than an integer-divided 1.
        sqlTxt += "tblWorkOrders.PaymentTypeId, tblWorkOrders.Payment, tblWorkOrders.Boxes, CAST(DATEDIFF(Minute, tblWorkOrders.DateAssigned, tblWorkOrders.DateFinished) AS FLOAT)"
        sqlTxt += " / 60 AS HoursWorked, tblOrderLines.PackUnit, tblOrderLines.Pack, tblOrderLines.StemsPerBunch AS Stems, tblOrderLines.Bunches, tblOrderLines.ProductId, tblOrderLines.RecipeId, tblOrderLines.Name,"
        sqlTxt += "tblWorkOrders.Employee AS WorkGroup, tblOrderLines.Roses, tblOrderLines.Price, tblOrderLines.BoxCode, "
        sqlTxt += "tblWorkOrders.Boxes * tblOrderLines.Bunches AS TotalBunches, "
        sqlTxt += "tblWorkOrders.Boxes * tblOrderLines.Bunches * tblOrderLines.StemsPerBunch AS TotalStems, "
        sqlTxt += "tblWorkOrders.Boxes * tblOrderLines.Bunches * tblOrderLines.Roses AS TotalRoseStems, "
        sqlTxt += "tblWorkOrders.Boxes * tblOrderLines.Bunches * tblOrderLines.Price AS Sales "
        sqlTxt += "FROM tblWorkOrders INNER JOIN "
        sqlTxt += "tblOrderLines ON tblWorkOrders.LineId = tblOrderLines.LineId "
        sqlTxt += "WHERE (tblWorkOrders.DateAssigned >= '" + DateFrom.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) + " 00:00') AND (tblWorkOrders.DateAssigned <= '" + DateTo.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) + " 23:59')"
        sqlTxt += "AND (tblWorkOrders.DateFinished IS NOT NULL) AND (tblWorkOrders.WorkGroupId = " + WorkGroupId.ToString + ")"

        ' "-1" disables the task filter. The product filter below works the same way, matching
        ' ProductTypes against ProductId.
        If TaskIds <> "-1" Then
            sqlTxt += " AND (tblWorkOrders.TaskId IN ( " + SqlIdList(TaskIds) + ")) "
        End If

        If ProductTypes <> "-1" Then
            sqlTxt += " AND (tblOrderLines.ProductId IN ( " + SqlIdList(ProductTypes) + ")) "
        End If

        ' Ascending DateAssigned order is relied on further down, where the first and last rows
        ' supply StartDate and FinishDate.
        sqlTxt += " ORDER BY tblWorkOrders.DateAssigned ASC "

        dt = Me.GetDataTable(sqlTxt, 3600)

        ' All outputs are reset before summing, so values the caller passed in never leak into the
        ' totals.
        StartDate = Nothing
        FinishDate = Nothing
        Boxes = 0
        Bunches = 0
        Stems = 0
        HoursWorked = 0
        Payment = 0
        Employees = 0
        Sales = 0

        For Each dr In dt.Rows
            Boxes += CInt(dr.Item("Boxes"))
            Bunches += CInt(dr.Item("TotalBunches"))
            Stems += CInt(dr.Item("TotalStems"))
            HoursWorked += CSng(dr.Item("HoursWorked"))
            Sales += CSng(dr.Item("Sales"))

            sqlTxt = " SELECT EmployeeId, Payment, DateAssigned, DateFinished, "
            sqlTxt += "CAST(DATEDIFF([Minute], tblProductionWork.DateAssigned, tblProductionWork.DateFinished) AS FLOAT) / 60 AS HoursWorked "
            sqlTxt += " FROM tblProductionWork WHERE WorkOrderId = " + CStr(dr.Item("WorkOrderId"))
            dtWorkFlow = Me.GetDataTable(sqlTxt, 3600)

            For Each drWorkFlow In dtWorkFlow.Rows
                ' IndexOf does a linear search of the ArrayList, so an employee who appears on
                ' several work orders is counted once in Employees.
                If htEmployees.IndexOf(CInt(drWorkFlow.Item("EmployeeId"))) = -1 Then
                    htEmployees.Add(CInt(drWorkFlow.Item("EmployeeId")))
                End If

                ' Only Hourly and PieceWork add to Payment. Rows with any other payment type still
                ' count toward boxes, hours and sales but add no pay.
                If dr.Item("PaymentTypeId") = PaymentTypes.Hourly Then
                    Payment += drWorkFlow.Item("HoursWorked") * drWorkFlow.Item("Payment")
                ElseIf dr.Item("PaymentTypeId") = PaymentTypes.PieceWork Then
                    ' Piece-work pay is the order's rate times boxes times pack, split by the
                    ' employee's share of the order's hours. For example, rate 0.5, 4 boxes and
                    ' pack 10 give 20, and an employee with 1.5 of the order's 3 hours gets 10.
                    ' When the order has zero hours the divisor becomes 1.
                    Payment += dr.Item("Payment") * dr.Item("Boxes") * dr.Item("Pack") * (drWorkFlow.Item("HoursWorked") / IIf(dr.Item("HoursWorked") = 0, 1, dr.Item("HoursWorked")))
                End If
            Next
        Next

        ''Get Start and Finish Dates
        If dt.Rows.Count > 0 Then
            ' The first row is the earliest assignment. The last row is the latest-assigned order,
            ' and its DateFinished becomes FinishDate even if an earlier order finished later.
            StartDate = CDate(dt.Rows(0).Item("DateAssigned"))
            FinishDate = CDate(dt.Rows(dt.Rows.Count - 1).Item("DateFinished"))
        Else
            StartDate = Nothing
            FinishDate = Nothing
        End If

        Employees = htEmployees.Count
        ' Rounding happens once, after all rows are summed, so per-row float error is not rounded
        ' repeatedly.
        HoursWorked = Math.Round(HoursWorked, 2)

        Return dt
    End Function

    ''' <summary>
    ''' This overload reads the qryProductionWorkOrderLines view for a list of groups and returns
    ''' the raw rows without totals. WorkGroupIds has no "-1" shortcut, and the task filter here
    ''' matches MainTaskId rather than TaskId.
    ''' </summary>
    Public Function GetWorkGroupWorkTemp(ByVal WorkGroupIds As String, ByVal TaskIds As String, ByVal ProductTypes As String,
                                        ByVal DateFrom As Date, ByVal DateTo As Date) As DataTable
        Dim sqlTxt As String

        sqlTxt = " SELECT * FROM qryProductionWorkOrderLines "
        sqlTxt += " WHERE (qryProductionWorkOrderLines.DateAssigned >= '" + DateFrom.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) + " 00:00') AND (qryProductionWorkOrderLines.DateAssigned <= '" + DateTo.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) + " 23:59')"
        sqlTxt += " AND (qryProductionWorkOrderLines.DateFinished IS NOT NULL) AND qryProductionWorkOrderLines.ProductionGroupId in ( " + SqlIdList(WorkGroupIds) + " )"

        If TaskIds <> "-1" Then
            sqlTxt += " AND (qryProductionWorkOrderLines.MainTaskId IN ( " + SqlIdList(TaskIds) + ")) "
        End If

        If ProductTypes <> "-1" Then
            sqlTxt += " AND (qryProductionWorkOrderLines.ProductId IN ( " + SqlIdList(ProductTypes) + ")) "
        End If

        sqlTxt += " ORDER BY qryProductionWorkOrderLines.DateAssigned ASC "

        Return Me.GetDataTable(sqlTxt, 3600)
    End Function

    ''' <summary>
    ''' This is the single-group form over the view. Boxes come from BoxesToProduce and it also sums
    ''' FullBoxesToProduce. Employee hours and hourly rates come from
    ''' tblProductionWorkOrderEmployees, keyed by ProductionWorkOrderId.
    ''' </summary>
    Public Function GetWorkGroupWorkTemp(ByVal WorkGroupId As Integer, ByVal TaskIds As String, ByVal ProductTypes As String,
                                        ByVal DateFrom As Date, ByVal DateTo As Date,
                                        ByRef StartDate As Date, ByRef FinishDate As Date,
                                        ByRef Boxes As Integer, ByRef Bunches As Integer, ByRef Stems As Integer,
                                        ByRef HoursWorked As Single, ByRef Payment As Single, ByRef Sales As Single, ByRef Employees As Integer, ByRef FullBoxesToProduce As Decimal) As DataTable

        Dim sqlTxt As String
        Dim dt As DataTable
        Dim dtWorkFlow As DataTable
        Dim dr As DataRow
        Dim drWorkFlow As DataRow
        Dim htEmployees As New ArrayList

        sqlTxt = " SELECT * FROM qryProductionWorkOrderLines "
        sqlTxt += " WHERE (qryProductionWorkOrderLines.DateAssigned >= '" + DateFrom.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) + " 00:00') AND (qryProductionWorkOrderLines.DateAssigned <= '" + DateTo.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) + " 23:59')"
        sqlTxt += " AND (qryProductionWorkOrderLines.DateFinished IS NOT NULL) AND (qryProductionWorkOrderLines.ProductionGroupId = " + WorkGroupId.ToString + ")"

        If TaskIds <> "-1" Then
            sqlTxt += " AND (qryProductionWorkOrderLines.TaskId IN ( " + SqlIdList(TaskIds) + ")) "
        End If

        If ProductTypes <> "-1" Then
            sqlTxt += " AND (qryProductionWorkOrderLines.ProductId IN ( " + SqlIdList(ProductTypes) + ")) "
        End If

        sqlTxt += " ORDER BY qryProductionWorkOrderLines.DateAssigned ASC "

        dt = Me.GetDataTable(sqlTxt, 3600)


        StartDate = Nothing
        FinishDate = Nothing
        Boxes = 0
        Bunches = 0
        Stems = 0
        HoursWorked = 0
        Payment = 0
        Employees = 0
        Sales = 0
        FullBoxesToProduce = 0

        For Each dr In dt.Rows
            ' Boxes sums BoxesToProduce rather than a Boxes column. The piece-work formula below
            ' uses that same column.
            Boxes += CInt(dr.Item("BoxesToProduce"))
            Bunches += CInt(dr.Item("TotalBunches"))
            Stems += CInt(dr.Item("TotalStems"))
            HoursWorked += CSng(dr.Item("HoursWorked"))
            Sales += CSng(dr.Item("Sales"))
            FullBoxesToProduce += CDec(dr.Item("FullBoxesToProduce"))

            sqlTxt = " SELECT EmployeeId, BaseHourlyRate , DateAssigned, DateFinished, HoursWorked "
            sqlTxt += " FROM tblProductionWorkOrderEmployees WHERE ProductionWorkOrderId = " + CStr(dr.Item("ProductionWorkOrderId"))
            dtWorkFlow = Me.GetDataTable(sqlTxt, 3600)

            For Each drWorkFlow In dtWorkFlow.Rows
                If htEmployees.IndexOf(CInt(drWorkFlow.Item("EmployeeId"))) = -1 Then
                    htEmployees.Add(CInt(drWorkFlow.Item("EmployeeId")))
                End If
                If dr.Item("PaymentTypeId") = PaymentTypes.Hourly Then
                    ' For hourly work, pay is the employee's own HoursWorked column times
                    ' BaseHourlyRate, not the order's elapsed time.
                    Payment += drWorkFlow.Item("HoursWorked") * drWorkFlow.Item("BaseHourlyRate")
                ElseIf dr.Item("PaymentTypeId") = PaymentTypes.PieceWork Then
                    ' The piece-work split is the same as in GetWorkGroupWork: the employee's
                    ' hours over the order's hours, with zero order hours treated as 1.
                    Payment += dr.Item("Payment") * dr.Item("BoxesToProduce") * dr.Item("Pack") * (drWorkFlow.Item("HoursWorked") / IIf(dr.Item("HoursWorked") = 0, 1, dr.Item("HoursWorked")))
                End If
            Next

        Next

        ''Get Start and Finish Dates
        If dt.Rows.Count > 0 Then
            StartDate = CDate(dt.Rows(0).Item("DateAssigned"))
            FinishDate = CDate(dt.Rows(dt.Rows.Count - 1).Item("DateFinished"))
        Else
            StartDate = Nothing
            FinishDate = Nothing
        End If

        Employees = htEmployees.Count
        HoursWorked = Math.Round(HoursWorked, 2)
        Return dt

    End Function

    ''' <summary>
    ''' Totals a caller-chosen set of view rows without re-querying the lines. Payment is taken as
    ''' already computed from each row's Payment column. The only query is for employee ids, used to
    ''' count distinct employees. StartDate and FinishDate come from the array's first and last
    ''' elements, so the array should be in DateAssigned order.
    ''' </summary>
    Public Function GetWorkGroupWorkTemp(ByVal drs() As DataRow,
                                         ByRef StartDate As Date, ByRef FinishDate As Date,
        ByRef Boxes As Integer, ByRef Bunches As Integer, ByRef Stems As Integer,
    ByRef HoursWorked As Single, ByRef Payment As Single, ByRef Sales As Single, ByRef Employees As Integer, ByRef FullBoxesProduced As Decimal) As DataRow()


        Dim sqlTxt As String
        Dim dt As DataTable
        Dim dr As DataRow
        Dim drWorks As DataRow
        Dim htEmployees As New ArrayList

        sqlTxt = ""

        StartDate = Nothing
        FinishDate = Nothing
        Boxes = 0
        Bunches = 0
        Stems = 0
        HoursWorked = 0
        Payment = 0
        Employees = 0
        Sales = 0
        FullBoxesProduced = 0

        For Each drWorks In drs
            Boxes += CInt(drWorks.Item("BoxesToProduce"))
            Bunches += CInt(drWorks.Item("TotalBunches"))
            Stems += CInt(drWorks.Item("TotalStems"))
            HoursWorked += CSng(drWorks.Item("HoursWorked"))
            Sales += CSng(drWorks.Item("Sales"))
            ' Pay is summed as stored on the row. No hourly or piece-work rule is applied here.
            Payment += CSng(drWorks.Item("Payment"))
            FullBoxesProduced += CDec(drWorks.Item("FullBoxesProduced"))

            sqlTxt = " SELECT EmployeeId"
            sqlTxt += " FROM tblProductionWorkOrderEmployees WHERE ProductionWorkOrderId = " + CStr(drWorks.Item("ProductionWorkOrderId"))
            dt = Me.GetDataTable(sqlTxt, 3600)

            For Each dr In dt.Rows
                If htEmployees.IndexOf(CInt(dr.Item("EmployeeId"))) = -1 Then
                    htEmployees.Add(CInt(dr.Item("EmployeeId")))
                End If
            Next
        Next

        ''Get Start and Finish Dates
        If drs.Length > 0 Then
            StartDate = CDate(drs(0).Item("DateAssigned"))
            FinishDate = CDate(drs(drs.Length - 1).Item("DateFinished"))
        Else
            StartDate = Nothing
            FinishDate = Nothing
        End If

        Employees = htEmployees.Count
        HoursWorked = Math.Round(HoursWorked, 2)

        Return drs
    End Function

    ''' <summary>
    ''' Like the DataRow() overload above, but pay comes from each employee row's PaymentAmount.
    ''' Employees increases once per employee row, so a person on two work orders is counted twice,
    ''' unlike the distinct counts elsewhere.
    ''' </summary>
    Public Function GetWorkGroupWorked(ByVal drs() As DataRow,
                                        ByRef StartDate As Date, ByRef FinishDate As Date,
                                        ByRef Boxes As Integer, ByRef Bunches As Integer, ByRef Stems As Integer,
                                        ByRef HoursWorked As Single, ByRef Payment As Single, ByRef Sales As Single, ByRef Employees As Integer) As DataRow()

        Dim sqlTxt As String
        Dim dt As DataTable
        Dim dr As DataRow
        Dim drWorkFlow As DataRow
        Dim htEmployees As New ArrayList

        sqlTxt = ""

        StartDate = Nothing
        FinishDate = Nothing
        Boxes = 0
        Bunches = 0
        Stems = 0
        HoursWorked = 0
        Payment = 0
        Employees = 0
        Sales = 0

        For Each dr In drs
            Boxes += CInt(dr.Item("BoxesToProduce"))
            Bunches += CInt(dr.Item("TotalBunches"))
            Stems += CInt(dr.Item("TotalStems"))
            HoursWorked += CSng(dr.Item("HoursWorked"))
            Sales += CSng(dr.Item("Sales"))

            sqlTxt = " SELECT * "
            sqlTxt += " FROM tblProductionWorkOrderEmployees WHERE ProductionWorkOrderId = " + CStr(dr.Item("ProductionWorkOrderId"))
            dt = Me.GetDataTable(sqlTxt, 3600)

            For Each drWorkFlow In dt.Rows
                Payment += CSng(drWorkFlow.Item("PaymentAmount"))
                Employees += 1
            Next
        Next

        ''Get Start and Finish Dates
        If drs.Length > 0 Then
            StartDate = CDate(drs(0).Item("DateAssigned"))
            FinishDate = CDate(drs(drs.Length - 1).Item("DateFinished"))
        Else
            StartDate = Nothing
            FinishDate = Nothing
        End If

        HoursWorked = Math.Round(HoursWorked, 2)

        Return drs

    End Function

#End Region

#Region "Production Orders"

    ''' <summary>
    ''' Returns one row of SUMs over qryProductionOrders for a company. A row is kept when any of
    ''' its three box counts is nonzero, and only locally produced, released orders are included.
    ''' CustomerGroupId -1 and CustomerIds "-1" skip their filters.
    ''' </summary>
    Public Function GetOrdersTotals(ByVal CompanyId As Integer, ByVal CustomerIds As String, ByVal DueDateFrom As String, ByVal DueDateTo As String, ByVal CustomerGroupId As Integer) As DataTable

        Dim sqlTxt As String

        sqlTxt += " SELECT SUM(TotalBoxes) AS TotalBoxes ,"
        sqlTxt += " SUM(BoxesProduced) AS BoxesProduced, SUM(BoxesAssigned) AS BoxesAssigned FROM qryProductionOrders WHERE CompanyId = " + CompanyId.ToString
        sqlTxt += " AND (TotalBoxes > 0 OR BoxesAssigned > 0 OR BoxesProduced > 0) "

        If CustomerGroupId <> -1 Then
            sqlTxt += " AND GroupId = " + CustomerGroupId.ToString
        End If

        If CustomerIds <> "-1" Then
            sqlTxt += " AND CustomerId IN (" + SqlIdList(CustomerIds) + ")"

            ' DueDateFrom is always applied. An empty DueDateTo leaves the range open at the top.
            ' Both branches add the same date filter and differ only in the customer clause.
            sqlTxt += " AND DueDate >= '" + SqlTextValue(DueDateFrom) + "'"
            If DueDateTo <> "" Then
                sqlTxt += " AND DueDate <= '" + SqlTextValue(DueDateTo) + "'"
            End If
        Else
            sqlTxt += " AND DueDate >= '" + SqlTextValue(DueDateFrom) + "'"
            If DueDateTo <> "" Then
                sqlTxt += " AND DueDate <= '" + SqlTextValue(DueDateTo) + "'"
            End If
        End If

        sqlTxt += " AND LocalProduction = 1 AND Released = 1"

        Return Me.GetDataTable(sqlTxt)
    End Function

    ''' <summary>
    ''' Sums totals and assigned boxes from qryOrders for one customer, or all customers when
    ''' CustomerId is -1. The due dates get " 00:00" and " 23:59" appended to cover whole days.
    ''' There is no LocalProduction or Released filter here.
    ''' </summary>
    Public Function GetOrdersAllocationTotals(ByVal CompanyId As Integer, ByVal CustomerId As Integer, ByVal DueDateFrom As String, ByVal DueDateTo As String) As DataTable

        Dim sqlTxt As String

        sqlTxt += " SELECT SUM(TotalBoxes) AS TotalBoxes ,"
        sqlTxt += " SUM(BoxesAssigned) AS BoxesAssigned FROM qryOrders WHERE CompanyId = " + CompanyId.ToString
        sqlTxt += " AND (TotalBoxes > 0 OR BoxesAssigned > 0) "

        If CustomerId <> -1 Then
            sqlTxt += " AND CustomerId = " + CustomerId.ToString

            sqlTxt += " AND DueDate >= '" + SqlTextValue(DueDateFrom) + " 00:00'"
            If DueDateTo <> "" Then
                sqlTxt += " AND DueDate <= '" + SqlTextValue(DueDateTo) + " 23:59'"
            End If
        Else
            sqlTxt += " AND DueDate >= '" + SqlTextValue(DueDateFrom) + " 00:00'"
            If DueDateTo <> "" Then
                sqlTxt += " AND DueDate <= '" + SqlTextValue(DueDateTo) + " 23:59'"
            End If
        End If

        Return Me.GetDataTable(sqlTxt)
    End Function

    ''' <summary>
    ''' This overload adds a SalesPersonId filter, which is always applied because there is no -1
    ''' check. Its row filter leaves out BoxesProduced, so an order with only produced boxes is not
    ''' counted.
    ''' </summary>
    Public Function GetOrdersTotals(ByVal CompanyId As Integer, ByVal CustomerIds As String, ByVal SalesPersonId As Integer, ByVal DueDateFrom As String, ByVal DueDateTo As String, ByVal CustomerGroupId As Integer) As DataTable

        Dim sqlTxt As String

        sqlTxt += " SELECT SUM(TotalBoxes) AS TotalBoxes ,"
        sqlTxt += " SUM(BoxesProduced) AS BoxesProduced, SUM(BoxesAssigned) AS BoxesAssigned FROM qryProductionOrders WHERE CompanyId = " + CompanyId.ToString
        sqlTxt += " AND (TotalBoxes > 0 OR BoxesAssigned > 0) "

        If CustomerGroupId <> -1 Then
            sqlTxt += " AND GroupId = " + CustomerGroupId.ToString
        End If

        If CustomerIds <> "-1" Then
            sqlTxt += " AND CustomerId IN ( " + SqlIdList(CustomerIds) + " )"

            sqlTxt += " AND DueDate >= '" + SqlTextValue(DueDateFrom) + "'"
            If DueDateTo <> "" Then
                sqlTxt += " AND DueDate <= '" + SqlTextValue(DueDateTo) + "'"
            End If
        Else
            sqlTxt += " AND DueDate >= '" + SqlTextValue(DueDateFrom) + "'"
            If DueDateTo <> "" Then
                sqlTxt += " AND DueDate <= '" + SqlTextValue(DueDateTo) + "'"
            End If
        End If
        sqlTxt += " AND SalesPersonId = " + SalesPersonId.ToString
        sqlTxt += " AND LocalProduction = 1 AND Released = 1"

        Return Me.GetDataTable(sqlTxt)
    End Function


#End Region

#Region "Production Orders New"

    ''' <summary>
    ''' Runs as one batch because the #temp table lives only in that session. The batch creates the
    ''' table with an IDENTITY IndexId, inserts the filtered orders in sort order, stamps the total
    ''' count on the page's first row, and selects the page.
    ''' </summary>
    Public Function GetOrderss(ByVal CompanyId As Integer, ByVal CustomerIds As String, ByVal DueDateFrom As String, ByVal DueDateTo As String, ByVal ItemsPerPage As Integer, ByVal PageNumber As Integer, ByVal CustomerGroupId As Integer, ByVal SortBy As String, ByVal SortMode As String) As DataTable
        Dim sqlTxt As String

        sqlTxt = " CREATE TABLE #tempTblProductionOrders (IndexId int IDENTITY (1, 1) NOT NULL, "
        sqlTxt += " OrderId int, InvoiceId int, Customer varchar(50), FinalCustomer varchar(50), PONumber varchar(50), "
        sqlTxt += " DueDate smalldatetime , Carrier varchar(50), CutoffTime char(5), TotalBoxes int,"
        sqlTxt += " BoxesProduced int, BoxesAssigned int, TotalItems int NULL, Comments varchar(1536)) "

        sqlTxt += " INSERT INTO #tempTblProductionOrders"
        sqlTxt += " SELECT OrderId , InvoiceId, Customer, FinalCustomer,PONumber, "
        sqlTxt += " DueDate  , Carrier, CutoffTime, TotalBoxes ,"
        sqlTxt += " BoxesProduced, BoxesAssigned , NULL AS TotalItems, Comments FROM qryProductionOrders WHERE CompanyId = " + CompanyId.ToString
        sqlTxt += " AND (TotalBoxes > 0 OR BoxesAssigned > 0) "

        If CustomerGroupId <> "-1" Then
            sqlTxt += " AND GroupId = " + CustomerGroupId.ToString
        End If

        If CustomerIds <> "-1" Then
            sqlTxt += " AND CustomerId IN (" + SqlIdList(CustomerIds) + ")"

            sqlTxt += " AND DueDate >= '" + SqlTextValue(DueDateFrom) + "'"
            If DueDateTo <> "" Then
                sqlTxt += " AND DueDate <= '" + SqlTextValue(DueDateTo) + "'"
            End If
        Else
            sqlTxt += " AND DueDate >= '" + SqlTextValue(DueDateFrom) + "'"
            If DueDateTo <> "" Then
                sqlTxt += " AND DueDate <= '" + SqlTextValue(DueDateTo) + "'"
            End If
        End If

        sqlTxt += " AND LocalProduction = 1 AND Released = 1"

        ' For INSERT ... SELECT with ORDER BY, SQL Server assigns IDENTITY values in that order,
        ' so IndexId becomes the row's position in the requested sort.
        sqlTxt += " ORDER BY " + SqlOrderBy(SortBy, SortMode)

        'Select Total Orders
        sqlTxt += " UPDATE #tempTblProductionOrders SET "
        ' In a fresh IDENTITY(1,1) table, MAX(IndexId) equals the row count. Only the first row of
        ' the page carries it, and TotalItems stays NULL on the other rows or when the page starts
        ' past the end.
        sqlTxt += " TotalItems = (SELECT MAX(IndexId) FROM #tempTblProductionOrders) "
        sqlTxt += " WHERE IndexId = " + ((PageNumber - 1) * ItemsPerPage + 1).ToString


        ''SELECT ORDERS
        sqlTxt += " SELECT * FROM #tempTblProductionOrders "
        ' The window is computed from a 1-based PageNumber. For example, page 3 with 20 per page
        ' selects IndexId 41 through 60, and row 41 holds TotalItems.
        sqlTxt += " WHERE IndexId >= " + ((PageNumber - 1) * ItemsPerPage + 1).ToString + " AND IndexId <= " + ((PageNumber - 1) * ItemsPerPage + ItemsPerPage).ToString

        Return Me.GetDataTable(sqlTxt)
    End Function

#End Region

#Region "SQL Helpers"

    ''' <summary>
    ''' Converts the value with CStr and doubles each single quote so it can sit inside a '...'
    ''' literal: it's becomes it''s.
    ''' </summary>
    Private Shared Function SqlTextValue(ByVal Value As Object) As String
        Return Replace(CStr(Value), "'", "''")
    End Function

    ''' <summary>
    ''' Removes every character other than digits, commas, minus signs and whitespace, and treats
    ''' Nothing as empty. For example, "1, 2;3x" becomes "1, 23", because the semicolon and x are
    ''' dropped and the 2 and 3 join.
    ''' </summary>
    Private Shared Function SqlIdList(ByVal Ids As String) As String
        Return Regex.Replace(If(Ids, ""), "[^0-9,\-\s]", "")
    End Function

    ''' <summary>
    ''' SortBy must be a comma-separated list of names built from word characters, dots and
    ''' brackets, each optionally followed by ASC or DESC; anything else falls back to DueDate.
    ''' SortMode must be blank, ASC or DESC, otherwise it becomes empty. For example, "Customer"
    ''' with "DESC" gives "Customer DESC", and "Customer;x" gives "DueDate ".
    ''' </summary>
    Private Shared Function SqlOrderBy(ByVal SortBy As String, ByVal SortMode As String) As String
        If SortBy Is Nothing OrElse Not Regex.IsMatch(SortBy, "^\s*[\w\.\[\]]+(\s+(ASC|DESC))?(\s*,\s*[\w\.\[\]]+(\s+(ASC|DESC))?)*\s*$", RegexOptions.IgnoreCase) Then
            SortBy = "DueDate"
        End If
        If SortMode Is Nothing OrElse Not Regex.IsMatch(SortMode, "^\s*(ASC|DESC)?\s*$", RegexOptions.IgnoreCase) Then
            SortMode = ""
        End If
        Return SortBy + " " + SortMode
    End Function

#End Region


End Class
