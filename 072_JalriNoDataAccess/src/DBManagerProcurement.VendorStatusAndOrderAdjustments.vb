' Supplies the procurement data manager's purchase-order write operations: changing vendor status,
' setting invoice numbers, repricing lines, marking orders as requested from the vendor, and
' computing per-line adjustments. Most public write methods open their own connection and run
' every statement in one transaction, committing only after the whole loop succeeds.
' GetVendorStatus, GetFarmSubLineIds and the two Fill methods instead reuse a command the caller
' has already bound to a connection and transaction. The Fill methods rebuild each line's
' adjustment list from the order's adjustments, choose a calculator by provider type name, and
' then pass the order to a save routine on that same command.
Imports JalriNo.Common.DataAccess
Imports JalriNo.BusinessEntities
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Flowers.BusinessEntities
Imports JalriNo.Products.BusinessEntities
Imports JalriNo.Companies.BusinessEntities
Imports JalriNo.Companies.DataAccess
Imports JalriNo.Flowers.DataAccess
Imports JalriNo.General.BusinessEntities
Imports JalriNo.Enums
Imports JalriNo.SupplyChain.BusinessEntities
Imports JalriNo.SupplyChain.DataAccess
Imports JalriNo.Infra.ServiceBus
Imports JalriNo.General.DataAccess
Imports JalriNo.Hardgoods.DataAccess

Partial Public Class DBManagerProcurement
Inherits DBManagerCommon

#Region "Change Order Vendor Status"
  ''' <summary>
  ''' Sets one vendor status on every order row matching each POId, inside a single transaction, so
  ''' either all listed orders change or none do.
  ''' </summary>
  Public Sub ChangeOrderVendorStatus(ByVal POIds As List(Of Integer), ByVal VendorStatusId As Integer)
    Dim Connection As New SqlClient.SqlConnection(ConnString)
    Dim Command As New SqlClient.SqlCommand
    Dim objTrans As SqlClient.SqlTransaction
    Dim wherePO As String
    Dim id As Integer

    Try
      Connection.Open()
      ' If Open throws, objTrans stays Nothing, so the Catch skips Rollback and only rethrows.
      objTrans = Connection.BeginTransaction()
      Command.Connection = Connection
      Command.CommandType = CommandType.Text
      Command.Transaction = objTrans


      ' The WHERE filters on POId, so one id can update several tblFlowerOrders rows. An empty
      ' list commits without running any statement.
      For Each id In POIds
        wherePO = " UPDATE tblFlowerOrders SET VendorStatusId = " + FormatSQLString(VendorStatusId)
        wherePO += " WHERE POId = " + id.ToString()
        Command.CommandText = wherePO
        Command.ExecuteNonQuery()
      Next

      objTrans.Commit()
    Catch ex As Exception
      If objTrans IsNot Nothing Then objTrans.Rollback()
      Throw ex
    Finally
      Connection.Close()
      Connection.Dispose()
      Command.Dispose()
      If objTrans IsNot Nothing Then objTrans.Dispose()
    End Try
  End Sub

  ''' <summary>
  ''' For each order id, this reads the old status, writes the new status id, and on rejection
  ''' zeroes the order's product lines and flags their farm sub lines. It writes a history row
  ''' whenever the status text changes. Everything runs in one transaction.
  ''' </summary>
  Public Sub ChangeProductOrderVendorStatus(ByVal OrderIds As List(Of Integer), ByVal VendorStatusId As Integer, UserName As String)
    Dim Connection As New SqlClient.SqlConnection(ConnString)
    Dim Command As New SqlClient.SqlCommand
    Dim objTrans As SqlClient.SqlTransaction
    Dim wherePO As String
    Dim id As Integer

    Try
      Connection.Open()
      objTrans = Connection.BeginTransaction()
      Command.Connection = Connection
      Command.CommandType = CommandType.Text
      Command.Transaction = objTrans

      For Each id In OrderIds
        Dim ProductPOLines As DataTable
        Dim OldValue = ""
        Dim newValue = ""
        Dim FieldName = "Change Status"

        ' Maps the status id to the display text saved in the change log. An id outside these four
        ' cases leaves newValue as "".
        If VendorStatusId = ApprovalStatus.Requested Then
          newValue = "Requested"
        ElseIf VendorStatusId = ApprovalStatus.Approved Then
          newValue = "Fully Approved"
        ElseIf VendorStatusId = ApprovalStatus.PartiallyApproved Then
          newValue = "Partially Approved"
        ElseIf VendorStatusId = ApprovalStatus.Rejected Then
          newValue = "Rejected"
        End If

        ' This runs before the UPDATE below, so OldValue is the stored VendorStatus text before
        ' this change. GetVendorStatus returns "" if the read fails.
        OldValue = GetVendorStatus(id, Command)

        wherePO = " UPDATE tblFlowerOrders SET VendorStatusId = " + FormatSQLString(VendorStatusId)
        wherePO += " WHERE FlowerOrderId = " + id.ToString()
        Command.CommandText = wherePO
        Command.ExecuteNonQuery()

        ' A rejection also releases stock: every product line of the order gets Boxes = 0. Each
        ' farm sub line those lines point to is marked rejected with BoxesInPo = 0.
        If VendorStatusId = ApprovalStatus.Rejected Then
          ' The read uses the same command, so it sees this transaction's uncommitted changes.
          ProductPOLines = GetProductOrderLinesDataTable(id, Command)
          Dim SubLineIds As String

          For Each OrderLineRow As DataRow In ProductPOLines.Rows
            wherePO = " UPDATE tblProductOrderLines SET Boxes = 0"
            wherePO += " WHERE POLineId = " + OrderLineRow("POLineId").ToString()
            Command.CommandText = wherePO
            Command.ExecuteNonQuery()

            ' Lines without a farm sub line are still zeroed but add nothing to the IN list.
            If OrderLineRow("FarmSubLineId") IsNot DBNull.Value Then
              SubLineIds += OrderLineRow("FarmSubLineId").ToString() + ","
            End If
          Next

          ' VB compares a Nothing string as equal to "", so the farm line update runs only when at
          ' least one id was appended. The trailing comma is trimmed first, for example "12,15,"
          ' becomes "12,15".
          If SubLineIds <> "" Then
            SubLineIds = SubLineIds.TrimEnd(","c)
            wherePO = " UPDATE tblFarmLines SET IsRejected = 1, BoxesInPo = 0 "
            wherePO += " WHERE SubLineId IN (" + SubLineIds + ")"
            Command.CommandText = wherePO
            Command.ExecuteNonQuery()
          End If
        End If

        ' Compares status text, not ids. A repeated status whose stored text equals the mapped
        ' text writes no log row.
        If OldValue <> newValue Then
          wherePO = "INSERT INTO tblFlowerOrdersAndChanges (FlowerOrderId, ChangedBy, "
          wherePO += "FieldName, OldValue, NewValue,  LogDate) VALUES ("
          wherePO += FormatSQLString(id) + ","
          wherePO += "@ChangedBy,"
          wherePO += "'Change Status',"
          wherePO += "@OldValue,"
          wherePO += "@NewValue,"
          wherePO += "GETDATE()"
          wherePO += ")"
          ' The shared command may still hold parameters from earlier statements, so they are
          ' cleared before and after the insert. A null UserName is stored as DBNull.
          Command.Parameters.Clear()
          Command.Parameters.AddWithValue("@ChangedBy", If(CObj(UserName), DBNull.Value))
          Command.Parameters.AddWithValue("@OldValue", If(OldValue, ""))
          Command.Parameters.AddWithValue("@NewValue", If(newValue, ""))
          Command.CommandText = wherePO
          Command.ExecuteNonQuery()
          Command.Parameters.Clear()
        End If
      Next

      objTrans.Commit()
    Catch ex As Exception
      If objTrans IsNot Nothing Then objTrans.Rollback()
      Throw ex
    Finally
      Connection.Close()
      Connection.Dispose()
      Command.Dispose()
      If objTrans IsNot Nothing Then objTrans.Dispose()
    End Try
  End Sub

#End Region

#Region "Tracking Code"

  ''' <summary>
  ''' Writes InvoiceNumber(i) to order OrderIds(i) in one transaction. The two lists are matched by
  ''' index, so InvoiceNumber needs at least as many entries as OrderIds. A shorter list throws
  ''' inside the loop, which rolls back and rethrows.
  ''' </summary>
  Public Function UpdateInvoiceNumbers(ByVal OrderIds As List(Of Integer), InvoiceNumber As List(Of String)) As Boolean
    Dim Connection As New SqlClient.SqlConnection(ConnString)
    Dim Command As New SqlClient.SqlCommand
    Dim Update As String
    Dim objTrans As SqlClient.SqlTransaction

    Update = ""

    Try
      Connection.Open()
      objTrans = Connection.BeginTransaction()
      Command.Connection = Connection
      Command.CommandType = CommandType.Text
      Command.Transaction = objTrans

      For i = 0 To OrderIds.Count - 1
        Update = " UPDATE tblFlowerOrders SET InvoiceNumber = @InvoiceNumber"
        Update += " WHERE FlowerOrderId = " + OrderIds(i).ToString()

        Command.Parameters.Clear()
        ' A Nothing invoice number is stored as SQL NULL rather than as an empty string.
        Command.Parameters.AddWithValue("@InvoiceNumber", If(CObj(InvoiceNumber(i)), DBNull.Value))
        Command.CommandText = Update
        Command.ExecuteNonQuery()
      Next

      objTrans.Commit()
    Catch ex As Exception
      If objTrans IsNot Nothing Then objTrans.Rollback()
      Throw ex
    Finally
      Connection.Close()
      Connection.Dispose()
      Command.Dispose()
      If objTrans IsNot Nothing Then objTrans.Dispose()
    End Try

    ' Reached only when the commit succeeded, because every failure is rethrown. The method
    ' therefore returns True or throws.
    Return True

  End Function

#End Region

#Region "Fill Order Adjustments"

  ''' <summary>
  ''' Reads the order's VendorStatus text using the caller's command and transaction. ExecuteScalar
  ''' returns Nothing when no row matches, and ToString on that throws; the Catch turns this and any
  ''' other error into "". A NULL column becomes "" through DBNull.ToString.
  ''' </summary>
  Public Function GetVendorStatus(ByVal FlowerOrderId As Integer, ByRef Command As System.Data.SqlClient.SqlCommand) As String
    Dim SQL As String

    SQL = ""
    Dim Result As String = ""

    Try
      SQL = " SELECT VendorStatus FROM tblFlowerOrders WHERE FlowerOrderId = " & FlowerOrderId.ToString()
      Command.CommandText = SQL
      Result = Command.ExecuteScalar().ToString().Trim()
    Catch Ex As Exception
      Result = ""
    End Try

    Return Result
  End Function

  ''' <summary>
  ''' Collects FarmSubLineId from every product line of the order, using the caller's command. The
  ''' function name serves as the result variable and starts as an empty list, so an order without
  ''' lines returns an empty list.
  ''' </summary>
  Public Function GetFarmSubLineIds(ByVal FlowerOrderId As Integer, ByRef Command As System.Data.SqlClient.SqlCommand) As List(Of Integer)
    GetFarmSubLineIds = New List(Of Integer)
    Dim SQL As String
    SQL = ""
    Dim ProductConfgurations As DataTable

    Try

      SQL = "SELECT * FROM tblProductOrderLines WHERE FlowerOrderId = " + FlowerOrderId.ToString()
      ProductConfgurations = GetDataTable(SQL, Command)
      For Each Row As DataRow In ProductConfgurations.Rows
        ' CInt throws on a DBNull FarmSubLineId, and the Catch rethrows it, so a line with no farm
        ' sub line fails the whole call.
        GetFarmSubLineIds.Add(CInt(Row("FarmSubLineId")))
      Next

    Catch ex As Exception
      Throw ex
    End Try

  End Function

  ''' <summary>
  ''' All five arrays are read by the index of POIds, so each must hold at least POIds.Length
  ''' entries. Index i describes one line: its order, line id, new and old cost, and product name.
  ''' Each line gets a cost update plus a 'CostPerUnit' history row, all in one transaction.
  ''' </summary>
  Public Sub ChangeOrderLinesPrices(ByVal POIds As String(), ByVal POLinesIds As String(), ByVal NewValues As String(), ByVal OldValues As String(), FlowerNames As String(), ByVal ChangedBy As String)
    Dim Connection As New SqlClient.SqlConnection(ConnString)
    Dim Command As New SqlClient.SqlCommand
    Dim objTrans As SqlClient.SqlTransaction
    Dim Update As String
    Update = ""

    Try
      Connection.Open()
      objTrans = Connection.BeginTransaction()
      Command.Connection = Connection
      Command.CommandType = CommandType.Text
      Command.Transaction = objTrans

      For i = 0 To POIds.Length - 1
        Update = " UPDATE tblFlowerOrderLines SET CostPerUnit=@CostPerUnit WHERE POLineId=@POLineId"
        Command.Parameters.Clear()
        ' The values are passed as strings, so SQL Server converts them to the column types. A
        ' value it cannot convert fails the statement and rolls back every earlier line.
        Command.Parameters.AddWithValue("@CostPerUnit", NewValues(i))
        Command.Parameters.AddWithValue("@POLineId", POLinesIds(i))
        Command.CommandText = Update
        Command.ExecuteNonQuery()

        Update = "INSERT INTO tblFlowerOrdersAndChanges (FlowerOrderId, ChangedBy, "
        Update += "FieldName, OldValue, NewValue, Product, LogDate) VALUES ("
        Update += "@FlowerOrderId,"
        Update += "@ChangedBy,"
        Update += "'CostPerUnit',"
        Update += "@OldValue,"
        Update += "@NewValue,"
        Update += "@Product,"
        Update += "GETDATE()"
        Update += ")"

        Command.Parameters.Clear()
        Command.Parameters.AddWithValue("@FlowerOrderId", If(CObj(POIds(i)), DBNull.Value))
        Command.Parameters.AddWithValue("@ChangedBy", If(CObj(ChangedBy), DBNull.Value))
        Command.Parameters.AddWithValue("@Product", If(CObj(FlowerNames(i)), DBNull.Value))
        ' A Nothing old or new value is logged as "", while a Nothing order id, user or product
        ' name is logged as NULL.
        Command.Parameters.AddWithValue("@OldValue", If(OldValues(i), ""))
        Command.Parameters.AddWithValue("@NewValue", If(NewValues(i), ""))
        Command.CommandText = Update
        Command.ExecuteNonQuery()

      Next

      objTrans.Commit()
    Catch ex As Exception
      If objTrans IsNot Nothing Then objTrans.Rollback()
      Throw ex
    Finally
      Connection.Close()
      Connection.Dispose()
      Command.Dispose()
      If objTrans IsNot Nothing Then objTrans.Dispose()
    End Try
  End Sub

  ''' <summary>
  ''' Stamps the order with the current server time as requested from the vendor and records each
  ''' line's current Boxes as BoxesRequested. Unlike the other writers, this one reports failure as
  ''' False after rolling back instead of throwing.
  ''' </summary>
  Public Function UpdateRequestedToVendor(ProductPurchaseOrder As ProductPurchaseOrder) As Boolean
    Dim Connection As New SqlClient.SqlConnection(ConnString)
    Dim Command As New SqlClient.SqlCommand
    Dim Update As String
    Dim objTrans As SqlClient.SqlTransaction
    Update = ""

    Try
      Connection.Open()
      objTrans = Connection.BeginTransaction()
      Command.Connection = Connection
      Command.CommandType = CommandType.Text
      Command.Transaction = objTrans


      Update = " UPDATE tblFlowerOrders SET RequestedToVendor = GETDATE()"
      Update += " WHERE FlowerOrderId = " + ProductPurchaseOrder.Id.ToString()

      Command.CommandText = Update
      Command.ExecuteNonQuery()

      For Each POLine In ProductPurchaseOrder.Lines
        Update = " UPDATE tblProductOrderLines SET BoxesRequested = " + POLine.Boxes.ToString()
        ' The BoxesRequested = 0 condition keeps the first requested quantity. For example, a line
        ' requested at 5 boxes and later edited to 8 keeps 5 when this runs again.
        Update += " WHERE POLineId = " + POLine.Id.ToString() + " AND BoxesRequested = 0"

        Command.CommandText = Update
        Command.ExecuteNonQuery()
      Next

      objTrans.Commit()
      Return True
    Catch ex As Exception
      If objTrans IsNot Nothing Then objTrans.Rollback()
      Return False
    Finally
      Connection.Close()
      Connection.Dispose()
      Command.Dispose()
      If objTrans IsNot Nothing Then objTrans.Dispose()
    End Try
  End Function

#End Region

#Region "Fill Order Adjustments"

  ''' <summary>
  ''' Sums BoxesRequested over the order's rows in qryProductOrderLines. When no row matches, SUM
  ''' returns NULL, CInt of DBNull throws, and the Catch yields 0, as it does for any query error.
  ''' </summary>
  Public Function GetBoxesRequestedInPO(FlowerOrderId As Integer) As Integer
    Dim Connection As New SqlClient.SqlConnection(ConnString)
    Dim Command As New SqlClient.SqlCommand
    Dim SQL As String
    Dim Result As Integer
    ' Open is outside the Try, so a connection failure reaches the caller instead of returning 0.
    Connection.Open()

    Try
      Command.Connection = Connection
      Command.CommandType = CommandType.Text
      SQL = " SELECT SUM(BoxesRequested) FROM qryProductOrderLines"
      SQL += " WHERE FlowerOrderId  = " + FlowerOrderId.ToString()

      Command.CommandText = SQL
      Result = CInt(Command.ExecuteScalar)
    Catch ex As Exception
      Result = 0
    Finally
      Connection.Close()
      Command.Dispose()
      Connection.Dispose()
    End Try

    Return Result
  End Function

  ''' <summary>
  ''' Rebuilds every line's adjustment list for each order-level adjustment, recomputes the line
  ''' amount, and applies the calculator chosen for that adjustment's application mode. It then
  ''' saves the result through the caller's command, so the whole pass can belong to the caller's
  ''' transaction.
  ''' </summary>
  Public Sub FillProductOrderLinesAdjustments(ByVal ProductPurchaseOrder As ProductPurchaseOrder, ByRef Command As System.Data.SqlClient.SqlCommand)
    Dim dbCommon As New DBManagerCommon(ConnString)
    Dim dbGeneral As New DBManagerGeneral(ConnString)

    ' The lists are cleared first, so calling this again for the same order does not duplicate
    ' adjustments.
    For Each POLine As PurchaseOrderLine In ProductPurchaseOrder.Lines
      POLine.OrderLineAdjustments.Clear()
    Next

    Dim Lines As List(Of IOrderLine) = New List(Of IOrderLine)
    Dim TotalAmount As Decimal
    Dim OrderLineAdjustments As List(Of PurchaseOrderLineAdjustment) = New List(Of PurchaseOrderLineAdjustment)
    Dim NetValueCalculate As IAdjustmentCalculator = New BaseAdjustmentCalculator
    Dim NetCalculate As IAdjustmentCalculator = New INetValueCalculate
    Dim PercentCalculate As IAdjustmentCalculator = New IPercentageCalculate
    Dim PerOrderCalculate As IAdjustmentCalculator = New IPerOrderCalculate
    Dim TotalPurchaseOrderAmount As Decimal
    Dim ApplicationModeName As String
    Dim iStartAdjust As Integer
    Dim iFinshAdjust As Integer
    Dim adjusstTypeProvider As AdjustmentModeProviderType = New AdjustmentModeProviderType

    For Each adjustment In ProductPurchaseOrder.Adjustments

      ApplicationModeName = GetApplicationModeName(adjustment.AdjustmentType.ApplicationMode)
      ' The provider type name is looked up once per adjustment, not per line, and it decides the
      ' calculator branch below.
      adjusstTypeProvider = dbCommon.GetAdjustmentModeProviderType(ApplicationModeName, Command)

      For Each POLine As PurchaseOrderLine In ProductPurchaseOrder.Lines

        Dim OrderLineAdjustment As OrderLineAdjustment = New OrderLineAdjustment
        ' Each new line adjustment starts with Id -1 and is then linked to its line and to the
        ' order-level adjustment.
        OrderLineAdjustment.Id = -1
        OrderLineAdjustment.LineId = POLine.Id
        OrderLineAdjustment.AdjustmentId = adjustment.Id

        ' Amount is recomputed on every adjustment pass. For Boxes 2, Pack 10, CostPerUnit 0.5 and
        ' Stems 25, the Stems branch gives 2*10*0.5 = 10, and the other branch gives 2*10*25*0.5 =
        ' 250.
        If POLine.CostUnit = EnumPackUnits.Stems Then
          POLine.Amount = CDec(POLine.Boxes * POLine.Pack * POLine.CostPerUnit)
        Else
          POLine.Amount = CDec(POLine.Boxes * POLine.Pack * POLine.Stems * POLine.CostPerUnit)
        End If

        ' The line adjustment is added even when no branch below matches the provider name, so
        ' unmatched modes still produce an entry with no calculation applied.
        POLine.OrderLineAdjustments.Add(OrderLineAdjustment)
        Dim oAdjustmentType As New AdjustmentType

        ' The provider names are matched as exact strings, so any difference in spelling or
        ' spacing falls through every branch.
        If adjusstTypeProvider.ApplicationModeProviderType = "JalriNo.Common.BaseAdjustmentCalculator, JalriNo.Common.BusinessEntities" Then
          oAdjustmentType.ApplicationModeName = ApplicationModeName
          oAdjustmentType.Value = adjustment.Value
          ' The base calculator gets a TotalAmount of 0, while the three branches below pass the
          ' order total.
          oAdjustmentType.TotalAmount = 0
          POLine = NetValueCalculate.Calculate(POLine, oAdjustmentType)
        ElseIf adjusstTypeProvider.ApplicationModeProviderType = "JalriNo.Common.INetValueCalculate, JalriNo.Common.BusinessEntities" Then
          oAdjustmentType.ApplicationModeName = ApplicationModeName
          oAdjustmentType.Value = adjustment.Value
          ' The order total is fetched again for every line through the caller's command, so it
          ' reflects that transaction's current state.
          TotalPurchaseOrderAmount = GetTotalPurchaseOrderAmount(ProductPurchaseOrder.Id, Command)
          oAdjustmentType.TotalAmount = TotalPurchaseOrderAmount
          POLine = NetCalculate.Calculate(POLine, oAdjustmentType)
        ElseIf adjusstTypeProvider.ApplicationModeProviderType = "JalriNo.Common.IPercentageCalculate, JalriNo.Common.BusinessEntities" Then
          oAdjustmentType.ApplicationModeName = ApplicationModeName
          oAdjustmentType.Value = adjustment.Value
          TotalPurchaseOrderAmount = GetTotalPurchaseOrderAmount(ProductPurchaseOrder.Id, Command)
          oAdjustmentType.TotalAmount = TotalPurchaseOrderAmount
          POLine = PercentCalculate.Calculate(POLine, oAdjustmentType)
        ElseIf adjusstTypeProvider.ApplicationModeProviderType = "JalriNo.Common.IPerOrderCalculate, JalriNo.Common.BusinessEntities" Then
          oAdjustmentType.ApplicationModeName = ApplicationModeName
          oAdjustmentType.Value = adjustment.Value
          TotalPurchaseOrderAmount = GetTotalPurchaseOrderAmount(ProductPurchaseOrder.Id, Command)
          oAdjustmentType.TotalAmount = TotalPurchaseOrderAmount
          POLine = PerOrderCalculate.Calculate(POLine, oAdjustmentType)
        End If
      Next
    Next

    ' Saving happens once, after all adjustments and lines have been processed.
    SaveProductOrderLineAdjustments(ProductPurchaseOrder, Command)

  End Sub

  ''' <summary>
  ''' Does the same adjustment pass for flower orders, but takes the order total from
  ''' GetTotalFlowerOrderAmount. It returns the order object produced by
  ''' SaveFlowerOrderLineAdjustments rather than the one passed in.
  ''' </summary>
  Public Function FillFlowerOrderLinesAdjustments(ByVal FlowerPurchaseOrder As FlowerPurchaseOrder, ByRef Command As System.Data.SqlClient.SqlCommand) As FlowerPurchaseOrder
    Dim dbCommon As New DBManagerCommon(ConnString)
    Dim dbGeneral As New DBManagerGeneral(ConnString)

    ' The lists are cleared first, so re-running for the same order does not duplicate
    ' adjustments.
    For Each dr As FlowerPurchaseOrderLine In FlowerPurchaseOrder.Lines
      dr.OrderLineAdjustments.Clear()
    Next

    Dim Lines As List(Of IOrderLine) = New List(Of IOrderLine)
    Dim TotalAmount As Decimal
    Dim OrderLineAdjustments As List(Of PurchaseOrderLineAdjustment) = New List(Of PurchaseOrderLineAdjustment)
    Dim NetValueCalculate As IAdjustmentCalculator = New BaseAdjustmentCalculator
    Dim NetCalculate As IAdjustmentCalculator = New INetValueCalculate
    Dim PercentCalculate As IAdjustmentCalculator = New IPercentageCalculate
    Dim PerOrderCalculate As IAdjustmentCalculator = New IPerOrderCalculate
    Dim TotalPurchaseOrderAmount As Decimal
    Dim ApplicationModeName As String
    Dim iStartAdjust As Integer
    Dim iFinshAdjust As Integer
    Dim adjusstTypeProvider As AdjustmentModeProviderType = New AdjustmentModeProviderType

    For Each adjustment In FlowerPurchaseOrder.Adjustments

      ApplicationModeName = GetApplicationModeName(adjustment.AdjustmentType.ApplicationMode)
      adjusstTypeProvider = dbCommon.GetAdjustmentModeProviderType(ApplicationModeName, Command)

      For Each POLine As FlowerPurchaseOrderLine In FlowerPurchaseOrder.Lines

        Dim OrderLineAdjustment As OrderLineAdjustment = New OrderLineAdjustment
        OrderLineAdjustment.Id = -1
        OrderLineAdjustment.LineId = POLine.Id
        OrderLineAdjustment.AdjustmentId = adjustment.Id

        ' Uses the same amount formulas as the product version. For example, 3 boxes, pack 20 and
        ' CostPerUnit 0.25 gives 15 when the cost unit is Stems.
        If POLine.CostUnit = EnumPackUnits.Stems Then
          POLine.Amount = CDec(POLine.Boxes * POLine.Pack * POLine.CostPerUnit)
        Else
          POLine.Amount = CDec(POLine.Boxes * POLine.Pack * POLine.Stems * POLine.CostPerUnit)
        End If

        POLine.OrderLineAdjustments.Add(OrderLineAdjustment)
        Dim oAdjustmentType As New AdjustmentType

        ' This branch ladder mirrors the product method. A provider name that matches no branch
        ' leaves the line's amount as computed above.
        If adjusstTypeProvider.ApplicationModeProviderType = "JalriNo.Common.BaseAdjustmentCalculator, JalriNo.Common.BusinessEntities" Then
          oAdjustmentType.ApplicationModeName = ApplicationModeName
          oAdjustmentType.Value = adjustment.Value
          oAdjustmentType.TotalAmount = 0
          POLine = NetValueCalculate.Calculate(POLine, oAdjustmentType)
        ElseIf adjusstTypeProvider.ApplicationModeProviderType = "JalriNo.Common.INetValueCalculate, JalriNo.Common.BusinessEntities" Then
          oAdjustmentType.ApplicationModeName = ApplicationModeName
          oAdjustmentType.Value = adjustment.Value
          TotalPurchaseOrderAmount = GetTotalFlowerOrderAmount(FlowerPurchaseOrder.Id, Command)
          oAdjustmentType.TotalAmount = TotalPurchaseOrderAmount
          POLine = NetCalculate.Calculate(POLine, oAdjustmentType)
        ElseIf adjusstTypeProvider.ApplicationModeProviderType = "JalriNo.Common.IPercentageCalculate, JalriNo.Common.BusinessEntities" Then
          oAdjustmentType.ApplicationModeName = ApplicationModeName
          oAdjustmentType.Value = adjustment.Value
          TotalPurchaseOrderAmount = GetTotalFlowerOrderAmount(FlowerPurchaseOrder.Id, Command)
          oAdjustmentType.TotalAmount = TotalPurchaseOrderAmount
          POLine = PercentCalculate.Calculate(POLine, oAdjustmentType)
        ElseIf adjusstTypeProvider.ApplicationModeProviderType = "JalriNo.Common.IPerOrderCalculate, JalriNo.Common.BusinessEntities" Then
          oAdjustmentType.ApplicationModeName = ApplicationModeName
          oAdjustmentType.Value = adjustment.Value
          TotalPurchaseOrderAmount = GetTotalFlowerOrderAmount(FlowerPurchaseOrder.Id, Command)
          oAdjustmentType.TotalAmount = TotalPurchaseOrderAmount
          POLine = PerOrderCalculate.Calculate(POLine, oAdjustmentType)
        End If
      Next
    Next

    ' The returned order replaces the local reference, so callers get whatever the save routine
    ' gives back.
    FlowerPurchaseOrder = SaveFlowerOrderLineAdjustments(FlowerPurchaseOrder, Command)

    Return FlowerPurchaseOrder
  End Function

#End Region

End Class
