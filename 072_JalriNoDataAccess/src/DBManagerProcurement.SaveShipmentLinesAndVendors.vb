' Saves the lines of a flower-order shipment and the vendors attached to a shipment.
' SaveFlowerOrderShipmentLines sends each order's lines to a stored procedure as a table-valued
' parameter. When the inventory setting InventoryItemsCreationMode is 1, it reads the saved lines
' back and passes them to GenerateConsecutiveNumbers, which creates one numbered inventory item
' per box from a rolling counter and links it to the order line. One SqlCommand carries the
' connection and transaction through every helper, so all the writes commit or roll back together.
' The SaveFlowerOrderShipmentVendors overloads each open their own connection and insert or update
' rows in tblFlowerOrderShipmentsVendors.
Imports System.Text
Imports JalriNo.Common
Imports JalriNo.BusinessEntities
Imports JalriNo.Flowers.DataAccess
Imports JalriNo.Hardgoods.BusinessEntities
Imports JalriNo.Hardgoods.DataAccess
Imports System.Data.SqlClient
Imports JalriNo.Products.BusinessEntities
Imports JalriNo.Products.DataAccess
Imports JalriNo.SupplyChain.BusinessEntities
Imports JalriNo.SupplyChain.DataAccess
Imports JalriNo.Enums

Partial Public Class DBManagerProcurement
    Inherits Common.DataAccess.DBManagerCommon

#Region "Save Shippment Lines"
    ''' <summary>
    ''' FlowerOrderIds and POTypes are parallel lists: POTypes(n) is the type used for
    ''' FlowerOrderIds(n), so POTypes must be at least as long as FlowerOrderIds. When
    ''' ContextCommand is passed, the caller owns its connection and transaction, and this method
    ''' neither commits, rolls back nor disposes them.
    ''' </summary>
    Public Sub SaveFlowerOrderShipmentLines(ByVal FlowerOrderShipmentId As Integer, ByVal FlowerOrderIds As List(Of Integer),
                                            ByVal POTypes As List(Of Integer), Optional ByVal ContextCommand As System.Data.SqlClient.SqlCommand = Nothing)

        Dim dbManagerProducts As New JalriNo.Products.DataAccess.DBManagerProducts(ConnString)
        Dim dbManagerFlowers As New JalriNo.Flowers.DataAccess.DBManagerFlowers(ConnString)
        Dim sql As String, dbCon As SqlConnection, dbCommand As SqlCommand
        Dim dbTran As SqlTransaction, dbSettings As DBManagerSettings
        Dim dt As DataTable, fOIn As String
        Dim dr As Integer, FlowerOrderId As Integer
        Dim POTypeId As Integer
        Dim DataRows() As DataRow, RowsCount As Integer
        Dim dtFlowerOrderShipmentLinesToSave As DataTable
        Dim da As SqlDataAdapter, GenerateBoxes As Integer
        Dim dbManagerSupplyChain As DBManagerSupplyChain
        Dim drs() As DataRow
        Dim lstFlOSLs As New List(Of FlowerOrderShipmentLine)
        Dim PurchaseOrderInventoryItem As PurchaseOrderInventoryItem
        Dim POLineId As Integer, ExistingFlowerOrderShipmentLines As DataTable
        Dim fldashUpdate As String = ""
        Dim swProductOrder As Boolean
        Dim rowsCounter As Integer

        dbSettings = New DBManagerSettings(ConnString)

        ' With a caller command, every statement joins the caller's transaction; otherwise a
        ' private connection and transaction are opened and closed here.
        If ContextCommand IsNot Nothing Then
            dbCommand = ContextCommand
        Else
            dbCon = New SqlConnection(ConnString)
            dbCommand = New SqlCommand
            dbCon.Open()
            dbTran = dbCon.BeginTransaction()
            dbCommand.Connection = dbCon
            dbCommand.CommandType = CommandType.Text
            dbCommand.Transaction = dbTran
        End If
        ' The timeout is in seconds and is also set on a caller's command, so it stays raised
        ' after this method returns.
        dbCommand.CommandTimeout = 200

        Try
            ' If no row is returned, the Nothing result converts to 0, so no boxes are generated.
            sql = "  SELECT InventoryItemsCreationMode FROM dbo.[Settings.Inventory] WHERE Id = 0"
            dbCommand.CommandText = sql
            GenerateBoxes = dbCommand.ExecuteScalar

            ' Builds a comma list for the IN-style lookups, e.g. ids 12 and 15 give "12,15," and
            ' the trim below makes it "12,15".
            For Each FlowerOrderId In FlowerOrderIds
                fOIn = fOIn & FlowerOrderId.ToString() & ","
            Next
            If fOIn <> "" Then
                fOIn = fOIn.TrimEnd(","c)
            End If
            ' A single order picks its query from POTypes(0), where 0 means flower order lines and
            ' anything else means product order lines; several orders use the combined query.
            If FlowerOrderIds.Count = 1 Then
                If POTypes(0) = 0 Then
                    dt = GetFlowerOrderLinesByFlowerOrderIds(fOIn, dbCommand)
                Else
                    dt = GetProductOrderLinesByFlowerOrderIds(fOIn, dbCommand)
                End If
            Else
                dt = GetProductAndFlowerOrderLinesByFlowerOrderIds(fOIn, dbCommand)
            End If
            ' dr starts at 0 and is the index into POTypes for the current order; it is
            ' incremented at the bottom of the loop.
            For Each FlowerOrderId In FlowerOrderIds
                POTypeId = POTypes(dr)

                fldashUpdate = "FlowerOrderId = " & FlowerOrderId.ToString
                ' Narrows the combined result to the rows of this order only.
                DataRows = dt.Select(fldashUpdate)
                ' A fresh table is built for each order, because adding the same columns twice to
                ' one table would throw.
                dtFlowerOrderShipmentLinesToSave = New DataTable("FlowerOrderShipmentLines")
                GetFlowerOrderShipmentLinesDataTableStructure(dtFlowerOrderShipmentLinesToSave)
                For Each Row As DataRow In DataRows
                    Dim r As DataRow = dtFlowerOrderShipmentLinesToSave.NewRow()
                    r("FlowerOrderShipmentId") = FlowerOrderShipmentId
                    r("POLineId") = Row("POLineId")
                    r("POTypeId") = POTypeId
                    r("Boxes") = Row("Boxes")
                    r("FullBoxes") = Row("FullBoxes")
                    dtFlowerOrderShipmentLinesToSave.Rows.Add(r)
                    dtFlowerOrderShipmentLinesToSave.AcceptChanges()
                Next
                da = New SqlDataAdapter()
                dbCommand.CommandType = CommandType.StoredProcedure
                dbCommand.CommandText = "SaveFlowerOrderShipmentLines"
                ' A DataTable value makes this a structured (table-valued) parameter, so its
                ' columns must match what the procedure expects, in the same order.
                dbCommand.Parameters.AddWithValue("@FlowerOrderShipmentLines", dtFlowerOrderShipmentLinesToSave)
                da.SelectCommand = dbCommand
                ' Fill is what executes the procedure; any rows it returns land in the same table,
                ' which is then dropped.
                da.Fill(dtFlowerOrderShipmentLinesToSave)
                ' Clearing is required so the next iteration can add @FlowerOrderShipmentLines
                ' again without a duplicate parameter name.
                dbCommand.Parameters.Clear()
                dbCommand.CommandText = ""
                dr = dr + 1
            Next
            '-> Inventory management
            dr = 0 'dont remove var
            ' The loop left the command as StoredProcedure; later statements on the same command
            ' are SQL text.
            dbCommand.CommandType = CommandType.Text
            If GenerateBoxes = 1 Then
                ' Reads back the lines just saved; these rows supply FlowerOrderShipmentLineId,
                ' Pack and BoxCode, which GenerateConsecutiveNumbers needs.
                ExistingFlowerOrderShipmentLines = GetFlowerOrderShipmentLinesDataTable(FlowerOrderShipmentId, dbCommand)
                ' Iterates the order lines fetched earlier, one pass per POLineId found in them.
                For Each r As DataRow In dt.Rows
                    POLineId = r("POLineId")
                    fldashUpdate = "POLineId = " & POLineId.ToString
                    DataRows = ExistingFlowerOrderShipmentLines.Select(fldashUpdate)
                    ' DataRows(0) expects at least one saved line per POLineId; an empty match
                    ' throws and goes to the Catch.
                    POTypeId = DataRows(0)("POTypeId").ToString
                    ' Box numbers must exist before the line's start and end sequence numbers are
                    ' written.
                    GenerateConsecutiveNumbers(FlowerOrderShipmentId, POLineId, DataRows, dbCommand)
                    UpdateFlowerOrderShipmentLinesStartAndEndSequenceNumber(FlowerOrderShipmentId, r, dbCommand, POTypeId)
                Next
                ' Rack spaces are updated once, after every line has its boxes.
                UpdateRackSpaces(FlowerOrderShipmentId, ExistingFlowerOrderShipmentLines, dt, dbCommand)
            End If

            If ContextCommand Is Nothing Then
                dbTran.Commit()
            End If

        Catch ex As Exception
            If ContextCommand Is Nothing Then
                dbTran.Rollback()
            End If
            Throw ex
        Finally
            ' Only resources created here are released; a caller's command is left open.
            If ContextCommand Is Nothing Then
                dbCon.Close()
                dbTran.Dispose()
                dbCommand.Dispose()
                dbCon.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Adds the five columns of a shipment line to the table passed in and returns that same
    ''' instance. The table must not already hold these columns, or Add throws.
    ''' </summary>
    Protected Function GetFlowerOrderShipmentLinesDataTableStructure(ByVal dtFlowerOrderShipmentLinesToSave As DataTable) As DataTable
        Dim column As DataColumn

        '-> flower order shipment lines
        '-> build structure
        column = New DataColumn()
        column.ColumnName = "FlowerOrderShipmentId"
        column.DataType = System.Type.GetType("System.Int32")
        column.AllowDBNull = True
        column.DefaultValue = Nothing
        dtFlowerOrderShipmentLinesToSave.Columns.Add(column)

        column = New DataColumn()
        column.ColumnName = "POLineId"
        column.DataType = System.Type.GetType("System.Int32")
        column.AllowDBNull = True
        column.DefaultValue = Nothing
        dtFlowerOrderShipmentLinesToSave.Columns.Add(column)

        column = New DataColumn()
        column.ColumnName = "POTypeId"
        column.DataType = System.Type.GetType("System.Int32")
        column.AllowDBNull = True
        column.DefaultValue = Nothing
        dtFlowerOrderShipmentLinesToSave.Columns.Add(column)

        column = New DataColumn()
        column.ColumnName = "Boxes"
        column.DataType = System.Type.GetType("System.Int32")
        column.AllowDBNull = True
        column.DefaultValue = Nothing
        dtFlowerOrderShipmentLinesToSave.Columns.Add(column)

        column = New DataColumn()
        column.ColumnName = "FullBoxes"
        ' FullBoxes is the only Decimal column; the other four are Int32.
        column.DataType = System.Type.GetType("System.Decimal")
        column.AllowDBNull = True
        column.DefaultValue = Nothing
        dtFlowerOrderShipmentLinesToSave.Columns.Add(column)

        Return dtFlowerOrderShipmentLinesToSave
    End Function

    ''' <summary>
    ''' With swShipmentVendor True, inserts each distinct vendor not yet linked to the shipment,
    ''' with a NULL HomeAWB, and ignores HomeAWBs. With False, it updates HomeAWB for every vendor,
    ''' reading HomeAWBs(i) for VendorIds(i). An empty VendorIds does nothing and opens no
    ''' connection.
    ''' </summary>
    Public Sub SaveFlowerOrderShipmentVendors(ByVal FlowerOrderShipmentId As Integer, ByVal VendorIds As List(Of Integer), ByVal HomeAWBs As List(Of String), swShipmentVendor As Boolean)
        Dim I As Integer = 0
        Dim sql As String
        Dim dbCon As New SqlConnection(ConnString)
        Dim dbCommand As New SqlCommand
        Dim dbTran As SqlTransaction

        Dim lstExisting As New List(Of String)
        Dim count As Integer = 0
        Dim lstExistingVendorById As New List(Of Integer)


        If VendorIds.Count > 0 Then
            dbCon.Open()
            If swShipmentVendor Then
                'Check if already exist
                For j As Integer = 0 To VendorIds.Count - 1
                    If lstExistingVendorById.Contains(VendorIds.Item(j)) = False Then lstExistingVendorById.Add(VendorIds.Item(j))
                Next
                ' The existence checks run on the bare connection before the transaction is
                ' started below, so they are not part of it.
                Try
                For I = 0 To lstExistingVendorById.Count - 1
                    sql = "SELECT COUNT(VendorId) FROM tblFlowerOrderShipmentsVendors"
                    sql += " WHERE FlowerOrderShipmentId = " + FlowerOrderShipmentId.ToString() + " AND VendorId=" + FormatSQLString(lstExistingVendorById.Item(I)) + ""
                    dbCommand.CommandText = sql
                    dbCommand.Connection = dbCon
                    ' Each ExecuteScalar call sends the query again; COUNT returns one row, so the
                    ' value is a number, even when no row matches.
                    If dbCommand.ExecuteScalar Is Nothing OrElse dbCommand.ExecuteScalar Is DBNull.Value Then
                    Else
                        If CInt(dbCommand.ExecuteScalar.ToString) > 0 Then
                            ' lstExisting holds the formatted text of each vendor id, so the
                            ' lookup below must format the id the same way to match.
                            If lstExisting.Contains(FormatSQLString(lstExistingVendorById.Item(I))) Then
                            Else
                                lstExisting.Add(FormatSQLString(lstExistingVendorById.Item(I)))
                            End If
                        End If
                    End If
                Next
                Catch
                    ' Failures here occur before the Try that owns the Finally below, so the
                    ' command and connection are disposed here before rethrowing.
                    dbCommand.Dispose()
                    dbCon.Dispose()
                    Throw
                End Try
            End If
            ' From here on, the inserts or updates commit or roll back together.
            dbTran = dbCon.BeginTransaction()
            dbCommand.Connection = dbCon
            dbCommand.CommandType = CommandType.Text
            dbCommand.Transaction = dbTran

            Try
                If swShipmentVendor Then
                    'if different insert, otherwise update
                    For i = 0 To lstExistingVendorById.Count - 1
                        If lstExisting.Contains(FormatSQLString(lstExistingVendorById.Item(i))) Then
                        Else
                            Dim sbInsert As StringBuilder = New StringBuilder()
                            sbInsert.Append("INSERT INTO tblFlowerOrderShipmentsVendors (FlowerOrderShipmentId, VendorId, HomeAWB")
                            sbInsert.Append(") VALUES (")
                            sbInsert.Append(Common.DataAccess.DBManagerCommon.FormatSQLString(FlowerOrderShipmentId)).Append(",")
                            sbInsert.Append(Common.DataAccess.DBManagerCommon.FormatSQLString(lstExistingVendorById.Item(i))).Append(",")
                            ' New vendor links start with no HomeAWB; the False mode of this
                            ' method fills it in later.
                            sbInsert.Append("NULL)")
                            sql = sbInsert.ToString()
                            dbCommand.CommandText = sql
                            dbCommand.ExecuteNonQuery()
                        End If
                    Next
                Else
                    ' Updates only; a vendor with no existing row for the shipment is not inserted
                    ' in this mode.
                    For i = 0 To VendorIds.Count - 1
                        sql = "UPDATE tblFlowerOrderShipmentsVendors SET "

                        ' An empty HomeAWB is stored as NULL; a non-empty one is passed as a
                        ' parameter rather than placed in the SQL text.
                        If Not HomeAWBs(i).ToString() = "" Then
                            sql &= " HomeAWB=@HomeAWB"
                            dbCommand.Parameters.AddWithValue("@HomeAWB", HomeAWBs(i).ToString)
                        Else
                            sql = sql & " HomeAWB=NULL"
                        End If
                        sql += " WHERE FlowerOrderShipmentId=" + Common.DataAccess.DBManagerCommon.FormatSQLString(FlowerOrderShipmentId) + " AND VendorId=" + Common.DataAccess.DBManagerCommon.FormatSQLString(VendorIds.Item(i))
                        dbCommand.CommandText = sql
                        dbCommand.ExecuteNonQuery()
                        ' Clearing is required so @HomeAWB can be added again on the next pass.
                        dbCommand.Parameters.Clear()
                    Next
                End If

                dbTran.Commit()
            Catch ex As Exception
                dbTran.Rollback()
                Throw ex
            Finally
                dbCon.Close()
                dbTran.Dispose()
                dbCommand.Dispose()
                dbCon.Dispose()
            End Try
        End If
    End Sub

    ''' <summary>
    ''' The three lists are parallel: index i describes one shipment, vendor and HomeAWB. Each pair
    ''' is inserted if missing or otherwise updated, all in one transaction, so one failure rolls
    ''' back the whole batch.
    ''' </summary>
    Public Sub SaveFlowerOrderShipmentVendors(ByVal FlowerOrderShipmentId As List(Of Integer), ByVal VendorIds As List(Of Integer), ByVal HomeAWBs As List(Of String))
        Dim I As Integer = 0
        Dim sql As New StringBuilder
        Dim dbCon As New SqlConnection(ConnString)
        Dim dbCommand As New SqlCommand

        Dim dbTran As SqlTransaction

        If VendorIds.Count > 0 Then
            dbCon.Open()
            dbTran = dbCon.BeginTransaction()
            dbCommand.Connection = dbCon
            dbCommand.CommandType = CommandType.Text
            dbCommand.Transaction = dbTran

            Try
                For i = 0 To VendorIds.Count - 1
                    Dim intCount = 0
                    'Check if already exist
                    sql.Clear()
                    sql.Append("SELECT COUNT(*) FROM tblFlowerOrderShipmentsVendors WHERE FlowerOrderShipmentId=")
                    sql.Append(Common.DataAccess.DBManagerCommon.FormatSQLString(FlowerOrderShipmentId.Item(i)))
                    sql.Append(" AND VendorId=")
                    sql.Append(Common.DataAccess.DBManagerCommon.FormatSQLString(VendorIds.Item(i)))
                    dbCommand.CommandText = sql.ToString()
                    ' COUNT(*) always returns one value, which is converted implicitly to Integer.
                    intCount = dbCommand.ExecuteScalar
                    'if different insert, otherwise update

                    If (intCount = 0) Then
                        sql.Clear()
                        sql.Append("INSERT INTO tblFlowerOrderShipmentsVendors (FlowerOrderShipmentId, VendorId, HomeAWB")
                        sql.Append(") VALUES (")
                        sql.Append(Common.DataAccess.DBManagerCommon.FormatSQLString(FlowerOrderShipmentId.Item(i))).Append(", ")
                        sql.Append(Common.DataAccess.DBManagerCommon.FormatSQLString(VendorIds.Item(i))).Append(", ")
                        ' On insert the HomeAWB value goes into the SQL text through
                        ' FormatSQLString, unlike the update path below.
                        sql.Append(Common.DataAccess.DBManagerCommon.FormatSQLString(HomeAWBs.Item(i).ToString())).Append(")")
                    Else
                        sql.Clear()
                        sql.Append("UPDATE tblFlowerOrderShipmentsVendors SET ")
                        ' On update, a null or empty HomeAWB is written as NULL.
                        If Not String.IsNullOrEmpty(HomeAWBs.Item(i).ToString()) Then
                            sql.Append("HomeAWB=@HomeAWB")
                            dbCommand.Parameters.AddWithValue("@HomeAWB", HomeAWBs.Item(i).ToString())
                        Else
                            sql.Append("HomeAWB=NULL")
                        End If
                        sql.Append(" WHERE FlowerOrderShipmentId=")
                        sql.Append(Common.DataAccess.DBManagerCommon.FormatSQLString(FlowerOrderShipmentId.Item(i)))
                        sql.Append(" AND VendorId=")
                        sql.Append(Common.DataAccess.DBManagerCommon.FormatSQLString(VendorIds.Item(i)))
                    End If
                    dbCommand.CommandText = sql.ToString()
                    dbCommand.ExecuteNonQuery()
                    ' Clears @HomeAWB so it can be added again on the next pass.
                    dbCommand.Parameters.Clear()
                Next

                dbTran.Commit()
            Catch ex As Exception
                dbTran.Rollback()
                Throw ex
            Finally
                dbCon.Close()
                dbTran.Dispose()
                dbCommand.Dispose()
                dbCon.Dispose()
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Links one vendor to one shipment if the pair is not yet present, with a NULL HomeAWB; an
    ''' existing row is left unchanged. Runs without a transaction.
    ''' </summary>
    Public Sub SaveFlowerOrderShipmentVendors(ByVal FlowerOrderShipmentId As Integer, ByVal VendorId As Integer)
        Dim I As Integer = 0
        Dim sql As String
        Dim dbCon As New SqlConnection(ConnString)
        Dim dbCommand As New SqlCommand
        dbCon.Open()
        Dim lstExisting As New List(Of String)
        Dim exist As Boolean = False

        Try
        'Check if already exist
        sql = "SELECT COUNT(VendorId) FROM tblFlowerOrderShipmentsVendors"
        sql &= " WHERE FlowerOrderShipmentId = " & FlowerOrderShipmentId.ToString() & " AND VendorId=" & VendorId.ToString() & ""
        dbCommand.CommandText = sql
        dbCommand.Connection = dbCon
        dbCommand.CommandType = CommandType.Text
        If dbCommand.ExecuteScalar Is Nothing OrElse dbCommand.ExecuteScalar Is DBNull.Value Then
        Else
            If CInt(dbCommand.ExecuteScalar.ToString) > 0 Then
                exist = True
            End If
        End If

            ' A missing pair is inserted; nothing is written when the pair already exists.
            If Not exist Then
                sql = "INSERT INTO tblFlowerOrderShipmentsVendors (FlowerOrderShipmentId, VendorId, HomeAWB"
                sql &= ") VALUES ("
                sql += Common.DataAccess.DBManagerCommon.FormatSQLString(FlowerOrderShipmentId) + ","
                sql += Common.DataAccess.DBManagerCommon.FormatSQLString(VendorId) + ","
                sql &= "NULL)"

                dbCommand.CommandText = sql
                dbCommand.ExecuteNonQuery()
            End If

        Catch ex As Exception
            Throw ex
        Finally
            dbCon.Close()
            dbCommand.Dispose()
            dbCon.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' For each shipment line with Boxes above zero and no linked inventory items yet, sets
    ''' BoxesInTransit on its order line and creates one inventory item per box, linked with Rack 0.
    ''' The POLineId argument is overwritten by each row's own POLineId. The box counter is written
    ''' back once at the end, on the same command and transaction.
    ''' </summary>
    Public Sub GenerateConsecutiveNumbers(ByVal FlowerOrderShipmentId As Integer, ByVal POLineId As Integer, ByVal drsFlowerOrderShipmentLines() As DataRow, ByRef Command As SqlCommand)
        Dim dbManagerProducts As New JalriNo.Products.DataAccess.DBManagerProducts(ConnString)
        Dim InventoryItem As New InventoryItem
        Dim PurchaseOrderInventoryItem As New PurchaseOrderInventoryItem
        Dim BoxIdentifierCounter As Long
        Dim dbSettings As New DBManagerSettings(ConnString)
        Dim dbManagerSupplyChain As New DBManagerSupplyChain(ConnString)
        Dim settingsRow As DataRow

        Dim BoxIdentifierFormat, BoxIdentifier, BoxCode As String

        Dim BoxIdentifierMaxValue As Long
        Dim i As Integer = 1

        ' Settings are read through the same command, so the read happens inside the caller's
        ' transaction.
        settingsRow = dbSettings.GetInventorySettings(Command)

        BoxIdentifierCounter = settingsRow("BoxIdentifierCounter")
        BoxIdentifierFormat = settingsRow("BoxIdentifierFormat").ToString
        BoxIdentifierMaxValue = settingsRow("BoxIdentifierMaxValue")

        Try
            Dim Pack As Integer
            Dim FlowerOrderShipmentLineId As Integer
            Dim SummedFullBoxes As Decimal
            Dim POTypeId As Integer
            Dim Total As Integer
            Dim sqlfoSL As String

            For Each drFOSL As DataRow In drsFlowerOrderShipmentLines
                ' Lines with zero boxes get no inventory items.
                If drFOSL("Boxes") > 0 Then
                    POTypeId = drFOSL("POTypeId")
                    POLineId = drFOSL("POLineId")
                    SummedFullBoxes = CType(drFOSL("FullBoxes"), Decimal)
                    BoxCode = drFOSL("BoxCode").ToString.Trim
                    Pack = drFOSL("Pack")
                    FlowerOrderShipmentLineId = drFOSL("FlowerOrderShipmentLineId")
                    Total = drFOSL("Boxes")
                    Dim result As Boolean = False
                    ' Lines that already have linked items are skipped, so calling this again for
                    ' the same shipment does not create duplicate boxes.
                    result = Me.HavePurchaseOrderInventoryItems(POLineId, POTypeId, FlowerOrderShipmentLineId, Command)

                    If result = False Then
                        ' Flower lines and product lines keep BoxesInTransit in different tables.
                        If POTypeId = POTypes.Flowers Then
                            sqlfoSL = " UPDATE tblFlowerOrderLines  SET BoxesInTransit = " & drFOSL("Boxes").ToString
                            sqlfoSL &= " WHERE POLineId = " & POLineId.ToString
                        Else
                            sqlfoSL = " UPDATE tblProductOrderLines SET BoxesInTransit = " & drFOSL("Boxes").ToString
                            sqlfoSL &= " WHERE POLineId = " & POLineId.ToString
                        End If
                        Command.CommandText = sqlfoSL
                        Command.ExecuteNonQuery()
                        Dim bool As Boolean = False
                        For i = 1 To Total
                            ' The counter wraps after the maximum, e.g. max 999, counter 998 and 3
                            ' boxes give 999, then 1, then 2.
                            BoxIdentifierCounter += 1
                            If BoxIdentifierCounter > BoxIdentifierMaxValue Then
                                BoxIdentifierCounter = 1
                            End If
                            InventoryItem = New JalriNo.SupplyChain.BusinessEntities.InventoryItem

                            ' Format applies the configured pattern to the number, e.g. "000000"
                            ' turns 42 into "000042"; backticks in the result become apostrophes.
                            BoxIdentifier = Format(BoxIdentifierCounter, BoxIdentifierFormat).Replace("`", "'").Trim()

                            InventoryItem.Identifier = BoxIdentifier.ToString

                            InventoryItem.Pack = Pack
                            InventoryItem.ContainerCode = BoxCode
                            InventoryItem.DateCreated = Now.Date
                            ' Runs once per line, on its first box: bool is declared inside the
                            ' line's block. If the newest item with that identifier is at most one
                            ' calendar-month boundary old, it throws. For example, an item from
                            ' Feb 1 checked on Mar 1 gives 1 and throws, while one from Jan 31
                            ' gives 2 and passes.
                            If Not bool Then
                                Dim dt2 As New DataTable
                                Dim dtblCheck As Date = Now.Date
                                sqlfoSL = " SELECT TOP(1) * FROM tblInventoryItems WHERE Identifier = " + Common.DataAccess.DBManagerCommon.FormatSQLString(InventoryItem.Identifier) + " ORDER BY DateCreated DESC"
                                dt2 = MyBase.GetDataTable(sqlfoSL, Command)
                                If dt2.Rows.Count > 0 Then
                                    Dim dtblExist As Date
                                    dtblExist = dt2.Rows(0)("DateCreated")
                                    Dim months As Long = DateAndTime.DateDiff(DateInterval.Month, dtblExist, dtblCheck)
                                    If Not (months > 1) Then
                                        Throw New Exception("Please insert PO to AWB again to avoid labels issues")
                                    End If
                                End If
                                bool = True
                            End If
                            ' The saved item comes back with its InventoryItemId, which the link
                            ' record below needs.
                            InventoryItem = dbManagerSupplyChain.SaveInventoryItem(InventoryItem, Command)
                            PurchaseOrderInventoryItem = New PurchaseOrderInventoryItem
                            PurchaseOrderInventoryItem.InventoryItemId = InventoryItem.InventoryItemId
                            PurchaseOrderInventoryItem.POLineId = POLineId
                            PurchaseOrderInventoryItem.FlowerOrderShipmentLineId = FlowerOrderShipmentLineId
                            PurchaseOrderInventoryItem.POTypeId = POTypeId
                            PurchaseOrderInventoryItem.Rack = 0
                            SavePurchaseOrderIventoryItem(PurchaseOrderInventoryItem, Command)

                        Next
                    End If
                End If
            Next

            ' Persisting the counter lets the next call continue from here; if anything above
            ' throws, this update is skipped.
            DBManagerSettings.UpdateInventoryBoxIdentifierCounter(BoxIdentifierCounter, Command)

        Catch ex As Exception
            Throw ex
        End Try
    End Sub
#End Region

End Class
