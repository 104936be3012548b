' Recalculates what a production work order pays and how much time it took, and writes the results
' to the work-order, line and employee tables. RecalculateWorkOrder branches on payment type.
' Hourly orders price each employee by rate times hours and then spread the total over the lines
' by their share of bunches or stems. Piecework orders price each line by its piece rate and then
' spread the total over the employees by their share of hours. Every method except
' UpdateInventoryBoxeStorageZone runs on the caller's SqlCommand, so it shares the caller's
' connection and transaction, and each step overwrites that command's CommandText.
Imports System.Data.SqlClient
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Common.DataAccess
Imports JalriNo.BusinessEntities
Imports JalriNo.Enums
Imports System.Xml.Serialization

Partial Public Class DBManagerProduction
    Inherits DBManagerCommon

    ''' <summary>
    ''' Stored per-employee HoursWorked and MinutesWorked must already be filled in, because both
    ''' branches read them back through the getters below instead of computing them.
    ''' </summary>
    Public Sub RecalculateWorkOrder(ProductionWorkOrder As ProductionWorkOrder, ByRef Command As SqlCommand)
        Dim SQL As String
        Dim DaySalary As Decimal
        Dim HoursWorkedByEmployee, HoursWorkedByWorkOder, MinutesWorkedByEmployee, MinutesWorkedByWorkOder As Decimal
        Dim PaymentAmount As Decimal
        Dim BunchesByLineClosed, BunchesClosed As Integer
        Dim Participation, PaymentAmountByLine As Decimal
        Dim MinutesWorkedByLine As Decimal
        ' Stays 0 unless the order has a DateFinished, so the per-line MinutesWorked written for
        ' an unfinished order is 0.
        Dim MinutesWorkedInWorkOder As Decimal = 0
        Dim TotalHoursWorkedInWorkOrder, TotalMinutesWorkedInWorkOder As Decimal
        Dim TotalPaymentAmount As Decimal
        Dim TotalMinutesOfWorkOrder As Decimal = 0
        Dim MinutesWorked As Decimal = 0

        If ProductionWorkOrder.PaymentType = Enums.PaymentType.Hourly Then

            Dim TotalPaymentEmployees As Decimal

            For Each ProductionWorkOderEmployee As ProductionWorkOrderEmployee In ProductionWorkOrder.Employees
                ' Only daily-salaried employees are priced, using HourlyRate; hourly-salaried ones
                ' get 0. For any other salary type DaySalary keeps the value set for the previous
                ' employee, because it is declared outside the loop.
                If ProductionWorkOderEmployee.Employee.SalaryTypeId = Enums.SalaryType.Daily Then
                    DaySalary = ProductionWorkOderEmployee.HourlyRate
                ElseIf ProductionWorkOderEmployee.Employee.SalaryTypeId = Enums.SalaryType.Hourly Then
                    DaySalary = 0
                End If
                ' With zero or negative BoxesToProduce the employee is paid 0, and their hours and
                ' minutes are left out of the order totals.
                If ProductionWorkOrder.BoxesToProduce > 0 Then
                    HoursWorkedByEmployee = GetHoursWorkedByEmployee(ProductionWorkOderEmployee.Employee.Id, ProductionWorkOrder.Id, Command)
                    MinutesWorkedByEmployee = GetMinutesWorkedByEmployee(ProductionWorkOderEmployee.Employee.Id, ProductionWorkOrder.Id, Command)
                    MinutesWorked += MinutesWorkedByEmployee
                    TotalHoursWorkedInWorkOrder += HoursWorkedByEmployee
                    ' Example: a rate of 5 worked for 8 hours gives a PaymentAmount of 40.
                    PaymentAmount = DaySalary * HoursWorkedByEmployee
                    TotalPaymentEmployees += PaymentAmount
                Else
                    PaymentAmount = 0
                    TotalPaymentEmployees += 0
                End If
                ' Each employee row is written inside the loop, before the order total is known.
                SQL = " UPDATE tblProductionWorkOrderEmployees SET "
                SQL += " PaymentAmount = " + FormatSQLString(PaymentAmount)
                SQL += " WHERE ProductionWorkOrderId = " + ProductionWorkOrder.Id.ToString
                SQL += " AND EmployeeId = " + ProductionWorkOderEmployee.Employee.Id.ToString

                Command.CommandText = SQL
                Command.ExecuteNonQuery()
            Next


            ' The order row gets the sums gathered in the employee loop, and TotalMinutesWorked is
            ' the sum of the employees' minutes.
            SQL = " UPDATE tblProductionWorkOrders SET "
            SQL += " TotalPaymentAmount = " + FormatSQLString(TotalPaymentEmployees) + ","
            SQL += " TotalHoursWorked = " + FormatSQLString(TotalHoursWorkedInWorkOrder) + ","
            SQL += " TotalMinutesWorked = " + FormatSQLString(MinutesWorked)
            SQL += " WHERE ProductionWorkOrderId = " + ProductionWorkOrder.Id.ToString

            Command.CommandText = SQL
            Command.ExecuteNonQuery()

            ' BunchesClosed is the denominator for every line's share. For Boxes it is the sum of
            ' boxes times bunches, and ByStems also multiplies by stems per bunch. Example: line A
            ' has 10 boxes of 12 bunches (120) and line B has 5 boxes of 12 (60), giving 180. Any
            ' other method leaves it at 0, so every line's participation becomes 0.
            If ProductionWorkOrder.LinesDistributionMethod = ProductionWorkOrderLinesDistributionMethod.Boxes Then

                For Each ProductionWorkOrderLine As ProductionWorkOrderLine In ProductionWorkOrder.Lines
                    BunchesClosed = Convert.ToInt32(BunchesClosed + ProductionWorkOrderLine.BoxesProduced * ProductionWorkOrderLine.SaleOrderLine.Bunches)
                Next

            ElseIf ProductionWorkOrder.LinesDistributionMethod = ProductionWorkOrderLinesDistributionMethod.ByStems Then

                For Each ProductionWorkOrderLine As ProductionWorkOrderLine In ProductionWorkOrder.Lines
                    ' The bunch count is converted to Single before it is multiplied by
                    ' StemsPerBunch, and CInt rounds the running total to an integer.
                    BunchesClosed = CInt(BunchesClosed + Convert.ToSingle(ProductionWorkOrderLine.BoxesProduced * ProductionWorkOrderLine.SaleOrderLine.Bunches) * ProductionWorkOrderLine.SaleOrderLine.StemsPerBunch)
                Next
            End If


            For Each ProductionWorkOrderLine As ProductionWorkOrderLine In ProductionWorkOrder.Lines
                PaymentAmountByLine = 0
                If ProductionWorkOrder.LinesDistributionMethod = ProductionWorkOrderLinesDistributionMethod.Boxes Then
                    ' The numerator must use the same formula as the denominator so that the
                    ' lines' shares add up to about 1.
                    BunchesByLineClosed = Convert.ToInt32(ProductionWorkOrderLine.BoxesProduced * ProductionWorkOrderLine.SaleOrderLine.Bunches)
                ElseIf ProductionWorkOrder.LinesDistributionMethod = ProductionWorkOrderLinesDistributionMethod.ByStems Then
                    BunchesByLineClosed = CInt(Convert.ToSingle(ProductionWorkOrderLine.BoxesProduced * ProductionWorkOrderLine.SaleOrderLine.Bunches) * ProductionWorkOrderLine.SaleOrderLine.StemsPerBunch)
                End If
                ' Prevents division by zero when no boxes were produced or the distribution method
                ' matched neither case.
                If BunchesClosed = 0 Then
                    Participation = 0
                Else
                    ' Continuing the example, line A gets 120 / 180 ≈ 0.6667.
                    Participation = BunchesByLineClosed / BunchesClosed
                End If
                ' The line's share of the minutes summed in the employee loop. Example: 0.6667 ×
                ' 600 = 400.
                TotalMinutesOfWorkOrder = Participation * MinutesWorked
                If ProductionWorkOrder.DateFinished IsNot Nothing Then

                    ' ISNULL turns a missing value into 0, and the CAST makes the scalar a decimal
                    ' for the CType conversion.
                    SQL = " SELECT CAST(ISNULL(MinutesWorked, 0) AS Decimal(28,10)) FROM tblProductionWorkOrders WHERE ProductionWorkOrderId = " + ProductionWorkOrder.Id.ToString
                    Command.CommandText = SQL
                    MinutesWorkedInWorkOder = CType(Command.ExecuteScalar(), Decimal)
                End If
                MinutesWorkedByLine = MinutesWorkedInWorkOder * Participation
                ' The line's share of the employees' pay. With a total of 300, line A gets about
                ' 200.
                PaymentAmountByLine = Participation * TotalPaymentEmployees
                SQL = "  UPDATE tblProductionWorkOrderLines SET "
                SQL += " MinutesWorked = " + FormatSQLString(MinutesWorkedByLine) + ","
                SQL += " TotalMinutesWorked = " + FormatSQLString(TotalMinutesOfWorkOrder) + ","
                SQL += " PaymentAmount = " + FormatSQLString(PaymentAmountByLine)
                ' Line rows are matched on the work order together with the sale order line id.
                SQL += " WHERE ProductionWorkOrderId = " + ProductionWorkOrder.Id.ToString + " AND OrderLineId = " + ProductionWorkOrderLine.SaleOrderLine.Id.ToString
                Command.CommandText = SQL
                Command.ExecuteNonQuery()
            Next


        ElseIf ProductionWorkOrder.PaymentType = Enums.PaymentType.Piecework Then

            ' Piecework totals come from SUMs over every employee row stored for the order, not
            ' only those in ProductionWorkOrder.Employees.
            TotalPaymentAmount = 0
            TotalHoursWorkedInWorkOrder = 0
            TotalMinutesWorkedInWorkOder = 0
            TotalHoursWorkedInWorkOrder = GetHoursWorkedByAllEmployees(ProductionWorkOrder.Id, Command)
            TotalMinutesWorkedInWorkOder = GetMinutesWorkedByAllEmployees(ProductionWorkOrder.Id, Command)

            If ProductionWorkOrder.LinesDistributionMethod = ProductionWorkOrderLinesDistributionMethod.Boxes Then
                For Each ProductionWorkOrderLine As ProductionWorkOrderLine In ProductionWorkOrder.Lines
                    ' Same denominator as in the hourly branch. Here it only drives the minutes
                    ' split, because payment is priced per line.
                    BunchesClosed = Convert.ToInt32(BunchesClosed + ProductionWorkOrderLine.BoxesProduced * ProductionWorkOrderLine.SaleOrderLine.Bunches)
                Next
            ElseIf ProductionWorkOrder.LinesDistributionMethod = ProductionWorkOrderLinesDistributionMethod.ByStems Then
                For Each ProductionWorkOrderLine As ProductionWorkOrderLine In ProductionWorkOrder.Lines
                    BunchesClosed = CInt(BunchesClosed + Convert.ToSingle(ProductionWorkOrderLine.BoxesProduced * ProductionWorkOrderLine.SaleOrderLine.Bunches) * ProductionWorkOrderLine.SaleOrderLine.StemsPerBunch)
                Next
            End If

            For Each ProductionWorkOrderLine As ProductionWorkOrderLine In ProductionWorkOrder.Lines
                ' Reset for each line so that a distribution method matching neither case leaves a
                ' zero share instead of the previous line's count.
                BunchesByLineClosed = 0
                PaymentAmountByLine = 0
                If ProductionWorkOrder.LinesDistributionMethod = ProductionWorkOrderLinesDistributionMethod.Boxes Then
                    BunchesByLineClosed = Convert.ToInt32(ProductionWorkOrderLine.BoxesProduced * ProductionWorkOrderLine.SaleOrderLine.Bunches)
                ElseIf ProductionWorkOrder.LinesDistributionMethod = ProductionWorkOrderLinesDistributionMethod.ByStems Then
                    BunchesByLineClosed = CInt(Convert.ToSingle(ProductionWorkOrderLine.BoxesProduced * ProductionWorkOrderLine.SaleOrderLine.Bunches) * ProductionWorkOrderLine.SaleOrderLine.StemsPerBunch)
                End If
                If BunchesClosed = 0 Then
                    Participation = 0
                Else
                    Participation = BunchesByLineClosed / BunchesClosed
                End If

                ' The line's share of all employees' summed minutes.
                TotalMinutesOfWorkOrder = Participation * TotalMinutesWorkedInWorkOder

                If ProductionWorkOrder.DateFinished IsNot Nothing Then

                    SQL = " SELECT CAST(ISNULL(MinutesWorked, 0) AS Decimal(28,10)) FROM tblProductionWorkOrders WHERE ProductionWorkOrderId = " + ProductionWorkOrder.Id.ToString
                    Command.CommandText = SQL
                    MinutesWorkedInWorkOder = CType(Command.ExecuteScalar(), Decimal)
                End If
                MinutesWorkedByLine = MinutesWorkedInWorkOder * Participation

                ' Line pay does not depend on participation. It is piece rate × boxes × bunches,
                ' and it uses bunches even under ByStems. Example: 0.5 × 10 × 12 = 60.
                PaymentAmountByLine = ProductionWorkOrderLine.ProductionPieceRate * ProductionWorkOrderLine.BoxesProduced * ProductionWorkOrderLine.SaleOrderLine.Bunches
                TotalPaymentAmount = TotalPaymentAmount + PaymentAmountByLine
                SQL = "  UPDATE tblProductionWorkOrderLines SET "
                SQL += " MinutesWorked = " + FormatSQLString(MinutesWorkedByLine) + ","
                SQL += " TotalMinutesWorked = " + FormatSQLString(TotalMinutesOfWorkOrder) + ","
                SQL += " PaymentAmount = " + FormatSQLString(PaymentAmountByLine)
                SQL += " WHERE ProductionWorkOrderId = " + ProductionWorkOrder.Id.ToString + " AND OrderLineId = " + ProductionWorkOrderLine.SaleOrderLine.Id.ToString
                Command.CommandText = SQL
                Command.ExecuteNonQuery()
            Next

            ' Written after the line loop, because TotalPaymentAmount is only complete once every
            ' line has been priced.
            SQL = " UPDATE tblProductionWorkOrders SET "
            SQL += " TotalPaymentAmount = " + FormatSQLString(TotalPaymentAmount) + ","
            SQL += " TotalMinutesWorked = " + FormatSQLString(TotalMinutesWorkedInWorkOder) + ","
            SQL += " TotalHoursWorked = " + FormatSQLString(TotalHoursWorkedInWorkOrder) + " "
            SQL += " WHERE ProductionWorkOrderId = " + ProductionWorkOrder.Id.ToString
            Command.CommandText = SQL
            Command.ExecuteNonQuery()

            ' Employees are paid after the order total is known. Each one gets the pay in
            ' proportion to their hours.
            For Each ProductionWorkOrderEmployee As ProductionWorkOrderEmployee In ProductionWorkOrder.Employees

                PaymentAmount = 0
                HoursWorkedByEmployee = GetHoursWorkedByEmployee(ProductionWorkOrderEmployee.Employee.Id, ProductionWorkOrder.Id, Command)
                MinutesWorkedByEmployee = GetMinutesWorkedByEmployee(ProductionWorkOrderEmployee.Employee.Id, ProductionWorkOrder.Id, Command)
                ' A zero from either side gives a zero share and avoids division by zero.
                If HoursWorkedByEmployee = 0 Or TotalHoursWorkedInWorkOrder = 0 Then
                    Participation = 0
                Else
                    ' Example: 6 hours out of 24 is 0.25, and 0.25 × 240 pays 60.
                    Participation = HoursWorkedByEmployee / TotalHoursWorkedInWorkOrder
                End If

                PaymentAmount = Participation * TotalPaymentAmount

                SQL = " UPDATE tblProductionWorkOrderEmployees SET "
                SQL += " PaymentAmount = " + FormatSQLString(PaymentAmount)
                SQL += " WHERE ProductionWorkOrderId = " + ProductionWorkOrder.Id.ToString + " AND EmployeeId = " + ProductionWorkOrderEmployee.Employee.Id.ToString
                Command.CommandText = SQL

                Command.ExecuteNonQuery()
            Next
        End If

    End Sub

    ''' <summary>
    ''' Writes order totals that the caller has already computed, without recalculating the lines or
    ''' the employee rows.
    ''' </summary>
    Public Sub UpdateTotalHoursWorkedInProductionWorkOrder(ProductionWorkOrder As ProductionWorkOrder, TotalHoursWorkedInWorkOrder As Decimal, TotalMinutesWorkedInWorkOrder As Decimal, ByVal Command As SqlCommand)
        Dim SQL As String
        Try

            SQL = " UPDATE tblProductionWorkOrders SET "
            SQL += " TotalHoursWorked = " + FormatSQLString(TotalHoursWorkedInWorkOrder) + ","
            SQL += " TotalMinutesWorked = " + FormatSQLString(TotalMinutesWorkedInWorkOrder)
            SQL += " WHERE ProductionWorkOrderId = " + ProductionWorkOrder.Id.ToString

            Command.CommandText = SQL

            Command.ExecuteNonQuery()
        Catch ex As Exception
            Throw ex
        End Try

    End Sub

    ''' <summary>
    ''' Stamps server time (GETDATE) only on employee rows that are still open, so calling it again
    ''' keeps earlier finish times.
    ''' </summary>
    Public Sub UpdateProductionWorkOrderEmployeeDateFinish(ProductionWorkOrder As JalriNo.BusinessEntities.ProductionWorkOrder, ByRef Command As SqlCommand)

        Dim SQL As String
        Dim DateTimeNow As DateTime
        DateTimeNow = System.DateTime.Now

        Try
            SQL = " UPDATE tblProductionWorkOrderEmployees SET "
            SQL += " DateFinished = GETDATE()"
            SQL += " WHERE ProductionWorkOrderId = " + ProductionWorkOrder.Id.ToString + " AND DateFinished IS NULL "
            Command.CommandText = SQL
            Command.ExecuteNonQuery()

        Catch ex As Exception
            Throw ex
        End Try

    End Sub

    ''' <summary>
    ''' Closes the order only if it is still open, and records FinishedBy. The BoxesProduced column
    ''' receives the entity's BoxesToProduce value.
    ''' </summary>
    Public Sub UpdateProductionWorkOrderDateFinish(ProductionWorkOrder As JalriNo.BusinessEntities.ProductionWorkOrder, ByRef Command As SqlCommand)

        Dim SQL As String
        Dim DateTimeNow As DateTime
        DateTimeNow = System.DateTime.Now


        Try
            SQL = " UPDATE tblProductionWorkOrders SET "
            SQL += " DateFinished = GETDATE(),"
            SQL += " FinishedBy = " + FormatSQLString(ProductionWorkOrder.FinishedBy) + ","
            SQL += " BoxesProduced = " + FormatSQLString(ProductionWorkOrder.BoxesToProduce)
            SQL += " WHERE ProductionWorkOrderId = " + ProductionWorkOrder.Id.ToString + " AND DateFinished IS NULL "

            Command.CommandText = SQL
            Command.ExecuteNonQuery()
        Catch ex As Exception
            Throw ex
        End Try

    End Sub

    ''' <summary>
    ''' Unlike the other methods, this one opens its own connection and transaction, runs a stored
    ''' procedure, and commits or rolls back on its own. The Finally block closes and disposes
    ''' everything whether or not the call succeeded.
    ''' </summary>
    Public Sub UpdateInventoryBoxeStorageZone(ProductionWorkOrder As Integer)

        Dim cn As SqlConnection = New SqlConnection(ConnString)
        Dim tx As SqlTransaction
        Dim Command As SqlCommand = New SqlCommand()
        cn.Open()
        tx = cn.BeginTransaction()
        Command.Connection = cn
        Command.CommandType = CommandType.Text
        Command.Transaction = tx
        ' Allows the stored procedure up to 200 seconds.
        Command.CommandTimeout = 200

        Try
            Command.CommandType = CommandType.StoredProcedure
            Command.CommandText = "UpdateInventoryBoxeStorageZone"
            Command.Parameters.Clear()
            ' The integer argument is passed as the work order id parameter of the stored
            ' procedure.
            Command.Parameters.Add("@ProductionWorkOrderId", ProductionWorkOrder)
            Command.ExecuteNonQuery()
            tx.Commit()
        Catch ex As Exception
            tx.Rollback()
            Throw ex
        Finally
            Command.Connection.Close()
            tx.Dispose()
            Command.Connection.Dispose()
            Command.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Reads the HoursWorked column from the employee's row for this order. ExecuteScalar returns
    ''' the first column of the first row, and Decimal.Parse converts it.
    ''' </summary>
    Public Function GetHoursWorkedByEmployee(EmployeeId As Integer, ProductionWorkOderId As Integer, ByRef Command As SqlCommand) As Decimal

        Dim SQL As String
        Dim HoursWorked As Decimal
        Try
            SQL = " SELECT HoursWorked FROM tblProductionWorkOrderEmployees "
            SQL += " WHERE EmployeeId = " + EmployeeId.ToString + " AND ProductionWorkOrderId = " + ProductionWorkOderId.ToString
            Command.CommandText = SQL
            HoursWorked = Decimal.Parse(Command.ExecuteScalar())
        Catch ex As Exception
            Throw ex
        End Try

        Return HoursWorked
    End Function

    ''' <summary>
    ''' Same lookup as GetHoursWorkedByEmployee, but for the MinutesWorked column.
    ''' </summary>
    Public Function GetMinutesWorkedByEmployee(EmployeeId As Integer, ProductionWorkOderId As Integer, ByRef Command As SqlCommand) As Decimal

        Dim SQL As String
        Dim MinutesWorked As Decimal
        Try
            SQL = " SELECT MinutesWorked FROM tblProductionWorkOrderEmployees "
            SQL += " WHERE EmployeeId = " + EmployeeId.ToString + " AND ProductionWorkOrderId = " + ProductionWorkOderId.ToString
            Command.CommandText = SQL
            MinutesWorked = Decimal.Parse(Command.ExecuteScalar())
        Catch ex As Exception
            Throw ex
        End Try

        Return MinutesWorked

    End Function
    ''' <summary>
    ''' Reads the order's HoursWorked column, which is a different column from the TotalHoursWorked
    ''' that RecalculateWorkOrder writes.
    ''' </summary>
    Public Function GetHoursWorkedByProductionWorkOrder(ProductionWorkOderId As Integer, ByRef Command As SqlCommand) As Decimal

        Dim SQL As String
        Dim HoursWorkedByWorkOrder As Decimal
        Try
            SQL = " SELECT HoursWorked FROM tblProductionWorkOrders "
            SQL += " WHERE ProductionWorkOrderId = " + ProductionWorkOderId.ToString
            Command.CommandText = SQL
            HoursWorkedByWorkOrder = Decimal.Parse(Command.ExecuteScalar())
        Catch ex As Exception
            Throw ex
        End Try

        Return HoursWorkedByWorkOrder
    End Function

    ''' <summary>
    ''' Reads the same MinutesWorked column that RecalculateWorkOrder queries for finished orders.
    ''' </summary>
    Public Function GetMinutesWorkedByProductionWorkOrder(ProductionWorkOderId As Integer, ByRef Command As SqlCommand) As Decimal

        Dim SQL As String
        Dim MinutesWorked As Decimal
        Try
            SQL = " SELECT MinutesWorked FROM tblProductionWorkOrders "
            SQL += " WHERE ProductionWorkOrderId = " + ProductionWorkOderId.ToString
            Command.CommandText = SQL
            MinutesWorked = Decimal.Parse(Command.ExecuteScalar())
        Catch ex As Exception
            Throw ex
        End Try

        Return MinutesWorked
    End Function

    ''' <summary>
    ''' Sums HoursWorked over every employee row of the order. Piecework uses this total as the
    ''' denominator for each employee's share.
    ''' </summary>
    Public Function GetHoursWorkedByAllEmployees(ProductionWorkOrderId As Integer, ByVal Command As SqlCommand) As Decimal
        Dim SQL As String
        Dim HoursWorked As Decimal
        Try
            SQL = " SELECT SUM(HoursWorked) AS TotalHoursWorked  FROM tblProductionWorkOrderEmployees "
            SQL += " WHERE ProductionWorkOrderId = " + ProductionWorkOrderId.ToString
            Command.CommandText = SQL
            HoursWorked = Decimal.Parse(Command.ExecuteScalar())
        Catch ex As Exception
            Throw ex
        End Try

        Return HoursWorked
    End Function

    ''' <summary>
    ''' Sums MinutesWorked over every employee row of the order. Piecework writes this total to the
    ''' order and splits it across the lines.
    ''' </summary>
    Public Function GetMinutesWorkedByAllEmployees(ProductionWorkOrderId As Integer, ByVal Command As SqlCommand) As Decimal
        Dim SQL As String
        Dim MinutesWorked As Decimal
        Try
            SQL = " SELECT SUM(MinutesWorked) AS TotalMinutesWorked  FROM tblProductionWorkOrderEmployees "
            SQL += " WHERE ProductionWorkOrderId = " + ProductionWorkOrderId.ToString
            Command.CommandText = SQL
            MinutesWorked = Decimal.Parse(Command.ExecuteScalar())
        Catch ex As Exception
            Throw ex
        End Try

        Return MinutesWorked
    End Function


End Class
