' Keeps track of how an order line's boxes are split among vendors as rows in tblFarmLines, and
' handles a few other sale-order tasks against SQL Server. The quick assignment and unassignment
' methods read the current farm lines for each order line, build ThinFarmOrderLine entries and
' pass them all to SaveFarmOrderLines. That method checks box totals and writes every entry inside
' one transaction. ValidateBoxesToAssign, GetBoxesByLineId, GetFarmOrderLineId and GetServerDate
' all run on the caller's SqlCommand, so each one resets its parameters and text before use and
' closes its reader before the next helper runs. Other methods void future standing-order
' instances, test whether a line is approved or rejected, total stems by flower type and move
' farm-line request dates.
Imports GalviNor
Imports JalriNo.BusinessEntities
Imports JalriNo.BusinessEntities.DBManagers
Imports GalviNor.Core.DataAccess
Imports System.Data.SqlClient
Imports JalriNo.Common.DataAccess
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Products.BusinessEntities
Imports JalriNo.Hardgoods.BusinessEntities
Imports JalriNo.Flowers.BusinessEntities
Imports JalriNo.Companies.BusinessEntities
Imports JalriNo.General.BusinessEntities
Imports JalriNo.SupplyChain.BusinessEntities
Imports System.Text
Imports JalriNo.General.DataAccess
Imports JalriNo.Flowers.DataAccess
Imports JalriNo.SupplyChain.DataAccess
Imports JalriNo.Companies.DataAccess
Imports JalriNo.Products.DataAccess
Imports JalriNo.Hardgoods.DataAccess

Partial Public Class DBManagerSales
    Inherits DBManagerCommon

    ''' <summary>
    ''' Affects only orders of this standing order whose DueDate is later than the database server's
    ''' current time; earlier instances are kept. It runs on the caller's command, so it joins
    ''' whatever connection and transaction that command carries.
    ''' </summary>
    Public Sub VoidSaleStandingOrdersInstances(ByVal SaleStandingOrder As SaleStandingOrder, ByVal ContextCommand As SqlClient.SqlCommand)
        ' Lines are set to zero boxes rather than deleted, so the orders and their lines stay in
        ' place.
        ContextCommand.CommandText = "UPDATE tblOrderLines SET Boxes = 0 WHERE OrderId IN(SELECT OrderId FROM tblOrders WHERE SaleStandingOrderId = " & SaleStandingOrder.Id.ToString() & " AND DueDate > GETDATE())"
        ContextCommand.ExecuteNonQuery()

        ContextCommand.CommandText = "UPDATE tblOrders SET Released = 0 WHERE SaleStandingOrderId = " & SaleStandingOrder.Id.ToString() & " AND DueDate > GETDATE() "
        ContextCommand.ExecuteNonQuery()

        ' Writes one log row per affected order, using the same filter as the two updates above so
        ' the log covers the orders that were changed.
        ContextCommand.CommandText = "INSERT INTO tblOrdersAndChanges(OrderId, ChangedBy, FieldName, OldValue, NewValue, LogDate) " + " SELECT OrderId, " + FormatSQLString(SaleStandingOrder.CreatedBy) + ",'S.O Cancelled', '-','-', GETDATE() " + " FROM tblOrders WHERE SaleStandingOrderId = " + SaleStandingOrder.Id.ToString() + " AND DueDate > GETDATE() "
        ContextCommand.ExecuteNonQuery()
    End Sub

    ''' <summary>
    ''' A line counts as approved when ApprovedBy holds non-empty text. With no matching row,
    ''' ExecuteScalar returns Nothing, ToString throws NullReferenceException and the catch turns it
    ''' into "". A NULL column comes back as DBNull, whose ToString is also "", so both cases give
    ''' False.
    ''' </summary>
    Public Function SaleOrderLineIsApproved(ByVal SaleOrderId As Integer, _
                                            ByVal SaleOrderLineId As Integer, _
                                            ByVal Command As System.Data.SqlClient.SqlCommand) As Boolean
        Dim res As Boolean = False
        Dim strApprovedBy As String = ""

        Command.CommandText = " SELECT ApprovedBy FROM tblOrderLines WHERE OrderId = " + SaleOrderId.ToString + " AND LineId = " + SaleOrderLineId.ToString

        Try
            strApprovedBy = Command.ExecuteScalar.ToString()
        Catch ex As NullReferenceException
            strApprovedBy = ""
        End Try

        If strApprovedBy = "" Then
            res = False
        Else
            res = True
        End If

        Return res
    End Function

    ''' <summary>
    ''' Applies the same test as SaleOrderLineIsApproved to RejectedBy: a missing row, a NULL or an
    ''' empty value gives False, and any other text gives True.
    ''' </summary>
    Public Function SaleOrderLineIsRejected(ByVal SaleOrderId As Integer, _
                                            ByVal SaleOrderLineId As Integer, _
                                            ByVal Command As System.Data.SqlClient.SqlCommand) As Boolean
        Dim res As Boolean = False
        Dim strRejectedBy As String = ""

        Command.CommandText = " SELECT RejectedBy FROM tblOrderLines WHERE OrderId = " + SaleOrderId.ToString + " AND LineId = " + SaleOrderLineId.ToString

        Try
            strRejectedBy = Command.ExecuteScalar.ToString()
        Catch ex As NullReferenceException
            strRejectedBy = ""
        End Try

        If strRejectedBy = "" Then
            res = False
        Else
            res = True
        End If

        Return res
    End Function

    ''' <summary>
    ''' Takes a comma-separated list of order line ids and returns one component per flower type,
    ''' holding the summed stems of those lines. Only Type and Quantity are filled; Grade, Color and
    ''' Variety stay Nothing.
    ''' </summary>
    Public Function GetFlowersComposition(ByVal LineIds As String) As List(Of Flowers.BusinessEntities.ThinFlowerComponent)
        Dim DBManagerFlowers As DBManagerFlowers = New DBManagerFlowers(Me.connectionString)
        Dim dt As DataTable
        Dim Flowers As List(Of Flowers.BusinessEntities.ThinFlowerComponent) = New List(Of Flowers.BusinessEntities.ThinFlowerComponent)
        ' Each entry is parsed as Integer and written back out, so "12, 15" becomes "12,15". Any
        ' non-numeric or blank entry throws FormatException before a query runs.
        Dim SafeLineIds As String = String.Join(",", LineIds.Split(","c).Select(Function(Id) Integer.Parse(Id.Trim()).ToString()))
        ' ISNULL turns a group whose stems are all NULL into 0, so Convert.ToInt32 below never
        ' receives DBNull.
        Dim Query As String = String.Format("SELECT TypeId, FlowerType, ISNUll(SUM(TotalStems),0) AS Stems FROM dbo.qryOrderLinesSpecificFlowers WHERE OrderLineId IN({0}) GROUP BY TypeId, FlowerType", SafeLineIds)

        dt = GetDataTable(Query)

        For Each row As DataRow In dt.Rows
            Dim FlowerComponent As Flowers.BusinessEntities.ThinFlowerComponent = New Flowers.BusinessEntities.ThinFlowerComponent
            FlowerComponent.Flower = New Flowers.BusinessEntities.ThinFlower
            FlowerComponent.Flower.Grade = Nothing
            FlowerComponent.Flower.Color = Nothing
            FlowerComponent.Flower.Variety = Nothing
            ' Makes one lookup per result row to build the flower type object from its id.
            FlowerComponent.Flower.Type = DBManagerFlowers.GetThinFlowerType(Convert.ToInt32(row("TypeId")))
            FlowerComponent.Quantity = Convert.ToInt32(row("Stems"))
            Flowers.Add(FlowerComponent)
        Next

        Return Flowers
    End Function

    ''' <summary>
    ''' Stores a batch of vendor lines for sale order lines in one transaction. First, every order
    ''' line touched is checked so its vendor boxes don't exceed its ordered boxes. Then each entry
    ''' is filled in from its sale order line and saved as an insert or an update. Any exception
    ''' rolls the whole batch back and is rethrown. The same list is returned.
    ''' </summary>
    Public Function SaveFarmOrderLines(ByVal FarmOrderLines As List(Of ThinFarmOrderLine)) As List(Of ThinFarmOrderLine)
        Dim DBManagerCommon As DBManagerCommon = New DBManagerCommon(Me.connectionString)
        Dim Connection As New SqlConnection(Me.connectionString)
        Dim Command As New SqlCommand
        Dim Transaction As SqlTransaction
        Dim SaleOrderLines As List(Of ThinSaleOrderLine) = New List(Of ThinSaleOrderLine)
        Dim SaleOrderLine As ThinSaleOrderLine

        ' Sale order lines are read before the transaction opens. Ids that return Nothing are left
        ' out here and are reported by the exception in the loop below, once validation passes.
        For Each item As ThinFarmOrderLine In FarmOrderLines
            SaleOrderLine = GetThinSaleOrderLine(item.LineId, Nothing)
            If SaleOrderLine IsNot Nothing Then
                SaleOrderLines.Add(SaleOrderLine)
            End If
        Next

        Connection.Open()
        Transaction = Connection.BeginTransaction
        Command.Connection = Connection
        Command.Transaction = Transaction

        Try

            '*** VALIDATE BOXES TO ASSIGN ***
            Dim ValidateBoxesToAssignResult As Object
            Dim AssignedBoxes As Integer
            ' Each distinct line id in the list is checked against its ordered boxes, inside the
            ' Try, so a failure rolls the transaction back.
            ' Both quick-assignment callers only call this method when the list has at least one
            ' entry.
            For Each ValidateLineId As Integer In FarmOrderLines.Select(Function(x) x.LineId).Distinct()
                ValidateBoxesToAssignResult = ValidateBoxesToAssign(Command, ValidateLineId, AssignedBoxes, FarmOrderLines)

                If ValidateBoxesToAssignResult = False Then
                    ' The message carries the boxes already stored for the line, as returned
                    ' through AssignedBoxes.
                    Throw New Exception("UnavailableBoxesException=" + AssignedBoxes.ToString())
                End If
            Next

            For Each item As ThinFarmOrderLine In FarmOrderLines
                SaleOrderLine = (From item2 In SaleOrderLines
                             Where item2.Id = item.LineId
                             Select item2).FirstOrDefault()

                If SaleOrderLine Is Nothing Then
                    Throw New Exception("Order Line [" + item.LineId.ToString() + "] Could not be obtained.")
                End If

                ' Pack, box code and cost are always copied from the sale order line, replacing
                ' whatever the caller set.
                item.Pack = SaleOrderLine.Pack
                item.BoxCode = SaleOrderLine.BoxCode
                item.Cost = SaleOrderLine.Price

                '***GET THE ID FOR THE SubLine***
                Dim CreatedDate As Date = Nothing
                Dim CreatedById As String = Nothing
                Dim BoxesLastValue As Integer? = Nothing
                ' If tblFarmLines already has a row for the same line and vendor, this entry
                ' becomes an update: its SubLineId, creation date and creator are kept, and its
                ' current Boxes value is passed on as BoxesLastValue. Without such a row the entry
                ' is new and gets a fresh creation date.
                Dim SubLineId As Integer? = GetFarmOrderLineId(item.LineId, item.VendorId, Command, CreatedDate, CreatedById, BoxesLastValue)
                '*****************************************
                If SubLineId.HasValue Then
                    'Update
                    item.SubLineId = SubLineId.Value
                    ' Dates come from the database clock through the transaction's command, so all
                    ' entries use the server's time rather than the application host's.
                    item.DateModified = GetServerDate(Command)
                    item.DateCreated = CreatedDate
                    item.CreatedBy = CreatedById
                    item.BoxesLastValue = BoxesLastValue
                Else
                    item.DateCreated = GetServerDate(Command)
                End If

                item.RequestDate = New Date(item.RequestDate.Year, item.RequestDate.Month, item.RequestDate.Day) 'Request date without time
                item = DBManagerCommon.SaveEntity(item, Transaction)
            Next
            ' Commits only after every entry has passed validation and been saved.
            Transaction.Commit()
        Catch ex As Exception
            Transaction.Rollback()
            Throw ex
        Finally
            Connection.Close()
            Command.Dispose()
            Connection.Dispose()
        End Try

        Return FarmOrderLines
    End Function

    ''' <summary>
    ''' Returns False when the boxes this batch would leave on LineId exceed the line's ordered
    ''' boxes. AssignedBoxes receives the sum already stored in tblFarmLines, not the new total.
    ''' Example: 10 boxes ordered, vendor 5 stored with 4 and vendor 7 with 3. An entry giving
    ''' vendor 5 six boxes totals 6+3=9 and passes; an entry giving new vendor 9 five boxes totals
    ''' 4+3+5=12 and fails.
    ''' </summary>
    Protected Function ValidateBoxesToAssign(ByVal Command As SqlClient.SqlCommand, _
                                             ByVal LineId As Integer, _
                                             ByRef AssignedBoxes As Integer, _
                                             ByVal FarmOrderLines As List(Of JalriNo.BusinessEntities.ThinFarmOrderLine)) As Boolean

        Dim Res As Boolean = True

        '***GET ALREADY EXECUTED VENDOR LINES (DB ONES)
        Command.Parameters.Clear()
        Command.CommandText = "SELECT VendorId, SubLineId, LineId, Boxes  from tblFarmLines where LineId = @LineId"
        Command.Parameters.AddWithValue("@LineId", LineId)
        '*********************************************

        'Table to do the calculations into
        Dim Adapter As New SqlClient.SqlDataAdapter(Command)
        Dim dtVendorLines As New DataTable
        ' The table is filled before GetBoxesByLineId runs, because that call replaces the command
        ' text and parameters.
        Adapter.Fill(dtVendorLines)
        '*****************************
        Dim TotalOrderBoxes As Integer = GetBoxesByLineId(Command, LineId, AssignedBoxes)
        Dim Keys(1) As DataColumn
        ' VendorId is the key, so Rows.Find can match an in-memory entry to the stored row of the
        ' same vendor.
        Keys(0) = dtVendorLines.Columns(0)
        dtVendorLines.PrimaryKey = Keys

        For Each item As ThinFarmOrderLine In FarmOrderLines
            Dim drVendorLine As DataRow
            'Since they can create 2 different VendorLines in memory with different decorations 
            'and we cant differentiate that in DB (at line id level)...lets ommit them
            If item.LineId = LineId Then
                drVendorLine = dtVendorLines.Rows.Find(item.VendorId)
                If drVendorLine IsNot Nothing Then 'Already Exists
                    ' An entry replaces the stored boxes for its vendor instead of adding to them.
                    ' If several entries share a vendor, the last one wins.
                    drVendorLine("Boxes") = item.Boxes
                Else 'New
                    Dim newRow As DataRow = dtVendorLines.NewRow
                    newRow("VendorId") = item.VendorId
                    newRow("Boxes") = item.Boxes
                    dtVendorLines.Rows.Add(newRow)
                End If
            End If
        Next

        '***SUM Vendor Lines Boxes***
        Dim NewAssignedBoxes As Integer = 0
        For Each row As DataRow In dtVendorLines.Rows
            NewAssignedBoxes += row("Boxes")
        Next
        '****************************

        If NewAssignedBoxes > TotalOrderBoxes Then
            Res = False
        End If

        Return Res
    End Function


    ''' <summary>
    ''' Returns the line's ordered boxes and, through AssignedBoxes, the sum already assigned in
    ''' tblFarmLines (0 when there is none). If the order line has no row, the loop never runs, the
    ''' returned total stays 0 and AssignedBoxes keeps its incoming value.
    ''' </summary>
    Protected Function GetBoxesByLineId(ByVal Command As SqlClient.SqlCommand, _
                                    ByVal LineId As Integer, _
                                    ByRef AssignedBoxes As Integer)
        Dim TotalOrderBoxes As Integer

        Command.Parameters.Clear()
        Command.Parameters.AddWithValue("@LineId", LineId)
        Command.CommandType = CommandType.Text
        ' Both values come back in one round trip; the subquery sums the farm lines for the same
        ' line id.
        Command.CommandText = "SELECT Boxes,  ISNULL((SELECT SUM(Boxes) AS SumAll FROM tblFarmLines WHERE (LineId = @LineId)), 0) AS Assigned FROM tblOrderLines WHERE (LineId = @LineId)"

        Using reader As SqlClient.SqlDataReader = Command.ExecuteReader()

            While reader.Read()
                TotalOrderBoxes = reader.GetInt32(0)
                AssignedBoxes = reader.GetInt32(1)
            End While
        End Using

        Return TotalOrderBoxes
    End Function

    ''' <summary>
    ''' Returns the database server's current time. It runs on the caller's command, so it stays on
    ''' that connection and transaction.
    ''' </summary>
    Protected Function GetServerDate(ByVal Command As SqlClient.SqlCommand) As DateTime
        Dim ResDateTime As DateTime
        Command.Parameters.Clear()
        Command.CommandType = CommandType.Text
        Command.CommandText = "SELECT GETDATE()"
        Try
            ResDateTime = Cast(Command.ExecuteScalar(), TypeCode.DateTime, False)
        Catch ex As Exception
            Throw ex
        Finally
            ' Parameters are cleared again so the next helper starts with an empty collection.
            Command.Parameters.Clear()
        End Try
        Return ResDateTime
    End Function


  ''' <summary>
  ''' Looks up the stored farm line for one order line and vendor. If a row exists, its SubLineId is
  ''' returned and DateCreated, CreatedBy and BoxesLastValue are filled from it. Otherwise Nothing
  ''' is returned and the ByRef arguments keep what the caller passed. Only the first row read is
  ''' used.
  ''' </summary>
  Public Function GetFarmOrderLineId(ByVal OrderLineId As Integer, _
                                        ByVal VendorId As Integer, _
                                        ByVal Command As SqlClient.SqlCommand, _
                                        ByRef DateCreated As DateTime, _
                                        ByRef CreatedBy As String, _
                                        ByRef BoxesLastValue As Integer?) As Integer?
        Dim SubLineId As Integer?
        Dim SQLDataReader As SqlClient.SqlDataReader

        ' Clearing matters because this command is shared with the other helpers in one
        ' transaction.
        Command.Parameters.Clear()
        Command.CommandType = CommandType.Text
        Command.CommandText = "SELECT SubLineId, DateCreated, CreatedBy, Boxes FROM tblFarmLines WHERE LineId = @OrderLineId AND VendorId = @VendorId;"

        Dim OrderLineIdParam As New SqlClient.SqlParameter
        OrderLineIdParam.ParameterName = "@OrderLineId"
        OrderLineIdParam.Direction = ParameterDirection.Input
        OrderLineIdParam.Value = OrderLineId
        Command.Parameters.Add(OrderLineIdParam)

        Dim CustomerIdParam As New SqlClient.SqlParameter
        CustomerIdParam.ParameterName = "@VendorId"
        CustomerIdParam.Direction = ParameterDirection.Input
        CustomerIdParam.Value = VendorId
        Command.Parameters.Add(CustomerIdParam)

        Try
            SQLDataReader = Command.ExecuteReader()

            If SQLDataReader.Read Then
                SubLineId = Cast(SQLDataReader("SubLineId"), TypeCode.Int32, False)
                DateCreated = Cast(SQLDataReader("DateCreated"), TypeCode.DateTime, False)
                CreatedBy = SQLDataReader("CreatedBy").ToString()
                ' Boxes is the only column read with the last Cast argument set to True, and it
                ' goes into the nullable BoxesLastValue.
                BoxesLastValue = Cast(SQLDataReader("Boxes"), TypeCode.Int32, True)
            End If

        Catch ex As Exception
            Throw ex
        Finally
            ' The reader is closed here so the next query on the same command and connection
            ' doesn't run into an open reader.
            If SQLDataReader IsNot Nothing AndAlso Not SQLDataReader.IsClosed Then
                SQLDataReader.Close()
            End If
            Command.Parameters.Clear()
        End Try


        Return SubLineId
    End Function

    ''' <summary>
    ''' For each entry, gives the assigned vendor all of the order line's boxes that are not yet
    ''' assigned. Every line built is saved in one SaveFarmOrderLines call, so one failing line
    ''' rolls back the whole batch. The reads here happen outside that transaction, and the box
    ''' check inside SaveFarmOrderLines runs again on the stored data.
    ''' </summary>
    Public Function SaveFarmOrderLinesQuickAssignment(ByVal OrderLineQuickAttributes As List(Of OrderLineQuickAssignmentAttributes)) As List(Of OrderLineQuickAssignmentAttributes)
        Dim FarmOrderLines As New List(Of ThinFarmOrderLine)

        For Each OrderLine As OrderLineQuickAssignmentAttributes In OrderLineQuickAttributes
            ' One batch returns three results: boxes already assigned, boxes ordered, and the
            ' existing vendor lines of this order line.
            Dim CommandText As String = "SELECT ISNULL(SUM(Boxes), 0) AS TotalAssigned FROM tblFarmLines where LineId = @LineId;SELECT Boxes AS TotalBoxes FROM tblOrderLines WHERE LineId = @LineId; SELECT SubLineId, Boxes, VendorId, CreatedBy FROM tblFarmLines WHERE LineId = @LineId;"
            Dim DBManagerCommon As New DBManagerCommon(Me.connectionString)
            Dim Connection As New SqlConnection(Me.connectionString)
            Dim Command As SqlCommand = New SqlCommand(CommandText, Connection)
            Command.Parameters.AddWithValue("@LineId", OrderLine.OrderLineId)
            Dim DS As New DataSet
            Dim Adapter As New SqlDataAdapter(Command)
            Adapter.Fill(DS)
            Dim dtAssignedBoxes As DataTable = DS.Tables(0)
            Dim dtTotalBoxes As DataTable = DS.Tables(1)
            Dim dtVendorLines As DataTable = DS.Tables(2)
            Dim TotalAssignedOrderBoxes As Integer = dtAssignedBoxes.Rows(0).Item(0)
            ' Assumes the order line exists; if the second result is empty, Rows(0) throws.
            Dim TotalBoxes As Integer = dtTotalBoxes.Rows(0).Item(0)
            ' Boxes still free; for example, 10 ordered with 6 assigned leaves 4.
            Dim Var As Object = TotalBoxes - TotalAssignedOrderBoxes

            'Can't assign more Boxes
            If TotalAssignedOrderBoxes >= TotalBoxes Then
                Continue For
            End If

            'Create record
            If dtVendorLines.Rows.Count < 1 Then
                Dim NewFarmOrderLine As New ThinFarmOrderLine
                ' With no vendor lines yet, the vendor takes all ordered boxes, which equals the
                ' free boxes because nothing is assigned.
                NewFarmOrderLine.Boxes = TotalBoxes
                ' SaveFarmOrderLines later replaces this DateCreated with the server time, or with
                ' the stored creation date for an existing row.
                Dim CreatedDate As DateTime = DateTime.Now
                NewFarmOrderLine.DateCreated = CreatedDate
                NewFarmOrderLine.SubLineId = -1
                NewFarmOrderLine.RequestDate = New Date(OrderLine.AssignmentDate.Year, OrderLine.AssignmentDate.Month, OrderLine.AssignmentDate.Day)
                NewFarmOrderLine.DateExported = CreatedDate
                NewFarmOrderLine.DateAssigned = CreatedDate
                NewFarmOrderLine.DatePreBooked = CreatedDate
                NewFarmOrderLine.VendorId = OrderLine.AssignedVendorId
                NewFarmOrderLine.LineId = OrderLine.OrderLineId
                NewFarmOrderLine.CreatedBy = OrderLine.CreatedBy
                FarmOrderLines.Add(NewFarmOrderLine)
            Else
                'Update record
                Dim DRVendor As DataRow = Nothing
                'Check if the Vendor line already exists in tblFarmLines
                For Each DR As DataRow In dtVendorLines.Rows
                    If CInt(DR.Item("VendorId")) = OrderLine.AssignedVendorId Then
                        DRVendor = DR
                        Exit For
                    End If
                Next

                Dim NewFarmOrderLine As New ThinFarmOrderLine
                Dim CreatedDate As DateTime = DateTime.Now
                NewFarmOrderLine.DateCreated = CreatedDate
                NewFarmOrderLine.RequestDate = New Date(OrderLine.AssignmentDate.Year, OrderLine.AssignmentDate.Month, OrderLine.AssignmentDate.Day)
                NewFarmOrderLine.DateExported = CreatedDate
                NewFarmOrderLine.DateAssigned = CreatedDate
                NewFarmOrderLine.DatePreBooked = CreatedDate
                NewFarmOrderLine.LineId = OrderLine.OrderLineId
                NewFarmOrderLine.VendorId = OrderLine.AssignedVendorId

                If Not DRVendor Is Nothing Then
                    Dim SubLineId As Integer = DRVendor("SubLineId")
                    NewFarmOrderLine.CreatedBy = DRVendor("CreatedBy").ToString()
                    NewFarmOrderLine.ModifiedBy = OrderLine.CreatedBy
                    NewFarmOrderLine.SubLineId = SubLineId
                    ' An existing vendor keeps its boxes and gains the free ones, so 6 stored plus
                    ' 4 free gives 10. A vendor without a line gets only the 4 free boxes, as a
                    ' new line.
                    NewFarmOrderLine.Boxes = CInt(DRVendor("Boxes")) + Var
                Else

                    NewFarmOrderLine.CreatedBy = OrderLine.CreatedBy
                    NewFarmOrderLine.SubLineId = -1
                    NewFarmOrderLine.Boxes = Var
                End If


                FarmOrderLines.Add(NewFarmOrderLine)
            End If

        Next

        If FarmOrderLines.Count > 0 Then
            SaveFarmOrderLines(FarmOrderLines)
        End If

        Return OrderLineQuickAttributes
    End Function

    ''' <summary>
    ''' Sets the boxes of stored vendor lines to 0 for each order line and saves them through
    ''' SaveFarmOrderLines as updates. An AssignedVendorId of -1 cancels every line that has boxes.
    ''' Any other id cancels only that vendor's first line, and a vendor with no line above 0 boxes
    ''' produces nothing.
    ''' </summary>
    Public Function SaveFarmOrderLinesQuickUnAssignment(ByVal OrderLineQuickAttributes As List(Of OrderLineQuickAssignmentAttributes)) As List(Of OrderLineQuickAssignmentAttributes)
        Dim FarmOrderLines As New List(Of ThinFarmOrderLine)

        For Each OrderLine As OrderLineQuickAssignmentAttributes In OrderLineQuickAttributes
            ' Only lines that still hold boxes are read, so lines already at zero are not written
            ' again.
            Dim CommandText As String = "SELECT SubLineId, Boxes, VendorId, CreatedBy, RequestDate FROM tblFarmLines WHERE LineId = @LineId AND Boxes > 0;"
            Dim DBManagerCommon As New DBManagerCommon(Me.connectionString)
            Dim Connection As New SqlConnection(Me.connectionString)
            Dim Command As SqlCommand = New SqlCommand(CommandText, Connection)
            Command.Parameters.AddWithValue("@LineId", OrderLine.OrderLineId)
            Dim DS As New DataSet
            Dim Adapter As New SqlDataAdapter(Command)
            Adapter.Fill(DS)
            Dim dtVendorLines As DataTable = DS.Tables(0)
            Dim VendorLine As DataRow = Nothing
            Dim VendorLinesToCancel As New List(Of DataRow)

            'Select only the line with the assigned vendor to cancel
            For Each DR As DataRow In dtVendorLines.Rows
                If OrderLine.AssignedVendorId = -1 Then
                    VendorLinesToCancel.Add(DR)
                Else
                    If CInt(DR.Item("VendorId")) = OrderLine.AssignedVendorId Then
                        VendorLine = DR
                        Exit For
                    End If
                End If
            Next

            Dim CreatedDate As DateTime = DateTime.Now

            If Not VendorLine Is Nothing Then
                Dim NewFarmOrderLine As New ThinFarmOrderLine
                NewFarmOrderLine.DateCreated = CreatedDate
                NewFarmOrderLine.RequestDate = New Date(OrderLine.AssignmentDate.Year, OrderLine.AssignmentDate.Month, OrderLine.AssignmentDate.Day)
                NewFarmOrderLine.LineId = OrderLine.OrderLineId
                NewFarmOrderLine.VendorId = OrderLine.AssignedVendorId
                Dim SubLineId As Integer = VendorLine("SubLineId")
                NewFarmOrderLine.CreatedBy = VendorLine("CreatedBy").ToString()
                ' The stored request date replaces the assignment date set just above, so
                ' unassigning doesn't move the date.
                NewFarmOrderLine.RequestDate = VendorLine("RequestDate").ToString()
                NewFarmOrderLine.ModifiedBy = OrderLine.CreatedBy
                NewFarmOrderLine.SubLineId = SubLineId
                NewFarmOrderLine.Boxes = 0
                FarmOrderLines.Add(NewFarmOrderLine)
            End If

            For Each DR As DataRow In VendorLinesToCancel
                Dim NewFarmOrderLine As New ThinFarmOrderLine
                NewFarmOrderLine.DateCreated = CreatedDate
                NewFarmOrderLine.RequestDate = New Date(OrderLine.AssignmentDate.Year, OrderLine.AssignmentDate.Month, OrderLine.AssignmentDate.Day)
                NewFarmOrderLine.LineId = OrderLine.OrderLineId
                NewFarmOrderLine.VendorId = DR("VendorId")
                Dim SubLineId As Integer = DR("SubLineId")
                NewFarmOrderLine.CreatedBy = DR("CreatedBy").ToString()
                NewFarmOrderLine.RequestDate = DR("RequestDate").ToString()
                NewFarmOrderLine.ModifiedBy = OrderLine.CreatedBy
                NewFarmOrderLine.SubLineId = SubLineId
                ' Setting boxes to zero can only lower the total, so the check in
                ' SaveFarmOrderLines passes unless the stored lines already exceed the order.
                NewFarmOrderLine.Boxes = 0
                FarmOrderLines.Add(NewFarmOrderLine)
            Next
        Next

        If FarmOrderLines.Count > 0 Then
            SaveFarmOrderLines(FarmOrderLines)
        End If

        Return OrderLineQuickAttributes
    End Function

    ''' <summary>
    ''' Sends one batch with one UPDATE statement per entry, setting a new request date and a shared
    ''' modification stamp. Each WHERE matches SubLineId against the entry's OrderLineId. No
    ''' transaction is opened here.
    ''' </summary>
    Public Function ChangeFarmOrderLinesDates(ByVal OrderLineChangeDateAttrs As List(Of OrderLineChangeDateAttribute)) As List(Of OrderLineChangeDateAttribute)
        Dim Command As SqlCommand = New SqlCommand
        Command.Connection = New SqlConnection(Me.ConnString)
        Dim StringBuilder As New StringBuilder
        Dim Index As Integer = 0

        Command.Connection.Open()
        Try
            Dim ServerDateTime As DateTime = GetServerDate(Command)

            For Each OrderLineChangeAttr As OrderLineChangeDateAttribute In OrderLineChangeDateAttrs
                ' The index suffix gives each statement its own parameter names, such as
                ' @RequestDate0 and @RequestDate1 for the first two entries.
                Dim DynamicIndex As String = Index.ToString
                StringBuilder.Append("UPDATE tblFarmLines SET RequestDate = @RequestDate" + DynamicIndex + ", DateModified = @DateModified" + DynamicIndex + ", ModifiedBy = @ModifiedBy" + DynamicIndex + " WHERE SubLineId = @SubLineId" + DynamicIndex + "; ")
                ' Only the calendar day of the new date is stored.
                Command.Parameters.AddWithValue("@RequestDate" + DynamicIndex, New Date(OrderLineChangeAttr.NewRequestDate.Year, OrderLineChangeAttr.NewRequestDate.Month, OrderLineChangeAttr.NewRequestDate.Day))
                ' Every statement gets the same server time, read once before the loop.
                Command.Parameters.AddWithValue("@DateModified" + DynamicIndex, ServerDateTime)
                Command.Parameters.AddWithValue("@ModifiedBy" + DynamicIndex, OrderLineChangeAttr.ModifiedBy)
                Command.Parameters.AddWithValue("@SubLineId" + DynamicIndex, OrderLineChangeAttr.OrderLineId)
                Index += 1
            Next

            Command.CommandText = StringBuilder.ToString()

            Command.ExecuteNonQuery()
        Catch ex As Exception
            Throw ex
        Finally
            Command.Connection.Close()
        End Try

        Return OrderLineChangeDateAttrs
    End Function

End Class
