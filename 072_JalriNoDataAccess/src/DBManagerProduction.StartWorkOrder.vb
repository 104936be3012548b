' Data access for production work orders: removing items from an operation line, versioning
' inspector qualifications, listing production groups, and starting or finishing orders for one
' employee or a whole production group. The usual start path goes through
' StartProductionWorkOrder(Id, Resource, TypeId). It loads the order and fills in its staff, then
' in one transaction calls UpdateProductionWorkOrder and the command-based
' StartProductionWorkOrder overload. That overload checks boxes and assignment, stamps dates,
' moves reserved boxes into tblFinalProductInventory and recounts employees. Methods that take a
' SqlCommand expect an open connection and work inside the caller's transaction. Methods without
' one open, commit and close their own. StartOrFinishProductionWorkOrder first checks the order's
' group against its other in-progress orders, then hands the work to a stored procedure.
Imports JalriNo.BusinessEntities
Imports JalriNo.Common.DataAccess
Imports JalriNo.Enums
Imports System.Data.SqlClient

Partial Public Class DBManagerProduction
    Inherits JalriNo.Common.DataAccess.DBManagerCommon

#Region "Remove Item To Opertion Line "

    ''' <summary>
    ''' Wraps a single AdminItemsToOperationLine call, given operationLine, controlItem, an empty
    ''' string and False, in its own connection and transaction. It returns True whenever no
    ''' exception escapes. On failure the transaction is rolled back and the exception is rethrown,
    ''' so callers never receive False.
    ''' </summary>
    Public Function RemoveItemsToOperationLine(operationLine As Integer, controlItem As Integer) As Boolean
        Dim cmd = New SqlCommand()
        Dim cn = New SqlConnection(connectionString)

        Try
            cn.Open()
            cmd.Connection = cn
            ' The transaction is set on cmd before the call, so the statements
            ' AdminItemsToOperationLine runs through cmd belong to it and are committed only when
            ' that call returns normally.
            cmd.Transaction = cn.BeginTransaction()

            AdminItemsToOperationLine(operationLine, controlItem, String.Empty, False, cmd)
            cmd.Transaction.Commit()
        Catch ex As Exception
            ' The guard matters because Open or BeginTransaction can throw before any transaction
            ' has been assigned to cmd.
            If cmd.Transaction IsNot Nothing Then cmd.Transaction.Rollback()
            Throw ex
        Finally
            ' The Finally block runs on both success and failure, so the connection and command
            ' are released on every path.
            cn.Close()
            cn.Dispose()
            cmd.Dispose()
        End Try
        Return True
    End Function

#End Region

#Region "Qualification"

    ''' <summary>
    ''' Each qualification in the list becomes two statements: close the current record for its key,
    ''' then insert a new one. All items share one transaction, so the whole list is saved or none
    ''' of it is.
    ''' </summary>
    Public Function SaveWorkOrderQualification(qualifications As List(Of WorkOrderQualification))
        Dim cmd = New SqlCommand()
        Dim cn = New SqlConnection(connectionString)
        ' Stamps DateModified only on rows for the same work order, work order line and operation
        ' line that still have it NULL. After the following insert, each key therefore has exactly
        ' one row with a NULL DateModified. Duplicate keys in the list still end with one open
        ' row, because the second update closes the row the first insert created.
        Dim UpdateCommand As String = "UPDATE [dbo].[tblInspectorQualifications] 
            SET DateModified = @LocalDate
            WHERE [WorkOrderId] = @WorkOrderId 
            AND [WorkOrderLineId] = @WorkOrderLineId AND DateModified IS NULL AND [OperationLineId] = @OperationLineId"
        ' The new row's DateCreated comes from the same @LocalDate used to close the previous row,
        ' so the old row's DateModified and the new row's DateCreated are identical.
        Dim InsertCommand As String = "INSERT INTO [dbo].[tblInspectorQualifications]
           ([WorkOrderId], [WorkOrderLineId], [OrderId], [OrderLineId]
           ,[Qualification1], [Qualification2], [Qualification3], [QualifiedBy], [DateCreated],
            [OperationLineId])
           VALUES (@WorkOrderId, @WorkOrderLineId, @OrderId, @OrderLineId, @Qualification1, @Qualification2, @Qualification3, @QualifiedBy, @LocalDate, @OperationLineId)"

        Try
            cn.Open()
            cmd.Connection = cn
            cmd.Transaction = cn.BeginTransaction()

            ' An empty list skips the loop, and the transaction commits without changing anything.
            For Each item As WorkOrderQualification In qualifications

                cmd.CommandText = UpdateCommand
                ' The same SqlCommand is reused for both statements, so its parameters are cleared
                ' each time. The update needs four parameters and the insert ten, and stale ones
                ' must not carry over.
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@WorkOrderId", item.WorkOrderId)
                cmd.Parameters.AddWithValue("@WorkOrderLineId", item.WorkOrderLineId)
                cmd.Parameters.AddWithValue("@OperationLineId", item.OperationLineId)
                cmd.Parameters.AddWithValue("@LocalDate", item.LocalDate)
                cmd.ExecuteNonQuery()

                cmd.CommandText = InsertCommand
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@WorkOrderId", item.WorkOrderId)
                cmd.Parameters.AddWithValue("@WorkOrderLineId", item.WorkOrderLineId)
                cmd.Parameters.AddWithValue("@OrderId", item.OrderId)
                cmd.Parameters.AddWithValue("@OrderLineId", item.OrderLineId)
                cmd.Parameters.AddWithValue("@Qualification1", item.Qualification1)
                cmd.Parameters.AddWithValue("@Qualification2", item.Qualification2)
                cmd.Parameters.AddWithValue("@Qualification3", item.Qualification3)
                ' A parameter whose value is Nothing is not sent to SQL Server at all, so a
                ' missing QualifiedBy is stored as an empty string instead.
                cmd.Parameters.AddWithValue("@QualifiedBy", If(item.QualifiedBy, String.Empty))
                cmd.Parameters.AddWithValue("@LocalDate", item.LocalDate)
                cmd.Parameters.AddWithValue("@OperationLineId", item.OperationLineId)
                cmd.ExecuteNonQuery()
            Next

            cmd.Transaction.Commit()
        Catch ex As Exception
            If cmd.Transaction IsNot Nothing Then cmd.Transaction.Rollback()
            Throw ex
        Finally
            cn.Close()
            cn.Dispose()
            cmd.Dispose()
        End Try

    End Function

#End Region

    ''' <summary>
    ''' Returns every column of every production group, ordered by Name, through the inherited
    ''' GetDataTable.
    ''' </summary>
    Public Function GetWorkGroups() As DataTable
        Dim strSQL As String = "Select * FROM tblProductionGroups Order by Name"
        Return GetDataTable(strSQL)
    End Function

    ''' <summary>
    ''' Assigns staff to an order that has no DateAssigned yet, then saves the order and starts it
    ''' in one transaction. It returns False, without opening a connection, when the order is
    ''' already assigned, when TypeId is neither Employee nor WorkGroup, or when no employees are
    ''' found. It returns True after a commit, and any error is rolled back and rethrown.
    ''' </summary>
    Public Function StartProductionWorkOrder(ProductionWorkOrderId As Integer, Resource As Integer, TypeId As ResourceType) As Boolean
        Dim sucess As Boolean = False
        Dim thinEmployees As New List(Of ThinEmployee)
        Dim employeeItem As New ThinEmployee
        Dim workGroupName As String
        Dim dt As DataTable
        Dim productionWO As New ProductionWorkOrder
        ' A human resources data manager is built on the same connection string, only to look up
        ' the employees behind Resource.
        Dim DbManagerHr As New DBManagerHumanResources(Me.ConnString)
        Dim WOEmployee As New ProductionWorkOrderEmployee
        Dim cnn As New SqlConnection(Me.ConnString)
        Dim trn As SqlTransaction
        Dim cmd As New SqlCommand
        cmd.Connection = cnn
        cmd.CommandType = CommandType.Text

        '1) Obtener la orden de produccion
        productionWO = Me.GetProductionWorkOrder(ProductionWorkOrderId)

        ' Gives the order a SubTask object with Id -1 when it has none, so
        ' UpdateProductionWorkOrder and the start overload never receive a Nothing SubTask.
        If productionWO.SubTask Is Nothing Then
            productionWO.SubTask = New ProductionSubTask
            productionWO.SubTask.Id = -1
        End If

        ' Only unassigned orders get resources. An order that already has a DateAssigned leaves
        ' sucess False, and nothing is written.
        If productionWO.DateAssigned Is Nothing Then
            '2) Comprobar que sea le resource de tipo 0(Empleado) o tipo 1( Grupo )
            If TypeId = ResourceType.Employee Then
                thinEmployees = DbManagerHr.GetThinEmployees(Resource)

                ' Only the first employee returned is used. Their Salary becomes both HourlyRate
                ' and BaseHourlyRate, and the group fields are reset to -1 and Nothing with
                ' NumberOfEmployees 1. This branch appends to the existing Employees list, while
                ' the group branch replaces it.
                If Not thinEmployees Is Nothing Then
                    ' stablece el empleado de la orden de produccion
                    WOEmployee.Id = -1
                    WOEmployee.Employee.Id = thinEmployees(0).Id
                    WOEmployee.Employee.Name = thinEmployees(0).Name
                    WOEmployee.HourlyRate = thinEmployees(0).Salary
                    WOEmployee.BaseHourlyRate = thinEmployees(0).Salary
                    productionWO.Employees.Add(WOEmployee)
                    productionWO.EmployeeId = thinEmployees(0).Id
                    productionWO.Employee = thinEmployees(0).Name
                    productionWO.ProductionGroupId = -1
                    productionWO.ProductionGroup = Nothing
                    productionWO.NumberOfEmployees = 1
                    sucess = True
                End If
            ElseIf TypeId = ResourceType.WorkGroup Then
                ' settear empleados
                thinEmployees = DbManagerHr.GetThinEmployeesByProductionGroup(Resource)
                'settear el nombre del grupo
                dt = GetWorkGroupOrder(Resource)
                ' The group name is read from the first row returned by GetWorkGroupOrder for the
                ' same Resource id.
                workGroupName = dt.Rows(0).Item("Name").ToString.Trim()

                ' A group with no employees leaves sucess False, so nothing is saved.
                If thinEmployees.Count > 0 Then
                    If productionWO.Employees.Count > 0 Then
                        ' Any employees already on the order are dropped, so the list holds only
                        ' this group's members.
                        productionWO.Employees = New List(Of ProductionWorkOrderEmployee)
                    End If
                    ' stablece los empleados de la orden de produccion
                    For Each employeeItem In thinEmployees
                        ' A fresh object is created on each pass, so every list entry is a
                        ' separate employee rather than repeated references to one instance.
                        WOEmployee = New ProductionWorkOrderEmployee
                        WOEmployee.Id = -1
                        WOEmployee.Employee.Id = employeeItem.Id
                        WOEmployee.Employee.Name = employeeItem.Name
                        WOEmployee.HourlyRate = employeeItem.Salary
                        WOEmployee.BaseHourlyRate = employeeItem.Salary
                        productionWO.Employees.Add(WOEmployee)
                    Next

                    ' The order now belongs to the group, not one person. For a group of three,
                    ' Employees holds three entries, NumberOfEmployees is 3, EmployeeId is -1 and
                    ' ProductionGroupId is the group id.
                    productionWO.EmployeeId = -1
                    productionWO.Employee = Nothing
                    productionWO.ProductionGroupId = Resource
                    productionWO.ProductionGroup = workGroupName
                    productionWO.NumberOfEmployees = productionWO.Employees.Count
                    sucess = True
                End If
            End If
        End If

        If sucess = True Then
            ' The connection is opened only when an employee or group was actually applied.
            cnn.Open()
            trn = cnn.BeginTransaction()
            cmd.Transaction = trn
            Try
                'Actulizar la orden de produccion
                UpdateProductionWorkOrder(productionWO, cmd, False)

                '3) colocar el estatus de la orden de produccion activa, la fecha de incio de la orden (current time)
                'y el id del empleado, el TimeClockId
                'y la cantidad de empleado si mas de uno
                StartProductionWorkOrder(productionWO, cmd)
                ' The commit happens only after both calls succeed. If the start overload throws,
                ' for example because there are zero boxes to produce, the preceding
                ' UpdateProductionWorkOrder is rolled back as well.
                trn.Commit()
            Catch ex As Exception
                trn.Rollback()
                Throw ex
            Finally
                cnn.Close()
                trn.Dispose()
                cnn.Dispose()
                cmd.Dispose()
            End Try
        End If
        Return sucess
    End Function

    ''' <summary>
    ''' Opens its own connection, with no transaction, and delegates to the command-based overload.
    ''' Any exception is turned into True, so a check that fails reads the same as people being busy
    ''' on another order.
    ''' </summary>
    Public Function IsPeopleWorkingInOtherWorkOrder(ProductionWorkOrder As ProductionWorkOrder) As Boolean
        Dim response As Boolean
        Dim cnn As New SqlConnection(Me.ConnString)
        Dim cmd As New SqlCommand
        cnn.Open()
        cmd.Connection = cnn
        cmd.CommandType = CommandType.Text

        Try
            response = Me.IsPeopleWorkingInOtherWorkOrder(ProductionWorkOrder, cmd)
        Catch ex As Exception
            response = True
        Finally
            cnn.Close()
            cnn.Dispose()
            cmd.Dispose()
        End Try
        Return response
    End Function

    ''' <summary>
    ''' Before starting or finishing, finds the other in-progress orders of this order's production
    ''' group. A conflicting order that IsWorkOrderStartedManually reports as manual stops the call
    ''' with an exception. Any other conflicting order gets a tracking event with the pause flag
    ''' set. The StartOrFinishProductionWorkOrder stored procedure then fills and returns the
    ''' DataSet, and UpdateInventoryBoxeStorageZone runs for the order.
    ''' </summary>
    Public Function StartOrFinishProductionWorkOrder(ProductionWorkOrderId As Integer, UserFullName As String, Finish As Boolean) As DataSet
        Dim cn As New SqlConnection(connectionString)
        Dim da As New SqlDataAdapter
        Dim p As New SqlParameter
        Dim command As New SqlCommand
        Dim response As New DataSet("dsProductionWorkOrder")
        Dim CommandText As String
        Dim validateIsPeopleWorking As Boolean
        Dim GroupName As String
        Dim groupId As String = String.Empty
        Dim dt As DataTable
        Dim CanStart As Boolean = False
        Dim otherWorkOrderId As Integer
        Dim isWOStartedManually As Boolean = False

        Try
            cn.Open()
            command.Connection = cn
            '1) validar si el grupo esta trabajndo en una la orden que viene por parametro
            CommandText = " Select ProductionGroupId FROM tblProductionWorkOrders WHERE ProductionWorkOrderId = " + ProductionWorkOrderId.ToString()
            command.CommandText = CommandText
            Dim scalarData As Object
            ' When the order's ProductionGroupId is NULL, ExecuteScalar returns DBNull.Value. That
            ' becomes an empty groupId, and the whole group check is skipped.
            scalarData = command.ExecuteScalar()
            groupId = IIf(scalarData Is DBNull.Value, String.Empty, scalarData)
            If Not String.IsNullOrEmpty(groupId) Then
                ' Selects every order of the group that is assigned but not finished. The
                ' requested order itself appears here if it is already running.
                CommandText = " Select ProductionGroupId,ProductionGroup,ProductionWorkOrderId FROM tblProductionWorkOrders WHERE ProductionGroupId = " + groupId + " And "
                CommandText += " DateAssigned Is Not NULL And DateFinished Is NULL "
                dt = Me.GetDataTable(CommandText)
                If dt.Rows.Count > 0 Then
                    'en caso de que tenga otra OF en proceso
                    For Each dr As DataRow In dt.Rows
                        GroupName = dr("ProductionGroup")
                        otherWorkOrderId = Convert.ToInt32(dr("ProductionWorkOrderId"))
                        groupId = Convert.ToInt32(dr("ProductionGroupId"))
                        ' Example: group 7 is active on orders 120 and 135, and 135 is being
                        ' started. The row for 135 just continues. The row for 120 is checked: a
                        ' manual start there throws, otherwise a pause event is registered for 120
                        ' and the start goes on.
                        If ProductionWorkOrderId <> otherWorkOrderId Then
                            'entonces si el work order se inicio por asignacion de grupo, entonces no se permite que inicie
                            'en otra OF, si se inicio manualmente si se permite iniciar en cualesquiera otra OF
                            isWOStartedManually = IsWorkOrderStartedManually(otherWorkOrderId)
                            ' When the other order reports a manual start, the exception names the
                            ' group and the stored procedure is never reached.
                            If isWOStartedManually Then
                                CanStart = False
                                Throw New Exception("Production Group '" + GroupName.ToString() + "' is working in other WorkOrder.")
                            Else
                                'si el grupo trabaja en automatico en una OF entonces le registramos un RegisterProductionWorkOrderEventsTracking
                                'avisandole que se va a pausar automaticamente por que se le asigno el grupo
                                CanStart = True
                                ' RegisterProductionWorkOrderEventsTracking opens and commits its
                                ' own transaction. An event recorded here therefore stays in place
                                ' even if the stored procedure below later fails.
                                isWOStartedManually = IsWorkOrderStartedManually(otherWorkOrderId)
                                If Not isWOStartedManually Then
                                    If groupId <> -1 And ProductionWorkOrderId <> -1 Then
                                        Me.RegisterProductionWorkOrderEventsTracking(groupId, otherWorkOrderId, True)
                                    End If
                                End If
                            End If
                        Else
                            'si es la OF del grupo se permite que continue trabajando
                            CanStart = True
                        End If
                    Next
                Else
                    'si el grupo no trabaja en otra OF se permite que siga trabajando.
                    CanStart = True
                End If
            Else
                'si el id del grupo viene vacio si se puede iniciar la OF
                CanStart = True
            End If

            ' The same stored procedure serves both starting and finishing; the Finish flag is
            ' passed straight through to it.
            If CanStart = True Then
                da.SelectCommand = New SqlCommand
                da.SelectCommand.Connection = cn
                da.SelectCommand.CommandText = "StartOrFinishProductionWorkOrder"
                da.SelectCommand.CommandType = CommandType.StoredProcedure
                p = da.SelectCommand.Parameters.Add("@ProductionWorkOrderId", ProductionWorkOrderId)
                p = da.SelectCommand.Parameters.Add("@UserFullName", UserFullName)
                p = da.SelectCommand.Parameters.Add("@Finish", Finish)

                da.Fill(response)

                'Actualizar la cantidad de caja q debe de llevar la zona
                UpdateInventoryBoxeStorageZone(ProductionWorkOrderId)
            End If
        Catch ex As Exception
            Throw ex
        Finally
            cn.Close()
        End Try

        Return response

    End Function

    ''' <summary>
    ''' With a ContextCommand, this overload uses the caller's command and transaction and never
    ''' commits, rolls back or closes them. Without one, it opens and owns its own. It requires
    ''' boxes to produce. An unassigned order is checked for busy people, then stamped with
    ''' assignment dates and given its boxes in final inventory. An assigned order only gets its
    ''' employees saved. Both paths end by recounting employees, and the same object is returned.
    ''' </summary>
    Public Function StartProductionWorkOrder(ProductionWorkOrder As ProductionWorkOrder, Optional ContextCommand As SqlCommand = Nothing) As ProductionWorkOrder
        Dim cn As New SqlConnection(ConnString)
        Dim trn As SqlTransaction
        Dim cmd As New SqlCommand
        Dim CommandText, UpdateCommandText As String
        Dim isAssigned As Boolean = False
        Dim isPeopleWorkingInOtherWorkOrder As Boolean = False
        Dim workOrderLine As New ProductionWorkOrderLine
        Dim listProductionWorkOrderLineId As New List(Of Integer)


        ' Ownership is decided once here, and every later commit, rollback and dispose step checks
        ' ContextCommand again so it touches only resources this method created.
        If ContextCommand Is Nothing Then
            cn = New SqlConnection(ConnString)
            cmd = New SqlCommand
            cn.Open()
            trn = cn.BeginTransaction()
            cmd.Connection = cn
            cmd.CommandType = CommandType.Text
            cmd.Transaction = trn
        Else
            cmd = ContextCommand
        End If

        Try

            ' A count of zero or less throws "Boxes To Produce 0.", which rolls back only when the
            ' transaction is owned here.
            If Me.TotalBoxesToProduce(ProductionWorkOrder.Id, cmd) > 0 Then

                '1) Revisa si la order se encuentra asignada, (si tiene la fecha de asignacion)
                '   si si => ActiveWorkOrderExits -> true, si no verifica que el empleado o el grupo no se encuentre en otra
                '   orden de produccion

                'si la orden se encuentra asignada continua con el proceso
                isAssigned = Me.IsProductionWorkOrderAssigned(ProductionWorkOrder, cmd)

                If Not isAssigned Then
                    isPeopleWorkingInOtherWorkOrder = Me.IsPeopleWorkingInOtherWorkOrder(ProductionWorkOrder, cmd)

                    If isPeopleWorkingInOtherWorkOrder = True Then
                        ' A busy employee or group raises an exception with no message, before any
                        ' date or box has been written.
                        Throw New Exception
                    Else
                        '2) colocar el estatus de la orden de produccion activa, la fecha de incio de la orden (current time)
                        'y el id del empleado, el TimeClockId, Esto se usa cuando la OF empieza a trabajar y nadie mas a trabajado en ella
                        Me.UpdateProductionWorkOrderDateAssigned(ProductionWorkOrder, cmd)
                        ' The object's DateAssigned is set from the local clock after the database
                        ' call, so the caller sees a value without reloading the order.
                        ProductionWorkOrder.DateAssigned = Date.Now
                        'y la cantidad de empleado si mas de uno
                        'asignar el datetime assigned que se le asigno a la orden de produccion
                        'Insertar en el inventario las cajas que se van trabajar, aqui los relaciono al box, y al empleado
                        Me.UpdateProductionWorkOrderEmployeeDateAssigned(ProductionWorkOrder, cmd)

                        'insertar las cajas al workOrder
                        For Each workOrderLine In ProductionWorkOrder.Lines
                            ' Collects distinct line ids. For lines with Ids 5, 5 and 8, the list
                            ' becomes {5, 8}.
                            If Not listProductionWorkOrderLineId.Contains(workOrderLine.Id) Then
                                listProductionWorkOrderLineId.Add(workOrderLine.Id)
                            End If
                        Next

                        'Insertar las cajas en tblFinalProductInventory
                        InsertBoxesToFinalProductInventory(ProductionWorkOrder.Id, listProductionWorkOrderLineId, cmd)

                    End If
                Else
                    'Si la OF estaba asignada y se salen todos los empleados y regresan a la OF (Se vuelven a meter) solo
                    'agregamos a los empleados, esto se usa cuando la OF empieza a trabajar y alguien mas estaba trabajando en ella
                    SaveProductionWorkOrderEmployees(ProductionWorkOrder, cmd)

                End If
                'actualiza  el numero de empleados trabajando la orden de producion
                UpdateNumberOfEmployees(ProductionWorkOrder.Id, cmd)
            Else
                Throw New Exception("Boxes To Produce 0.")
            End If
            ' The commit happens only when this method opened the transaction; otherwise the
            ' caller decides.
            If ContextCommand Is Nothing Then
                trn.Commit()
            End If
        Catch ex As Exception
            If ContextCommand Is Nothing Then
                trn.Rollback()
            End If
            Throw ex
        Finally
            If ContextCommand Is Nothing Then
                cn.Close()
                trn.Dispose()
                cn.Dispose()
                cmd.Dispose()
            End If

        End Try

        Return ProductionWorkOrder

    End Function

    ''' <summary>
    ''' Sets DateAssigned on the order's employee rows. With employees given, only those rows are
    ''' set, to dbo.GetDateApplyingOffsetTimeZone(GETDATE()). With an empty list, all of the order's
    ''' rows are set to the value read from its first employee row. The update is bracketed by
    ''' SetContextInfo calls, and any error inside the Try returns False instead of throwing.
    ''' </summary>
    Public Function UpdateEmployeesDateAssigned(ProductionWorkOrderId As Integer, ThinEmployees As List(Of ThinEmployee)) As Boolean
        Dim Response As Boolean

        Dim cn As New SqlConnection(ConnString)
        Dim cmd As New SqlCommand
        Dim CommandText, UpdateCommandText, tmpStr, EmployeesTmpStr As String
        Dim Ids As List(Of String)
        Dim reader As SqlDataReader

        For Each employeeItem As ThinEmployee In ThinEmployees
            ' Builds the id list for the IN clause. Ids 4 and 9 give "4,9,", and the trailing
            ' comma is removed below to give "4,9".
            EmployeesTmpStr += employeeItem.Id.ToString + ","
        Next

        If Not String.IsNullOrEmpty(EmployeesTmpStr) Then
            EmployeesTmpStr = EmployeesTmpStr.Substring(0, EmployeesTmpStr.Length - 1)
        End If


        cn.Open()
        cmd.Connection = cn
        cmd.CommandType = CommandType.Text
        Ids = New List(Of String)

        'obtiene el DateAssigned y el DateFinished
        cmd.CommandText = " SELECT Top(1) DateAssigned,DateFinished " +
         " FROM tblProductionWorkorderEmployees WHERE ProductionWorkOrderId = " + ProductionWorkOrderId.ToString()
        reader = cmd.ExecuteReader()
        'carga en el arreglo el Id de los inventarios
        While reader.Read()
            ' Top(1) returns at most one row. Ids holds what LoadThinProductionWorkOrderLineDATE
            ' produced from it, and Ids(0) is used as the fallback date.
            Ids = LoadThinProductionWorkOrderLineDATE(reader)
        End While
        reader.Close()
        If Ids.Count = 0 Then
            cn.Close()
            cn.Dispose()
            cmd.Dispose()
        End If
        tmpStr = Ids(0)

        Try
            CommandText = ""
            ' Passes the 'OverrideDateTimeColumns' marker to SetContextInfo right before the
            ' update, on the same connection.
            CommandText += " Declare @ContextInfo varbinary(128); "
            CommandText += " Set @ContextInfo = CONVERT(varbinary(128),'OverrideDateTimeColumns') "
            CommandText += " exec SetContextInfo @ContextInfo; "
            cmd.CommandType = CommandType.Text
            cmd.CommandText = CommandText
            cmd.ExecuteNonQuery()

            CommandText = ""
            CommandText += " Update tblProductionWorkorderEmployees Set"

            If Not String.IsNullOrEmpty(EmployeesTmpStr) Then
                ' With employees, the new date comes from the database clock through the time zone
                ' function rather than from the application.
                CommandText += " DateAssigned = " + "(SELECT dbo.GetDateApplyingOffsetTimeZone(GETDATE())) "
            Else
                ' Without employees, the previously read date is written back as a formatted SQL
                ' literal through FormatSQLString.
                CommandText += "  DateAssigned = " + (FormatSQLString(tmpStr))
            End If

            CommandText += " where ProductionWorkOrderId =" + ProductionWorkOrderId.ToString()
            If Not String.IsNullOrEmpty(EmployeesTmpStr) Then
                CommandText += " and EmployeeId in (" + EmployeesTmpStr + ")"
            End If
            cmd.CommandText = CommandText

            cmd.ExecuteNonQuery()

            CommandText = ""
            ' The marker is replaced with an empty value right after the update, so it surrounds
            ' only that one statement on this connection.
            CommandText = "Declare @ContextInfoClear varbinary(128); "
            CommandText += " Set @ContextInfoClear = CONVERT(varbinary(128),'')"
            CommandText += " exec SetContextInfo @ContextInfoClear;"
            cmd.CommandText = CommandText
            cmd.ExecuteNonQuery()

            Response = True
        Catch ex As Exception
            Response = False
        Finally
            cn.Close()
            cn.Dispose()
            cmd.Dispose()
        End Try


        Return Response
    End Function

    ''' <summary>
    ''' Sets NumberOfEmployees with a single UPDATE whose subquery counts the order's employee rows.
    ''' An order with no rows gets 0. It runs on the caller's command and transaction.
    ''' </summary>
    Public Sub UpdateNumberOfEmployees(ProductionWorkOrderId As Integer, Command As SqlCommand)
        Dim CommandText As String

        CommandText = " UPDATE tblProductionWorkOrders "
        CommandText += "SET NumberOfEmployees = (SELECT COUNT(*) FROM tblProductionWorkOrderEmployees WHERE ProductionWorkOrderId= " + ProductionWorkOrderId.ToString() + ") "
        CommandText = CommandText + "WHERE ProductionWorkOrderId = " + ProductionWorkOrderId.ToString()

        Command.CommandText = CommandText
        Command.ExecuteNonQuery()

    End Sub

    ''' <summary>
    ''' Runs on the caller's command. It first deletes inventory rows for boxes reserved on this
    ''' order's lines, so a rerun does not duplicate them. It then inserts one inventory row per
    ''' reservation, and finally deletes the reservations for the given line ids. Reservations on
    ''' lines missing from ProductionWorkOrderLineIds are left in place.
    ''' </summary>
    Public Sub InsertBoxesToFinalProductInventory(ProductionWorkOrderId As Integer, ProductionWorkOrderLineIds As List(Of Integer), ByRef Command As SqlCommand)
        Dim CommandText As String
        Dim listBoxId As String
        Dim workOrderLineId As Integer

        ' The delete and the insert are sent together as one batch, so the insert reads
        ' reservations that the delete has not touched.
        CommandText = " DELETE tblFinalProductInventory FROM tblFinalProductInventory  "
        CommandText += " INNER JOIN tblFinalProductInventoryBoxesReserving ON tblFinalProductInventoryBoxesReserving.BoxId = tblFinalProductInventory.BoxId "
        CommandText += " INNER JOIN tblProductionWorkOrderLines ON tblProductionWorkOrderLines.ProductionWorkOrderLineId = tblFinalProductInventoryBoxesReserving.WorkOrderLineId "
        CommandText += " INNER JOIN tblProductionWorkOrders ON tblProductionWorkOrders.ProductionWorkOrderId = tblProductionWorkOrderLines.ProductionWorkOrderId "
        CommandText += " WHERE tblProductionWorkOrderLines.ProductionWorkOrderId = " + ProductionWorkOrderId.ToString() + Environment.NewLine

        CommandText += " INSERT INTO tblFinalProductInventory (BoxId, CompanyId, WorkOrderId, Status, DateFinished,  "
        CommandText += " PalletId, DateShipped, DateStored, LineId, CustomerId, InPhysicalInventory , DateCreated, "
        CommandText += " StoredBy, AssignedBy, ShippedBy, DateAssigned, ExpectedZoneId, OrderSubLineId, ProgrammingId, BomLineId)"
        CommandText += " SELECT tblFinalProductInventoryBoxesReserving.BoxId, tblOrders.CompanyId,"
        ' The inventory WorkOrderId column receives the work order line id, not the order id. New
        ' boxes get Status -1, a DateAssigned from GETDATE(), and no pallet, storage or shipping
        ' data.
        CommandText += " tblProductionWorkOrderLines.ProductionWorkOrderLineId AS WorkOrderId, -1 As Status, NULL AS DateFinished, "
        CommandText += " NULL AS PalletId, Null AS DateShipped, NULL AS DateStored, tblOrderLines.LineId AS LineId, tblFinalProductInventoryBoxesReserving.CustomerId AS CustomerId, "
        CommandText += " NULL AS InPhysicalInventory, tblProductionWorkOrders.DateCreated As DateCreated, NULL AS StoredBy, NULL AS AssignedBy, NULL AS ShippedBy, "
        CommandText += " GETDATE() AS DateAssigned,NULL AS ExpectedZoneId, OrderSubLineId,  ProgrammingId, BomLineId "
        CommandText += " FROM tblOrderLines INNER JOIN "
        CommandText += " tblProductionWorkOrderLines ON tblOrderLines.LineId = tblProductionWorkOrderLines.OrderLineId INNER JOIN "
        CommandText += " tblFinalProductInventoryBoxesReserving ON "
        CommandText += " tblProductionWorkOrderLines.ProductionWorkOrderLineId = tblFinalProductInventoryBoxesReserving.WorkOrderLineId INNER JOIN "
        CommandText += " tblOrders ON tblOrderLines.OrderId = tblOrders.OrderId INNER JOIN "
        CommandText += " tblProductionWorkOrders ON "
        CommandText += " tblProductionWorkOrderLines.ProductionWorkOrderId = tblProductionWorkOrders.ProductionWorkOrderId "
        CommandText += " WHERE tblProductionWorkOrderLines.ProductionWorkOrderId = " + ProductionWorkOrderId.ToString()
        Command.CommandText = CommandText
        Command.ExecuteNonQuery()

        '-----creando keya para eliminar los registros
        For Each workOrderLineId In ProductionWorkOrderLineIds
            ' Line ids 5 and 8 become "5,8,", and the Remove call below trims the last comma to
            ' "5,8".
            listBoxId += workOrderLineId.ToString() + ","
        Next

        listBoxId = listBoxId.Remove(listBoxId.Length - 1, 1)

        ' The reservations are deleted only after the insert, because the insert reads them.
        CommandText = " DELETE FROM tblFinalProductInventoryBoxesReserving WHERE WorkOrderLineId IN (" + listBoxId + ")"
        Command.CommandText = CommandText
        Command.ExecuteNonQuery()


    End Sub

    ''' <summary>
    ''' Opens and owns its own transaction. It inserts inventory rows without ProgrammingId or
    ''' BomLineId and without deleting existing rows first. It then removes the reservations of
    ''' every line of the order, and failures roll back and rethrow with the original stack.
    ''' </summary>
    Public Sub InsertBoxesToFinalProductInventory(ProductionWorkOrderId As Integer)
        Dim CommandText As String = String.Empty
        Dim cn As New SqlConnection(ConnString)
        Dim cmd As New SqlCommand
        Dim da As SqlDataAdapter
        Dim dt As New DataTable("dtDatos")
        Dim logBoxes As String = String.Empty
        Dim trn As SqlTransaction

        cn.Open()
        trn = cn.BeginTransaction
        cmd.Connection = cn
        cmd.CommandType = CommandType.Text
        cmd.Transaction = trn

        Try
            CommandText = " INSERT INTO tblFinalProductInventory (BoxId, CompanyId, WorkOrderId, Status, DateFinished,  "
            CommandText += " PalletId, DateShipped, DateStored, LineId, CustomerId, InPhysicalInventory , DateCreated, "
            CommandText += " StoredBy, AssignedBy, ShippedBy, DateAssigned, ExpectedZoneId, OrderSubLineId)"
            CommandText += " SELECT tblFinalProductInventoryBoxesReserving.BoxId, tblOrders.CompanyId,"
            CommandText += " tblProductionWorkOrderLines.ProductionWorkOrderLineId AS WorkOrderId, -1 As Status, NULL AS DateFinished, "
            CommandText += " NULL AS PalletId, Null AS DateShipped, NULL AS DateStored, tblOrderLines.LineId AS LineId, tblFinalProductInventoryBoxesReserving.CustomerId AS CustomerId, "
            CommandText += " NULL AS InPhysicalInventory, tblProductionWorkOrders.DateCreated As DateCreated, NULL AS StoredBy, NULL AS AssignedBy, NULL AS ShippedBy, "
            CommandText += " GETDATE() AS DateAssigned,NULL AS ExpectedZoneId, OrderSubLineId "
            CommandText += " FROM tblOrderLines INNER JOIN "
            CommandText += " tblProductionWorkOrderLines ON tblOrderLines.LineId = tblProductionWorkOrderLines.OrderLineId INNER JOIN "
            CommandText += " tblFinalProductInventoryBoxesReserving ON "
            CommandText += " tblProductionWorkOrderLines.ProductionWorkOrderLineId = tblFinalProductInventoryBoxesReserving.WorkOrderLineId INNER JOIN "
            CommandText += " tblOrders ON tblOrderLines.OrderId = tblOrders.OrderId INNER JOIN "
            CommandText += " tblProductionWorkOrders ON "
            CommandText += " tblProductionWorkOrderLines.ProductionWorkOrderId = tblProductionWorkOrders.ProductionWorkOrderId "
            CommandText += " WHERE tblProductionWorkOrderLines.ProductionWorkOrderId = " + ProductionWorkOrderId.ToString()
            cmd.CommandText = CommandText
            cmd.ExecuteNonQuery()

            ' The reservations are deleted through a join on all of the order's lines, instead of
            ' using a list of ids passed in by the caller.
            CommandText = " DELETE Tv2"
            CommandText = CommandText + " FROM tblProductionWorkOrderLines Tv1"
            CommandText = CommandText + " INNER JOIN tblFinalProductInventoryBoxesReserving Tv2 ON Tv1.ProductionWorkOrderLineId = Tv2.WorkOrderLineId"
            CommandText = CommandText + " WHERE Tv1.ProductionWorkOrderId = " + ProductionWorkOrderId.ToString()
            cmd.CommandText = CommandText
            cmd.ExecuteNonQuery()

            trn.Commit()
        Catch ex As Exception
            trn.Rollback()
            Throw
        Finally
            cn.Close()
            cn.Dispose()
            cmd.Dispose()
            trn.Dispose()
        End Try


    End Sub

    Public Sub RegisterProductionWorkOrderEventsTracking(ProductionGruopId As Integer, ProductionWorkOrderId As Integer, Optional IsPausaByManualWO As Boolean = False)

        Dim cn As New SqlConnection(ConnString)
        Dim trn As SqlTransaction
        Dim cmd As New SqlCommand
        cn.Open()
        trn = cn.BeginTransaction()
        cmd.Connection = cn
        cmd.CommandType = CommandType.Text
        cmd.Transaction = trn
        ' The 300-second timeout covers the slow stored procedure. The CommandType set here is
        ' overwritten with StoredProcedure inside the Try.
        cmd.CommandTimeout = 300 'Cambiado para evitar timeout ya que es un query muy lento
        Try
            cmd.CommandType = CommandType.StoredProcedure
            cmd.CommandText = "RegisterProductionWorkOrderEventsTracking"
            cmd.Parameters.Clear()
            cmd.Parameters.Add("@ProductionGroupId", ProductionGruopId)
            cmd.Parameters.Add("@ProductionWorkOrderId", ProductionWorkOrderId)
            cmd.Parameters.Add("@IsPausedByManualWO", IsPausaByManualWO)
            cmd.ExecuteNonQuery()
            trn.Commit()
        Catch ex As Exception
            trn.Rollback()
            Throw ex
        Finally
            cmd.Connection.Close()
            trn.Dispose()
            cmd.Connection.Dispose()
            cmd.Dispose()
        End Try

    End Sub


End Class
