' Moves production work orders to new calendar dates in two ways: a whole-range move to a first
' and last date, and a move of only the start or only the finish chosen by an action name. Both
' load every listed order with its employee rows first. They then run all checks and updates on
' one SqlCommand bound to a transaction, so a conflict found in any order stops the whole list.
' Conflicts are found by counting, or taking MIN or MAX over, the same employee's rows of other
' orders in tblProductionWorkOrderEmployees. The single-column Update helpers reuse the caller's
' command and overwrite its CommandText, so they need a command that already carries the
' connection and transaction. After each order is changed, RecalculateWorkOrder is called with
' that same command.
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports GalviNor.Core.DataAccess
Imports JalriNo.Common.DataAccess
Imports JalriNo.Companies.DataAccess
Imports JalriNo.BusinessEntities
Imports JalriNo.SupplyChain.BusinessEntities
Imports JalriNo.SupplyChain.DataAccess
Imports JalriNo.Customers.DataAccess
Imports JalriNo.Products.DataAccess
Imports JalriNo.Hardgoods.DataAccess
Imports JalriNo.Companies.BusinessEntities
Imports JalriNo.Customers.BusinessEntities
Imports JalriNo.Employees.BusinessEntities
Imports JalriNo.Employees.DataAccess
Imports JalriNo.Enums
Imports JalriNo.Common.BusinessEntities
Imports GalviNor.Core.Exceptions
Imports GalviNor.Core
Imports System.Net.Mail
Imports JalriNo.General.BusinessEntities
Imports JalriNo.General.DataAccess
Imports JalriNo.Interfaces
Imports System.Linq
Imports JalriNo.Products.BusinessEntities

Partial Public Class DBManagerProduction : Inherits DBManagerCommon


#Region "ProductionCalendarDragAndDrop"
    ''' <summary>
    ''' Moves each listed order and all its employee rows to FirstDate..LastDate after checking that
    ''' no employee of the order has other work in that range. With ContextCommand given, every
    ''' statement runs on that command and its transaction, and commit, rollback and disposal of it
    ''' are left to the caller. Otherwise a new connection and transaction are opened here and
    ''' committed only after every order succeeds.
    ''' </summary>
    Public Sub ChangeWorkOrdersDate(ProductionWorkOrderIds As List(Of Integer), FirstDate As DateTime, LastDate As DateTime, Optional ByVal ContextCommand As SqlCommand = Nothing)

        Dim oConn As New SqlConnection(ConnString)
        Dim oTran As SqlTransaction
        Dim oCommand As New SqlCommand()
        Dim Sql As String

        Dim ProductionWorkOrderId As Integer

        Dim ProductionWorkOrder As New JalriNo.BusinessEntities.ProductionWorkOrder
        Dim ProductionWorkOrders As New List(Of JalriNo.BusinessEntities.ProductionWorkOrder)

        ' Orders are read through GetProductionWorkOrder before any transaction begins, and the
        ' checks below use this snapshot of employees and break minutes, not values re-read after
        ' the updates.
        For Each ProductionWorkOrderId In ProductionWorkOrderIds

            ProductionWorkOrder = GetProductionWorkOrder(ProductionWorkOrderId)
            ProductionWorkOrders.Add(ProductionWorkOrder)

        Next

        ' A connection is opened here only when no caller command was given; the 300-second
        ' timeout then applies to every statement of the batch.
        If (ContextCommand Is Nothing) Then

            oConn = New SqlConnection(ConnString)
            oCommand = New SqlCommand()

            oConn.Open()

            oTran = oConn.BeginTransaction

            oCommand.Connection = oConn
            oCommand.CommandType = CommandType.Text
            oCommand.Transaction = oTran
            oCommand.CommandTimeout = 300

        Else
            oCommand = ContextCommand
        End If

        Try

            ' Sql is still Nothing here, and VB string concatenation treats Nothing as empty, so
            ' the batch starts with the declare. The batch stores the marker
            ' 'OverrideDateTimeColumns' as session context info through SetContextInfo, so
            ' database code on this connection that reads the context sees it while the dates are
            ' written.
            Sql += " Declare @ContextInfo varbinary(128); "
            Sql += " Set @ContextInfo = CONVERT(varbinary(128),'OverrideDateTimeColumns') "
            Sql += " exec SetContextInfo @ContextInfo; "

            oCommand.CommandType = CommandType.Text
            oCommand.CommandText = Sql
            oCommand.ExecuteNonQuery()

            For Each ProductionWorkOrder In ProductionWorkOrders

                ProductionWorkOrderId = ProductionWorkOrder.Id


                'Cheking employees Dates Intervals
                For Each ProductionWorkOrderEmployee In ProductionWorkOrder.Employees

                    'Declaring variables needed
                    Dim NumbersOfIntervalsInDateAssigned As Integer = 0
                    Dim NumbersOfIntervalsInDateFinished As Integer = 0
                    Dim EmployeeId As Integer = ProductionWorkOrderEmployee.Employee.Id

                    ' Both counts cover only this employee's rows in other orders and run on the
                    ' shared command, so they already see changes made to earlier orders in this
                    ' call.
                    NumbersOfIntervalsInDateAssigned = GetNumbersOfIntervalsInDateAssigned(FirstDate, LastDate, ProductionWorkOrderId, EmployeeId, oCommand)
                    NumbersOfIntervalsInDateFinished = GetNumbersOfIntervalsInDateFinished(FirstDate, LastDate, ProductionWorkOrderId, EmployeeId, oCommand)

                    ' The two counts only catch other orders that start or end inside the new
                    ' range. An order that encloses the whole range is checked separately below.
                    If NumbersOfIntervalsInDateAssigned = 0 And NumbersOfIntervalsInDateFinished = 0 Then

                        ' NewTimeSpan is the new range length in whole minutes; for 08:00 to 09:30
                        ' it is 90, and a BreakMinutes of 90 or more makes
                        ' UpdateBreakInProductionWorkOrders run.
                        Dim NewTimeSpan As Decimal = DateDiff(DateInterval.Minute, FirstDate, LastDate)
                        Dim CurrentBreakMinutes As Decimal = ProductionWorkOrder.BreakMinutes


                        'Updating BreakMinutes
                        If CurrentBreakMinutes >= NewTimeSpan Then
                            UpdateBreakInProductionWorkOrders(ProductionWorkOrder, oCommand)
                        End If


                        'Checking if the work is runinng
                        ' Any other order of this employee that starts by FirstDate and finishes
                        ' at or after LastDate encloses the new range.
                        Sql = " SELECT COUNT(*) FROM tblProductionWorkOrderEmployees WHERE DateAssigned <= " + FormatSQLString(FirstDate) + " AND DateFinished >= " + FormatSQLString(LastDate)
                        Sql += " AND ProductionWorkOrderId <> " & ProductionWorkOrderId.ToString() & " AND EmployeeId = " & EmployeeId.ToString()
                        oCommand.CommandText = Sql
                        ' Any enclosing row stops the whole call with the same message as an
                        ' overlap found by the two counts.
                        If CInt(oCommand.ExecuteScalar()) > 0 Then
                            Throw New Exception("Error: Work order cannot be changed because there is and employee(" & ProductionWorkOrderEmployee.Employee.Name.ToString & ") that has worked time in this interval.")
                        End If

                        'Updating Emmployee dates
                        UpdateDatesInProductionWorkOrder(ProductionWorkOrder, EmployeeId, FirstDate, LastDate, oCommand)
                    Else
                        ' Reached when either count is above zero. BETWEEN includes both ends, so
                        ' another order of this employee that ends exactly at FirstDate also
                        ' counts, e.g. 07:00-08:00 against a new range starting at 08:00.
                        Throw New Exception("Error: Work order cannot be changed because there is and employee(" & ProductionWorkOrderEmployee.Employee.Name.ToString & ") that has worked time in this interval.")
                    End If
                Next


                ' Once every employee has passed, the order row gets the new range. The next
                ' statement then sets every employee row of the order to that range, including the
                ' rows just set one by one, so all employees end up sharing the order's dates.
                Sql = " UPDATE tblProductionWorkOrders" +
                      " SET DateAssigned = " + FormatSQLString(FirstDate) + ","
                Sql += " DateFinished = " + FormatSQLString(LastDate)
                Sql += " WHERE ProductionWorkOrderId = " & ProductionWorkOrderId.ToString()

                oCommand.CommandType = CommandType.Text
                oCommand.CommandText = Sql
                oCommand.ExecuteNonQuery()

                Sql = ""

                Sql += " UPDATE tblProductionWorkOrderEmployees" +
                       " SET DateAssigned = " + FormatSQLString(FirstDate) + ","
                Sql += " DateFinished = " + FormatSQLString(LastDate)
                Sql += " WHERE ProductionWorkOrderId = " & ProductionWorkOrderId.ToString()

                oCommand.CommandType = CommandType.Text
                oCommand.CommandText = Sql
                oCommand.ExecuteNonQuery()

                'Updating Totals Actual and Planning
                RecalculateWorkOrder(ProductionWorkOrder, oCommand)

            Next

            ' Clearing the context info after the last order keeps the marker off later statements
            ' on the same connection, which matters when the command belongs to a caller.
            Sql = "DECLARE @ContextInfoClear varbinary(128); "
            Sql += " SET @ContextInfoClear = CONVERT(varbinary(128),'')"
            Sql += " exec SetContextInfo @ContextInfoClear;"

            oCommand.CommandType = CommandType.Text
            oCommand.CommandText = Sql
            oCommand.ExecuteNonQuery()

            ' oTran is only assigned when this method opened the connection, so commit and
            ' rollback sit behind the same test.
            If ContextCommand Is Nothing Then oTran.Commit()

        Catch ex As Exception

            If ContextCommand Is Nothing Then oTran.Rollback()

            Throw ex

        Finally

            ' oCommand is disposed here only when this method created it.
            oConn.Close()

            If (ContextCommand Is Nothing) Then
                oTran.Dispose()
                oCommand.Dispose()
            End If


            ' oConn is disposed in both cases; with a caller's command it is the connection made
            ' at the top, which was never opened.
            oConn.Dispose()

        End Try

    End Sub

    ''' <summary>
    ''' Returns the highest ProductionWorkOrderId among this employee's rows in other orders that
    ''' start at or before FirstDate. Any failure, including a NULL MAX when no row matches, ends in
    ''' the empty Catch and the function returns Nothing.
    ''' </summary>
    Function GetMaxProductionWorkOrderId(FirstDate As DateTime, ProductionWorkOrderId As Integer, EmployeeId As Integer, ByRef Command As SqlCommand) As Integer?

        Try
            Dim SQL As String = " SELECT MAX(ProductionWorkOrderId) FROM tblProductionWorkOrderEmployees WHERE DateAssigned <= " + FormatSQLString(FirstDate)
            SQL += " And ProductionWorkOrderId <> " & ProductionWorkOrderId.ToString() & " And EmployeeId = " & EmployeeId.ToString()

            Command.CommandText = SQL

            GetMaxProductionWorkOrderId = Integer.Parse(Command.ExecuteScalar())

            Return GetMaxProductionWorkOrderId

        Catch ex As Exception

        End Try

        Return Nothing

    End Function

    ''' <summary>
    ''' Returns the lowest ProductionWorkOrderId among this employee's rows in other orders that
    ''' finish at or after LastDate, with the same Nothing result on failure or when no row matches.
    ''' </summary>
    Public Function GetMinProductionWorkOrderId(LastDate As DateTime, ProductionWorkOrderId As Integer, EmployeeId As Integer, ByRef Command As SqlCommand) As Integer?

        Try
            Dim SQL As String = " SELECT MIN(ProductionWorkOrderId) FROM tblProductionWorkOrderEmployees WHERE DateFinished >= " + FormatSQLString(LastDate)

            SQL += " And ProductionWorkOrderId <> " & ProductionWorkOrderId.ToString() & " And EmployeeId = " & EmployeeId.ToString()

            Command.CommandText = SQL

            GetMinProductionWorkOrderId = Integer.Parse(Command.ExecuteScalar())

            Return GetMinProductionWorkOrderId

        Catch ex As Exception

        End Try

        Return Nothing

    End Function

    ''' <summary>
    ''' Any failure in the query or the parse is passed on to the caller.
    ''' </summary>
    Public Function GetNumbersOfIntervalsInDateAssigned(FirstDate As DateTime, LastDate As DateTime, ProductionWorkOrderId As Integer, EmployeeId As Integer, ByRef Command As SqlCommand) As Integer

        Try
            ' Counts this employee's rows in other orders whose start falls inside the range;
            ' BETWEEN includes both ends, so a start exactly at FirstDate or LastDate counts.
            Dim SQL As String = " SELECT COUNT(*) FROM tblProductionWorkOrderEmployees WHERE DateAssigned BETWEEN " + FormatSQLString(FirstDate) + " AND " + FormatSQLString(LastDate)
            SQL += " AND ProductionWorkOrderId <> " & ProductionWorkOrderId.ToString() & " AND EmployeeId = " & EmployeeId.ToString()

            Command.CommandText = SQL

            GetNumbersOfIntervalsInDateAssigned = Integer.Parse(Command.ExecuteScalar())

            Return GetNumbersOfIntervalsInDateAssigned

        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Any failure is passed on to the caller, the same as in
    ''' GetNumbersOfIntervalsInDateAssigned.
    ''' </summary>
    Public Function GetNumbersOfIntervalsInDateFinished(FirstDate As DateTime, LastDate As DateTime, ProductionWorkOrderId As Integer, EmployeeId As Integer, ByRef Command As SqlCommand) As Integer

        Try
            ' Same count as above but on the finish, so a finish exactly at FirstDate or LastDate
            ' counts.
            Dim SQL As String = " SELECT COUNT(*) FROM tblProductionWorkOrderEmployees WHERE DateFinished BETWEEN " + FormatSQLString(FirstDate) + " AND " + FormatSQLString(LastDate)
            SQL += " AND ProductionWorkOrderId <> " & ProductionWorkOrderId.ToString() & " AND EmployeeId = " & EmployeeId.ToString()

            Command.CommandText = SQL

            GetNumbersOfIntervalsInDateFinished = Integer.Parse(Command.ExecuteScalar())

            Return GetNumbersOfIntervalsInDateFinished

        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Sets this employee's start and then finish on the order to FirstDate and LastDate through
    ''' the two single-column helpers on the caller's command. The command is passed ByRef but never
    ''' reassigned.
    ''' </summary>
    Public Sub UpdateDatesInProductionWorkOrder(ProductionWorkOrder As JalriNo.BusinessEntities.ProductionWorkOrder, EmployeeId As Integer, FirstDate As DateTime, LastDate As DateTime, ByRef Command As SqlCommand)

        Dim SQL As String = ""
        Dim ProductionWorkOrderId As Integer = ProductionWorkOrder.Id.ToString
        Dim CurrentEmployeeDateAssigned As DateTime = ProductionWorkOrder.DateAssigned
        Dim EmployeeDateAssigned As DateTime

        UpdateEmployeeDateAssigned(ProductionWorkOrderId, FirstDate, EmployeeId, Command)
        UpdateEmployeeDateFinished(ProductionWorkOrderId, LastDate, EmployeeId, Command)

    End Sub
#End Region

#Region "New Calendar View"
    ''' <summary>
    ''' With Action "FirstWork" this moves only the start of each listed order; with any other
    ''' Action it moves only the finish. The new date and time arrive as text, and the method always
    ''' uses a transaction of its own. Employee rows are shifted only as far as needed to stay
    ''' inside the new bound, and a move that runs into a neighbouring order of the same employee
    ''' throws and rolls back every order.
    ''' </summary>
    Public Sub ChangeWorkOrdersDate(ProductionWorkOrderIds As List(Of Integer), Action As String, NewDate As String, NewTime As String)

        'Objects needed to handle changes
        Dim ProductionWorkOrder As New JalriNo.BusinessEntities.ProductionWorkOrder
        Dim ProductionWorkOrders As New List(Of JalriNo.BusinessEntities.ProductionWorkOrder)
        Dim oConn As New SqlConnection(ConnString)
        Dim oTran As SqlTransaction
        Dim oCommand As New SqlCommand()
        Dim Sql As String

        'Process Variables
        Dim ProductionWorkOrderId As Integer
        Dim NumbersOfIntervalsInDateAssigned As Integer = 0

        'Date parse values
        Dim dateParts As String() = NewDate.Split("/")
        Dim timeParts As String() = NewTime.Split(":")

        Dim m As Integer
        Dim d As Integer
        Dim y As Integer
        Dim h As Integer
        Dim mi As Integer
        ' NewDate is read as month/day/year split on "/" and NewTime as hours:minutes split on
        ' ":"; e.g. "14:30" gives h 14 and mi 30, and seconds are always 0. Extra parts are
        ' ignored. A missing or non-numeric part, or an out-of-range value in the DateTime
        ' constructor, throws before any order is loaded or the connection is opened.
        m = Integer.Parse(dateParts(0))
        d = Integer.Parse(dateParts(1))
        y = Integer.Parse(dateParts(2))
        h = Integer.Parse(timeParts(0))
        mi = Integer.Parse(timeParts(1))

        Dim TimeDifference As Long

        'Date values to work
        Dim NewDateTime As DateTime = New DateTime(y, m, d, h, mi, 0) 'New date given
        Dim EmployeeDateAssigned As DateTime
        Dim EmployeeDateFinished As DateTime
        Dim EmployeeId As Integer

        'Date values for limits and changes
        Dim LimitBreakMinutes As Decimal
        Dim BreakMinutes As Decimal
        Dim WorkingTime As Decimal

        'Getting objects and putting it in a list
        For Each ProductionWorkOrderId In ProductionWorkOrderIds

            ' The same snapshot rule holds as in the range move: dates compared below are those
            ' read here, before any update.
            ProductionWorkOrder = GetProductionWorkOrder(ProductionWorkOrderId)

            ProductionWorkOrders.Add(ProductionWorkOrder)

        Next

        'Starting Connetions
        oConn.Open()
        ' No CommandTimeout is set on this path, so the command keeps its default.
        oTran = oConn.BeginTransaction
        oCommand.Connection = oConn
        oCommand.CommandType = CommandType.Text
        oCommand.Transaction = oTran


        Try

            'Changing date in every element
            For Each ProductionWorkOrder In ProductionWorkOrders

                ProductionWorkOrderId = ProductionWorkOrder.Id

                'Choosing the action
                If Action = "FirstWork" Then 'First Work - assigned date
                    Dim DateAssigned As DateTime = ProductionWorkOrder.DateAssigned.Value
                    Dim DateFinished As DateTime = ProductionWorkOrder.DateFinished.Value

                    ' LimitBreakMinutes runs from the current finish to the new start. A positive
                    ' value means the new start lies after the finish and is refused, while a
                    ' start equal to the finish passes. The .Value reads above throw when the
                    ' order lacks either date.
                    LimitBreakMinutes = DateDiff(DateInterval.Minute, DateFinished, NewDateTime) 'Limit y

                    If LimitBreakMinutes > 0 Then

                        Throw New Exception("Error update workOrder " & ProductionWorkOrderId.ToString() & " dateAssigned cannot be greater than dateFinished ")

                    End If

                    ' WorkingTime is what remains from the new start to the finish; with finish
                    ' 17:00 and new start 16:30 it is 30, so a BreakMinutes of 30 or more calls
                    ' UpdateBreakInProductionWorkOrders.
                    WorkingTime = DateDiff(DateInterval.Minute, NewDateTime, DateFinished)
                    BreakMinutes = ProductionWorkOrder.BreakMinutes

                    If BreakMinutes >= WorkingTime Then
                        UpdateBreakInProductionWorkOrders(ProductionWorkOrder, oCommand)
                    End If

                    ' A positive difference means the start moved later. Each employee row
                    ' starting before the new start is pulled up to it, and a row that also
                    ' finishes before it gets the new start as its finish too; e.g. 09:00-10:00
                    ' with new start 11:00 becomes 11:00-11:00.
                    TimeDifference = DateDiff(DateInterval.Minute, DateAssigned, NewDateTime)

                    If TimeDifference > 0 Then

                        For Each ProductionWorkOrderEmployee In ProductionWorkOrder.Employees

                            'Updating Employee Id
                            EmployeeId = ProductionWorkOrderEmployee.Employee.Id

                            EmployeeDateAssigned = ProductionWorkOrderEmployee.DateAssigned
                            ' This compares the employee row's own snapshot dates, not the
                            ' order's, so rows already starting at or after the new start stay as
                            ' they are.
                            TimeDifference = DateDiff(DateInterval.Minute, EmployeeDateAssigned, NewDateTime)

                            'Changing employee dateassigned
                            If TimeDifference > 0 Then
                                UpdateEmployeeDateAssigned(ProductionWorkOrderId, NewDateTime, EmployeeId, oCommand)


                                EmployeeDateFinished = ProductionWorkOrderEmployee.DateFinished
                                TimeDifference = DateDiff(DateInterval.Minute, EmployeeDateFinished, NewDateTime)

                                If TimeDifference > 0 Then
                                    UpdateEmployeeDateFinished(ProductionWorkOrderId, NewDateTime, EmployeeId, oCommand)
                                End If
                                ' Else Do Nothing

                            Else
                            End If
                        Next

                        'Updating Start Date 
                        UpdateWorkOrderDateAssigned(ProductionWorkOrderId, NewDateTime, oCommand) 'workOrder (smartworkorder) dateAssigned


                    Else

                        ' The start moved earlier or stayed the same. For each employee, the
                        ' latest finish among their rows in other orders that end before this row
                        ' ends sets how far back this row may start.
                        For Each ProductionWorkOrderEmployee In ProductionWorkOrder.Employees

                            'Updating Employee Id
                            EmployeeId = ProductionWorkOrderEmployee.Employee.Id

                            'Checking DATE Assigned GreaterThan datetime.new

                            Sql = " SELECT MAX(DateFinished) AS DateFinished FROM tblProductionWorkOrderEmployees "
                            Sql += " WHERE EmployeeId = " & EmployeeId.ToString() & " AND ProductionWorkOrderId <> " & ProductionWorkOrderId.ToString()
                            Sql += " AND DateFinished < " + FormatSQLString(ProductionWorkOrderEmployee.DateFinished)

                            oCommand.CommandType = CommandType.Text
                            oCommand.CommandText = Sql

                            Dim EmployeeDateFinished2 As DateTime?

                            Try
                                ' DateTime.Parse fails when MAX returns NULL because no earlier
                                ' row exists, and the catch turns that into Nothing, which takes
                                ' the branch with no previous work time.
                                EmployeeDateFinished2 = DateTime.Parse(oCommand.ExecuteScalar())
                            Catch ex As Exception
                                EmployeeDateFinished2 = Nothing
                            End Try

                            If EmployeeDateFinished2.HasValue Then

                                Dim EmployeeDateFinishedValue As DateTime = EmployeeDateFinished2.Value
                                ' A value of zero or more means the new start is at or after the
                                ' other order's finish; e.g. another finish at 08:00 with a new
                                ' start of 07:30 gives -30 and throws.
                                TimeDifference = DateDiff(DateInterval.Minute, EmployeeDateFinishedValue, NewDateTime)

                                ' Only an employee whose start matched the order's start is
                                ' checked and moved; others keep their own start.
                                If ProductionWorkOrder.DateAssigned = ProductionWorkOrderEmployee.DateAssigned Then

                                    'Check break time
                                    If TimeDifference > 0 Or TimeDifference = 0 Then
                                        UpdateEmployeeDateAssigned(ProductionWorkOrderId, NewDateTime, EmployeeId, oCommand)
                                    Else
                                        Throw New Exception("Error: There is an employee (" & ProductionWorkOrderEmployee.Employee.Name.ToString & ") with finish time " & EmployeeDateFinishedValue.ToString & " that is greater than the new work order finish time " & NewDateTime.ToString)
                                    End If

                                Else

                                End If

                            Else
                                'When there is no previus work time

                                If ProductionWorkOrder.DateAssigned = ProductionWorkOrderEmployee.DateAssigned Then
                                    ' Without an earlier row, only the matching-start condition
                                    ' decides whether this employee's start moves.
                                    UpdateEmployeeDateAssigned(ProductionWorkOrderId, NewDateTime, EmployeeId, oCommand)
                                Else

                                End If
                            End If

                        Next

                        'Updating Start Date 
                        UpdateWorkOrderDateAssigned(ProductionWorkOrderId, NewDateTime, oCommand)

                    End If

                Else  'Last Work - finished date

                    Dim DateFinished As DateTime = ProductionWorkOrder.DateFinished.Value
                    Dim DateAssigned As DateTime = ProductionWorkOrder.DateAssigned.Value

                    ' Here LimitBreakMinutes runs from the current start to the new finish, which
                    ' is the new working length. A negative value is refused and zero passes. With
                    ' start 08:00 and new finish 12:00 it is 240, so a BreakMinutes of 240 or more
                    ' calls UpdateBreakInProductionWorkOrders.
                    LimitBreakMinutes = DateDiff(DateInterval.Minute, DateAssigned, NewDateTime)

                    'Validation Rule
                    If LimitBreakMinutes < 0 Then
                        Throw New Exception("Error update workOrder " & ProductionWorkOrderId.ToString() & " dateFinihed cannot be lesser than dateAssigned")
                    End If

                    BreakMinutes = ProductionWorkOrder.BreakMinutes

                    If BreakMinutes >= LimitBreakMinutes Then
                        UpdateBreakInProductionWorkOrders(ProductionWorkOrder, oCommand)
                    End If

                    'Checking Time Difference between Dates
                    TimeDifference = DateDiff(DateInterval.Minute, DateFinished, NewDateTime)

                    ' A negative difference means the finish moved earlier, which mirrors the
                    ' start case. Rows finishing after the new finish are cut back to it, and rows
                    ' also starting after it get it as their start too; e.g. 15:00-16:00 with new
                    ' finish 14:00 becomes 14:00-14:00.
                    If TimeDifference < 0 Then

                        For Each ProductionWorkOrderEmployee In ProductionWorkOrder.Employees

                            'Updating Employee Id
                            EmployeeId = ProductionWorkOrderEmployee.Employee.Id

                            EmployeeDateFinished = ProductionWorkOrderEmployee.DateFinished
                            TimeDifference = DateDiff(DateInterval.Minute, EmployeeDateFinished, NewDateTime)

                            'Changing employee datefinished
                            If TimeDifference < 0 Then
                                UpdateEmployeeDateFinished(ProductionWorkOrderId, NewDateTime, EmployeeId, oCommand)

                                EmployeeDateAssigned = ProductionWorkOrderEmployee.DateAssigned
                                TimeDifference = DateDiff(DateInterval.Minute, EmployeeDateAssigned, NewDateTime)

                                If TimeDifference < 0 Then
                                    UpdateEmployeeDateAssigned(ProductionWorkOrderId, NewDateTime, EmployeeId, oCommand)
                                End If
                                ' Else Do Nothing
                            Else

                            End If

                        Next

                        'Updating Finish Date 
                        UpdateWorkOrderDateFinished(ProductionWorkOrderId, NewDateTime, oCommand) 'workOrder (smartworkorder) dateFinished

                    Else

                        ' The finish moved later or stayed the same. The new finish must not
                        ' pass the earliest start of this employee's other orders that begin
                        ' after this row starts.
                        For Each ProductionWorkOrderEmployee In ProductionWorkOrder.Employees

                            'Updating Employee Id
                            EmployeeId = ProductionWorkOrderEmployee.Employee.Id

                            'Checking if there is a product with dateAssigned after the employee's dateAssigned
                            'throw exception telling that the workorder can not be updated because the dates overlap product dates
                            Sql = " SELECT MIN(DateAssigned) AS DateAssigned FROM tblProductionWorkOrderEmployees "
                            Sql += " WHERE EmployeeId = " & EmployeeId.ToString() & " AND ProductionWorkOrderId <> " & ProductionWorkOrderId.ToString()
                            Sql += " AND DateAssigned > " + FormatSQLString(ProductionWorkOrderEmployee.DateAssigned)

                            oCommand.CommandType = CommandType.Text
                            oCommand.CommandText = Sql
                            Dim EmployeeDateAssigned2 As DateTime?

                            Try
                                ' A NULL MIN, when no later row exists, makes the parse fail, and
                                ' the catch turns that into Nothing.
                                EmployeeDateAssigned2 = DateTime.Parse(oCommand.ExecuteScalar())
                            Catch ex As Exception
                                EmployeeDateAssigned2 = Nothing
                            End Try

                            ' When such an order exists, only an employee whose finish matched
                            ' the order's finish is checked and moved, as with the start above.
                            If EmployeeDateAssigned2.HasValue Then

                                Dim EmployeeDateAssignedValue As DateTime = EmployeeDateAssigned2.Value
                                ' A value of zero or less means the new finish is at or before the
                                ' next order's start; with a next start of 13:00, a finish of
                                ' 13:00 passes but 13:15 gives 15 and throws.
                                TimeDifference = DateDiff(DateInterval.Minute, EmployeeDateAssignedValue, NewDateTime)

                                If ProductionWorkOrder.DateFinished = ProductionWorkOrderEmployee.DateFinished Then
                                    If TimeDifference < 0 Or TimeDifference = 0 Then
                                        UpdateEmployeeDateFinished(ProductionWorkOrderId, NewDateTime, EmployeeId, oCommand)
                                    Else
                                        Throw New Exception("Error: Work order finsih time cannot be changed because there is and employee(" & ProductionWorkOrderEmployee.Employee.Name.ToString & ") that has worked time in this interval.")
                                    End If
                                End If

                            Else

                                'OK
                                If ProductionWorkOrder.DateFinished = ProductionWorkOrderEmployee.DateFinished Then
                                    UpdateEmployeeDateFinished(ProductionWorkOrderId, NewDateTime, EmployeeId, oCommand)
                                End If

                            End If
                        Next

                        'Updating Finish Date 
                        UpdateWorkOrderDateFinished(ProductionWorkOrderId, NewDateTime, oCommand) 'workOrder (smartworkorder) dateFinished

                    End If

                End If

                'Updating Totals Actual and Planning

                RecalculateWorkOrder(ProductionWorkOrder, oCommand)

            Next

            ' The commit comes only after every order has passed, so an exception in any order
            ' rolls back all of them in the Catch.
            oTran.Commit()

        Catch ex As Exception
            oTran.Rollback()
            Throw ex
        Finally
            oConn.Close()
            oTran.Dispose()
            oConn.Dispose()
            oCommand.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Sets the start of one employee row, keyed by order and employee, on the caller's command.
    ''' This overwrites its CommandText, forces CommandType to Text and runs inside whatever
    ''' transaction the command carries. No check against the row's finish is made here.
    ''' </summary>
    Public Sub UpdateEmployeeDateAssigned(ProductionWorkOrderId As Integer, NewDateAssigned As DateTime, EmployeeId As Integer, ByRef Command As SqlCommand)

        Dim SQL As String = ""

        SQL = "UPDATE tblProductionWorkOrderEmployees" +
              " SET DateAssigned = " + FormatSQLString(NewDateAssigned)
        SQL += " WHERE ProductionWorkOrderId = " & ProductionWorkOrderId.ToString() & " AND EmployeeId = " & EmployeeId.ToString()

        Command.CommandType = CommandType.Text
        Command.CommandText = SQL

        Command.ExecuteNonQuery()

    End Sub

    ''' <summary>
    ''' Sets only the order row's start; employee rows are left to the employee helpers.
    ''' </summary>
    Public Sub UpdateWorkOrderDateAssigned(ProductionWorkOrderId As Integer, NewDateAssigned As DateTime, ByRef Command As SqlCommand)

        Dim SQL As String = ""

        SQL = " UPDATE tblProductionWorkOrders" +
        " SET DateAssigned = " + FormatSQLString(NewDateAssigned)
        SQL += " WHERE ProductionWorkOrderId = " & ProductionWorkOrderId.ToString()

        Command.CommandType = CommandType.Text
        Command.CommandText = SQL

        Command.ExecuteNonQuery()

    End Sub

    ''' <summary>
    ''' Finish counterpart of UpdateEmployeeDateAssigned, with the same keying by order and employee
    ''' and the same use of the caller's command.
    ''' </summary>
    Public Sub UpdateEmployeeDateFinished(ProductionWorkOrderId As Integer, NewDateFinished As DateTime, EmployeeId As Integer, ByRef Command As SqlCommand)

        Dim SQL As String = ""

        SQL = "UPDATE tblProductionWorkOrderEmployees" +
              " SET DateFinished = " + FormatSQLString(NewDateFinished)
        SQL += " WHERE ProductionWorkOrderId = " & ProductionWorkOrderId.ToString() & " AND EmployeeId = " & EmployeeId.ToString()

        Command.CommandType = CommandType.Text
        Command.CommandText = SQL

        Command.ExecuteNonQuery()

    End Sub
#End Region
End Class
