' Data-access routines for production work orders that build raw SQL text against
' tblProductionWorkOrders, tblProductionWorkOrderEmployees and related inventory tables. The main
' flow is break accounting. ApplyBreakInProductionWorkOrder splits each work order's span into
' calendar-day windows. RecalculateBreaks adds up the minutes of that weekday's active breaks that
' overlap each window. InsertBreakInProductionWorkOrders writes the total to the order, shares it
' among employees in proportion to the minutes each worked, and recalculates the order inside one
' transaction. Methods that take a SqlCommand by reference run on the caller's connection and
' transaction, so the caller decides when changes commit; several others open and close their own
' connection.
Imports JalriNo.BusinessEntities
Imports JalriNo.Enums
Imports System.Data.SqlClient
Imports JalriNo.Common.DataAccess
Imports GalviNor.Core

Partial Public Class DBManagerProduction
    Inherits DBManagerCommon

    ''' <summary>
    ''' Runs on the caller's command, so it joins whatever connection and transaction the caller set
    ''' on it. The date goes into the statement text through FormatSQLString, and nothing commits
    ''' here.
    ''' </summary>
    Public Sub UpdateWorkOrderDateFinished(ByVal ProductionWorkOrderId As Integer, ByVal NewDateFinished As Date, ByRef Command As SqlCommand)
        Dim sSQL As String = ""
        sSQL = " UPDATE tblProductionWorkOrders SET DateFinished = " + DBManagerCommon.FormatSQLString(NewDateFinished)
        sSQL &= " WHERE ProductionWorkOrderId = " & ProductionWorkOrderId.ToString
        Command.CommandType = CommandType.Text
        Command.CommandText = sSQL
        Command.ExecuteNonQuery()
    End Sub
    ''' <summary>
    ''' Moves employee start times forward only: a row is updated when NewDateAssigned is at least
    ''' one whole minute later than the employee's current DateAssigned. Example: an employee at
    ''' 08:00 with a new date of 08:15 gives diff 15 and an update; a new date of 07:50 gives -10
    ''' and no change. Each update uses the caller's command and transaction.
    ''' </summary>
    Public Sub MoveEmployeesDateAssigned(ByVal ProductionWorkOrder As ProductionWorkOrder, ByRef Command As SqlCommand, ByVal NewDateAssigned As Date)
        Dim sSQL As String = ""
        Dim Employee As ProductionWorkOrderEmployee
        Dim EmployeeDateAssigned As Date
        Dim diff As Long

        For Each Employee In ProductionWorkOrder.Employees
            EmployeeDateAssigned = Employee.DateAssigned
            diff = DateDiff(DateInterval.Minute, EmployeeDateAssigned, NewDateAssigned)
            If (diff > 0) Then
                sSQL = "UPDATE tblProductionWorkOrderEmployees SET DateAssigned = " & DBManagerCommon.FormatSQLString(NewDateAssigned)
                sSQL &= " WHERE ProductionWorkOrderId = " & ProductionWorkOrder.Id.ToString & " AND EmployeeId = " & Employee.Employee.Id.ToString
                Command.CommandType = CommandType.Text
                Command.CommandText = sSQL
                Command.ExecuteNonQuery()
            End If
        Next
    End Sub


    ''' <summary>
    ''' Loads every listed order first, then cuts each order's span from DateAssigned to
    ''' DateFinished into per-day windows. Each window goes to RecalculateBreaks, and the
    ''' accumulated total is handed to InsertBreakInProductionWorkOrders.
    ''' </summary>
    Public Sub ApplyBreakInProductionWorkOrder(ByVal ProductionWorkOrderIds As List(Of Integer))
        Dim ProductionWorkOrderId As Integer
        Dim ProductionWorkOrder As New ThinProductionWorkOrder
        Dim ProductionWorkOrders As New List(Of ThinProductionWorkOrder)
        Dim DateAssigned, DateFinished As DateTime
        Dim CalculateBreakTotalInMinutes As Decimal
        Dim CalculateBreakTotalInHours As Decimal
        Dim TotalDay As Integer
        Dim DayOfWeek As DayOfWeek
        Dim BreakApplyInWorkOrder As New Decimal

        For Each ProductionWorkOrderId In ProductionWorkOrderIds
            ProductionWorkOrder = GetThinProductionWorkOrder(ProductionWorkOrderId)
            ProductionWorkOrders.Add(ProductionWorkOrder)
        Next

        For Each ProductionWorkOrder In ProductionWorkOrders
            ProductionWorkOrderId = ProductionWorkOrder.Id
            ' The total must restart at zero for each order, because RecalculateBreaks adds into
            ' it by reference across every day window.
            BreakApplyInWorkOrder = 0
            DateAssigned = ProductionWorkOrder.DateAssigned
            DateFinished = ProductionWorkOrder.DateFinished
            'Inicio: Obtiene el total en minutos entre dos fechas
            CalculateBreakTotalInMinutes = DateDiff(DateInterval.Minute, DateAssigned, DateFinished)
            'Fin
            'Inicio: Se convierte los minutos en horas y este resultado se convierte en dias
            CalculateBreakTotalInHours = CalculateBreakTotalInMinutes / 60
            ' The day count comes from the calendar dates the order spans. An order from 22:00
            ' to 04:00 the next day spans 2 days: a first day and a last day. Equal or reversed
            ' dates give 0 or fewer days, so the loop never runs and the break stays 0.
            TotalDay = System.Convert.ToInt32(CalculateBreakTotalInHours / 24)
            ' From here CalculateBreakTotalInHours holds days, not hours, and only its sign is
            ' used below.
            CalculateBreakTotalInHours = CalculateBreakTotalInHours / 24
            'Fin
            'Inicio: Determina el total de dias
            If CalculateBreakTotalInHours > 0 Then
                ' When the order ends after it starts, the day count is the number of calendar
                ' dates touched, counting both ends: 08:00 to 17:00 on one date gives 1, and
                ' Monday 22:00 to Wednesday 06:00 gives 3.
                TotalDay = DateFinished.Date.Subtract(DateAssigned.Date).Days + 1
            Else
                If TotalDay Mod 24 = 0 Then
                    TotalDay = TotalDay
                Else
                    TotalDay = TotalDay
                    TotalDay += 1
                End If
            End If
            'Fin
            If TotalDay = 1 Then
                ' Converting the short time strings back to Date keeps only the clock time.
                ' RecalculateBreaks therefore compares times of day, with seconds dropped, against
                ' break times reduced the same way.
                Dim TimeAssigned, TimeFinished As Date
                TimeAssigned = DateAssigned.ToShortTimeString
                TimeFinished = DateFinished.ToShortTimeString
                DayOfWeek = DateAssigned.DayOfWeek
                Try
                    RecalculateBreaks(TimeAssigned, TimeFinished, DayOfWeek, BreakApplyInWorkOrder)
                Catch ex As Exception
                    Throw ex
                End Try
            Else
                ' On multi-day orders the first window runs from the start time to 23:59:59 on the
                ' start weekday, and the last runs from 00:00:00 to the finish time on the finish
                ' weekday. Every day in between is a full day. For Monday 22:00 to Wednesday 06:00
                ' that is Monday 22:00-23:59:59, all of Tuesday, then Wednesday 00:00-06:00.
                For i As Integer = 1 To TotalDay
                    'En el primer dia
                    If i = 1 Then
                        Dim TimeAssigned, TimeFinished As Date
                        TimeAssigned = DateAssigned.ToShortTimeString
                        TimeFinished = "23:59:59"
                        DayOfWeek = DateAssigned.DayOfWeek
                        Try
                            RecalculateBreaks(TimeAssigned, TimeFinished, DayOfWeek, BreakApplyInWorkOrder)
                        Catch ex As Exception
                            Throw ex
                        End Try
                        'En el ultimo dia
                    ElseIf i = TotalDay Then
                        Dim TimeAssigned, TimeFinished As Date
                        TimeAssigned = "00:00:00"
                        TimeFinished = DateFinished.ToShortTimeString
                        DayOfWeek = DateFinished.DayOfWeek
                        Try
                            RecalculateBreaks(TimeAssigned, TimeFinished, DayOfWeek, BreakApplyInWorkOrder)
                        Catch ex As Exception
                            Throw ex
                        End Try
                        'En caso de que la orden de trabajo sean por mas de un dia
                        'Al ser mas de una dia se asume que la orden de trabajo pasa todo el dia	
                    Else
                        ' DateAssigned advances only on middle days, and the first iteration
                        ' leaves it alone. The first middle day therefore lands on the day after
                        ' the start, and each later one moves one day further. This local change
                        ' only steers the weekday and is not written back.
                        DateAssigned = DateAssigned.AddDays(1)
                        Dim TimeAssigned, TimeFinished As Date
                        TimeAssigned = "00:00:00"
                        TimeFinished = "23:59:59"
                        DayOfWeek = DateAssigned.DayOfWeek
                        Try
                            RecalculateBreaks(TimeAssigned, TimeFinished, DayOfWeek, BreakApplyInWorkOrder)
                        Catch ex As Exception
                            Throw ex
                        End Try
                    End If
                Next
            End If
            ' Each order is sent alone, so every order commits or rolls back in its own
            ' transaction, and an exception stops the loop with earlier orders already saved. The
            ' returned list of orders whose span did not exceed the break is discarded here.
            Dim ListOfProductionWorkOrderId As New List(Of Integer)
            Dim ListOfBreakApplyInWorkOrder As New List(Of Decimal)
            ListOfProductionWorkOrderId.Add(ProductionWorkOrderId)
            ListOfBreakApplyInWorkOrder.Add(BreakApplyInWorkOrder)
            InsertBreakInProductionWorkOrders(ListOfProductionWorkOrderId, ListOfBreakApplyInWorkOrder)
        Next
    End Sub
    ''' <summary>
    ''' Adds to BreakApplyInWorkOrder the minutes of overlap between the TimeAssigned-TimeFinished
    ''' window and each active break configured for the weekday. The caller's running total is only
    ''' ever increased. Breaks are read through a DBManagerHumanResources built on this manager's
    ''' connection string, once per call.
    ''' </summary>
    Public Sub RecalculateBreaks(ByVal TimeAssigned As DateTime, ByVal TimeFinished As DateTime, ByVal DayOfWeek As DayOfWeek, ByRef BreakApplyInWorkOrder As Decimal)
        Dim Manager As New DBManagerHumanResources(Me.ConnString)
        Dim TimeAttendanceBreaks As New List(Of TimeAttendanceBreak)
        Dim TimeAttendanceBreak As New TimeAttendanceBreak
        Dim Start, Finish As DateTime
        Dim CalculateBreakTotalInMinutes As Decimal
        TimeAttendanceBreaks = Manager.GetActiveTimeAttendanceBreaksByDay(DayOfWeek)
        If TimeAttendanceBreaks.Count <> 0 Then
            For Each TimeAttendanceBreak In TimeAttendanceBreaks
                Start = TimeAttendanceBreak.Start
                Finish = TimeAttendanceBreak.Finish
                ' Break times are reduced to clock times the same way as the window, so the
                ' comparisons below ignore calendar dates.
                Start = Start.ToShortTimeString
                Finish = Finish.ToShortTimeString
                ' A break wholly inside the window adds its full length: a window of 08:00-17:00
                ' and a break of 12:00-12:30 add 30.
                If DateDiff(DateInterval.Minute, TimeAssigned, Start) > 0 And DateDiff(DateInterval.Minute, TimeFinished, Finish) < 0 Then
                    CalculateBreakTotalInMinutes = DateDiff(DateInterval.Minute, Start, Finish)
                    If CalculateBreakTotalInMinutes > 0 Then
                        BreakApplyInWorkOrder += CalculateBreakTotalInMinutes
                    Else
                        BreakApplyInWorkOrder += 0
                    End If
                ElseIf DateDiff(DateInterval.Minute, TimeAssigned, Start) < 0 And DateDiff(DateInterval.Minute, TimeFinished, Finish) < 0 Then
                    CalculateBreakTotalInMinutes = DateDiff(DateInterval.Minute, TimeAssigned, Finish)
                    If CalculateBreakTotalInMinutes > 0 Then
                        BreakApplyInWorkOrder += CalculateBreakTotalInMinutes
                    Else
                        BreakApplyInWorkOrder += 0
                    End If
                ElseIf DateDiff(DateInterval.Minute, TimeAssigned, Start) < 0 And DateDiff(DateInterval.Minute, TimeFinished, Finish) > 0 Then
                    CalculateBreakTotalInMinutes = DateDiff(DateInterval.Minute, TimeAssigned, TimeFinished)
                    If CalculateBreakTotalInMinutes > 0 Then
                        BreakApplyInWorkOrder += CalculateBreakTotalInMinutes
                    Else
                        BreakApplyInWorkOrder += 0
                    End If
                ElseIf DateDiff(DateInterval.Minute, TimeAssigned, Start) > 0 And DateDiff(DateInterval.Minute, TimeFinished, Finish) > 0 Then
                    CalculateBreakTotalInMinutes = DateDiff(DateInterval.Minute, Start, TimeFinished)
                    If CalculateBreakTotalInMinutes > 0 Then
                        BreakApplyInWorkOrder += CalculateBreakTotalInMinutes
                    Else
                        BreakApplyInWorkOrder += 0
                    End If
                End If
            Next
        End If
    End Sub
    ''' <summary>
    ''' Loads the orders before opening the connection, then writes each order's break total and
    ''' each employee's share inside one transaction. Breaks are matched to orders by position, so
    ''' both lists need the same length and order. Returns the ids of orders whose span in minutes
    ''' is not greater than their break; those orders stay unchanged. Any failure rolls back every
    ''' order in the call and rethrows.
    ''' </summary>
    Public Function InsertBreakInProductionWorkOrders(ByVal ProductionWorkOrderIds As List(Of Integer), ByVal BreakApplyInWorkOrders As List(Of Decimal)) As List(Of Integer)
        Dim ProductionWorkOrderId As Integer
        Dim ProductionWorkOrder As New ProductionWorkOrder
        Dim ProductionWorkOrders As New List(Of ProductionWorkOrder)
        Dim ListOfProductionWorkOrderAssigned As New List(Of Integer)

        For Each ProductionWorkOrderId In ProductionWorkOrderIds
            ProductionWorkOrder = GetProductionWorkOrder(ProductionWorkOrderId)
            ProductionWorkOrders.Add(ProductionWorkOrder)
        Next

        Dim DateAssigned, DateFinished As Date
        Dim Connection As New SqlClient.SqlConnection(Me.ConnString)
        Dim Transaction As SqlClient.SqlTransaction
        Dim Command As New SqlClient.SqlCommand
        Dim sSQL As String
        Dim CalculateBreakTotalInMinutes As Decimal
        Dim EmployeeId As Integer
        Dim ProductionWorkOrderEmployeeTotalInMinutes As Decimal
        Dim BreakMinutes As Decimal = Nothing
        Dim BreakApplyInWorkOrder As Decimal
        Dim TotalBreakMinutes As Decimal = Nothing
        Dim Index As Object = 0
        Connection.Open()
        Transaction = Connection.BeginTransaction
        Command.Connection = Connection
        Command.CommandType = CommandType.Text
        Command.Transaction = Transaction
        Try
            For Each ProductionWorkOrder In ProductionWorkOrders
                DateAssigned = ProductionWorkOrder.DateAssigned
                DateFinished = ProductionWorkOrder.DateFinished
                ' Index advances in both branches, keeping BreakApplyInWorkOrders aligned with
                ' ProductionWorkOrders.
                BreakApplyInWorkOrder = BreakApplyInWorkOrders(Index)
                ProductionWorkOrderId = ProductionWorkOrder.Id

                'Inicio: Obtiene el total en minutos entre dos fechas
                If DateDiff(DateInterval.Minute, DateAssigned, DateFinished) > BreakApplyInWorkOrder Then
                    'Inicio
                    CalculateBreakTotalInMinutes = DateDiff(DateInterval.Minute, DateAssigned, DateFinished)
                    BreakApplyInWorkOrder = BreakApplyInWorkOrders(Index)
                    For Each ProductionWorkOrderEmployee In ProductionWorkOrder.Employees
                        'Empleado
                        EmployeeId = ProductionWorkOrderEmployee.Employee.Id
                        ' An employee with no start or no finish counts as zero worked minutes and
                        ' so receives no share of the break.
                        If ProductionWorkOrderEmployee.DateFinished Is Nothing Or ProductionWorkOrderEmployee.DateAssigned Is Nothing Then
                            ProductionWorkOrderEmployeeTotalInMinutes = 0
                        Else
                            ProductionWorkOrderEmployeeTotalInMinutes = DateDiff(DateInterval.Minute, ProductionWorkOrderEmployee.DateAssigned.Value, ProductionWorkOrderEmployee.DateFinished.Value)
                        End If
                        'Fin
                        If BreakApplyInWorkOrder <> 0 Then
                            ' Each share is the break times the fraction of the order span the
                            ' employee worked: an order of 600 minutes with a break of 60 gives an
                            ' employee who worked 300 minutes a share of 30. The divisor cannot be
                            ' zero here, because this branch needs a nonzero break and the
                            ' enclosing test makes the span larger than the break.
                            BreakMinutes = (ProductionWorkOrderEmployeeTotalInMinutes / CalculateBreakTotalInMinutes) * BreakApplyInWorkOrder
                        Else
                            BreakMinutes = 0
                        End If
                        ' The shares add up to TotalBreakMinutes. This total can be smaller than
                        ' the order's BreakMinutes when employees did not work the whole span.
                        TotalBreakMinutes += BreakMinutes
                        sSQL = " UPDATE tblProductionWorkOrderEmployees SET BreakMinutes = " & BreakMinutes.ToString
                        sSQL &= " WHERE ProductionWorkOrderId = " & ProductionWorkOrderId.ToString & " AND EmployeeId = " & EmployeeId.ToString
                        Command.CommandType = CommandType.Text
                        Command.CommandText = sSQL
                        Command.ExecuteNonQuery()
                    Next
                    sSQL = " UPDATE tblProductionWorkOrders SET BreakMinutes = " & BreakApplyInWorkOrder.ToString
                    sSQL &= "  WHERE ProductionWorkOrderId = " & ProductionWorkOrderId.ToString
                    Command.CommandType = CommandType.Text
                    Command.CommandText = sSQL
                    Command.ExecuteNonQuery()
                    sSQL = " UPDATE tblProductionWorkOrders SET TotalBreakMinutes = " & TotalBreakMinutes.ToString
                    sSQL &= "WHERE ProductionWorkOrderId = " & ProductionWorkOrderId.ToString
                    Command.CommandType = CommandType.Text
                    Command.CommandText = sSQL
                    Command.ExecuteNonQuery()
                    'Aqui va update de la orden de trabajo
                    Me.RecalculateWorkOrder(ProductionWorkOrder, Command)
                    Index += 1
                    'Reset
                    TotalBreakMinutes = Nothing
                Else
                    ' Orders whose span does not exceed the break get no updates and are reported
                    ' back to the caller.
                    ListOfProductionWorkOrderAssigned.Add(ProductionWorkOrderId)
                    Index += 1
                End If
            Next
            ' One commit covers all orders in the call.
            Transaction.Commit()
        Catch ex As Exception
            Transaction.Rollback()
            Throw ex
        Finally
            Connection.Close()
            Transaction.Dispose()
            Connection.Dispose()
            Command.Dispose()
        End Try
        Return ListOfProductionWorkOrderAssigned
    End Function
    ''' <summary>
    ''' Sets BreakMinutes to 0 on every employee row of the order, and sets both BreakMinutes and
    ''' TotalBreakMinutes to 0 on the order. It uses the caller's command and transaction.
    ''' </summary>
    Public Sub UpdateBreakInProductionWorkOrders(ByVal ProductionWorkOrder As ProductionWorkOrder, ByRef Command As SqlCommand)
        Dim sSQL As String = ""
        Dim EmployeeId As Integer
        Dim BreakMinutes As Decimal = 0
        Dim ProductionWorkOrderId As Integer = ProductionWorkOrder.Id
        For Each ProductionWorkOrderEmployee In ProductionWorkOrder.Employees
            EmployeeId = ProductionWorkOrderEmployee.Employee.Id
            sSQL = " UPDATE tblProductionWorkOrderEmployees SET BreakMinutes = " & BreakMinutes.ToString
            sSQL &= " WHERE ProductionWorkOrderId = " & ProductionWorkOrderId.ToString & " AND EmployeeId = " & EmployeeId.ToString
            Command.CommandType = CommandType.Text
            Command.CommandText = sSQL
            Command.ExecuteNonQuery()
        Next
        sSQL = " UPDATE tblProductionWorkOrders SET BreakMinutes = " & BreakMinutes.ToString
        sSQL &= "  WHERE ProductionWorkOrderId = " & ProductionWorkOrderId.ToString
        Command.CommandType = CommandType.Text
        Command.CommandText = sSQL
        Command.ExecuteNonQuery()
        sSQL = " UPDATE tblProductionWorkOrders SET TotalBreakMinutes = " & BreakMinutes.ToString
        sSQL &= "WHERE ProductionWorkOrderId = " & ProductionWorkOrderId.ToString
        Command.CommandType = CommandType.Text
        Command.CommandText = sSQL
        Command.ExecuteNonQuery()
    End Sub
    ''' <summary>
    ''' Returns, for each customer of a sale-order line, the ordered Boxes, the boxes already in
    ''' final inventory for that line and customer, and the boxes reserved through that order line's
    ''' work-order lines. The WHERE clause repeats both counts, so only rows with more than zero
    ''' pending boxes come back. The query reuses the context command, which must be supplied.
    ''' </summary>
    Public Function GetStoresToAssignInventoryBoxes(ByVal SaleOrderLineId As Integer, ByVal ContextCommand As SqlCommand) As DataTable
        Dim sSQL As String
        Dim ResultTable As DataTable

        If ContextCommand Is Nothing Then
            Throw New Exception("Context command is not set.")
        End If


        sSQL = " SELECT CustomerId, Boxes, " & _
               " ISNULL((SELECT COUNT(BoxId) FROM tblFinalProductInventory WHERE (LineId = tblOrderLinesAndCustomers.LineId) AND CustomerId = tblOrderLinesAndCustomers.CustomerId),0) AS FinalInventoryBoxes, " & _
               "   ISNULL((SELECT COUNT(BoxId) FROM tblFinalProductInventoryBoxesReserving WHERE tblFinalProductInventoryBoxesReserving.WorkOrderLineId IN(SELECT ProductionWorkOrderLineId FROM tblProductionWorkOrderLines WHERE OrderLineId = tblOrderLinesAndCustomers.LineId) AND  tblFinalProductInventoryBoxesReserving.CustomerId = tblOrderLinesAndCustomers.CustomerId), 0) AS ReservingBoxes " & _
               " FROM tblOrderLinesAndCustomers WHERE LineId = " & SaleOrderLineId.ToString & " AND (Boxes - " & _
               " ((ISNULL((SELECT COUNT(BoxId) FROM tblFinalProductInventory WHERE tblFinalProductInventory.LineId = tblOrderLinesAndCustomers.LineId AND tblFinalProductInventory.CustomerId = tblOrderLinesAndCustomers.CustomerId),0)) + " & _
               "  (ISNULL((SELECT COUNT(BoxId) FROM tblFinalProductInventoryBoxesReserving WHERE tblFinalProductInventoryBoxesReserving.WorkOrderLineId IN(SELECT ProductionWorkOrderLineId FROM tblProductionWorkOrderLines WHERE tblProductionWorkOrderLines.OrderLineId = tblOrderLinesAndCustomers.LineId) AND  tblFinalProductInventoryBoxesReserving.CustomerId = tblOrderLinesAndCustomers.CustomerId), 0)))) > 0 "
        ResultTable = Me.GetDataTable(sSQL, ContextCommand)
        Dim PendingBoxesColumn As New DataColumn("PendingBoxes", Type.GetType("System.Int32"))
        ' The DataTable computes PendingBoxes from the other columns: Boxes 10,
        ' FinalInventoryBoxes 4 and ReservingBoxes 3 give 3. A row with 7 and 3 would give 0 and
        ' is already filtered out by the query.
        PendingBoxesColumn.Expression = "Boxes - (FinalInventoryBoxes + ReservingBoxes)"
        ResultTable.Columns.Add(PendingBoxesColumn)

        Return ResultTable
    End Function
    ''' <summary>
    ''' Returns True only when the order's DateFinished holds a value. No matching row gives False,
    ''' as does a NULL DateFinished, because CDate of DBNull raises and is caught. Any query error
    ''' inside the Try also gives False.
    ''' </summary>
    Public Function IsFinishedCurrentProductionWorkOrder(ByVal ProductionWorkOrderId As Integer) As Boolean
        Dim Command As New SqlCommand
        Dim sSQL As String
        Dim Success As Boolean = False
        Dim DateFinished As DateTime?

        Command.Connection = New SqlConnection(Me.ConnString)
        Command.Connection.Open()
        Try
            Command.CommandText = " SELECT DateFinished FROM tblProductionWorkOrders WHERE ProductionWorkOrderId = " & ProductionWorkOrderId.ToString
            Dim Result As Object = Command.ExecuteScalar
            If Result IsNot Nothing Then DateFinished = CDate(Result)
        Catch ex As Exception
            DateFinished = Nothing
        Finally
            Command.Connection.Close()
            Command.Connection.Dispose()
            Command.Dispose()
        End Try
        If DateFinished.HasValue Then
            Success = True
        Else
            Success = False
        End If
        Return Success
    End Function
    ''' <summary>
    ''' Works like IsFinishedCurrentProductionWorkOrder but reads DateAssigned: True only when the
    ''' order has a non-null start date. Missing rows, NULLs and query errors give False.
    ''' </summary>
    Public Function IsStartedCurrentProductionWorkOrder(ByVal ProductionWorkOrderId As Integer) As Boolean
        Dim Command As New SqlCommand
        Dim sSQL As String
        Dim Success As Boolean = False
        Dim DateFinished As DateTime?

        Command.Connection = New SqlConnection(Me.ConnString)
        Command.Connection.Open()
        Try
            Command.CommandText = " SELECT DateAssigned FROM tblProductionWorkOrders WHERE ProductionWorkOrderId = " & ProductionWorkOrderId.ToString
            Dim Result As Object = Command.ExecuteScalar
            If Result IsNot Nothing Then DateFinished = CDate(Result)
        Catch ex As Exception
            DateFinished = Nothing
        Finally
            Command.Connection.Close()
            Command.Connection.Dispose()
            Command.Dispose()
        End Try
        If DateFinished.HasValue Then
            Success = True
        Else
            Success = False
        End If
        Return Success
    End Function

    Public Function GetTotalProductionPlanningOrders() As Integer
        Dim sSQL As String

        sSQL = "  SELECT Count(0) " & _
               " FROM tblProductionPlanningOrders "

        ' The count is converted to a string and parsed back into an Integer.
        Return Integer.Parse(CType(Me.GetScalar(sSQL), String))
    End Function

    ''' <summary>
    ''' Maps the reader's current row, so the caller must already have advanced it with Read.
    ''' ProductionTableId is assigned directly, while the other columns go through
    ''' DBManagerCommon.Cast.
    ''' </summary>
    Public Function LoadProductionTable(ByVal reader As IDataReader) As ProductionTable
        Dim ProductionTable As New ProductionTable

        ProductionTable.Id = reader("ProductionTableId")
        ProductionTable.Code = DBManagerCommon.Cast(reader("Code"), TypeCode.String, False)
        ProductionTable.Name = DBManagerCommon.Cast(reader("Name"), TypeCode.String, False)
        ProductionTable.CreationDate = DBManagerCommon.Cast(reader("DateCreated"), TypeCode.DateTime, False)
        ProductionTable.CreatedBy = DBManagerCommon.Cast(reader("CreatedBy"), TypeCode.String, False)
        Return ProductionTable
    End Function

    ''' <summary>
    ''' Reads every production table, ordered by Name, on a connection of its own. The Finally
    ''' closes the reader if it is still open and always disposes the connection and command; an
    ''' error is rethrown after that cleanup.
    ''' </summary>
    Public Function GetProductionTables() As List(Of ProductionTable)
        Dim Command As New SqlClient.SqlCommand
        Dim Reader As SqlClient.SqlDataReader = Nothing
        Dim sSQL As String
        Dim ProductionTable As New ProductionTable
        Dim ProductionTables As New List(Of ProductionTable)

        Command.Connection = New SqlClient.SqlConnection(Me.ConnString)
        Command.Connection.Open()
        Try
            sSQL = " SELECT ProductionTableId,Code,Name,DateCreated,CreatedBy " & _
                   " FROM tblProductionTables " & _
                   " ORDER BY Name"
            Command.CommandText = sSQL
            Reader = Command.ExecuteReader()
            While Reader.Read
                ProductionTables.Add(Me.LoadProductionTable(Reader))
            End While
        Catch ex As Exception
            Throw ex
        Finally
            If Reader IsNot Nothing AndAlso Reader.IsClosed = False Then
                Reader.Close()
                Reader.Dispose()
            End If
            Command.Connection.Close()
            Command.Connection.Dispose()
            Command.Dispose()
        End Try
        Return ProductionTables
    End Function

End Class
