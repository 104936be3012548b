' Reads and writes production data in SQL Server: work order employees and additional tasks, work
' groups, operation lines, control items and inspector qualification reports. The save methods
' take a caller's SqlCommand, which already holds a connection and possibly a transaction, and
' reuse it for every statement, so they must run one after another on that command. The lookups
' return DataTables from GetDataTable. The public add and remove methods each open their own
' connection and transaction, then call one of three private stored-procedure wrappers that reset
' the command's type and parameters before every call.
Imports JalriNo.BusinessEntities
Imports JalriNo.Common.BusinessEntities
Imports System.Data.SqlClient
Imports JalriNo.Enums
Imports JalriNo.Common.DataAccess


Partial Public Class DBManagerProduction
    Inherits DBManagerCommon

#Region "Production Work Orders"

    ''' <summary>
    ''' save the employees asigned to this proudctionline
    ''' </summary>
    ''' <param name="ProductionWorkOrder">Work order</param>
    Public Function SaveProductionWorkOrderEmployees(ByVal ProductionWorkOrder As ProductionWorkOrder, ByRef Command As SqlClient.SqlCommand) As List(Of ProductionWorkOrderEmployee)
        ' Collects each saved employee id followed by a comma. It becomes the keep list for the
        ' DELETE after the loop.
        Dim EmployeeIds As String = Nothing
        Dim WorkOrderDates As New List(Of String)
        Dim WorkOrder As New ProductionWorkOrder
        Dim WorkOrderIds As New List(Of Integer)
        Dim DataReader As SqlDataReader = Nothing
        Dim EmployeesTable As DataTable
        Dim BreakMinutes As Decimal = 0
        Dim DateFinishedText As String
        Dim DateAssignedText As String

        ' The work order's own assigned and finished dates are read first. New employee rows copy
        ' DateAssigned, and the finished date decides which break minutes are used and whether
        ' dates are pushed to the work order.
        Try
            Command.CommandText = " SELECT  DateAssigned,DateFinished  FROM tblProductionWorkOrders WHERE ProductionWorkOrderId = " + ProductionWorkOrder.Id.ToString()
            DataReader = Command.ExecuteReader()
            While DataReader.Read()
                ' Index 0 holds DateAssigned and index 1 holds DateFinished, matching the order in
                ' LoadThinProductionWorkOrderLineDATE. If the work order row does not exist, the
                ' list stays empty and the indexing below throws.
                WorkOrderDates = LoadThinProductionWorkOrderLineDATE(DataReader)
            End While
        Catch ex As Exception
            If DataReader IsNot Nothing Then DataReader.Close()
            Throw
        End Try

        DateFinishedText = WorkOrderDates(1)
        DateAssignedText = WorkOrderDates(0)
        ' The reader must be closed before the same command runs another statement on its
        ' connection.
        DataReader.Close()

        ' Break minutes come from the first employee row already stored for this work order. If
        ' there are none, they stay 0.
        Command.CommandText = " Select * from tblProductionWorkorderEmployees where productionworkorderid = " + ProductionWorkOrder.Id.ToString()
        EmployeesTable = GetDataTable(Command.CommandText)
        If EmployeesTable.Rows.Count > 0 Then
            If Not IsDBNull(EmployeesTable.Rows(0)("BreakMinutes")) Then
                BreakMinutes = CDec(EmployeesTable.Rows(0)("BreakMinutes"))
            End If
        End If

        For Each ProductionWorkOrderEmployee As ProductionWorkOrderEmployee In ProductionWorkOrder.Employees
            ' An Id of -1 marks an employee not yet stored. Any other Id is treated as an existing
            ' row to update.
            If ProductionWorkOrderEmployee.Id = -1 Then

                ' The new key is taken from GetNextID on the same command, so it runs inside the
                ' caller's connection and transaction.
                Dim ProductionWorkOrderEmployeeId As Integer = CInt(GetNextID("tblProductionWorkOrderEmployees", "ProductionWorkOrderEmployeeId", Command))
                Dim SQL As String = " INSERT INTO tblProductionWorkOrderEmployees "
                SQL &= " (ProductionWorkOrderEmployeeId, ProductionWorkOrderId, EmployeeId, DateAssigned, DateFinished, BaseHourlyRate,PaymentAmount,BreakMinutes ,HourlyRate) "
                SQL &= " VALUES ("
                SQL &= ProductionWorkOrderEmployeeId.ToString() & ","
                SQL &= ProductionWorkOrder.Id.ToString() & ","
                SQL &= ProductionWorkOrderEmployee.Employee.Id.ToString() & ","
                ' The employee's own DateAssigned only decides between NULL and the work order's
                ' DateAssigned text. Its value is never written.
                SQL += IIf(Not ProductionWorkOrderEmployee.DateAssigned.HasValue, "NULL,", FormatSQLString(DateAssignedText) + ",")
                ' Likewise, a DateFinished on the employee stores the server's current time, not
                ' the employee's value.
                SQL += IIf(Not ProductionWorkOrderEmployee.DateFinished.HasValue, "NULL,", "GETDATE(),")
                SQL += FormatSQLString(ProductionWorkOrderEmployee.BaseHourlyRate) + ","
                SQL += FormatSQLString(ProductionWorkOrderEmployee.PaymentAmount) + ","
                If DateFinishedText IsNot "" Then
                    SQL += FormatSQLString(BreakMinutes) + ","
                Else
                    SQL += FormatSQLString(0) + ","
                End If
                SQL += FormatSQLString(ProductionWorkOrderEmployee.HourlyRate) + ")"
                EmployeeIds &= ProductionWorkOrderEmployee.Employee.Id.ToString() & ","
                Command.CommandText = SQL
                Command.ExecuteNonQuery()
                ProductionWorkOrderEmployee.ProductionWorkOrderId = ProductionWorkOrder.Id

            Else
                ' Only rates change on update. The AND DateAssigned IS NULL condition leaves rows
                ' of employees already assigned untouched.
                Dim SQL As String = " UPDATE tblProductionWorkOrderEmployees SET "
                SQL += " BaseHourlyRate = " + FormatSQLString(ProductionWorkOrderEmployee.BaseHourlyRate) + ","
                SQL += " HourlyRate = " + FormatSQLString(ProductionWorkOrderEmployee.HourlyRate)
                SQL &= " WHERE ProductionWorkOrderEmployeeId = " + ProductionWorkOrderEmployee.Id.ToString() + " AND ProductionWorkOrderId = " + ProductionWorkOrder.Id.ToString() + " AND DateAssigned IS NULL"
                EmployeeIds &= ProductionWorkOrderEmployee.Employee.Id.ToString() & ","
                Command.CommandText = SQL
                Command.ExecuteNonQuery()
            End If
        Next


        Dim SQLRemove As String = String.Empty

        ' Example: employees 5 and 9 give "5,9," and the trailing comma is cut to "5,9".
        ' Unassigned rows for other employees on this work order are then removed. Rows with a
        ' DateAssigned stay.
        If ProductionWorkOrder.Employees.Count > 0 Then
            EmployeeIds = EmployeeIds.Remove(EmployeeIds.Length - 1, 1)
            SQLRemove = " DELETE tblProductionWorkOrderEmployees WHERE EmployeeId NOT IN (" + EmployeeIds + ") AND ProductionWorkOrderId = " + ProductionWorkOrder.Id.ToString() + " AND DateAssigned IS NULL"
            Command.CommandText = SQLRemove
            Command.ExecuteNonQuery()
        ElseIf ProductionWorkOrder.Employees.Count = 0 Then
            SQLRemove = " DELETE tblProductionWorkOrderEmployees WHERE ProductionWorkOrderId = " + ProductionWorkOrder.Id.ToString()
            Command.CommandText = SQLRemove
            Command.ExecuteNonQuery()
        End If

        If DateFinishedText IsNot "" Then
            ' The work order is reloaded and its id passed as a one-item list. The assigned and
            ' finished date strings are parsed with Convert.ToDateTime, which uses the current
            ' culture.
            WorkOrder = GetProductionWorkOrder(ProductionWorkOrder.Id)
            WorkOrderIds.Add(WorkOrder.Id)
            ChangeWorkOrdersDate(WorkOrderIds, Convert.ToDateTime(DateAssignedText), Convert.ToDateTime(DateFinishedText), Command)
        End If

        ' Returns the same list that was passed in. Inserted items have ProductionWorkOrderId set,
        ' and updated items are unchanged.
        Return ProductionWorkOrder.Employees
    End Function

    ''' <summary>
    ''' Load the assigned and finished dates of a work order from data reader
    ''' </summary>
    ''' <param name="DataReader">Data reader</param>
    ''' <returns>Date assigned and date finished</returns>
    Protected Function LoadThinProductionWorkOrderLineDATE(ByVal DataReader As IDataReader) As List(Of String)
        ' Reads DateAssigned and DateFinished of the reader's current row as strings through Cast,
        ' in that fixed order, for SaveProductionWorkOrderEmployees to index.
        Dim ListWorkOrders As New List(Of String)
        ' Load data
        ListWorkOrders.Add(CStr(Cast(DataReader("DateAssigned"), TypeCode.String, False)))
        ListWorkOrders.Add(CStr(Cast(DataReader("DateFinished"), TypeCode.String, False)))

        ' Return  
        Return ListWorkOrders
    End Function

    ''' <summary>
    ''' Replaces all additional tasks of the work order: it deletes every stored task, then inserts
    ''' each task in the list under a new id from GetNextID. Every save gives tasks new ids, and an
    ''' empty list leaves the work order with no tasks.
    ''' </summary>
    Public Function SaveProductionWorkOrderAdditionalTasks(ByVal ProductionWorkOrder As ProductionWorkOrder, ByRef Command As SqlClient.SqlCommand) As List(Of ProductionWorkOrderAdditionalTask)
        Dim SQL As String = " DELETE tblProductionWorkOrderAdditionalTasks WHERE ProductionWorkOrderId = " + ProductionWorkOrder.Id.ToString()
        Command.CommandText = SQL
        Command.ExecuteNonQuery()

        For Each ProductionWorkOrderAdditionalTask As ProductionWorkOrderAdditionalTask In ProductionWorkOrder.AdditionalTasks

            Dim ProductionWorkOrderAdditionalTaskId As Integer = CInt(GetNextID("tblProductionWorkOrderAdditionalTasks", "ProductionWorkOrderAdditionalTaskId", Command))

            SQL = " INSERT INTO tblProductionWorkOrderAdditionalTasks "
            SQL &= " (ProductionWorkOrderAdditionalTaskId, ProductionWorkOrderId, TaskId, BaseProductionPieceRate) "
            SQL &= " VALUES ("
            SQL &= ProductionWorkOrderAdditionalTaskId.ToString() & ","
            SQL &= ProductionWorkOrder.Id.ToString() & ","
            SQL &= ProductionWorkOrderAdditionalTask.Task.Id.ToString() & ","
            SQL += FormatSQLString(ProductionWorkOrderAdditionalTask.BaseProductionPieceRate) + ")"
            Command.CommandText = SQL
            Command.ExecuteNonQuery()
            ' The new id is written back to the task object so the caller sees the stored key.
            ProductionWorkOrderAdditionalTask.Id = ProductionWorkOrderAdditionalTaskId
        Next

        Return ProductionWorkOrder.AdditionalTasks
    End Function
#End Region

#Region "Work Group"
    ''' <summary>
    ''' Returns every row of tblProductionGroups whose GroupId matches.
    ''' </summary>
    Public Function GetWorkGroupOrder(ByVal WorkGroupId As Integer) As DataTable
        Dim SQL As String = "SELECT * FROM tblProductionGroups "
        SQL &= " WHERE GroupId = " & WorkGroupId.ToString()

        Return GetDataTable(SQL)
    End Function

    ''' <summary>
    ''' Only active operation lines are returned, sorted by name.
    ''' </summary>
    Public Function GetOperationLines() As DataTable
        Dim SQL As String = "SELECT * FROM [tblOperationLines] WHERE [IsActive] = 1 ORDER BY OperationLineName"
        Return GetDataTable(SQL)
    End Function

    ''' <summary>
    ''' Builds one batch: the filtered rows go into the temp table #METEORORESULTS, and one page of
    ''' it is then selected. Every row carries TotalRows, the count of all filtered rows, so the
    ''' caller can page without a second query.
    ''' </summary>
    Public Function GetOperationLinesMeteoroResults(filters As MeteoroReport) As DataTable
        Dim SQL As String
        ' PageNumber counts from 1. Example: ItemsPage 20 and PageNumber 3 skip 40 rows and return
        ' rows 41 to 60.
        Dim SkipItems As Integer = filters.ItemsPage * (filters.PageNumber - 1)
        ' UNPIVOT turns each qualification record into one row per non-null Qualification1..3
        ' column. Each of those values is joined to a control item, so one inspection can produce
        ' up to three result rows.
        Dim SQLQuery As String = $"SELECT * INTO #METEORORESULTS FROM(
                    SELECT qualifications.QualificationId, qualifications.QualifiedBy, operationLine.OperationLineName, 
                    items.ControlItemName, qualifications.WorkOrderId,
                    orderLines.Name, qry.Name As Customer, '' As GrupoTrabajo, 
                    SUBSTRING(CONVERT ( varchar, qualifications.DateCreated, 108 ), 1, 5)  Hora,
                    CONVERT ( varchar, qualifications.DateCreated, 101 )  Fecha,
                    operationLine.OperationLineID,
                    items.ControlItemId,
                    orders.CustomerId,
                    qualifications.DateCreated
                    FROM tblProductionWorkOrderLines AS prodlines
                    INNER JOIN tblOrderLines As orderLines  ON prodlines.OrderLineId = orderLines.LineId
                    INNER JOIN tblOrders AS orders ON orders.OrderId = orderLines.OrderId
                    INNER JOIN qryCustomers AS Qry ON Qry.CustomerId = orders.CustomerId
                    INNER JOIN (select *  from tblInspectorQualifications
			                    unpivot (Qualification for QualificationName in (Qualification1, Qualification2, Qualification3)) unpiv
			                    ) AS qualifications 
                        ON prodlines.ProductionWorkOrderId = qualifications.WorkOrderId
                        AND prodlines.ProductionWorkOrderLineId = qualifications.WorkOrderLineId
                    INNER JOIN tblOperationLines AS operationLine ON  qualifications.OperationLineId = operationLine.OperationLineId
                    INNER JOIN tblControlItems AS items ON items.ControlItemId= qualifications.Qualification "

        ' Single quotes are doubled because the date text goes inside quoted SQL literals.
        Dim DateFromText As String = If(Convert.ToString(filters.DateFrom), String.Empty).Replace("'", "''")
        Dim DateToText As String = If(Convert.ToString(filters.DateTo), String.Empty).Replace("'", "''")
        ' The range covers DateFrom from midnight through the end of DateTo, taken as whole days.
        SQLQuery &= $" WHERE qualifications.DateCreated >= '{DateFromText} 00:00:00' AND qualifications.DateCreated < DATEADD(day, 1, '{DateToText} 00:00:00')"

        ' A value of -1 means no filter for WorkOrder, Result and Process.
        If filters.WorkOrder <> -1 Then
            SQLQuery &= $" AND qualifications.WorkOrderId = {filters.WorkOrder}"
        End If

        If filters.Result <> -1 Then
            SQLQuery &= $" AND items.ControlItemId = {filters.Result}"
        End If

        If (filters.Process <> -1) Then
            SQLQuery &= $" AND qualifications.OperationLineId = {filters.Process}"
        End If

        ' Inspector names are quoted and joined. Example: {"Ann", "O'Neil"} becomes QualifiedBy in
        ' ('Ann', 'O''Neil'). An empty list skips the filter.
        If filters.Inspectors.Count > 0 Then
            Dim operation = String.Join("', '", filters.Inspectors.Select(Function(inspector) If(inspector, String.Empty).Replace("'", "''")))
            SQLQuery &= $" AND QualifiedBy in ('{operation}')"
        End If
        ' Closes the derived table opened in the SELECT INTO.
        SQLQuery &= ") as TemTable"

        SQL &= $"SELECT (SELECT COUNT(1) from #METEORORESULTS) As TotalRows, * FROM #METEORORESULTS
                ORDER BY DateCreated ASC
                OFFSET {SkipItems} ROWS FETCH NEXT {filters.ItemsPage} ROWS ONLY "

        ' Both statements run as one batch, so the temp table created by the first statement is
        ' still there for the paging select.
        Dim FullQuery As String = $"{SQLQuery} {SQL}"

        Return GetDataTable(FullQuery)
    End Function

    ''' <summary>
    ''' The LEFT JOINs return one row per active line and active item pair. A line with no active
    ''' items still gives one row, with ItemId -1 and an empty name. These rows are grouped into
    ''' OperationLine objects.
    ''' </summary>
    Public Function GetOperationLinesWithItems() As List(Of OperationLine)
        Dim OperationLines = New List(Of OperationLine)
        Dim SQL As String = "SELECT operationLines.OperationLineId As Id, 
                    operationLines.OperationLineName As Name,
                    ISNULL(items.ControlItemId, -1) AS ItemId,
                    ISNULL(items.ControlItemName,'') AS ControlItemName
                    FROM tblOperationLines AS operationLines
                    LEFT JOIN tblOperationLinesControlItems AS operationItems ON operationLines.OperationLineId = operationItems.OperationLineID and operationItems.IsActive = 1 
                    LEFT JOIN dbo.tblControlItems AS items ON operationItems.ControlItemId = items.ControlItemId
                    WHERE operationLines.IsActive = 1 
                    ORDER BY operationLines.OperationLineName, items.ControlItemName "

        Dim dt As DataTable = GetDataTable(SQL)
        For Each row As DataRow In dt.Rows
            ' Only the first row of each line Id builds the object. Later rows of the same line
            ' are skipped because their items were already added through the Select below.
            Dim exists = OperationLines.Any(Function(op) op.Id = row("Id"))

            If Not exists Then
                Dim operation = New OperationLine With {
                    .Id = Convert.ToInt32(row("Id")),
                    .Name = row("Name").ToString()
                    }
                Dim filter As DataRow() = dt.Select($"Id = {row("Id")} AND ItemId <> -1")

                For Each subRow As DataRow In filter
                    operation.Push(Convert.ToInt32(subRow("ItemId")), CStr(subRow("ControlItemName")))
                Next
                OperationLines.Add(operation)
            End If
        Next
        Return OperationLines
    End Function

    ''' <summary>
    ''' Lists the order lines of one production work order together with the open qualification of
    ''' the given operation line, if any. Missing qualification values come back as -1 or an empty
    ''' name.
    ''' </summary>
    Public Function GetWorkOrderLines(ByVal workOrderId As Integer, operationLineId As Integer) As DataTable
        Dim SQL As String = $"SELECT prodlines.ProductionWorkOrderId, prodlines.ProductionWorkOrderLineId, prodOrders.ProductionGroup, orderLines.Name, 
                                ISNULL(qualifications.Qualification1, -1) AS Qualification1, 
                                ISNULL(qualifications.Qualification2, -1) AS Qualification2, 
                                ISNULL(qualifications.Qualification3, -1) AS Qualification3, 
                                orderLines.LineId, orderLines.OrderId, prodOrders.ProductionGroupId,
								ISNULL(qualifications.OperationLineId, -1) AS OperationLineId,
								ISNULL(operations.OperationLineName,'') AS OperationLineName,
                                case 
								    when prodOrders.DateAssigned is NULL then 'Pending'
								    when prodOrders.DateFinished is NULL then 'Boxes'
								    else 'Ok'
								end As Status
                                FROM tblOrderLines As orderLines
                                LEFT JOIN tblProductionWorkOrderLines AS prodlines  ON prodlines.OrderLineId = orderLines.LineId
                                LEFT JOIN tblProductionWorkOrders AS prodOrders  ON prodOrders.ProductionWorkOrderId = prodlines.ProductionWorkOrderId 
                                LEFT JOIN tblInspectorQualifications AS qualifications ON qualifications.WorkOrderLineId = prodlines.ProductionWorkOrderLineId 
                                AND  qualifications.OperationLineId = {operationLineId}
								LEFT JOIN tblOperationLines AS operations ON operations.OperationLineId = qualifications.OperationLineId								
                                WHERE qualifications.DateModified IS NULL AND prodlines.ProductionWorkOrderId = {workOrderId}"
        Return GetDataTable(SQL)
    End Function

    ''' <summary>
    ''' Returns the active control items of the operation line, plus its inactive items that any
    ''' unmodified qualification still uses in one of its three columns. That qualification can be
    ''' on any operation line. UNION drops rows that appear in both parts.
    ''' </summary>
    Public Function GetControlItemsWorkGroup(operationLineId As Integer)
        Dim SQL As String = $"SELECT items.ControlItemName As Name, items.ControlItemId As Id, OperationItems.IsActive
                                FROM dbo.tblControlItems AS items
                                INNER JOIN dbo.tblOperationLinesControlItems As OperationItems ON OperationItems.ControlItemId = items.ControlItemId
                                WHERE OperationItems.IsActive = 1
								AND OperationItems.OperationLineID = {operationLineId} 
								UNION 
								SELECT DISTINCT items.ControlItemName As Name, items.ControlItemId As Id, OperationItems.IsActive
                                FROM dbo.tblControlItems AS items
                                INNER JOIN dbo.tblOperationLinesControlItems As OperationItems ON OperationItems.ControlItemId = items.ControlItemId
								INNER JOIN tblInspectorQualifications AS qualifications ON 
									(items.ControlItemId= qualifications.Qualification1 
                                        OR items.ControlItemId= qualifications.Qualification2 
                                        OR items.ControlItemId= qualifications.Qualification3)
                                WHERE OperationItems.IsActive = 0 AND qualifications.DateModified IS NULL
								AND OperationItems.OperationLineID = {operationLineId}  "
        Return GetDataTable(SQL)
    End Function

    ''' <summary>
    ''' Every control item, active or not, with a constant Checked column of 0 on each row.
    ''' </summary>
    Public Function GetAllControlItems()
        Dim SQL As String = "SELECT ControlItemName As Name, ControlItemId As Id, IsActive, 0 Checked 
                  FROM dbo.tblControlItems Order By ControlItemName"
        Return GetDataTable(SQL)
    End Function

    ''' <summary>
    ''' Every operation line, active or not, with the same constant Checked column of 0.
    ''' </summary>
    Public Function GetAllOperationLines()
        Dim SQL As String = "SELECT OperationLineName As Name, OperationLineID As Id, IsActive, 0 Checked 
                  FROM dbo.tblOperationLines Order By OperationLineName"
        Return GetDataTable(SQL)
    End Function

    ''' <summary>
    ''' Same shape as GetAllControlItems, but limited to active items.
    ''' </summary>
    Public Function GetControlItems()
        Dim SQL As String = "SELECT ControlItemName As Name, ControlItemId As Id, IsActive, 0 Checked 
                  FROM dbo.tblControlItems WHERE IsActive = 1 Order By ControlItemName"
        Return GetDataTable(SQL)
    End Function

    Private Function AdminItemsToOperationLine(ByVal operationLine As Integer, ByVal controlItem As Integer, ByVal createdBy As String, ByVal isActive As Boolean, ByVal command As SqlCommand)
        command.CommandType = System.Data.CommandType.StoredProcedure
        command.CommandText = "AdminItemsToOperationLine"
        command.Parameters.Clear()
        command.Parameters.AddWithValue("@OperationLineId", operationLine)
        command.Parameters.AddWithValue("@ControlItemId", controlItem)
        command.Parameters.AddWithValue("@CreatedBy", createdBy)
        command.Parameters.AddWithValue("@Status", isActive)
        command.ExecuteNonQuery()
    End Function

    ''' <summary>
    ''' Adds or deactivates a control item through a stored procedure. The scalar result becomes a
    ''' Boolean: any nonzero value gives True, and a 0 or null result (null converts to 0) gives
    ''' False.
    ''' </summary>
    Private Function AdminControlItems(ByVal controlItemId As Integer, ByVal controlItemName As String, ByVal createdBy As String, ByVal isActive As Boolean, ByVal command As SqlCommand) As Boolean
        Dim result As Integer = 0
        command.CommandType = System.Data.CommandType.StoredProcedure
        command.CommandText = "AdminControlItems"
        command.Parameters.Clear()
        command.Parameters.AddWithValue("@ControlItemId", controlItemId)
        command.Parameters.AddWithValue("@ControlItemName", controlItemName)
        command.Parameters.AddWithValue("@CreatedBy", createdBy)
        command.Parameters.AddWithValue("@Status", isActive)
        result = Convert.ToInt32(command.ExecuteScalar())
        Return result <> 0
    End Function

    ''' <summary>
    ''' Same pattern as AdminControlItems for operation lines. Callers pass -1 with True to add and
    ''' an existing id with False to remove.
    ''' </summary>
    Private Function AdminOperationLine(ByVal operationLineId As Integer, ByVal operationLineName As String, ByVal createdBy As String, ByVal isActive As Boolean, ByVal command As SqlCommand) As Boolean
        Dim result As Integer = 0
        command.CommandType = System.Data.CommandType.StoredProcedure
        command.CommandText = "AdminOperationLines"
        command.Parameters.Clear()
        command.Parameters.AddWithValue("@OperationLineId", operationLineId)
        command.Parameters.AddWithValue("@OperationLineName", operationLineName)
        command.Parameters.AddWithValue("@CreatedBy", createdBy)
        command.Parameters.AddWithValue("@Status", isActive)
        result = Convert.ToInt32(command.ExecuteScalar())
        Return result <> 0
    End Function

    ''' <summary>
    ''' Runs AdminOperationLine in its own connection and transaction. A failure rolls back and
    ''' rethrows, and the Finally block always closes and disposes the connection and command.
    ''' </summary>
    Public Function AddOperationLine(operationLineName As String, createdBy As String) As Boolean
        Dim result As Boolean = False
        Dim sqlCommand As New SqlCommand()
        Dim sqlConnection As New SqlConnection(connectionString)
        Try
            sqlConnection.Open()
            sqlCommand.Connection = sqlConnection
            sqlCommand.Transaction = sqlConnection.BeginTransaction

            result = AdminOperationLine(-1, operationLineName, createdBy, True, sqlCommand)

            sqlCommand.Transaction.Commit()
        Catch ex As Exception
            If sqlCommand.Transaction IsNot Nothing Then sqlCommand.Transaction.Rollback()
            Throw ex
        Finally
            sqlConnection.Close()
            sqlConnection.Dispose()
            sqlCommand.Dispose()
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Deactivates a line by id. Name and creator are passed empty because only the id and the
    ''' False status matter for removal.
    ''' </summary>
    Public Function RemoveOperationLine(operationLineId As Integer) As Boolean
        Dim result As Boolean = False
        Dim sqlCommand As New SqlCommand()
        Dim sqlConnection As New SqlConnection(connectionString)
        Try
            sqlConnection.Open()
            sqlCommand.Connection = sqlConnection
            sqlCommand.Transaction = sqlConnection.BeginTransaction

            result = AdminOperationLine(operationLineId, String.Empty, String.Empty, False, sqlCommand)

            sqlCommand.Transaction.Commit()
        Catch ex As Exception
            If sqlCommand.Transaction IsNot Nothing Then sqlCommand.Transaction.Rollback()
            Throw ex
        Finally
            sqlConnection.Close()
            sqlConnection.Dispose()
            sqlCommand.Dispose()
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Adds a control item under id -1 with active status, using the same transaction pattern.
    ''' </summary>
    Public Function AddControlItem(controlItemName As String, createdBy As String) As Boolean
        Dim result As Boolean = False
        Dim sqlCommand As New SqlCommand()
        Dim sqlConnection As New SqlConnection(connectionString)
        Try
            sqlConnection.Open()
            sqlCommand.Connection = sqlConnection
            sqlCommand.Transaction = sqlConnection.BeginTransaction

            result = AdminControlItems(-1, controlItemName, createdBy, True, sqlCommand)

            sqlCommand.Transaction.Commit()
        Catch ex As Exception
            If sqlCommand.Transaction IsNot Nothing Then sqlCommand.Transaction.Rollback()
            Throw ex
        Finally
            sqlConnection.Close()
            sqlConnection.Dispose()
            sqlCommand.Dispose()
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Deactivates each item in one transaction and returns the names (Value) of items whose
    ''' procedure call returned 0. Any exception rolls back every item in the batch. An empty list
    ''' returns an empty result.
    ''' </summary>
    Public Function RemoveControlItems(controlItems As List(Of KeyValuePair(Of Integer, String))) As List(Of String)

        Dim result As New List(Of String)
        Dim call_result As Boolean = False
        Dim sqlCommand As New SqlCommand()
        Dim sqlConnection As New SqlConnection(connectionString)
        Try

            sqlConnection.Open()
            sqlCommand.Connection = sqlConnection
            sqlCommand.Transaction = sqlConnection.BeginTransaction
            For Each item As KeyValuePair(Of Integer, String) In controlItems
                call_result = AdminControlItems(item.Key, String.Empty, String.Empty, False, sqlCommand)
                If Not call_result Then
                    result.Add(item.Value)
                End If
            Next
            sqlCommand.Transaction.Commit()

        Catch ex As Exception
            If sqlCommand.Transaction IsNot Nothing Then sqlCommand.Transaction.Rollback()
            Throw ex
        Finally
            sqlConnection.Close()
            sqlConnection.Dispose()
            sqlCommand.Dispose()
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Links every operation line to every control item in one transaction. Example: 2 lines and 3
    ''' items make 6 procedure calls. The method returns True or throws, and any failure rolls back
    ''' all the links.
    ''' </summary>
    Public Function AddItemsToOperationLine(operationLines As List(Of Integer), controlItems As List(Of Integer), createdBy As String) As Boolean
        Dim sqlCommand As New SqlCommand()
        Dim sqlConnection As New SqlConnection(connectionString)
        Try

            sqlConnection.Open()
            sqlCommand.Connection = sqlConnection
            sqlCommand.Transaction = sqlConnection.BeginTransaction
            For Each OperationLine As Integer In operationLines
                For Each item In controlItems
                    AdminItemsToOperationLine(OperationLine, item, createdBy, True, sqlCommand)
                Next
            Next
            sqlCommand.Transaction.Commit()
        Catch ex As Exception
            If sqlCommand.Transaction IsNot Nothing Then sqlCommand.Transaction.Rollback()
            Throw ex
        Finally
            sqlConnection.Close()
            sqlConnection.Dispose()
            sqlCommand.Dispose()
        End Try
        Return True
    End Function

#End Region

End Class
