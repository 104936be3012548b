' Data access for production work orders: reading planned and produced box counts, finding where a
' box sits, checking assignment state, stamping DateAssigned on orders and their employees, and
' recording completion events. Most methods take the caller's SqlCommand ByRef and overwrite its
' CommandText, so their statements run on the caller's connection and any transaction it holds.
' IsWorkOrderStartedManually, IsWorkOrderValidForAutoStart, IsEmployeeWorkingInOtherWorkOrder and
' UpdateProductionWorkOrderDateAssignedAutomatically instead open and dispose their own
' connection. IsWorkOrderStartedManually is the shared gate that decides which orders get
' automatic event rows, and it turns True only after UpdateProductionWorkOrderEmployeeDateAssigned
' has stamped every employee row of an assigned order.
Imports JalriNo.BusinessEntities
Imports System.Data.SqlClient
Imports System.Runtime.CompilerServices

Partial Public Class DBManagerProduction
    Inherits Common.DataAccess.DBManagerCommon


#Region "Private Voids"


    ''' <summary>
    ''' Nothing is deleted here: for each order not reported as manually started, the planned box
    ''' count is compared with the count of scanned inventory boxes, and a matching pair writes one
    ''' row of EventType 2 to tblProductionWorkOrderEventsTracking. The manual-start check runs on
    ''' its own connection, outside any transaction on Command.
    ''' </summary>
    Private Sub DeleteProductionWorkOrdersAutomatically(ByVal ProductionWorkOrders As List(Of ProductionWorkOrder), ByRef Command As SqlCommand)

        Dim SQL As String = String.Empty
        Dim ProductionWorkOrderQty As Integer = 0
        Dim ScanBoxQty As Integer = 0


        Try

            For Each ProductionWorkOrder As ProductionWorkOrder In ProductionWorkOrders
                Dim IsWorkOrderStartedManuallyVar As Boolean = IsWorkOrderStartedManually(ProductionWorkOrder.Id)
                If IsWorkOrderStartedManuallyVar = True Then
                    ' This is Continue For. An order reported as started manually is skipped,
                    ' and orders after it in the list are still examined.
                    Continue For
                End If

                ' The planned quantity is read from the order header, filtered by both id and
                ' group, so an order whose ProductionGroupId differs from the stored one finds no
                ' row.
                SQL = " SELECT BoxesToProduce "
                SQL += " FROM tblProductionWorkOrders"
                SQL += " WHERE ProductionWorkOrderId = @ProductionWorkOrderIdProduced AND ProductionGroupId = @ProductionGroupIdProduced"

                ' Clearing once per iteration is required because the three statements below add
                ' parameters without clearing; without it the second order would add names that
                ' already exist.
                Command.Parameters.Clear()
                Command.CommandText = SQL
                Command.Parameters.AddWithValue("@ProductionWorkOrderIdProduced", ProductionWorkOrder.Id)
                Command.Parameters.AddWithValue("@ProductionGroupIdProduced", ProductionWorkOrder.ProductionGroupId)

                ' When no row matches, ExecuteScalar returns Nothing and CInt turns it into 0.
                ProductionWorkOrderQty = CInt(Command.ExecuteScalar())


                ' Counts inventory boxes of every line of the order whose Status is 0 or higher.
                ' tblFinalProductInventory.WorkOrderId holds a work order line id, which is why it
                ' joins to ProductionWorkOrderLineId.
                SQL = " SELECT COUNT(*) "
                SQL += " FROM tblFinalProductInventory"
                SQL += " INNER JOIN tblProductionWorkOrderLines ON tblFinalProductInventory.WorkOrderId = tblProductionWorkOrderLines.ProductionWorkOrderLineId"
                SQL += " WHERE tblProductionWorkOrderLines.ProductionWorkOrderId =  @ProductionWorkOrderIdScan AND tblFinalProductInventory.[Status] >= 0"

                Command.CommandText = SQL
                ' The two parameters from the first query are still attached; their names differ
                ' from this one, so they do not collide.
                Command.Parameters.AddWithValue("@ProductionWorkOrderIdScan", ProductionWorkOrder.Id)

                ScanBoxQty = CInt(Command.ExecuteScalar())


                ' Example: BoxesToProduce 120 and 120 scanned boxes inserts the event; 119 scanned
                ' inserts nothing. An order with no matching header row gives 0, so with no
                ' scanned boxes it also inserts an event.
                If ProductionWorkOrderQty = ScanBoxQty Then
                    SQL = "INSERT INTO tblProductionWorkOrderEventsTracking(ProductionWorkOrderId ,ProductionGroupId ,StartDate ,EndDate ,EventType ,Duration )"
                    SQL += " VALUES(@ProductionWorkOrderId	,@ProductionGroupId	,@StartDate,@FinishDate ,@EventType ,@Minutes)"

                    Command.CommandText = SQL
                    Command.Parameters.AddWithValue("@ProductionWorkOrderId", ProductionWorkOrder.Id)
                    Command.Parameters.AddWithValue("@ProductionGroupId", ProductionWorkOrder.ProductionGroupId)
                    ' Start and finish take two separate UtcNow readings, and Duration is fixed at
                    ' 0, so the event marks an instant rather than a span.
                    Command.Parameters.AddWithValue("@StartDate", DateTime.UtcNow)
                    Command.Parameters.AddWithValue("@FinishDate", DateTime.UtcNow)
                    Command.Parameters.AddWithValue("@EventType", 2)
                    Command.Parameters.AddWithValue("@Minutes", 0)

                    Command.ExecuteNonQuery()
                End If
            Next

        Catch ex As Exception
            Throw ex
        End Try


    End Sub

    ''' <summary>
    ''' Walks the list with reflection and returns the first item whose named property, as text,
    ''' equals PropertyValue as text, or Nothing (the default of T) when none matches. Each item
    ''' must expose PropertyName with a non-Nothing value, and PropertyValue must not be Nothing, or
    ''' the ToString calls throw.
    ''' </summary>
    Public Function FindObjectByValue(Of T)(ByRef Collection As List(Of T), PropertyName As String, PropertyValue As Object) As T

        For Each CurrentObject As T In Collection

            Dim value As Object = CType(CurrentObject, T).GetType().GetProperty(PropertyName).GetValue(CurrentObject, Nothing)

            ' Comparing by ToString lets an Integer property of 5 match a PropertyValue of "5".
            If value.ToString = PropertyValue.ToString Then
                Return CurrentObject
            End If

        Next

        Return Nothing

    End Function


#End Region

    ''' <summary>
    ''' Runs on the caller's connection and transaction, so a box reserved or stored earlier in the
    ''' same transaction is visible to the query.
    ''' </summary>
    Public Function GetProducedBoxInfo(BoxId As String, ByRef Command As SqlCommand) As DataTable
        Dim SQL As String
        ' The first branch reads the reservation table and marks rows Assigned '0' with no pallet;
        ' the second reads final inventory, marks them '1' and carries the PalletId.
        SQL += " SELECT tblFinalProductInventoryBoxesReserving.WorkOrderLineId, tblProductionWorkOrderLines.ProductionWorkOrderId, '0' AS Assigned, "
        SQL += " tblProductionWorkOrders.DateFinished, tblProductionWorkOrderLines.OrderLineId, NULL PalletId"
        SQL += " FROM tblFinalProductInventoryBoxesReserving INNER JOIN"
        SQL += " tblProductionWorkOrderLines ON "
        SQL += " tblFinalProductInventoryBoxesReserving.WorkOrderLineId = tblProductionWorkOrderLines.ProductionWorkOrderLineId INNER JOIN"
        SQL += " tblProductionWorkOrders ON tblProductionWorkOrderLines.ProductionWorkOrderId = tblProductionWorkOrders.ProductionWorkOrderId"
        SQL += " WHERE tblFinalProductInventoryBoxesReserving.BoxId = @BoxId"
        ' UNION ALL keeps both rows when a box is in both tables, so a caller can get two rows; an
        ' unknown box gives an empty table.
        SQL += " UNION ALL"
        SQL += " SELECT tblFinalProductInventory.WorkOrderId AS WorkOrderLineId, tblProductionWorkOrderLines.ProductionWorkOrderId, '1' AS Assigned, "
        SQL += " tblProductionWorkOrders.DateFinished, tblProductionWorkOrderLines.OrderLineId, tblFinalProductInventory.PalletId"
        SQL += " FROM tblFinalProductInventory INNER JOIN"
        SQL += " tblProductionWorkOrderLines ON tblFinalProductInventory.WorkOrderId = tblProductionWorkOrderLines.ProductionWorkOrderLineId INNER JOIN"
        SQL += " tblProductionWorkOrders ON tblProductionWorkOrderLines.ProductionWorkOrderId = tblProductionWorkOrders.ProductionWorkOrderId"
        SQL += " WHERE tblFinalProductInventory.BoxId = @BoxId"

        Return FillProducedBoxInfo(SQL, BoxId, Command.Connection, Command.Transaction)
    End Function
    ''' <summary>
    ''' The connection is created closed and never opened here; SqlDataAdapter.Fill opens it for the
    ''' query and closes it again, and Using disposes it.
    ''' </summary>
    Public Function GetProducedBoxInfo(BoxId As String) As DataTable
        Dim SQL As String
        SQL += " SELECT tblFinalProductInventoryBoxesReserving.WorkOrderLineId, tblProductionWorkOrderLines.ProductionWorkOrderId, '0' AS Assigned, "
        SQL += " tblProductionWorkOrders.DateFinished, tblProductionWorkOrderLines.OrderLineId, NULL PalletId"
        SQL += " FROM tblFinalProductInventoryBoxesReserving INNER JOIN"
        SQL += " tblProductionWorkOrderLines ON "
        SQL += " tblFinalProductInventoryBoxesReserving.WorkOrderLineId = tblProductionWorkOrderLines.ProductionWorkOrderLineId INNER JOIN"
        SQL += " tblProductionWorkOrders ON tblProductionWorkOrderLines.ProductionWorkOrderId = tblProductionWorkOrders.ProductionWorkOrderId"
        SQL += " WHERE tblFinalProductInventoryBoxesReserving.BoxId = @BoxId"
        SQL += " UNION ALL"
        SQL += " SELECT tblFinalProductInventory.WorkOrderId AS WorkOrderLineId, tblProductionWorkOrderLines.ProductionWorkOrderId, '1' AS Assigned, "
        SQL += " tblProductionWorkOrders.DateFinished, tblProductionWorkOrderLines.OrderLineId, tblFinalProductInventory.PalletId"
        SQL += " FROM tblFinalProductInventory INNER JOIN"
        SQL += " tblProductionWorkOrderLines ON tblFinalProductInventory.WorkOrderId = tblProductionWorkOrderLines.ProductionWorkOrderLineId INNER JOIN"
        SQL += " tblProductionWorkOrders ON tblProductionWorkOrderLines.ProductionWorkOrderId = tblProductionWorkOrders.ProductionWorkOrderId"
        SQL += " WHERE tblFinalProductInventory.BoxId = @BoxId"

        Using Connection As New SqlConnection(ConnString)
            Return FillProducedBoxInfo(SQL, BoxId, Connection, Nothing)
        End Using
    End Function
    Private Function FillProducedBoxInfo(SQL As String, BoxId As String, Connection As SqlConnection, Transaction As SqlTransaction) As DataTable
        Using BoxCommand As New SqlCommand(SQL, Connection, Transaction)
            BoxCommand.CommandType = CommandType.Text
            BoxCommand.Parameters.AddWithValue("@BoxId", BoxId)
            Dim Table As New DataTable()
            Using Adapter As New SqlDataAdapter(BoxCommand)
                Adapter.Fill(Table)
            End Using
            Return Table
        End Using
    End Function
    ''' <summary>
    ''' The count is of rows where DateAssigned is still NULL: it returns True when the order exists
    ''' and is unassigned, and False when the count is 0, which covers both an assigned order and an
    ''' unknown id. The overload taking a ProductionWorkOrder answers from the DateAssigned value
    ''' instead.
    ''' </summary>
    Public Function IsProductionWorkOrderAssigned(ProductionWorkOrderId As Integer, ByRef Command As SqlCommand) As Boolean
        Dim Result As Boolean = True
        Dim SQL As String = "SELECT COUNT(*) FROM tblProductionWorkOrders WHERE DateAssigned IS NULL AND ProductionWorkOrderId= " + ProductionWorkOrderId.ToString()
        Command.CommandText = SQL
        If Command.ExecuteScalar() = 0 Then
            Result = False
        End If
        Return Result
    End Function
    Public Function GetObjectIndexOf(ProductionWorkOrderLines As List(Of ProductionWorkOrderLine), ProductionWorkOrderLineId As Integer) As Integer
        Dim myIndex = 0
        ' Assigning to the function name sets the return value without leaving the loop, which is
        ' what lets a later match replace an earlier one.
        GetObjectIndexOf = -1
        For Each item As ProductionWorkOrderLine In ProductionWorkOrderLines
            If item.Id = ProductionWorkOrderLineId Then
                ' The last matching index wins. When nothing matches, the function returns -1.
                GetObjectIndexOf = myIndex
            End If
            myIndex += 1
        Next
    End Function
    ''' <summary>
    ''' With no Command passed, it builds and opens its own connection and assigns the new command
    ''' to the caller's variable, because the parameter is ByRef.
    ''' </summary>
    Public Function GetTotalboxesToProduce(ProductionWorkOrderId As Integer, Optional ByRef Command As SqlCommand = Nothing) As Integer
        Dim Result As Integer
        ' The flag reads backwards: False means this method created the connection and must close
        ' it in Finally; a caller's connection is left open.
        Dim ConnectionCreated As Boolean = True
        If Command Is Nothing Then
            Dim Connection As New SqlConnection(ConnString)
            Command = New SqlCommand
            Connection.Open()
            Command.Connection = Connection
            Command.CommandType = CommandType.Text
            ConnectionCreated = False
        End If
        Try
            Dim SQL As String = " SELECT SUM(BoxesToproduce) As TotalBoxesToProduce FROM tblProductionWorkOrderLines where ProductionWOrkOrderId = " + ProductionWorkOrderId.ToString()
            Command.CommandText = SQL
            ' SUM returns NULL for an order without lines, and Integer.Parse cannot read that, so
            ' the exception reaches the caller. TotalBoxesToProduce runs the same query but
            ' returns -1 instead.
            Result = Integer.Parse(Command.ExecuteScalar())
        Catch ex As Exception
            Throw ex
        Finally
            If ConnectionCreated = False Then
                Command.Connection.Close()
            End If
        End Try
        Return Result
    End Function
    ''' <summary>
    ''' Same shape as GetTotalboxesToProduce but summing BoxesProduced, and it always uses the
    ''' caller's command.
    ''' </summary>
    Public Function GetTotalboxesProduced(ProductionWorkOrderId As Integer, ByRef Command As SqlCommand) As Integer
        Dim SQL As String = " SELECT SUM(BoxesProduced) As TotalBoxesProduced FROM tblProductionWorkOrderLines where ProductionWOrkOrderId = " + ProductionWorkOrderId.ToString()
        Command.CommandText = SQL
        Return Integer.Parse(Command.ExecuteScalar())
    End Function
    Public Function GetBoxesToProduceByProductionWorkorderLine(ProductionWorkOrderLineId As Integer, ByRef Command As SqlCommand) As Integer
        Dim SQL As String = "SELECT BoxesToProduce FROM tblProductionWorkOrderLines WHERE ProductionWorkOrderLineId =  " + ProductionWorkOrderLineId.ToString()
        Command.CommandText = SQL
        Return Integer.Parse(Command.ExecuteScalar())
    End Function

    ''' <summary>
    ''' Get BoxesProduced by ProductionWorkOrderLineId
    ''' </summary>
    Public Function GetBoxesProducedByProductionWorkorderLine(ProductionWorkOrderLineId As Integer, ByRef Command As SqlCommand) As Integer
        Dim SQL As String = "SELECT BoxesProduced FROM tblProductionWorkOrderLines WHERE ProductionWorkOrderLineId =  " + ProductionWorkOrderLineId.ToString()
        Command.CommandText = SQL
        Return Integer.Parse(Command.ExecuteScalar())
    End Function
    ''' <summary>
    ''' Reads tblOrderLines, not the production work order lines, by its LineId.
    ''' </summary>
    Public Function GetBoxesToProducedByLineId(LineId As Integer, ByRef Command As SqlCommand) As Integer
        Dim SQL As String = "SELECT BoxesToProduced FROM tblOrderLines WHERE LineId =  " + LineId.ToString()
        Command.CommandText = SQL
        Return Integer.Parse(Command.ExecuteScalar())
    End Function
    ''' <summary>
    ''' Returns the production work order line that reserved the box. A box with no reservation
    ''' makes ExecuteScalar return Nothing, and Integer.Parse throws.
    ''' </summary>
    Public Function GetproductionWorkOrderLineIdFromFinalInVentoryBoxesReserving(BoxId As Integer, ByRef Command As SqlCommand) As Integer
        Dim SQL As String = "SELECT WorkOrderLineId FROM tblFinalProductInventoryBoxesReserving WHERE BoxId =  " + BoxId.ToString()
        Command.CommandText = SQL
        Return Integer.Parse(Command.ExecuteScalar())
    End Function
    ''' <summary>
    ''' WorkOrderId in tblFinalProductInventory holds a production work order line id, as the joins
    ''' elsewhere in this class show.
    ''' </summary>
    Public Function GetproductionWorkOrderLineIdFromFinalInVentory(BoxId As Integer, ByRef Command As SqlCommand) As Integer
        Dim SQL As String = "SELECT WorkOrderId FROM tblFinalProductInventory WHERE BoxId =  " + BoxId.ToString()
        Command.CommandText = SQL
        Return Integer.Parse(Command.ExecuteScalar())
    End Function
    ''' <summary>
    ''' Result is set to True only right before an exception, so the method either returns False or
    ''' throws with a message naming the conflict. The order must have at least one employee,
    ''' because the id list is built from them.
    ''' </summary>
    Public Function IsPeopleWorkingInOtherWorkOrder(ProductionWorkOrder As ProductionWorkOrder, ByRef Command As SqlCommand) As Boolean
        Dim Result As Boolean = False
        Dim SQL As String
        Dim ProductionGroupsQty As Integer
        Dim EmployeeIds As String = ""
        Dim ProductionWorkOrderId As Integer
        Dim Manual As Boolean = True
        Dim DataTableProductionGroupExists As DataTable
        Dim DataTableEmployeesExists As DataTable

        For Each ProductionWorkOrderEmployee As ProductionWorkOrderEmployee In ProductionWorkOrder.Employees
            EmployeeIds = EmployeeIds + ProductionWorkOrderEmployee.Employee.Id.ToString() + ","
        Next

        ' Drops the trailing comma, so "4,9," becomes "4,9". With no employees the string is
        ' empty, Remove gets index -1 and throws.
        EmployeeIds = EmployeeIds.Remove(EmployeeIds.Length - 1, 1)
        If ProductionWorkOrder.ProductionGroup IsNot Nothing Then


            ' Looks for open orders of the same group: assigned but not finished.
            SQL = " SELECT ProductionWorkOrderId FROM tblProductionWorkOrders WHERE ProductionGroupId = " + ProductionWorkOrder.ProductionGroupId.ToString() + " AND "
            SQL += " DateAssigned IS NOT NULL AND DateFinished IS NULL "

            DataTableProductionGroupExists = GetDataTable(SQL)
            ProductionGroupsQty = DataTableProductionGroupExists.Rows.Count

            If (ProductionGroupsQty > 0) Then

                For Each row As DataRow In DataTableProductionGroupExists.Rows

                    ProductionWorkOrderId = Convert.ToInt32(row("ProductionWorkOrderId"))

                    ' Only a manually started open order blocks; when the group has open orders
                    ' and none is manual, the loop ends and the employee check below is not run.
                    Manual = IsWorkOrderStartedManually(ProductionWorkOrderId)

                    If Manual = True Then
                        Result = True

                        Throw New Exception("Production Group '" + ProductionWorkOrder.ProductionGroup.Trim() + "' is working in other WorkOrder.")
                    End If

                Next

            Else
                ' Reached only when the group has no open order; any listed employee with an open
                ' assignment row blocks.
                SQL = " SELECT COUNT(*) FROM tblProductionWorkOrderEmployees WHERE EmployeeId IN (" + EmployeeIds + ") AND "
                SQL += " DateAssigned IS NOT NULL AND DateFinished IS NULL "

                Command.CommandText = SQL
                ProductionGroupsQty = Integer.Parse(Command.ExecuteScalar())

                If ProductionGroupsQty > 0 Then
                    Result = True
                    Throw New Exception("Employee(s) is working in other WorkOrder.")
                End If
            End If

        Else

            SQL = " SELECT COUNT(*) FROM tblProductionWorkOrderEmployees WHERE EmployeeId IN (" + EmployeeIds + ") AND "
            SQL += " DateAssigned IS NOT NULL AND DateFinished IS NULL "

            Command.CommandText = SQL
            ProductionGroupsQty = Integer.Parse(Command.ExecuteScalar())

            If ProductionGroupsQty > 0 Then
                Result = True
                Throw New Exception("Employee(s) is working in other WorkOrder.")
            End If

        End If

        Return Result
    End Function
    ''' <summary>
    ''' Uses its own connection and answers True when the employee has at least one assignment row
    ''' with DateAssigned set and DateFinished NULL.
    ''' </summary>
    Public Function IsEmployeeWorkingInOtherWorkOrder(EmployeeId As Integer) As Boolean
        Dim SQL As String
        Dim Connection As SqlConnection
        Dim Command As New SqlCommand
        Connection = New SqlConnection(ConnString)
        Command = New SqlCommand With {.CommandType = CommandType.Text}
        Connection.Open()
        Command.Connection = Connection
        Dim ProductionGroupsQty As Integer
        Try
            SQL = " SELECT COUNT(*) FROM tblProductionWorkOrderEmployees WHERE EmployeeId = " + EmployeeId.ToString() + " AND "
            SQL += " DateAssigned IS NOT NULL AND DateFinished IS NULL "
            Command.CommandText = SQL
            ProductionGroupsQty = Integer.Parse(Command.ExecuteScalar())
        Catch ex As Exception
            IsEmployeeWorkingInOtherWorkOrder = False
            Throw ex
        Finally
            Connection.Close()
            Connection.Dispose()
            Command.Dispose()
        End Try
        ' ProductionGroupsQty is only read after a successful query, since a failure rethrows in
        ' the Catch.
        If ProductionGroupsQty = 0 Then
            Return False
        End If
        Return True
    End Function
    ''' <summary>
    ''' Returns True only when DateAssigned parses as a date. A NULL value or a missing row makes
    ''' DateTime.Parse fail; the Catch turns that into Nothing, so both give False.
    ''' </summary>
    Public Function IsProductionWorkOrderAssigned(ProductionWorkOrder As ProductionWorkOrder, ByRef Command As SqlCommand) As Boolean
        Dim SQL As String = " SELECT  DateAssigned FROM tblProductionWorkOrders WHERE ProductionWorkOrderId = " + ProductionWorkOrder.Id.ToString()
        Dim Result As DateTime?
        Try
            Command.CommandText = SQL
            Result = DateTime.Parse(Command.ExecuteScalar())
        Catch ex As Exception
            Result = Nothing
        End Try
        If Result Is Nothing Then
            Return False
        End If
        Return True
    End Function
    ''' <summary>
    ''' Any failure, including the NULL that SUM gives for an order with no lines, is returned as -1
    ''' rather than thrown, so callers must test for it.
    ''' </summary>
    Public Function TotalBoxesToProduce(ProductionWorkOrderId As Integer, ByRef Command As SqlCommand) As Integer
        Dim SQL As String = "SELECT SUM(BoxesToProduce) AS TotalBoxesToProduce FROM tblProductionWorkOrderLines WHERE ProductionWorkOrderId = " + ProductionWorkOrderId.ToString()

        Dim Result As Integer

        Try
            Command.CommandText = SQL
            Result = Integer.Parse(Command.ExecuteScalar())
        Catch ex As Exception
            Result = -1
        End Try

        Return Result
    End Function
    ''' <summary>
    ''' True only when the order exists and DateAssigned is still NULL; an assigned or unknown order
    ''' gives False.
    ''' </summary>
    Public Function IsWorkOrderValidForAutoStart(ProductionWorkOrderId As Integer) As Boolean
        Dim Connection As New SqlConnection(ConnString)
        Dim SQL As String = String.Empty
        Dim WorkOrderId As Integer?
        Dim Command As New SqlCommand
        Connection.Open()
        Command.Connection = Connection
        Command.CommandType = CommandType.Text

        SQL = " SELECT tblProductionWorkOrders.ProductionWorkOrderId "
        SQL += " FROM tblProductionWorkOrders "
        SQL += " WHERE tblProductionWorkOrders.DateAssigned Is NULL"
        SQL += " AND tblProductionWorkOrders.ProductionWorkOrderId = " + ProductionWorkOrderId.ToString()
        Try
            Command.CommandText = SQL
            ' ExecuteScalar returns Nothing when no row matches, which leaves WorkOrderId as
            ' Nothing.
            WorkOrderId = Command.ExecuteScalar()
        Catch ex As Exception
            Throw ex
        Finally
            Connection.Close()
            Connection.Dispose()
            Command.Dispose()
        End Try

        If WorkOrderId Is Nothing Then
            Return False
        End If

        Return True

    End Function
    ''' <summary>
    ''' Stamps DateAssigned with the database server's clock on its own connection, outside any
    ''' caller transaction.
    ''' </summary>
    Public Sub UpdateProductionWorkOrderDateAssignedAutomatically(ProductionWorkOrderId As Integer, UserName As String)
        Dim Connection As New SqlConnection(ConnString)
        Dim Command As New SqlCommand
        Dim SQL As String = String.Empty
        Connection.Open()
        Command.Connection = Connection
        Command.CommandType = CommandType.Text
        SQL = " UPDATE tblProductionWorkOrders "
        SQL += " SET DateAssigned = GETDATE() "
        SQL += " ,AssignedBy =  @AssignedBy"
        ' The DateAssigned IS NULL guard makes repeat calls harmless: a second call updates no row
        ' and keeps the first date and AssignedBy.
        SQL += " WHERE ProductionWorkOrderId = " + ProductionWorkOrderId.ToString() + " AND DateAssigned IS NULL "
        Try
            Command.CommandText = SQL
            ' A Nothing user name is stored as an empty string.
            Command.Parameters.AddWithValue("@AssignedBy", If(UserName, String.Empty))
            Command.ExecuteNonQuery()
        Catch ex As Exception
            Throw ex
        Finally
            Connection.Dispose()
            Command.Dispose()
        End Try
    End Sub
    ''' <summary>
    ''' Returns the work order id and group of the order whose line holds the box in final
    ''' inventory, or an empty table when the box is not there.
    ''' </summary>
    Public Function IsBoxDefinedInFinalProductInventory(BoxId As Long) As DataTable
        Dim IsDeliveredInManually As Boolean = False
        Dim SQL As String = "SELECT tblProductionWorkOrderLines.ProductionWorkOrderId,tblProductionWorkOrders.ProductionGroupId " +
            " FROM tblFinalProductInventory " +
            " INNER JOIN tblProductionWorkOrderLines ON tblFinalProductInventory.WorkOrderId = tblProductionWorkOrderLines.ProductionWorkOrderLineId  " +
            " INNER JOIN tblProductionWorkOrders ON tblProductionWorkOrderLines.ProductionWorkOrderId = tblProductionWorkOrders.ProductionWorkOrderId  " +
            " WHERE BoxId = " + BoxId.ToString()

        Return GetDataTable(SQL)

    End Function
    ''' <summary>
    ''' The query finds an assigned order that still has an employee row with DateAssigned NULL;
    ''' finding one gives False, anything else gives True. Example: an assigned order with employees
    ''' A stamped and B unstamped gives False, and once
    ''' UpdateProductionWorkOrderEmployeeDateAssigned stamps B it gives True. An unassigned, unknown
    ''' or employee-less order also gives True.
    ''' </summary>
    Public Function IsWorkOrderStartedManually(ProductionWorkOrderId As Integer) As Boolean
        Dim Result As Boolean = False
        Dim Connection As New SqlConnection(ConnString)
        Dim Command As New SqlCommand
        Dim SQL As String
        Dim WorkOrderId As Integer?
        Try

            Connection.Open()
            Command.Connection = Connection
            ' The LEFT JOIN to the events table adds no filter, and DISTINCT folds the rows it
            ' multiplies back to one id.
            SQL = "SELECT DISTINCT tblProductionWorkOrders.ProductionWorkOrderId " +
                " FROM tblProductionWorkOrders " +
                " LEFT JOIN tblProductionWorkOrderEventsTracking ON tblProductionWorkOrders.ProductionWorkOrderId = tblProductionWorkOrderEventsTracking.ProductionWorkOrderId" +
                " INNER JOIN tblProductionWorkOrderEmployees ON tblProductionWorkOrders.ProductionWorkOrderId = tblProductionWorkOrderEmployees.ProductionWorkOrderId" +
                " WHERE tblProductionWorkOrders.DateAssigned IS NOT NULL " +
                " AND tblProductionWorkOrders.ProductionWorkOrderId = @ProductionWorkOrderId" +
                " AND tblProductionWorkOrderEmployees.DateAssigned IS NULL "
            Command.CommandText = SQL
            Command.Parameters.AddWithValue("@ProductionWorkOrderId", ProductionWorkOrderId)

            WorkOrderId = Command.ExecuteScalar()

        Catch ex As Exception
            ' A bare Throw rethrows with the original stack trace, and Finally still disposes the
            ' command and connection.
            Throw
        Finally

            Command.Dispose()
            Connection.Dispose()
        End Try

        If WorkOrderId IsNot Nothing Then
            Result = False
        Else
            Result = True
        End If

        Return Result
    End Function
    ''' <summary>
    ''' First stamps this order's DateAssigned on the caller's command, then, for each open order of
    ''' the same group not reported as manually started, calls
    ''' RegisterProductionWorkOrderEventsTracking with the group id, the order id and True.
    ''' </summary>
    Public Sub UpdateProductionWorkOrderDateAssigned(ProductionWorkOrder As ProductionWorkOrder, ByRef Command As SqlCommand)
        Dim SQL As String
        Dim parToProducedTrackingId As Integer = -1
        Dim parToProducedEmployeeTrackingId As Integer = -1
        Dim IsStarted As Boolean
        Dim StartDate As DateTime = DateTime.Now

        SQL = " UPDATE tblProductionWorkOrders SET "
        SQL += " DateAssigned = GETDATE(),"
        ' AssignedBy is spliced into the SQL through FormatSQLString; the id goes in as text.
        SQL += " AssignedBy = " + DBManagerProduction.FormatSQLString(ProductionWorkOrder.AssignedBy)
        SQL += " WHERE ProductionWorkOrderId = " + ProductionWorkOrder.Id.ToString() + " AND DateAssigned IS NULL"

        Try
            Command.CommandText = SQL
            Command.ExecuteNonQuery()

            ' The open orders are read through GetDataTable, not through Command, so the query
            ' does not go through the caller's command.
            SQL = " SELECT ProductionWorkOrderId,ProductionGroupId FROM tblProductionWorkOrders WHERE ProductionGroupId = " + ProductionWorkOrder.ProductionGroupId.ToString() + " AND "
            SQL += " DateAssigned IS NOT NULL AND DateFinished IS NULL "

            Dim data As DataTable = GetDataTable(SQL)

            If data.Rows.Count > 0 Then
                For Each row As DataRow In data.Rows


                    ' parToProducedTrackingId receives the group id and
                    ' parToProducedEmployeeTrackingId receives the work order id.
                    parToProducedTrackingId = Convert.ToInt32(row("ProductionGroupId"))
                    parToProducedEmployeeTrackingId = Convert.ToInt32(row("ProductionWorkOrderId"))
                    IsStarted = IsWorkOrderStartedManually(parToProducedEmployeeTrackingId)

                    If IsStarted = True Then
                        'verificamos que si empieza manualmente no hay que terminar el tracking automático de pares a ingresar ni de empleados
                        Continue For
                    End If


                    If parToProducedTrackingId <> -1 And parToProducedEmployeeTrackingId <> -1 Then
                        ' Both values start at -1, so the test only skips a row whose stored ids
                        ' are -1.
                        RegisterProductionWorkOrderEventsTracking(parToProducedTrackingId, parToProducedEmployeeTrackingId, True)

                    End If
                Next

            End If

        Catch ex As Exception
            Throw ex
        End Try

    End Sub

    ''' <summary>
    ''' Stamps each listed employee of the order with the server time, one UPDATE per employee on
    ''' the caller's command. Employees already stamped keep their date because of the DateAssigned
    ''' IS NULL guard.
    ''' </summary>
    Public Sub UpdateProductionWorkOrderEmployeeDateAssigned(ProductionWorkOrder As ProductionWorkOrder, ByRef Command As SqlCommand)
        Dim SQL As String
        Dim StartDate As DateTime = DateTime.Now
        Try


            For Each Employee As ProductionWorkOrderEmployee In ProductionWorkOrder.Employees
                SQL = " UPDATE tblProductionWorkOrderEmployees SET "
                SQL += " DateAssigned = GETDATE() "
                ' Once every employee row of an assigned order is stamped,
                ' IsWorkOrderStartedManually reports True for that order.
                SQL += " WHERE ProductionWorkOrderId = " + ProductionWorkOrder.Id.ToString() + " AND EmployeeId = " + Employee.Employee.Id.ToString() + " AND DateAssigned IS NULL"
                Command.CommandText = SQL
                Command.ExecuteNonQuery()

            Next

        Catch ex As Exception
            Throw ex
        End Try
    End Sub

End Class
