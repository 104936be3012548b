' Computes per-customer-group production, sales, dumped-stock and labor figures over a date range
' by running SQL Server aggregate queries. Every method takes a group id where -2 selects rows
' with no group, and widens the DateFrom and DateTo day strings to 00:00 and 23:59. The production
' and sales totals come back as a DataTable through the inherited GetDataTable. Each cost method
' opens its own connection, reads one total, and closes and disposes the connection and command in
' Finally, so a query error inside the Try yields 0.
Imports System.Data.SqlClient

Partial Public Class DataManagerAccounting
    Inherits DataManagerCommon

#Region "PWO"
#Region "Customer Groups"
    ''' <summary>
    ''' Returns boxes produced, sales amount and freight for one group and one recipe over
    ''' production work orders assigned in the range. Amount is boxes × pack × price, so 5 boxes of
    ''' pack 12 at price 0.8 add 48.
    ''' </summary>
    Public Function GetPWOCustomerGroupAndProductsProductionAndSalesTotals(ByVal CustomerGroupId As Int32, ByVal RecipeId As Int32, ByVal DateFrom As String, ByVal DateTo As String) As DataTable
        Dim query As String = "SELECT ISNULL(SUM(tblProductionWorkOrderLines.BoxesProduced),0) AS Boxes, "
        query &= " ISNULL(SUM(tblProductionWorkOrderLines.BoxesProduced * tblOrderLines.Pack * tblOrderLines.Price),0) AS Amount, "
        query &= " ISNULL(SUM(tblProductionWorkOrderLines.BoxesProduced * tblOrderLines.Freight),0) AS Freight"
        query &= " FROM tblOrderLines INNER JOIN"
        query &= " tblOrders ON tblOrderLines.OrderId = tblOrders.OrderId INNER JOIN "
        query &= " tblProductionWorkOrderLines ON tblOrderLines.LineId = tblProductionWorkOrderLines.OrderLineId INNER JOIN "
        query &= " tblProductionWorkOrders ON "
        query &= " tblProductionWorkOrderLines.ProductionWorkOrderId = tblProductionWorkOrders.ProductionWorkOrderId LEFT OUTER JOIN"
        query &= " qryGroupsAndCustomers ON tblOrders.CustomerId = qryGroupsAndCustomers.CustomerId"
        query &= " WHERE qryGroupsAndCustomers.GroupId "
        ' The join to the group query is LEFT OUTER, so customers without a group get a NULL
        ' GroupId, and the -2 sentinel matches exactly those rows.
        If CustomerGroupId = -2 Then
            query &= " IS NULL"
        Else
            query &= " = " & CustomerGroupId.ToString
        End If
        query &= " AND tblOrderLines.RecipeId = " & RecipeId.ToString
        ' Single quotes in the date strings are doubled so each value stays inside its SQL
        ' literal, and the appended times make the range span whole days.
        query &= " AND tblProductionWorkOrders.DateAssigned BETWEEN '" & Replace(DateFrom, "'", "''") & " 00:00' AND '" & Replace(DateTo, "'", "''") & " 23:59' "
        ' Both grouping keys are already fixed by the WHERE clause, so the table holds at most one
        ' row, and none when nothing matches, despite the ISNULL wrappers.
        query &= " GROUP BY qryGroupsAndCustomers.GroupId,tblOrderLines.RecipeId"
        Return Me.GetDataTable(query)
    End Function
    ''' <summary>
    ''' Totals pack × cost of dumped inventory boxes whose DateOut falls in the range for the given
    ''' group.
    ''' </summary>
    Public Function GetFlowersDumpedCost(ByVal CustomerGroupId As Int32, ByVal DateFrom As String, ByVal DateTo As String) As Single
        Dim myConn As New SqlClient.SqlConnection(Me.ConnectionString)
        Dim myCmd As New SqlClient.SqlCommand
        myConn.Open()
        myCmd.Connection = myConn
        ' BoxType 0 rows take their cost from flower order lines and BoxType 1 rows from product
        ' order lines. UNION ALL returns one row per part, and each part is already ISNULL-wrapped
        ' to 0.
        myCmd.CommandText = " SELECT ISNULL(SUM(tblFlowerOrderLines.Pack * tblFlowerOrderLines.Cost), 0) AS Cost " & _
                            " FROM  tblFlowersInventory INNER JOIN " & _
                            " tblFlowerOrderLines ON tblFlowersInventory.POLineId = tblFlowerOrderLines.POLineId " & _
                            " WHERE tblFlowersInventory.BoxType = 0 AND tblFlowersInventory.CustomerGroupId " + IIf(CustomerGroupId = -2, "IS NULL", " = " & CustomerGroupId.ToString) + _
                            " AND DumpingReasonId IS NOT NULL AND DateOut BETWEEN @DateFrom AND @DateTo " + _
                            " UNION ALL " + _
                            " SELECT ISNULL(SUM(tblProductOrderLines.Pack * tblProductOrderLines.Cost), 0) AS Cost " + _
                            " FROM  tblFlowersInventory INNER JOIN  " + _
                            " tblProductOrderLines ON tblFlowersInventory.POLineId = tblProductOrderLines.POLineId " + _
                            " WHERE tblFlowersInventory.BoxType = 1 AND tblFlowersInventory.CustomerGroupId " + IIf(CustomerGroupId = -2, "IS NULL", " = " & CustomerGroupId.ToString) + _
                            " AND DumpingReasonId IS NOT NULL AND DateOut BETWEEN @DateFrom AND @DateTo "
        ' Unlike the DataTable method, the dates are passed as parameters with the time of day
        ' appended.
        myCmd.Parameters.AddWithValue("@DateFrom", DateFrom & " 00:00")
        myCmd.Parameters.AddWithValue("@DateTo", DateTo & " 23:59")
        Dim Total As Single
        Dim dr As SqlDataReader
        Try
            Total = 0
            dr = myCmd.ExecuteReader()
            ' Adds up the two union rows, for example 120 for flowers plus 35.5 for products gives
            ' 155.5.
            Do While dr.Read
                Total += CSng(dr("Cost"))
            Loop
        Catch ex As Exception
            ' Any read or conversion error discards any partial sum. Open runs before the Try, so
            ' a connection failure still reaches the caller.
            Total = 0
        Finally
            myConn.Close()
            myCmd.Dispose()
            myConn.Dispose()
        End Try
        Return Total
    End Function
    ''' <summary>
    ''' Declared without a return type, so the caller receives an Object holding the Single total.
    ''' </summary>
    Public Function GetHardgoodsDumpedCost(ByVal CustomerGroupId As Int32, ByVal DateFrom As String, ByVal DateTo As String)
        Dim myConn As New SqlClient.SqlConnection(Me.ConnectionString)
        Dim myCmd As New SqlClient.SqlCommand
        myConn.Open()
        myCmd.Connection = myConn
        ' Cost is units tracked out per box times the order line cost. The group filter is on the
        ' tracking rows, not on a customer lookup.
        myCmd.CommandText = " SELECT SUM(tblHardgoodUnitsTracking.Units * tblHardgoodOrderLines.Cost) AS Cost " & _
" FROM tblHardgoodUnitsTracking INNER JOIN " & _
" tblHardgoodsInventory ON tblHardgoodUnitsTracking.BoxId = tblHardgoodsInventory.BoxId INNER JOIN " & _
" tblHardgoodOrderLines ON tblHardgoodsInventory.POLineId = tblHardgoodOrderLines.POLineId " & _
" WHERE tblHardgoodUnitsTracking.CustomerGroupId " + IIf(CustomerGroupId = -2, "IS NULL", " = " & CustomerGroupId.ToString) + _
" AND DateOut BETWEEN @DateFrom AND @DateTo "
        myCmd.Parameters.AddWithValue("@DateFrom", DateFrom & " 00:00")
        myCmd.Parameters.AddWithValue("@DateTo", DateTo & " 23:59")
        Dim Total As Single
        Try
            ' Without ISNULL, an empty match makes SUM return NULL. The conversion to Single then
            ' throws, and the Catch turns it into 0.
            Total = myCmd.ExecuteScalar
        Catch ex As Exception
            Total = 0
        Finally
            myConn.Close()
            myCmd.Dispose()
            myConn.Dispose()
        End Try
        Return Total
    End Function
    ''' <summary>
    ''' Totals work-order payments for the group's customers over work orders assigned in the range.
    ''' </summary>
    Public Function GetLaborCost(ByVal CustomerGroupId As Int32, ByVal DateFrom As String, ByVal DateTo As String) As Single
        Dim myConn As New SqlClient.SqlConnection(Me.ConnectionString)
        Dim myCmd As New SqlClient.SqlCommand
        myConn.Open()
        myCmd.Connection = myConn
        ' Payment type 0 pays per unit: payment 0.5 × pack 10 × 4 boxes gives 20. Type 1 pays
        ' hourly: payment 12 × 3 hours gives 36. Any other type yields NULL, which SUM skips.
        myCmd.CommandText = _
" SELECT SUM(CASE tblWorkOrders.PaymentTypeId WHEN 0 THEN tblWorkOrders.Payment * tblOrderLines.Pack * tblWorkOrders.Boxes " & _
" WHEN 1 THEN tblWorkOrders.Payment * tblWorkOrders.HoursWorked END) AS Payment " & _
" FROM tblWorkOrders INNER JOIN " & _
" tblOrderLines ON tblWorkOrders.LineId = tblOrderLines.LineId INNER JOIN " & _
" tblOrders ON tblOrderLines.OrderId = tblOrders.OrderId LEFT OUTER JOIN " & _
" qryCustomersAndGroups ON tblOrders.CustomerId = qryCustomersAndGroups.CustomerId " & _
" WHERE qryCustomersAndGroups.GroupId " + IIf(CustomerGroupId = -2, "IS NULL", " = " & CustomerGroupId.ToString) + _
" AND tblWorkOrders.DateAssigned BETWEEN @DateFrom AND @DateTo "
        myCmd.Parameters.AddWithValue("@DateFrom", DateFrom & " 00:00")
        myCmd.Parameters.AddWithValue("@DateTo", DateTo & " 23:59")
        Dim Total As Single
        Try
            Total = myCmd.ExecuteScalar
        Catch ex As Exception
            Total = 0
        Finally
            myConn.Close()
            myCmd.Dispose()
            myConn.Dispose()
        End Try
        Return Total
    End Function
    ''' <summary>
    ''' Totals the stored payment amounts on production work order lines for the group's customers,
    ''' using production work orders assigned in the range.
    ''' </summary>
    Public Function GetPWOLaborCost(ByVal CustomerGroupId As Int32, ByVal DateFrom As String, ByVal DateTo As String) As Single
        Dim myConn As New SqlClient.SqlConnection(Me.ConnectionString)
        Dim myCmd As New SqlClient.SqlCommand
        myConn.Open()
        myCmd.Connection = myConn
        ' Joins through the order lines up to the customer's group, so a line is counted only when
        ' its order and production work order both exist.
        myCmd.CommandText = " SELECT SUM(tblProductionWorkOrderLines.PaymentAmount) AS Payment " & _
                            " FROM tblOrderLines INNER JOIN " & _
                            " tblOrders ON tblOrderLines.OrderId = tblOrders.OrderId INNER JOIN " & _
                            " tblProductionWorkOrderLines ON tblOrderLines.LineId = tblProductionWorkOrderLines.OrderLineId INNER JOIN " & _
                            " tblProductionWorkOrders ON " & _
                            " tblProductionWorkOrderLines.ProductionWorkOrderId = tblProductionWorkOrders.ProductionWorkOrderId LEFT OUTER JOIN " & _
                            " qryCustomersAndGroups ON tblOrders.CustomerId = qryCustomersAndGroups.CustomerId " & _
                            " WHERE qryCustomersAndGroups.GroupId " + IIf(CustomerGroupId = -2, "IS NULL", " = " & CustomerGroupId.ToString) + _
                            " AND tblProductionWorkOrders.DateAssigned BETWEEN @DateFrom AND @DateTo "
        myCmd.Parameters.AddWithValue("@DateFrom", DateFrom & " 00:00")
        myCmd.Parameters.AddWithValue("@DateTo", DateTo & " 23:59")
        Dim Total As Single
        Try
            ' As with the other scalar totals, a NULL sum from an empty match fails the conversion
            ' and comes back as 0.
            Total = myCmd.ExecuteScalar
        Catch ex As Exception
            Total = 0
        Finally
            myConn.Close()
            myCmd.Dispose()
            myConn.Dispose()
        End Try
        Return Total
    End Function
#End Region
#End Region


End Class
