' Handles flower purchase-order receiving and physical inventory counting of flower boxes against
' SQL Server. Receiving stamps each order as received and closed, logs the change and, when
' accounting works in ship-receive mode, creates or updates the matching payable, all in one
' transaction. A physical count starts with StartPhysicalFlowerInventory, which clears the scanned
' flags for a zone and opens a tblFlowersPhysicalInventories row. Scanned boxes then arrive singly
' through ScanInFlowersInventory or as a file through LoadFlowersBatchFile, which feeds
' RegisterInventoryItems and then the statistics update. Several methods find "the open inventory"
' as the newest row for the zone whose FinishedDate is NULL.
Imports JalriNo.Common.DataAccess
Imports JalriNo.Inventory.BusinessEntities
Imports System.Data
Imports System.Data.SqlClient
Imports System.Text
Imports System.Text.RegularExpressions
Imports JalriNo.Tools
Imports JalriNo.General.DataAccess
Imports JalriNo.BusinessEntities
Imports JalriNo.Enums
Imports JalriNo.Products.DataAccess
Imports System.IO
Imports JalriNo.SupplyChain.DataAccess
Imports JalriNo.SupplyChain.BusinessEntities
Imports JalriNo.Hardgoods.DataAccess
Imports JalriNo.Flowers.DataAccess


Partial Public Class DataManagerInventory
    Inherits DataManagerCommon
    ''' <summary>
    ''' Receives every order in dtPurchaseOrders inside one transaction on one connection, so a
    ''' failure on any order rolls back all of them and rethrows; True is returned only after the
    ''' commit. Each row must carry POTypeId and FlowerOrderId, and the POTypeId picks which
    ''' procurement and accounting path is used.
    ''' </summary>
    Public Function ReceiveFlowerOrders(ByVal dtPurchaseOrders As DataTable, ByVal UserName As String) As Boolean

        Dim sbCommand As New StringBuilder
        Dim result As Boolean
        Dim cn As New SqlConnection(ConnString)
        Dim cmd As New SqlCommand
        Dim transaction As SqlTransaction
        Dim weekOfYear As Integer = DataManagerCompanies.GetWeekOfYear(DayOfWeek.Sunday, Today)
        Dim dmQuality As New DataManagerQuality(ConnString)
        Dim dmSettings As New DataManagerSettings(ConnString)
        Dim dmAccounting As New DataManagerAccounting(ConnString)

        Dim AccountingDefaultSetting As DataRow
        Dim dtPurchaseOrderLines As DataTable
        Dim dmProcurement As New DataManagerProcurement(ConnString)
        Dim APId As Integer

        cn.Open()
        transaction = cn.BeginTransaction
        cmd.Connection = cn
        cmd.CommandType = CommandType.Text
        cmd.Transaction = transaction
        Try
            ' Every helper call below gets the shared cmd so that its reads and writes join this
            ' transaction and can see the updates made earlier in the loop.
            For Each drPurchaseOrder As DataRow In dtPurchaseOrders.Rows
                Dim POId As Integer = CInt(drPurchaseOrder("POTypeId"))
                Dim OrderId As Integer = CInt(drPurchaseOrder("FlowerOrderId"))

                Select Case POId
                    Case POTypes.Flowers
                        dtPurchaseOrderLines = dmProcurement.GetFlowerOrderLines(OrderId, cmd)
                    Case POTypes.Products
                        dtPurchaseOrderLines = dmProcurement.GetProductOrderLines(OrderId, cmd)
                    Case POTypes.Hardgoods
                        dtPurchaseOrderLines = dmProcurement.GetHardgoodOrderLines(OrderId, cmd)
                End Select

                ' The IS NULL guard keeps the first receive date when an order is received again,
                ' while DateClosed below is overwritten on every call.
                sbCommand.Clear()
                sbCommand.Append("UPDATE tblFlowerOrders SET DateReceived = dbo.GetDateApplyingOffsetTimeZone(GETUTCDATE()) ")
                sbCommand.AppendFormat(" WHERE FlowerOrderId = {0}", OrderId.ToString)
                sbCommand.Append(" AND DateReceived IS NULL")
                cmd.CommandText = sbCommand.ToString
                cmd.ExecuteNonQuery()


                sbCommand.Clear()
                sbCommand.Append("UPDATE tblFlowerOrders SET DateClosed = dbo.GetDateApplyingOffsetTimeZone(GETUTCDATE()) ")
                sbCommand.AppendFormat(" WHERE FlowerOrderId = {0}", OrderId.ToString)
                cmd.CommandText = sbCommand.ToString
                cmd.ExecuteNonQuery()

                'Insert the received date change in the field change-tracking area
                sbCommand.Clear()
                ' One audit row per received order, recording the Opened to Received transition
                ' under the caller's name; single quotes in the name are doubled so they stay
                ' inside the SQL literal.
                sbCommand.Append("INSERT INTO tblFlowerOrdersAndChanges (FlowerOrderId, ChangedBy, ")
                sbCommand.Append("FieldName, OldValue, NewValue, Product, LogDate) VALUES ")
                sbCommand.AppendFormat("({0}, '{1}', 'Order Received','Opened', 'Received', NULL, dbo.GetDateApplyingOffsetTimeZone(GETUTCDATE()))", OrderId.ToString, UserName.ToString.Replace("'", "''"))
                cmd.CommandText = sbCommand.ToString
                cmd.ExecuteNonQuery()
                ' Settings are read for each order; payables are touched only when the invoice
                ' mode is ShipmentRecieve, and in any other mode receiving just stamps and logs.
                AccountingDefaultSetting = DataManagerSettings.GetAccountingSettings
                If Not AccountingDefaultSetting Is Nothing Then
                    If AccountingDefaultSetting("PurchaseOrdersInvoiceMode") = PurchaseOrdersInvoiceMode.ShipmentRecieve Then
                        Select Case POId
                            Case POTypes.Flowers
                                APId = dmAccounting.GetAccountPayableId(OrderId, POTypes.Flowers, cmd)
                            Case POTypes.Products
                                APId = dmAccounting.GetAccountPayableId(OrderId, POTypes.Products, cmd)
                            Case POTypes.Hardgoods
                                APId = dmAccounting.GetAccountPayableId(OrderId, POTypes.Hardgoods, cmd)
                        End Select

                        ' GetAccountPayableId returns -1 when the order has no payable yet, so -1
                        ' leads to an insert and any other id to an update of that payable from
                        ' the order lines fetched above.
                        If APId <> -1 Then
                            Select Case POId
                                Case POTypes.Flowers
                                    result = dmAccounting.UpdateAccountPayableFromPO(APId, OrderId, POTypes.Flowers, UserName, dtPurchaseOrderLines, cmd)
                                Case POTypes.Products
                                    result = dmAccounting.UpdateAccountPayableFromPO(APId, OrderId, POTypes.Products, UserName, dtPurchaseOrderLines, cmd)
                                Case POTypes.Hardgoods
                                    result = dmAccounting.UpdateAccountPayableFromPO(APId, OrderId, POTypes.Hardgoods, UserName, dtPurchaseOrderLines, cmd)
                            End Select
                        Else
                            Select Case POId
                                Case POTypes.Flowers
                                    result = dmAccounting.InsertAccountPayableFromPO(APId, OrderId, POTypes.Flowers, UserName, dtPurchaseOrderLines, cmd)
                                Case POTypes.Products
                                    result = dmAccounting.InsertAccountPayableFromPO(APId, OrderId, POTypes.Products, UserName, dtPurchaseOrderLines, cmd)
                                Case POTypes.Hardgoods
                                    result = dmAccounting.InsertAccountPayableFromPO(APId, OrderId, POTypes.Hardgoods, UserName, dtPurchaseOrderLines, cmd)
                            End Select
                        End If
                    End If
                End If

            Next

            ' The commit happens only after every order has gone through; the Catch rolls back the
            ' whole batch.
            transaction.Commit()
            ReceiveFlowerOrders = True
        Catch ex As Exception
            transaction.Rollback()
            ReceiveFlowerOrders = False
            Throw (ex)
        Finally
            cn.Close()
            transaction.Dispose()
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Marks one scanned box as physically counted and moves it to ZoneId. BoxId is the printed
    ''' identifier, which is first resolved to the numeric box id; when that lookup yields no value
    ''' nothing is updated and the method still returns True.
    ''' </summary>
    Public Function ScanInFlowersInventory(ByVal CompanyId As Short, ByVal BoxId As String, ByVal ZoneId As Integer, _
                                       Optional ByVal FlowerTypeId As Integer = -1) As Boolean
        Dim cn As New SqlConnection(ConnString)
        Dim dmSupplyChain As New JalriNo.SupplyChain.DataAccess.DBManagerSupplyChain(ConnString)
        Dim cmd As New SqlCommand
        Dim strSQL As String
        Dim boxIdentifier As Integer?
        Try
            ' The identifier lookup runs before this method's own connection opens and outside any
            ' transaction.
            boxIdentifier = dmSupplyChain.GetBoxIdFromIdentifier(BoxId)
            cn.Open()
            cmd.Connection = cn
            cmd.CommandType = CommandType.Text
            ' 900 seconds gives the update room to finish, since the flower-type variant calls a
            ' scalar function on every candidate row.
            cmd.CommandTimeout = 900
            If boxIdentifier.HasValue Then
                If FlowerTypeId = -1 Then
                    ' Only rows still in stock (DateOut NULL) or taken out less than 50 day
                    ' boundaries ago qualify; for example a row with DateOut eleven days back is
                    ' updated, one fifty days back is not.
                    strSQL = "  UPDATE tblFlowersInventory SET InPhysicalInventory = 1 , ZoneId = " & ZoneId.ToString
                    strSQL &= " WHERE (DateOut IS NULL OR DATEDIFF(day, DateOut, GETDATE()) < 50)"
                    strSQL &= " AND BoxId = " & boxIdentifier.ToString
                Else
                    strSQL = "  UPDATE tblFlowersInventory SET InPhysicalInventory = 1 , ZoneId = " & ZoneId.ToString
                    strSQL &= " WHERE (DateOut IS NULL OR DATEDIFF(day, DateOut, GETDATE()) < 50)"
                    strSQL &= " AND BoxId = " & boxIdentifier.ToString
                    ' With a flower type, only the box's rows whose type, as computed by
                    ' dbo.GetBoxFlowerType from the PO line and box type, equals FlowerTypeId are
                    ' marked.
                    strSQL &= " AND " & FlowerTypeId.ToString & " = dbo.GetBoxFlowerType(tblFlowersInventory.POLineId,tblFlowersInventory.BoxType) "
                End If
                cmd.CommandText = strSQL
                cmd.ExecuteNonQuery()
            Else
            End If

            ScanInFlowersInventory = True
        Catch ex As Exception
            ScanInFlowersInventory = False
            Throw ex
        Finally
            cn.Close()
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Reads a scanner export file with one identifier per line, normalises each line into the
    ''' InventoryItems table and hands it to RegisterInventoryItems. The file is deleted in the
    ''' Finally block whether reading succeeds or fails, so a failed load cannot be retried from the
    ''' same path.
    ''' </summary>
    Public Sub LoadFlowersBatchFile(ByVal CompanyId As Integer, ByVal FilePath As String, ByVal ZoneId As Integer,
                                    Optional ByVal FlowerTypeId As Integer = -1)

        ' The shared settings methods read the shared ConnString, so it is pointed at this
        ' manager's database before GetInventorySettings is called.
        DataManagerSettings.ConnString = Me.ConnString
        Dim drInvSettings As DataRow = DataManagerSettings.GetInventorySettings()
        Dim currentReadingLine As String = ""
        Dim fileInputStream As StreamReader = New StreamReader(FilePath)
        Dim dtInventoryItems As New DataTable("InventoryItems")
        Dim drItem As DataRow
        Dim dm As New DataManagerSettings(Me.ConnString)

        dtInventoryItems.Columns.Add(New DataColumn("Identifier", Type.GetType("System.String")))

        Dim BoxIdMaxValue As DataRow = DataManagerSettings.GetInventorySettings
        ' The padding width is the digit count of BoxIdentifierMaxValue; for example a maximum of
        ' 999999 gives a width of 6.
        Dim length As Integer = (BoxIdMaxValue("BoxIdentifierMaxValue")).ToString.Length
        Try


            ' The loop variable starts as an empty string so the loop is entered; ReadLine returns
            ' Nothing at end of file, which ends it, and blank lines are skipped.
            While Not currentReadingLine Is Nothing
                currentReadingLine = fileInputStream.ReadLine()
                If Not currentReadingLine Is Nothing AndAlso Not String.IsNullOrWhiteSpace(currentReadingLine) Then
                    currentReadingLine = currentReadingLine.Trim
                    ' Commas are stripped because RegisterInventoryItems' follow-up statistics
                    ' join identifiers into comma-separated lists, where an embedded comma would
                    ' split one identifier into two.
                    currentReadingLine = Replace(currentReadingLine, ",", "")

                    If currentReadingLine.Length < length Then
                        If Regex.IsMatch(currentReadingLine, "^[0-9]+$") Then
                            currentReadingLine = StrDup(length - currentReadingLine.Length, "0") + currentReadingLine
                        End If
                    End If

                    If Not String.IsNullOrEmpty(currentReadingLine) Then
                        ' The column check lets a settings row without
                        ' InitialInventoryFileContentStructure fall through, so the whole line is
                        ' used as the identifier.
                        If drInvSettings.Table.Columns.Contains("InitialInventoryFileContentStructure") Then
                            Dim ContentStructure As Integer = CInt(DBManagerCommon.Cast(drInvSettings("InitialInventoryFileContentStructure"), TypeCode.Int32, False))
                            Dim LabelTextStartIndex As Integer? = DBManagerCommon.Cast(drInvSettings("InitialInventoryFileLabelTextStartIndex"), TypeCode.Int32, True)
                            Dim LabelLength As Integer? = DBManagerCommon.Cast(drInvSettings("InitialInventoryFileLabelTextLength"), TypeCode.Int32, True)

                            ' Structure 1 means each line holds several columns and the label is
                            ' cut out at the configured start index and length; that cut runs
                            ' after the zero padding, and a line shorter than start plus length
                            ' makes Substring throw, which aborts the whole file.
                            If ContentStructure = 1 Then
                                If Not LabelTextStartIndex.HasValue OrElse Not LabelLength.HasValue Then
                                    Throw New Exception("Final inventory file configuration is missing or invalid (Multiple Columns)")
                                End If

                                currentReadingLine = currentReadingLine.Substring(LabelTextStartIndex.Value, LabelLength.Value).Trim
                            End If
                        End If


                        ' Duplicates are kept on purpose, since
                        ' InsertFlowersPhysicalInventoriesStatistical counts repeated scans from
                        ' this table.
                        drItem = dtInventoryItems.NewRow
                        drItem("Identifier") = currentReadingLine.Trim()
                        dtInventoryItems.Rows.Add(drItem)
                    End If
                End If
            End While
        Catch ex As Exception
            Throw ex
        Finally
            fileInputStream.Close()
            File.Delete(FilePath)
        End Try

        ' Reached only when reading finished without an exception, after the file has been closed
        ' and deleted.
        RegisterInventoryItems(CompanyId, ZoneId, dtInventoryItems, FlowerTypeId)
    End Sub

    ''' <summary>
    ''' Sends the identifier table to the RegisterInventoryItems stored procedure in one transaction
    ''' and records the number of boxes it reports as registered. The DataTable goes over as a
    ''' table-valued parameter, which ADO.NET infers from the DataTable value. After the commit, the
    ''' counters of the open physical inventory are updated on a separate connection.
    ''' </summary>
    Public Sub RegisterInventoryItems(ByVal CompanyId As Integer, ByVal ZoneId As Integer, ByVal dtInventoryItems As DataTable, Optional flowerTypeId As Integer = -1)
        Dim cn As New SqlConnection(ConnString)
        Dim cmd As New SqlCommand
        Dim result As Integer
        Dim transaction As SqlTransaction

        cn.Open()
        cmd.Connection = cn
        transaction = cn.BeginTransaction
        cmd.Transaction = transaction
        ' 500 seconds, since the procedure processes the whole scanned batch in one call.
        cmd.CommandTimeout = 500

        Try
            cmd.CommandType = CommandType.StoredProcedure
            cmd.CommandText = "RegisterInventoryItems"
            cmd.Parameters.AddWithValue("@CompanyId", CompanyId)
            cmd.Parameters.AddWithValue("@ZoneId", ZoneId)
            cmd.Parameters.AddWithValue("@InventoryItems", dtInventoryItems)

            ' -1 is the "all flower types" sentinel used across this file and goes to the
            ' procedure as NULL.
            If flowerTypeId = -1 Then
                cmd.Parameters.AddWithValue("@FlowerTypeId", DBNull.Value)
            Else
                cmd.Parameters.AddWithValue("@FlowerTypeId", flowerTypeId)
            End If
            ' Declared as ReturnValue, so the value comes from the procedure's RETURN statement
            ' and the parameter name is only a label; the result is then passed on as the
            ' BoxesSuccessfull counter.
            Dim returnValue As SqlParameter = cmd.Parameters.Add("@BoxesSuccessfull", SqlDbType.Int)
            returnValue.Direction = ParameterDirection.ReturnValue
            cmd.ExecuteNonQuery()
            result = CInt(returnValue.Value)

            transaction.Commit()

        Catch ex As Exception
            transaction.Rollback()
            Throw ex
        Finally
            cn.Close()
            cmd.Dispose()
        End Try
        ' Runs outside the registration transaction, so a failure here leaves the registered boxes
        ' committed but the counters unchanged, and the exception still reaches the caller.
        InsertFlowersPhysicalInventoriesStatistical(ZoneId, result, dtInventoryItems, flowerTypeId)
    End Sub


    ''' <summary>
    ''' Adds the counts from one scanned batch to the counters of the newest open physical inventory
    ''' for the zone, optionally limited to one flower type. Scanned is the row count, repeated
    ''' comes from duplicates in the table, found and not-received come from database lookups, and
    ''' successful is the value passed in from the stored procedure. An empty or Nothing table
    ''' changes nothing.
    ''' </summary>
    Private Function InsertFlowersPhysicalInventoriesStatistical(ByVal ZoneId As Integer, ByVal BoxesSuccessfull As Integer, ByVal dtInventoryItems As DataTable,
                                                                Optional flowerTypeId As Integer = -1) As Boolean
        Dim cn As New SqlConnection(ConnString)
        Dim cmd As New SqlCommand
        Dim strSql As String
        Dim transaction As SqlTransaction
        Dim PhysicalInventoryId As Integer = -1
        Dim BoxesScaneed As Integer
        Dim BoxesRepeated As Integer
        Dim BoxesFound As Integer
        Dim BoxesNotRecerved As Integer
        Dim InventoryItems As Object
        Dim InventoryItemsQueryIn As Object
        Dim itemsArray As Object
        Dim itemsList As New List(Of Object)
        Dim rowItem As DataRow
        Dim rows() As DataRow
        Dim rowList As Object
        Try
            If Not dtInventoryItems Is Nothing AndAlso dtInventoryItems.Rows.Count > 0 Then
                BoxesFound = 0
                BoxesNotRecerved = 0
                InventoryItemsQueryIn = ""
                For index = 0 To dtInventoryItems.Rows.Count - 1
                    rowItem = dtInventoryItems.Rows.Item(index)
                    ' Two lists are built from the same rows: a quoted list such as 'A1','B2' for
                    ' the duplicate check below and a bare list such as A1,B2 that is passed as a
                    ' parameter and split by the database.
                    InventoryItems = InventoryItems + "'" & rowItem("Identifier").ToString.Trim.Replace("'", "''") & "',"
                    InventoryItemsQueryIn = InventoryItemsQueryIn & rowItem("Identifier").ToString.Trim & ","
                Next

                ' Left drops the trailing comma that the loop leaves after the last identifier.
                InventoryItems = Left(InventoryItems, InventoryItems.Length - 1)
                InventoryItemsQueryIn = Left(InventoryItemsQueryIn, InventoryItemsQueryIn.ToString.Length - 1)

                ' Both counts run on their own connections before this method's transaction is
                ' opened.
                BoxesFound = GetCountBoxesLost(InventoryItemsQueryIn)
                BoxesNotRecerved = GetCountBoxesNotReccived(InventoryItemsQueryIn, dtInventoryItems.Rows.Count)

                BoxesScaneed = dtInventoryItems.Rows.Count
                BoxesRepeated = 0

                ' Splitting the quoted list keeps the quotes on each item, so each Distinct value
                ' such as 'A1' can go straight into the DataTable.Select filter as a string
                ' literal.
                itemsArray = InventoryItems.ToString.Split(",")
                itemsList.AddRange(itemsArray)

                rowList = (From i In itemsList Select i).Distinct()

                For Each identifier As String In rowList
                    rows = dtInventoryItems.Select("Identifier = " & identifier.ToString & "")
                    ' Each repeated identifier adds all of its occurrences, not just the extras:
                    ' A1 scanned three times and B2 once give BoxesRepeated 3.
                    If rows.Length > 1 Then
                        BoxesRepeated = BoxesRepeated + (rows.Length)
                    End If
                Next

                cn.Open()
                transaction = cn.BeginTransaction
                cmd.Connection = cn
                cmd.Transaction = transaction
                cmd.CommandType = CommandType.Text
                cmd.CommandTimeout = 900

                ' Without a flower type, the newest open inventory for the zone is taken whatever
                ' its type; with one, only an open inventory opened for that type qualifies.
                If flowerTypeId = -1 Then
                    strSql = "SELECT ISNULL(PhysicalInventoryId,-1) FROM tblFlowersPhysicalInventories WHERE FinishedDate IS NULL AND ZoneId = " & ZoneId.ToString & " ORDER BY PhysicalInventoryId DESC"
                Else
                    strSql = " SELECT ISNULL(PhysicalInventoryId,-1) FROM tblFlowersPhysicalInventories "
                    strSql &= " WHERE FinishedDate IS NULL AND ZoneId = " & ZoneId.ToString & "  AND FlowerTypeId = " & flowerTypeId.ToString & " ORDER BY PhysicalInventoryId DESC"
                End If

                cmd.CommandText = strSql
                ' ExecuteScalar returns Nothing when no open inventory matches, and the If
                ' operator turns that into -1.
                PhysicalInventoryId = CInt(If(cmd.ExecuteScalar(), -1))
                If Not PhysicalInventoryId = -1 Then

                    strSql = ""
                    strSql = " UPDATE tblFlowersPhysicalInventories SET "

                    ' Each counter is incremented rather than overwritten, so several batch files
                    ' scanned during one inventory add up.
                    strSql &= " BoxesScanned = BoxesScanned + " & BoxesScaneed.ToString()
                    strSql &= " ,BoxesRepeated = BoxesRepeated + " & BoxesRepeated.ToString
                    strSql &= " ,BoxesSuccessfull = BoxesSuccessfull + " & BoxesSuccessfull.ToString()
                    strSql &= " ,BoxesFound = BoxesFound + " & BoxesFound.ToString()
                    strSql &= " ,BoxesNotRecerved = BoxesNotRecerved + " & BoxesNotRecerved.ToString()

                    strSql &= " WHERE PhysicalInventoryId = " & PhysicalInventoryId.ToString
                End If

                cmd.CommandText = strSql
                cmd.ExecuteNonQuery()
                transaction.Commit()
            End If
        Catch ex As Exception
            If transaction IsNot Nothing Then
                transaction.Rollback()
            End If
            Throw ex
        Finally
            If cn.State = ConnectionState.Open Then
                cn.Close()
            End If

            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Counts inventory rows whose item identifier is in the comma-separated list and whose
    ''' DumpingReasonId is 5. The list is split by dbo.Split into a table variable and joined
    ''' through tblInventoryItems, so one identifier can count more than once if it matches several
    ''' inventory rows.
    ''' </summary>
    Private Function GetCountBoxesLost(ByVal InventoryItemIds As String) As Integer
        Dim boxesLost As Integer
        Dim strSql As String = " DECLARE @Identifiers TABLE(Identifier nvarchar(200));"
        ' VARCHAR with no length declared holds a single character, which is enough for the comma
        ' separator.
        strSql &= " DECLARE @SplitBy VARCHAR = ',';"
        strSql &= " INSERT INTO @Identifiers "
        strSql &= " SELECT  Data FROM [dbo].[Split](@InventoryItemIds, @SplitBy)"
        strSql &= " SELECT ISNULL(COUNT(*),0) "
        strSql &= " FROM tblFlowersInventory "
        strSql &= " INNER JOIN tblInventoryItems ON tblFlowersInventory.InventoryItemId = tblInventoryItems.InventoryItemId "
        strSql &= " INNER JOIN @Identifiers AS Tv1 ON tblInventoryItems.Identifier = Tv1.Identifier "
        strSql &= " WHERE DumpingReasonId = 5 "
        ' The identifier list is sent as a parameter rather than concatenated into the text, so
        ' the database splits the raw list.
        Using cn As New SqlConnection(ConnString), cmd As New SqlCommand(strSql, cn)
            cmd.Parameters.AddWithValue("@InventoryItemIds", InventoryItemIds)
            cn.Open()
            boxesLost = CInt(cmd.ExecuteScalar())
        End Using
        Return boxesLost
    End Function

    ''' <summary>
    ''' Returns how many scanned items have no matching inventory row: TotalItems minus the joined
    ''' row count. For example 10 scans of which 8 match one row each give 2; because the join
    ''' counts rows, identifiers that match several rows or are scanned twice can push the result
    ''' below the true number, even below zero.
    ''' </summary>
    Private Function GetCountBoxesNotReccived(ByVal InventoryItemIds As Object, ByVal TotalItems As Integer) As Integer
        Dim boxesReceived As Integer
        Dim strSql As String = " DECLARE @Identifiers TABLE(Identifier nvarchar(200));"
        strSql &= " DECLARE @SplitBy VARCHAR = ',';"
        strSql &= " INSERT INTO @Identifiers "
        strSql &= " SELECT  Data FROM [dbo].[Split](@InventoryItemIds, @SplitBy)"
        strSql &= " SELECT ISNULL(COUNT(*),0) "
        strSql &= " FROM tblFlowersInventory "
        strSql &= " INNER JOIN tblInventoryItems ON tblFlowersInventory.InventoryItemId = tblInventoryItems.InventoryItemId "
        strSql &= " INNER JOIN @Identifiers AS Tv1 ON tblInventoryItems.Identifier = Tv1.Identifier "
        Using cn As New SqlConnection(ConnString), cmd As New SqlCommand(strSql, cn)
            cmd.Parameters.AddWithValue("@InventoryItemIds", InventoryItemIds.ToString)
            cn.Open()
            boxesReceived = CInt(cmd.ExecuteScalar())
        End Using
        Return TotalItems - boxesReceived
    End Function

    ''' <summary>
    ''' Records each box in dtBoxesLost against the newest open physical inventory for the zone
    ''' taken from the first row, writing ReasonId as the box status, and adds the row count to
    ''' BoxesLost, all in one transaction. Every row needs ZoneId and InventoryItemId, and the table
    ''' is assumed to hold a single zone. An empty or Nothing table returns True without opening a
    ''' connection.
    ''' </summary>
    Private Function InsertBoxLost(ByVal dtBoxesLost As DataTable, ByVal ReasonId As Integer) As Boolean
        Dim sbCommand As New StringBuilder
        Dim cn As New SqlConnection(ConnString)
        Dim cmd As New SqlCommand
        Dim transaction As SqlTransaction
        Dim ReturnedBoxes, SkippedBoxes As Integer
        Dim PhysicalInventoryId As Integer = -1
        Dim Result As Boolean = True
        Dim ZoneId As Integer

        Try
            If dtBoxesLost Is Nothing OrElse dtBoxesLost.Rows.Count = 0 Then
                Return True
            End If

            ' The zone comes from the first row only, and the lookup below does not filter by
            ' flower type.
            ZoneId = CInt(dtBoxesLost.Rows(0)("ZoneId").ToString())

            cn.Open()
            transaction = cn.BeginTransaction
            cmd.Connection = cn
            cmd.Transaction = transaction
            cmd.CommandType = CommandType.Text
            cmd.CommandTimeout = 900

            sbCommand.Clear()
            sbCommand.Append("SELECT ISNULL(PhysicalInventoryId,-1) FROM tblFlowersPhysicalInventories ")
            sbCommand.Append("WHERE FinishedDate IS NULL AND ZoneId = ").Append(ZoneId.ToString).Append(" ")
            sbCommand.Append("ORDER BY PhysicalInventoryId DESC")
            cmd.CommandText = sbCommand.ToString
            PhysicalInventoryId = CInt(If(cmd.ExecuteScalar(), -1))
            ' When no inventory is open, nothing is inserted or incremented, but the empty
            ' transaction is still committed and True is returned.
            If Not PhysicalInventoryId = -1 Then

                For Each Box As DataRow In dtBoxesLost.Rows
                    sbCommand.Clear()
                    sbCommand.Append("INSERT INTO tblFlowersPhysicalInventoryBoxes (FlowerPhysicalInventoryBoxesId, PhysicalInventoryId,InventoryItemId,Status) ")
                    sbCommand.Append("VALUES ( ")
                    ' NEWID() gives each box record its own GUID key, so the same box can be
                    ' recorded more than once.
                    sbCommand.Append("NEWID(), ")
                    sbCommand.Append(PhysicalInventoryId.ToString).Append(", ")
                    sbCommand.Append("'").Append(Box("InventoryItemId").ToString).Append("', ")
                    sbCommand.Append(ReasonId.ToString).Append(")")
                    cmd.CommandText = sbCommand.ToString
                    cmd.ExecuteNonQuery()
                Next

                sbCommand.Clear()
                ' BoxesLost grows by the number of rows passed in, matching the one insert per row
                ' above.
                sbCommand.Append("UPDATE tblFlowersPhysicalInventories SET BoxesLost = BoxesLost + ")

                sbCommand.Append(dtBoxesLost.Rows.Count.ToString).Append(" ")
                sbCommand.Append("WHERE PhysicalInventoryId = ").Append(PhysicalInventoryId.ToString)
                cmd.CommandText = sbCommand.ToString
                cmd.ExecuteNonQuery()
            End If

            transaction.Commit()
        Catch ex As Exception
            Result = False
            If transaction IsNot Nothing Then
                transaction.Rollback()
            End If
            Throw ex
        Finally
            If cn.State = ConnectionState.Open Then
                cn.Close()
            End If

            cmd.Dispose()
            cn.Dispose()
        End Try
        Return Result
    End Function

    ''' <summary>
    ''' Adds CountSkipBoxes to BoxesNoReturn of the newest open physical inventory for the zone,
    ''' using the caller's command. It neither opens, commits nor closes anything, so it runs inside
    ''' whatever connection and transaction the caller has set on that command, and overwrites the
    ''' command's CommandText. When no inventory is open, nothing is written and True is still
    ''' returned.
    ''' </summary>
    Private Function InsertCountSkipBoxes(ByVal CountSkipBoxes As Integer, ByVal ZoneId As Integer, ByVal command As SqlCommand) As Boolean
        Dim sbCommand As New StringBuilder
        Dim PhysicalInventoryId As Integer = -1
        Dim Result As Boolean = True

        Try
            sbCommand.Clear()
            sbCommand.Append("SELECT ISNULL(PhysicalInventoryId,-1) FROM tblFlowersPhysicalInventories ")
            sbCommand.Append("WHERE FinishedDate IS NULL AND ZoneId = ").Append(ZoneId.ToString).Append(" ")
            sbCommand.Append("ORDER BY PhysicalInventoryId DESC")
            command.CommandText = sbCommand.ToString
            PhysicalInventoryId = CInt(If(command.ExecuteScalar(), -1))
            If Not PhysicalInventoryId = -1 Then
                sbCommand.Clear()
                sbCommand.Append("UPDATE tblFlowersPhysicalInventories SET BoxesNoReturn = BoxesNoReturn + ")
                sbCommand.Append(CountSkipBoxes.ToString).Append(" ")
                sbCommand.Append("WHERE PhysicalInventoryId = ").Append(PhysicalInventoryId.ToString)
                command.CommandText = sbCommand.ToString
                command.ExecuteNonQuery()
            End If

            Result = True
        Catch ex As Exception
            Result = False
            Throw ex
        Finally
            'Nothing to do
        End Try
        Return Result
    End Function

    ''' <summary>
    ''' Returns True when the zone has an inventory row with FinishedDate NULL, for the given flower
    ''' type or, with -1, for any type.
    ''' </summary>
    Public Function IsPhysicalFlowerInventoryStartedByFlowerType(ByVal ZoneId As Integer, Optional ByVal flowerTypeId As Integer = -1) As Boolean
        Dim PhysicalInventoryStarted As Boolean = False
        Dim sbCommand As New StringBuilder
        Dim cn As New SqlConnection(ConnString)
        Dim cmd As New SqlCommand

        Try
            cn.Open()
            cmd.Connection = cn
            cmd.CommandType = CommandType.Text
            cmd.CommandTimeout = 900

            sbCommand.Clear()
            sbCommand.Append("SELECT FinishedDate FROM tblFlowersPhysicalInventories ")
            sbCommand.Append("WHERE ZoneId = ").Append(ZoneId.ToString)

            If Not flowerTypeId = -1 Then
                sbCommand.Append(" AND FlowerTypeId = ").Append(flowerTypeId.ToString)
            End If

            sbCommand.Append(" AND FinishedDate IS NULL")
            cmd.CommandText = sbCommand.ToString
            ' A matching row makes ExecuteScalar return DBNull for FinishedDate, giving True; with
            ' no row it returns Nothing, which IsDBNull reports as False.
            PhysicalInventoryStarted = IIf(IsDBNull(cmd.ExecuteScalar()), True, False)
        Catch ex As Exception

            Throw ex

        Finally
            If cn.State = ConnectionState.Open Then
                cn.Close()
            End If
            cmd.Dispose()
            cn.Dispose()
        End Try
        Return PhysicalInventoryStarted
    End Function

    ''' <summary>
    ''' Opens a new physical inventory for the zone: it clears the InPhysicalInventory flags of the
    ''' company's boxes in that zone, optionally for one flower type, checks that no inventory is
    ''' already open, and inserts the new inventory row with the starting missed and over counts.
    ''' The reset, the check and the insert share one transaction, so the exception raised when an
    ''' inventory is already open also rolls back the flag reset.
    ''' </summary>
    Public Sub StartPhysicalFlowerInventory(ByVal CompanyId As Short, ByVal ZoneId As Integer, ByVal StartedBy As String, Optional flowerTypeId As Integer = -1)
        Dim cn As New SqlConnection(ConnString)
        Dim cmd As New SqlCommand
        Dim strSQL As String
        Dim transaction As SqlTransaction
        ' These counts and the next id are taken before the transaction starts, so they reflect
        ' the state before the flags are reset.
        Dim boxesMissed As Integer = CountBoxesMissedInFlowersInventory(CompanyId, ZoneId)
        Dim boxesOver As Integer = CountBoxesOverInFlowersInventory(CompanyId, ZoneId)
        Dim physicalInventoryId As Integer = CInt(GetNextID("tblFlowersPhysicalInventories", "PhysicalInventoryId"))
        Dim ReturnedBoxes As Integer
        Try
            cn.Open()
            transaction = cn.BeginTransaction
            cmd.Connection = cn
            cmd.Transaction = transaction
            cmd.CommandType = CommandType.Text
            cmd.CommandTimeout = 900

            ' The after-update trigger is switched off only around the mass flag reset, so
            ' resetting InPhysicalInventory does not fire it for every row; ALTER TABLE is
            ' transactional in SQL Server, so a rollback also undoes the trigger changes.
            cmd.CommandText = " ALTER TABLE tblFlowersInventory DISABLE TRIGGER tblFlowersInventory_AfterUpdate;"
            cmd.ExecuteNonQuery()

            If flowerTypeId = -1 Then
                ' NULL rather than 0 marks a box as not yet scanned; ScanInFlowersInventory sets
                ' it back to 1.
                strSQL = " UPDATE tblFlowersInventory SET InPhysicalInventory = NULL"
                strSQL &= " WHERE InPhysicalInventory = 1 "
                strSQL &= " AND ZoneId = " & ZoneId.ToString
                strSQL &= " AND CompanyId = " & CompanyId.ToString
            Else
                strSQL = "  UPDATE tblFlowersInventory "
                strSQL &= " SET InPhysicalInventory = NULL "
                strSQL &= " WHERE InPhysicalInventory = 1 "
                strSQL &= " AND ZoneId = " & ZoneId.ToString
                strSQL &= " AND CompanyId = " & CompanyId.ToString
                strSQL &= " AND " & flowerTypeId.ToString & " = dbo.GetBoxFlowerType(tblFlowersInventory.POLineId,tblFlowersInventory.BoxType)  "
            End If
            cmd.CommandText = strSQL
            cmd.ExecuteNonQuery()

            cmd.CommandText = " ALTER TABLE tblFlowersInventory ENABLE TRIGGER tblFlowersInventory_AfterUpdate;"
            cmd.ExecuteNonQuery()

            If flowerTypeId = -1 Then
                cmd.CommandText = "SELECT PhysicalInventoryId FROM tblFlowersPhysicalInventories WHERE ZoneId = " & ZoneId.ToString & " AND FinishedDate IS NULL "
            Else
                cmd.CommandText = "SELECT PhysicalInventoryId FROM tblFlowersPhysicalInventories WHERE ZoneId = " & ZoneId.ToString & " AND FinishedDate IS NULL  AND flowerTypeId = " & flowerTypeId.ToString
            End If
            ' Any row found means an open inventory already exists for this zone, or for this
            ' flower type when one is given, and the throw rolls back the reset made above.
            If cmd.ExecuteScalar() IsNot Nothing Then
                Throw New Exception("The zone '" + GetFlowerStorageZone(ZoneId).Rows(0)("Name") + "' has already a active physical inventory")
            End If

            ' The missed count is stored as BoxesLost and the over count as BoxesOver; the start
            ' date uses the database's offset-adjusted clock like the other timestamps in this
            ' file.
            cmd.CommandText = " INSERT INTO tblFlowersPhysicalInventories (PhysicalInventoryId, ZoneId, StartDate, StartedBy, BoxesOver, BoxesLost,FlowerTypeId) " & _
                " VALUES( " & physicalInventoryId.ToString & "," & ZoneId.ToString & ",dbo.GetDateApplyingOffsetTimeZone(GETUTCDATE())," & DataManagerCommon.FormatSQLString(StartedBy) & "," & boxesOver.ToString & "," & boxesMissed.ToString & ","
            ' -1 stores a NULL FlowerTypeId, meaning the inventory covers all flower types in the
            ' zone.
            If flowerTypeId = -1 Then
                cmd.CommandText &= "NULL)"
            Else
                cmd.CommandText &= flowerTypeId.ToString & ")"
            End If
            cmd.ExecuteNonQuery()

            transaction.Commit()
        Catch ex As Exception
            If transaction IsNot Nothing Then
                transaction.Rollback()
            End If
            Throw (ex)
        Finally
            If cn.State = ConnectionState.Open Then
                cn.Close()
            End If
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Sub

End Class
