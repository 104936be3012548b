' Reads and records who is doing production work, either in a group or alone, and what each person
' is paid. Assigning work opens a tblProductionWork row inside a transaction and moves the
' employee into the chosen group. Finishing work stamps DateFinished on the employee's open rows,
' then on their individual orders, then on any group order that has no open row left. Read methods
' build SQL text and pass it to the inherited GetDataTable; GetPeopleNotWorking builds on
' GetPeopleWorking, and GetEmployeeWorkTemp totals hours and pay in code. Methods prefixed PWO run
' the same steps against tblProductionWorkOrders, using its ProductionGroupId and
' ProductionWorkOrderId columns.
Partial Public Class DataManagerProduction
    Inherits DataManagerCommon


    ''' <summary>
    ''' Returns the Payment of the employee's most recent individual assignment, looking at support
    ''' work and at individual work orders with PaymentTypeId 1; returns zero when nothing is found.
    ''' </summary>
    Public Function GetLastWorkPayment(ByVal EmployeeId As Integer) As Single
        ' GROUP BY Payment gives one row per distinct rate with the latest date it was used. With
        ' rate 10 last used on day 5 and rate 12 on day 10, the sorted union puts 12 first, and 12
        ' is returned.
        Dim Sql As String = "SELECT MAX(DateAssigned) AS DateAssigned, Payment FROM tblProductionWork"
        Sql &= " WHERE EmployeeId = " & EmployeeId.ToString
        Sql &= " GROUP BY Payment"
        Sql &= " UNION ALL "
        Sql &= " SELECT MAX(DateAssigned) AS DateAssigned, Payment FROM tblWorkOrders"
        Sql &= " WHERE EmployeeId = " & EmployeeId.ToString
        Sql &= " AND PaymentTypeId = 1"
        ' Only individual orders count here; orders tied to a work group are left out.
        Sql &= " AND WorkGroupId IS NULL"
        Sql &= " GROUP BY Payment"
        ' ORDER BY after UNION ALL sorts the combined result, not only the second select.
        Sql &= " ORDER BY DateAssigned DESC"
        Dim Rows As DataTable = GetDataTable(Sql)
        Try
            ' No rows makes Rows(0) throw, and a NULL Payment fails the conversion to Single; both
            ' cases end in the catch.
            Return Rows.Rows(0)("Payment")
        Catch ex As Exception
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Builds the same query text as GetLastWorkPayment and returns its first Payment in the same
    ''' way, or 0 when nothing is found.
    ''' </summary>
    Public Function PWOGetLastWorkPayment(ByVal EmployeeId As Integer) As Single
        Dim Sql As String = "SELECT MAX(DateAssigned) AS DateAssigned, Payment FROM tblProductionWork"
        Sql &= " WHERE EmployeeId = " & EmployeeId.ToString
        Sql &= " GROUP BY Payment"
        Sql &= " UNION ALL "
        Sql &= " SELECT MAX(DateAssigned) AS DateAssigned, Payment FROM tblWorkOrders"
        Sql &= " WHERE EmployeeId = " & EmployeeId.ToString
        Sql &= " AND PaymentTypeId = 1"
        Sql &= " AND WorkGroupId IS NULL"
        Sql &= " GROUP BY Payment"
        Sql &= " ORDER BY DateAssigned DESC"
        Dim Rows As DataTable = GetDataTable(Sql)
        Try
            Return Rows.Rows(0)("Payment")
        Catch ex As Exception
            Return 0
        End Try
    End Function

    'sacar los grupos de trabajo
    Public Function GetPeopleInWorkGroup(ByVal CompanyId As Integer, ByVal WorkGroupId As Integer) As DataTable
        ' Only rows with an employee attached are returned, so a group without members yields no
        ' rows.
        Dim Sql As String = "SELECT * FROM qryProductionGroupsAndEmployees WHERE CompanyId = " & CompanyId.ToString
        Sql &= " AND EmployeeId IS NOT NULL"
        ' A WorkGroupId of -1 means every group of the company.
        If WorkGroupId <> -1 Then
            Sql &= " AND GroupId = " & WorkGroupId.ToString
        End If
        Return GetDataTable(Sql)
    End Function
    'tiene tres "selects" para que muestre lo los que ya tienen y los que no
    'los selects se hacen para cuando se tiene horas laborales y que se les debe pagar
    'el resto no
    Public Function GetPeopleWorking(ByVal CompanyId As Integer, ByVal SortBy As String, ByVal SortMode As String) As DataTable
        'esta es la consulta donde trabajan por horas
        Dim Sql As String = "SELECT EmployeeId, Employee, WorkGroupId, 'WorkGroup' = CASE WHEN WorkGroupId IS NOT NULL THEN 'WorkGroup (Not Work Order)' ELSE 'Individual' END, 'SupportWork' AS WorkType, DateAssigned, '-' AS Name, '-' AS BoxCode, 0 AS Boxes, 0 AS Pack, Payment, 1 AS PaymentTypeId FROM tblProductionWork"
        ' First branch: open support work, either individual or in a group that has no work order.
        ' The fixed placeholders ('-' and zeros) keep its columns aligned with the other two
        ' selects.
        Sql &= " WHERE CompanyId = " & CompanyId.ToString
        Sql &= " AND DateFinished IS NULL"
        ' Group rows that carry a WorkOrderId are excluded here; the third branch lists them
        ' together with their order details.
        Sql &= " AND ((WorkGroupId IS NULL) OR (WorkGroupId IS NOT NULL AND WorkOrderId IS NULL))"
        ' Second branch: open individual orders from qryWorkOrders, each one reported as
        ' 'Individual'.
        Sql &= " UNION ALL "
        Sql &= "SELECT EmployeeId, Employee, WorkGroupId, 'Individual' AS WorkGroup, 'IndividualOrder' AS WorkType, DateAssigned, Name, BoxCode, Boxes, Pack, Payment, PaymentTypeId FROM qryWorkOrders"
        Sql &= " WHERE CompanyId = " & CompanyId.ToString
        Sql &= " AND DateFinished IS NULL"
        Sql &= " AND WorkGroupId IS NULL"
        Sql &= " UNION ALL "
        ' Third branch: open production work joined to its work order within the same company,
        ' tagged 'WorkGroupOrder'. Payment comes from tblProductionWork and PaymentTypeId comes
        ' from the order.
        Sql &= "SELECT tblProductionWork.EmployeeId, tblProductionWork.Employee, tblProductionWork.WorkGroupId, tblProductionWork.WorkGroup, 'WorkGroupOrder' AS WorkType, tblProductionWork.DateAssigned, qryWorkOrders.Name,"
        Sql &= " qryWorkOrders.BoxCode, qryWorkOrders.Boxes, qryWorkOrders.Pack, tblProductionWork.Payment, qryWorkOrders.PaymentTypeId"
        Sql &= " FROM tblProductionWork INNER JOIN"
        Sql &= " qryWorkOrders ON tblProductionWork.CompanyId = qryWorkOrders.CompanyId AND"
        Sql &= " tblProductionWork.WorkOrderId = qryWorkOrders.WorkOrderId"
        Sql &= " WHERE tblProductionWork.CompanyId = " & CompanyId.ToString
        Sql &= " AND tblProductionWork.DateFinished IS NULL"

        ' SortBy goes through OrderByColumns and SortMode through SortDirection. An empty
        ' direction leaves SQL Server's default ascending order, and an unknown one throws before
        ' any query runs.
        Sql &= " ORDER BY " & OrderByColumns(SortBy) & " " & SortDirection(SortMode)
        Return GetDataTable(Sql)
    End Function

    'consultar la orden de trabajo

    Public Function GetWorkGroupOrder(ByVal CompanyId As Integer, ByVal WorkGroupId As Integer) As DataTable
        ' Returns the open work orders of the group within the company; the result can hold
        ' several rows.
        Dim Sql As String = "SELECT * FROM tblWorkOrders"
        Sql &= " WHERE CompanyId = " & CompanyId.ToString
        Sql &= " AND DateFinished IS NULL"
        Sql &= " AND WorkGroupId = " & WorkGroupId.ToString
        Return GetDataTable(Sql)
    End Function

    Public Function PWOGetWorkGroupOrder(ByVal CompanyId As Integer, ByVal WorkGroupId As Integer) As DataTable
        ' Reads the open rows of tblProductionWorkOrders whose ProductionGroupId is the given
        ' group.
        Dim Sql As String = "SELECT * FROM tblProductionWorkOrders "
        Sql &= " WHERE(DateFinished Is NULL)"
        Sql &= " AND ProductionGroupId = " & WorkGroupId.ToString
        Return GetDataTable(Sql)
    End Function

    Public Function GetPeopleNotWorking(ByVal CompanyId As Integer, ByVal DepartmentId As Integer) As DataTable
        Dim DRH As New DataManagerHumanResources(ConnectionString)
        ' Gets everyone with an open assignment of any of the three kinds GetPeopleWorking
        ' returns; the sort order does not matter here.
        Dim Rows As DataTable = GetPeopleWorking(CompanyId, "EmployeeId", "ASC")
        Dim EmployeeIds As String = ""
        ' An employee with several open rows is added once per row, so rows for 3, 3 and 7 give
        ' "3,3,7,".
        For Each Row As DataRow In Rows.Rows
            EmployeeIds &= CStr(Row("EmployeeId")) & ","
        Next
        If EmployeeIds <> "" Then
            ' Drops the trailing comma, so "3,3,7," becomes "3,3,7".
            EmployeeIds = Left(EmployeeIds, EmployeeIds.Length - 1)
            ' The id list goes to GetEmployees as its third argument. When no one is working, the
            ' two-argument call is used instead, so an empty list is never passed.
            Rows = DRH.GetEmployees(CompanyId, DepartmentId, EmployeeIds)
        Else
            Rows = DRH.GetEmployees(CompanyId, DepartmentId)
        End If
        Return Rows
    End Function

    ''' <summary>
    ''' Assigns an employee to work, where a WorkGroupId of -1 means individual work. Returns True
    ''' after commit and False after rollback.
    ''' </summary>
    Public Function InsertProductionWork(ByVal CompanyId As Integer, ByVal EmployeeId As Integer, ByVal Employee As String, ByVal WorkGroupId As Integer, ByVal WorkGroup As String, ByVal DateAssigned As String, ByVal Payment As Single) As Boolean
        Dim WorkOrderId As Integer = -1
        Dim Sql As String
        Dim Rows As DataTable
        If WorkGroupId <> -1 Then 'viene el groupid
            ' Takes the highest open work order id of the group as the order this work belongs to.
            Sql = "SELECT MAX(WorkOrderId) AS WorkOrderId FROM tblWorkOrders WHERE WorkGroupId = " & WorkGroupId.ToString
            Sql &= " AND DateFinished IS NULL"
            Rows = GetDataTable(Sql)
            Try
                ' MAX over no rows still returns one row holding NULL. Converting that to Integer
                ' throws, so the catch turns "no open order" into -1.
                WorkOrderId = Rows.Rows(0)("WorkOrderId")
            Catch ex As Exception
                WorkOrderId = -1
            End Try
        End If
        Dim myConnection As New SqlClient.SqlConnection(ConnectionString)
        Dim myCommand As New SqlClient.SqlCommand()

        ' Open and BeginTransaction sit before the Try, so a failure there propagates to the
        ' caller instead of returning False.
        myConnection.Open()
        Dim myTrans As SqlClient.SqlTransaction
        myTrans = myConnection.BeginTransaction

        myCommand.Connection = myConnection
        myCommand.CommandType = CommandType.Text
        myCommand.Transaction = myTrans

        Try
            Sql = "INSERT INTO tblProductionWork (CompanyId, EmployeeId, Employee, DateAssigned, Payment, WorkGroupId, WorkGroup, WorkOrderId) VALUES "
            Sql &= "(" & CompanyId.ToString & "," & EmployeeId.ToString
            ' Payment is formatted with the invariant culture so that 12.5 is written as 12.5; a
            ' comma decimal separator would add an extra value to the VALUES list.
            Sql &= ",@Employee,@DateAssigned," & Payment.ToString(Globalization.CultureInfo.InvariantCulture)
            myCommand.Parameters.AddWithValue("@Employee", If(Employee, ""))
            myCommand.Parameters.AddWithValue("@DateAssigned", If(DateAssigned, ""))
            If WorkGroupId <> -1 Then
                Sql &= "," & WorkGroupId.ToString & ",@WorkGroup"
                myCommand.Parameters.AddWithValue("@WorkGroup", If(WorkGroup, ""))
            Else
                ' Without a group, both WorkGroupId and WorkGroup are stored as NULL and no
                ' @WorkGroup parameter is added.
                Sql &= ",NULL,NULL"
            End If
            If WorkOrderId <> -1 Then
                Sql &= "," & WorkOrderId.ToString
            Else
                Sql &= ",NULL"
            End If
            Sql &= ")"
            myCommand.CommandText = Sql
            myCommand.ExecuteNonQuery()

            ' Removes every group membership of the employee before the optional insert below, so
            ' this call leaves the employee in the given group only, or in none.
            Sql = "DELETE FROM tblProductionGroupsAndEmployees WHERE EmployeeId = " & EmployeeId.ToString
            myCommand.CommandText = Sql
            myCommand.ExecuteNonQuery()

            If WorkGroupId <> -1 Then
                Sql = "INSERT INTO tblProductionGroupsAndEmployees (GroupId, EmployeeId) VALUES "
                Sql &= "(" & WorkGroupId.ToString & "," & EmployeeId.ToString & ")"
                myCommand.CommandText = Sql
                myCommand.ExecuteNonQuery()
            End If

            ' The insert, the delete and the group insert commit together; any failure rolls back
            ' all three.
            myTrans.Commit()
            Return True
        Catch e As Exception
            myTrans.Rollback()
            Return False
        Finally
            ' Close and Dispose run on both the commit path and the rollback path.
            myConnection.Close()
            myTrans.Dispose()
            myCommand.Dispose()
            myConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Runs the same steps as InsertProductionWork, except that the open order is looked up in
    ''' tblProductionWorkOrders. Its ProductionWorkOrderId is stored in
    ''' tblProductionWork.WorkOrderId, the column PWODeleteProductionWork matches against.
    ''' </summary>
    Public Function PWOInsertProductionWork(ByVal CompanyId As Integer, ByVal EmployeeId As Integer, ByVal Employee As String, ByVal WorkGroupId As Integer, ByVal WorkGroup As String, ByVal DateAssigned As String, ByVal Payment As Single) As Boolean
        Dim WorkOrderId As Integer = -1
        Dim Sql As String
        Dim Rows As DataTable
        If WorkGroupId <> -1 Then 'viene el groupid
            Sql = "  SELECT MAX(ProductionWorkOrderId) AS ProductionWorkOrderId "
            Sql &= " FROM tblProductionWorkOrders "
            Sql &= " WHERE (ProductionGroupId = " & WorkGroupId.ToString & " And DateFinished Is NULL)"

            Rows = GetDataTable(Sql)
            Try
                ' As in InsertProductionWork, a NULL from MAX throws on conversion and the catch
                ' leaves -1.
                WorkOrderId = Rows.Rows(0)("ProductionWorkOrderId")
            Catch ex As Exception
                WorkOrderId = -1
            End Try
        End If
        Dim myConnection As New SqlClient.SqlConnection(ConnectionString)
        Dim myCommand As New SqlClient.SqlCommand()

        myConnection.Open()
        Dim myTrans As SqlClient.SqlTransaction
        myTrans = myConnection.BeginTransaction

        myCommand.Connection = myConnection
        myCommand.CommandType = CommandType.Text
        myCommand.Transaction = myTrans

        Try
            Sql = "INSERT INTO tblProductionWork (CompanyId, EmployeeId, Employee, DateAssigned, Payment, WorkGroupId, WorkGroup, WorkOrderId) VALUES "
            Sql &= "(" & CompanyId.ToString & "," & EmployeeId.ToString
            Sql &= ",@Employee,@DateAssigned," & Payment.ToString(Globalization.CultureInfo.InvariantCulture)
            myCommand.Parameters.AddWithValue("@Employee", If(Employee, ""))
            myCommand.Parameters.AddWithValue("@DateAssigned", If(DateAssigned, ""))
            If WorkGroupId <> -1 Then
                Sql &= "," & WorkGroupId.ToString & ",@WorkGroup"
                myCommand.Parameters.AddWithValue("@WorkGroup", If(WorkGroup, ""))
            Else
                Sql &= ",NULL,NULL"
            End If
            If WorkOrderId <> -1 Then
                Sql &= "," & WorkOrderId.ToString
            Else
                Sql &= ",NULL"
            End If
            Sql &= ")"
            myCommand.CommandText = Sql
            myCommand.ExecuteNonQuery()

            Sql = "DELETE FROM tblProductionGroupsAndEmployees WHERE EmployeeId = " & EmployeeId.ToString
            myCommand.CommandText = Sql
            myCommand.ExecuteNonQuery()

            If WorkGroupId <> -1 Then
                Sql = "INSERT INTO tblProductionGroupsAndEmployees (GroupId, EmployeeId) VALUES "
                Sql &= "(" & WorkGroupId.ToString & "," & EmployeeId.ToString & ")"
                myCommand.CommandText = Sql
                myCommand.ExecuteNonQuery()
            End If

            myTrans.Commit()
            Return True
        Catch e As Exception
            myTrans.Rollback()
            Return False
        Finally
            myConnection.Close()
            myTrans.Dispose()
            myCommand.Dispose()
            myConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Ends work rather than deleting rows: open rows get a DateFinished stamp. EmployeeIds is a
    ''' list handed to ToIdList, and the method returns False after rolling back on any failure.
    ''' </summary>
    Public Function DeleteProductionWork(ByVal CompanyId As Integer, ByVal EmployeeIds As String) As Boolean
        Dim Sql As String
        ' Seconds are zeroed, so a call at 14:37:52 stamps 14:37:00. The ISO form with a T is read
        ' the same way by SQL Server whatever its language settings.
        Dim Today As String = DateTime.Now.ToString("yyyy-MM-ddTHH:mm:00", System.Globalization.CultureInfo.InvariantCulture)
        Dim myConnection As New SqlClient.SqlConnection(ConnectionString)
        Dim myCommand As New SqlClient.SqlCommand()
        ' Stays Nothing until BeginTransaction succeeds, which is why the catch and finally test
        ' it before use.
        Dim myTrans As SqlClient.SqlTransaction = Nothing

        Try
            myConnection.Open()
            myTrans = myConnection.BeginTransaction
            myCommand.Connection = myConnection
            myCommand.CommandType = CommandType.Text
            myCommand.Transaction = myTrans

            Dim IdList As String = ToIdList(EmployeeIds)

            ' Step 1: closes the employees' open production work rows in this company.
            Sql = "UPDATE tblProductionWork SET DateFinished = '" & Today & "'"
            Sql &= " WHERE CompanyId = " & CompanyId.ToString
            Sql &= " AND DateFinished IS NULL"
            Sql &= " AND EmployeeId IN (" & IdList & ")"
            myCommand.CommandText = Sql
            myCommand.ExecuteNonQuery()

            ' Step 2: closes their open individual work orders.
            Sql = "UPDATE tblWorkOrders SET DateFinished = '" & Today & "'"
            Sql &= " WHERE CompanyId = " & CompanyId.ToString
            Sql &= " AND DateFinished IS NULL"
            Sql &= " AND WorkGroupId IS NULL"
            Sql &= " AND EmployeeId IN (" & IdList & ")"
            myCommand.CommandText = Sql
            myCommand.ExecuteNonQuery()


            ' Step 3: closes a group order only once none of its tblProductionWork rows is still
            ' open, copying the latest DateFinished among them. It must run after step 1, whose
            ' updates are what bring the count to zero. For example, with two workers and only one
            ' finishing now, the count is 1 and the order stays open.
            Sql = "UPDATE tblWorkOrders SET DateFinished = (SELECT MAX(DateFinished) FROM tblProductionWork WHERE WorkOrderId = tblWorkOrders.WorkOrderId)"
            Sql &= " WHERE DateFinished IS NULL AND WorkGroupId IS NOT NULL AND "
            Sql &= " (SELECT COUNT(*) FROM tblProductionWork "
            Sql &= " WHERE WorkOrderId = tblWorkOrders.WorkOrderId AND DateFinished IS NULL) = 0 "
            ' Limits the check to orders these employees worked on.
            Sql &= " AND WorkOrderId IN (SELECT WorkOrderId FROM tblProductionWork WHERE EmployeeId IN (" & IdList & ")"
            Sql &= ")"
            myCommand.CommandText = Sql
            myCommand.ExecuteNonQuery()


            myTrans.Commit()
            Return True
        Catch e As Exception
            If myTrans IsNot Nothing Then myTrans.Rollback()
            Return False
        Finally
            myConnection.Close()
            If myTrans IsNot Nothing Then myTrans.Dispose()
            myCommand.Dispose()
            myConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Runs the same three steps as DeleteProductionWork against tblProductionWorkOrders, matching
    ''' on ProductionGroupId and ProductionWorkOrderId.
    ''' </summary>
    Public Function PWODeleteProductionWork(ByVal CompanyId As Integer, ByVal EmployeeIds As String) As Boolean
        Dim Sql As String
        Dim Today As String = DateTime.Now.ToString("yyyy-MM-ddTHH:mm:00", System.Globalization.CultureInfo.InvariantCulture)
        Dim myConnection As New SqlClient.SqlConnection(ConnectionString)
        Dim myCommand As New SqlClient.SqlCommand()
        Dim myTrans As SqlClient.SqlTransaction = Nothing

        Try
            myConnection.Open()
            myTrans = myConnection.BeginTransaction
            myCommand.Connection = myConnection
            myCommand.CommandType = CommandType.Text
            myCommand.Transaction = myTrans

            Dim IdList As String = ToIdList(EmployeeIds)

            Sql = "UPDATE tblProductionWork SET DateFinished = '" & Today & "'"
            Sql &= " WHERE CompanyId = " & CompanyId.ToString
            Sql &= " AND DateFinished IS NULL"
            Sql &= " AND EmployeeId IN (" & IdList & ")"
            myCommand.CommandText = Sql
            myCommand.ExecuteNonQuery()

            Sql = "UPDATE tblProductionWorkOrders "
            Sql &= " SET DateFinished = '" & Today & "' "
            Sql &= " WHERE DateFinished IS NULL "
            Sql &= " AND ProductionGroupId IS NULL "
            Sql &= " AND EmployeeId IN (" & IdList & ")"
            myCommand.CommandText = Sql
            myCommand.ExecuteNonQuery()

            ' A group order closes once all its rows in tblProductionWork are finished, taking the
            ' latest finish time; this depends on the first update having already run.
            Sql = "UPDATE tblProductionWorkOrders "
            Sql &= " SET DateFinished = (SELECT MAX(DateFinished) FROM tblProductionWork "
            Sql &= " WHERE WorkOrderId = tblProductionWorkOrders.ProductionWorkOrderId) "
            Sql &= " WHERE DateFinished IS NULL AND ProductionGroupId IS NOT NULL AND "
            Sql &= " (SELECT COUNT(*) FROM tblProductionWork WHERE WorkOrderId = tblProductionWorkOrders.ProductionWorkOrderId AND DateFinished IS NULL) = 0  "
            Sql &= " AND ProductionWorkOrderId IN "
            Sql &= " (SELECT WorkOrderId FROM tblProductionWork WHERE EmployeeId IN (" & IdList & ")"
            Sql &= ")"
            myCommand.CommandText = Sql
            myCommand.ExecuteNonQuery()

            myTrans.Commit()
            Return True
        Catch e As Exception
            If myTrans IsNot Nothing Then myTrans.Rollback()
            Return False
        Finally
            myConnection.Close()
            If myTrans IsNot Nothing Then myTrans.Dispose()
            myCommand.Dispose()
            myConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns per-employee totals of PaymentAmount and HoursWorked for finished assignments dated
    ''' from DateFrom 00:00 to DateTo 23:59, on orders with PaymentTypeId 0. Single quotes in the
    ''' date strings are doubled, and the dates must be text SQL Server can read with a time
    ''' appended.
    ''' </summary>
    Public Function GetEmployeeWork(ByVal EmployeeIds As String, ByVal DateFrom As String, ByVal DateTo As String) As DataTable
        Dim Sql As String = " SELECT tblProductionWorkOrderEmployees.EmployeeId, SUM(tblProductionWorkOrderEmployees.PaymentAmount) AS TotalPayment, SUM(tblProductionWorkOrderEmployees.HoursWorked) AS HoursWorked " & _
                            " FROM tblProductionWorkOrderEmployees INNER JOIN tblProductionWorkOrders ON tblProductionWorkOrderEmployees.ProductionWorkOrderId = tblProductionWorkOrders.ProductionWorkOrderId " & _
                            " WHERE tblProductionWorkOrderEmployees.DateAssigned IS NOT NULL AND tblProductionWorkOrderEmployees.DateFinished IS NOT NULL AND " & _
                            " tblProductionWorkOrderEmployees.DateAssigned >='" & Replace(DateFrom, "'", "''") & " 00:00' AND tblProductionWorkOrderEmployees.DateAssigned <='" & Replace(DateTo, "'", "''") & " 23:59' AND tblProductionWorkOrderEmployees.EmployeeId IN(" & ToIdList(EmployeeIds) & ") AND tblProductionWorkOrders.PaymentTypeId = 0 " & _
                            " GROUP BY tblProductionWorkOrderEmployees.EmployeeId " & _
                            " ORDER BY tblProductionWorkOrderEmployees.EmployeeId ASC "
        ' Passes 3600 as the second argument of GetDataTable.
        Return GetDataTable(Sql, 3600)
    End Function

    ''' <summary>
    ''' Lists one employee's finished work in the date range and returns total hours, computed pay,
    ''' the first start and the last row's finish through the ByRef arguments.
    ''' </summary>
    Public Function GetEmployeeWorkTemp(ByVal EmployeeId As Integer, ByVal DateFrom As Date, ByVal DateTo As Date, ByRef HoursWorked As Single, ByRef Payment As Single, ByRef StartDate As Date, ByRef FinishDate As Date) As DataTable
        ' Branch 1: finished individual support work. Hours come from the minutes between
        ' assignment and finish, so 90 minutes gives 1.5.
        Dim Sql As String = "SELECT WorkId, 'SupportWork' AS WorkType, DateAssigned, DateFinished, '-' AS Name, '-' AS BoxCode, "
        Sql &= " 0 AS Boxes, 0 AS Pack, Payment, 1 AS PaymentTypeId, CAST(DATEDIFF([Minute], DateAssigned, DateFinished) AS FLOAT) / 60 AS HoursWorked, 0 AS TotalHoursWorked, 1 AS Employees"
        Sql &= " FROM tblProductionWork"
        Sql &= " WHERE EmployeeId = " & EmployeeId.ToString
        ' Dates are written as yyyyMMdd followed by 12:00 AM or 11:59 PM, so the range covers
        ' whole days from DateFrom to DateTo.
        Sql &= " AND DateAssigned >= '" & DateFrom.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 12:00 AM'"
        Sql &= " AND DateAssigned <= '" & DateTo.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 11:59 PM'"
        Sql &= " AND DateFinished IS NOT NULL"
        Sql &= " AND WorkGroupId IS NULL"
        Sql &= " UNION ALL "
        ' Branch 2: finished individual orders, with HoursWorked taken as stored in the view.
        Sql &= " SELECT ProductionWorkOrderId AS WorkId, 'IndividualOrder' AS WorkType, DateAssigned, DateFinished, "
        Sql &= " Name, BoxCode, BoxesToProduce as Boxes, Pack, Payment, PaymentTypeId,  HoursWorked, 0 AS TotalHoursWorked, 1 AS Employees "
        Sql &= " FROM qryProductionWorkOrderLines  "
        Sql &= " WHERE EmployeeId = " & EmployeeId.ToString
        Sql &= " AND DateAssigned >= '" & DateFrom.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 12:00 AM'"
        Sql &= " AND DateAssigned <= '" & DateTo.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 11:59 PM'"
        Sql &= " AND DateFinished IS NOT NULL"
        Sql &= " AND ProductionGroupId IS NULL"

        Sql &= " UNION ALL "
        ' Branch 3: the employee's finished part of group orders. HoursWorked is this employee's
        ' time, while TotalHoursWorked and Employees come from qryWorkGroupsProduction2 and drive
        ' the split of pay below.
        Sql &= " SELECT tblProductionWorkOrderEmployees.ProductionWorkOrderId AS WorkId, 'WorkGroupOrder' AS WorkType, tblProductionWorkOrderEmployees.DateAssigned, tblProductionWorkOrderEmployees.DateFinished, "
        Sql &= " tblOrderLines.Name,  tblOrderLines.BoxCode, qryWorkGroupsProduction2.Boxes, tblOrderLines.Pack, qryWorkGroupsProduction2.Payment,  "
        Sql &= " qryWorkGroupsProduction2.PaymentTypeId, CAST(DATEDIFF(Minute, tblProductionWorkOrderEmployees.DateAssigned, tblProductionWorkOrderEmployees.DateFinished) AS FLOAT)  / 60 AS HoursWorked, "
        Sql &= " qryWorkGroupsProduction2.HoursWorked AS TotalHoursWorked, qryWorkGroupsProduction2.Employees  "
        Sql &= " FROM  tblProductionWorkOrderEmployees INNER JOIN  "
        Sql &= vbTab & "qryWorkGroupsProduction2 ON  tblProductionWorkOrderEmployees.ProductionWorkOrderId = qryWorkGroupsProduction2.ProductionWorkOrderId INNER JOIN  tblOrderLines "
        Sql &= " ON qryWorkGroupsProduction2.OrderLineId = tblOrderLines.LineId  "
        Sql &= " WHERE tblProductionWorkOrderEmployees.EmployeeId = " & EmployeeId.ToString
        Sql &= " AND tblProductionWorkOrderEmployees.DateAssigned >= '" & DateFrom.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 12:00 AM'"
        Sql &= " AND tblProductionWorkOrderEmployees.DateAssigned <= '" & DateTo.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 11:59 PM'"
        Sql &= " AND tblProductionWorkOrderEmployees.DateFinished IS NOT NULL"
        ' Rows are ascending by DateAssigned, so the first row gives StartDate and the last row's
        ' DateFinished becomes FinishDate.
        Sql &= " ORDER BY DateAssigned, DateFinished"

        Dim Rows As DataTable = GetDataTable(Sql)
        ' The outputs are reset here, so any values passed in are discarded.
        HoursWorked = 0
        Payment = 0
        StartDate = Nothing
        FinishDate = Nothing
        Dim tmpStartDate As Date
        Dim tmpFinishDate As Date
        For Each Row As DataRow In Rows.Rows
            tmpStartDate = Row("DateAssigned")
            tmpFinishDate = Row("DateFinished")
            ' A Date set to Nothing is the minimum date, so this test is true only until the first
            ' row sets StartDate.
            If StartDate = Nothing Then
                StartDate = Row("DateAssigned")
            End If
            HoursWorked += Row("HoursWorked")
            ' Hourly rows pay HoursWorked times the rate.
            If Row("PaymentTypeId") = PaymentTypes.Hourly Then
                Payment += (Row("HoursWorked") * Row("Payment"))
            Else
                If Row("WorkType") = "WorkGroupOrder" Then
                    If Row("TotalHoursWorked") > 0 Then
                        ' Piece pay is split by share of hours: rate 0.5, 10 boxes of 12, and 2 of
                        ' 8 total hours give 0.5*10*12*0.25 = 15.
                        Payment += Row("Payment") * Row("Boxes") * Row("Pack") * (Row("HoursWorked") / Row("TotalHoursWorked"))
                    Else
                        ' With no recorded total hours, the piece pay is split evenly, so 60 over
                        ' 3 employees gives 20 each.
                        Payment += (Row("Payment") * Row("Boxes") * Row("Pack")) / Row("Employees")
                    End If
                Else
                    ' Individual piece work pays rate times boxes times pack in full.
                    Payment += Row("Payment") * Row("Boxes") * Row("Pack")
                End If
            End If
        Next
        Try
            ' With no rows, FinishDate ends as the default Date, like StartDate.
            FinishDate = tmpFinishDate
        Catch

        End Try

        Return Rows
    End Function

    ''' <summary>
    ''' The twelve columns GetPeopleWorking returns, in the order its three selects list them.
    ''' </summary>
    Private Shared ReadOnly PeopleWorkingColumns() As String = {"EmployeeId", "Employee", "WorkGroupId", "WorkGroup", "WorkType", "DateAssigned", "Name", "BoxCode", "Boxes", "Pack", "Payment", "PaymentTypeId"}

    ''' <summary>
    ''' Normalises SortMode by trimming and upper-casing it, so " desc" becomes "DESC". Nothing or
    ''' blank gives "", and anything else throws ArgumentException naming SortMode.
    ''' </summary>
    Private Shared Function SortDirection(ByVal Mode As String) As String
        Dim Value As String = If(Mode, "").Trim().ToUpperInvariant()
        If Value <> "" AndAlso Value <> "ASC" AndAlso Value <> "DESC" Then
            Throw New ArgumentException("Invalid sort direction.", "SortMode")
        End If
        Return Value
    End Function

End Class
