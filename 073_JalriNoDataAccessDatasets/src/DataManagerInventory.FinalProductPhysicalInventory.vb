' Records physical counts of final-product inventory and looks up single boxes in flower and
' hardgood inventory, using ADO.NET commands against SQL Server. A count session is a row in
' tblFinalProductPhysicalInventories keyed by a storage zone, which is passed in as Status, and
' optionally by a customer. OpenFinalProductPhysicalInventory inserts a session only when
' HasOpenedPhysicalInventory finds none open. StartFinalProductPhysicalInventory clears the
' counted flag on boxes, the batch-file loaders pass barcodes to the scan methods,
' SetBatchFileLoadedDate stamps the open session, and CloseFinalProductPhysicalInventory writes
' the final totals to it. Each method opens and disposes its own connection, so calls share no
' state except the database.
#Region "Imports"

Imports System.Collections.Generic
Imports System.Text
Imports JalriNo.DataAccess
Imports System.Data.SqlClient
Imports JalriNo.Tools
Imports System.IO
Imports JalriNo.Enums.General
Imports JalriNo.Enums
Imports JalriNo.SupplyChain.DataAccess
Imports System.Linq
Imports JalriNo.BusinessEntities
Imports JalriNo.Inventory.BusinessEntities
Imports JalriNo.BusinessEntities.General

#End Region

Partial Public Class DataManagerInventory
	Inherits DataManagerCommon


	Public Sub StoreBoxesInFinalProductPhysicalInventory(CompanyId As Int16, _
												LineIds As String, Status As Integer, StoredBy As String)

		Dim myConnection As SqlClient.SqlConnection = New SqlClient.SqlConnection(Me.dbConnectionString)

		Dim myCommand As New SqlClient.SqlCommand

		Dim strSQL As String

		Try
			myConnection.Open()
			myCommand.Connection = myConnection
			myCommand.CommandType = CommandType.Text
			' Allows the UPDATE up to 900 seconds before the command times out.
			myCommand.CommandTimeout = 900

			strSQL = "UPDATE tblFinalProductInventory SET DateShipped = NULL "
			strSQL &= ", Status = " & Status.ToString
			strSQL &= ", StoredBy = @StoredBy "
			' A Nothing user is stored as an empty string.
			myCommand.Parameters.AddWithValue("@StoredBy", If(StoredBy, ""))
			Dim lineIdParams As New List(Of String)
			' RemoveEmptyEntries drops the empty pieces left by doubled or trailing commas, so
			' "1,,2," yields two ids.
			Dim lineIdValues() As String = LineIds.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)
			For i As Integer = 0 To lineIdValues.Length - 1
				Dim paramName As String = "@LineId" & i.ToString
				' Each id gets its own BigInt parameter. Trim accepts spaces after commas, and
				' Long.Parse throws on text that is not a number before the command runs, so no
				' rows change in that case.
				myCommand.Parameters.Add(paramName, SqlDbType.BigInt).Value = Long.Parse(lineIdValues(i).Trim)
				lineIdParams.Add(paramName)
			Next
			strSQL &= " WHERE LineId IN (" & String.Join(",", lineIdParams) & ")"
			strSQL &= " AND CompanyId = " & CompanyId.ToString
			' Only rows already flagged as counted are updated.
			strSQL &= " AND InPhysicalInventory = 1 "

			myCommand.CommandText = strSQL
			myCommand.ExecuteNonQuery()


		Catch ex As Exception
			Throw ex
		Finally
			' Runs even when the exception is rethrown, so the connection is always closed and
			' disposed.
			myConnection.Close()
			myCommand.Dispose()
			myConnection.Dispose()
		End Try

	End Sub

	''' <summary>
	''' Reads a whole barcode file, calls ScanInFinalProductInventory once for each non-blank
	''' trimmed line, and then deletes the file. If a scan throws, the exception leaves the loop,
	''' the remaining barcodes are not processed and the file is kept.
	''' </summary>
	Public Sub LoadFinalProductBatchFile(CompanyId As Integer, _
									     FilePath As String, Status As Integer)

		Dim myBarcodeList As New List(Of String)

		Using stream As New StreamReader(FilePath)
			Dim fileStr As String = stream.ReadToEnd

			' Line-break splitting can leave empty entries, such as the one after a final line
			' break. The blank check and the Trim below handle them and also remove any leftover
			' line-feed characters.
			myBarcodeList = fileStr.Split(vbCrLf).ToList
		End Using

		For Each barcode As String In myBarcodeList
			If barcode IsNot Nothing _
			AndAlso barcode.Trim <> "" Then
				barcode = barcode.Trim
				' Each barcode is a separate call, so barcodes processed before a failure keep
				' their effect.
				ScanInFinalProductInventory(CompanyId, barcode, Status)
			End If
		Next

		' Reached only after every barcode has been processed without an exception.
		File.Delete(FilePath)

	End Sub

    ''' <summary>
    ''' Sends the whole file in one call instead of one call per barcode. Line breaks become commas,
    ''' so "A1" CRLF "B2" CRLF gives "A1,B2,". The trailing comma, blank lines and surrounding
    ''' spaces are passed on unchanged to ScanInFinalProductInventory_ProcessInBatch.
    ''' </summary>
    Public Sub LoadFinalProductBatchFile_ProcessInBatch(CompanyId As Integer, ByVal FilePath As String, ByVal Status As Integer)

        Dim barcodeListString2 As String

        Using stream As New StreamReader(FilePath)
            Dim fileStr As String = stream.ReadToEnd
            barcodeListString2 = fileStr.Replace(vbCrLf, ",")
        End Using

        Dim result = ScanInFinalProductInventory_ProcessInBatch(CompanyId, barcodeListString2, Status)
        ' The file is deleted only if the batch call returns without throwing.
        File.Delete(FilePath)


    End Sub

    ''' <summary>
    ''' Starts a count session for a zone (Status) and an optional customer. It returns the new
    ''' PhysicalInventoryId, or -1 when a session is already open or when the INSERT does not affect
    ''' exactly one row.
    ''' </summary>
    Public Function OpenFinalProductPhysicalInventory(ByVal CompanyId As Integer, _
                                                      ByVal User As String, _
                                                      ByVal Status As Integer, _
                                                      ByVal CustomerId As Integer, _
                                                      ByVal Stems As Integer, _
                                                      ByVal Bunches As Integer, _
                                                      ByVal Amount As Single, _
                                                      ByVal Boxes As Integer) As Integer

        Dim myConnection As SqlClient.SqlConnection = New SqlClient.SqlConnection(Me.dbConnectionString)

        Dim myCommand As New SqlClient.SqlCommand

        Dim strSQL As String
        Dim dmShipping As New DataManagerShipping(Me.dbConnectionString)
        Dim ok As Boolean = False
        Dim PhysicalInventoryId As Integer


        ''Verify there is no opened inventory
        If HasOpenedPhysicalInventory(Status, CustomerId) Then
            ''Rollback
            ok = False
            ' -1 tells the caller that nothing was inserted because a session is already open.
            PhysicalInventoryId = -1
        Else

            ' The id is taken from GetNextID before the INSERT and written explicitly into the
            ' row.
            PhysicalInventoryId = GetNextID("tblFinalProductPhysicalInventories", "PhysicalInventoryId")

            strSQL = "INSERT INTO tblFinalProductPhysicalInventories (PhysicalInventoryId, StartDate, StorageZoneId, CustomerId, StorageZone, "
            strSQL &= " InitialBoxes, InitialStems, InitialBunches, "
            strSQL &= " InitialAmount, StartedBy) "
            strSQL &= " VALUES ( "

            strSQL &= PhysicalInventoryId.ToString & ","
            strSQL &= " GETDATE(),"
            strSQL &= Status.ToString & ","
            ' A CustomerId of -1 means all customers and is stored as NULL.
            ' GetOpenedPhysicalInventoryId matches such a session with CustomerId IS NULL.
            strSQL &= IIf(CustomerId <> -1, CustomerId.ToString, "NULL") & ","
            strSQL &= "@StorageZone,"
            ' The zone name is copied from the first row that GetStorageZone returns. If that
            ' table has no rows, Rows(0) throws and nothing is inserted.
            myCommand.Parameters.AddWithValue("@StorageZone", dmShipping.GetStorageZone(CompanyId, Status).Rows(0)("Name").ToString)
            strSQL &= Boxes.ToString & ","
            strSQL &= Stems.ToString & ","
            strSQL &= Bunches.ToString & ","
            ' Invariant culture always writes a decimal point, so 12.5 becomes the SQL literal
            ' 12.5 even under a locale that uses a comma.
            strSQL &= Amount.ToString(System.Globalization.CultureInfo.InvariantCulture) & ","
            strSQL &= "@StartedBy"
            myCommand.Parameters.AddWithValue("@StartedBy", If(User, ""))
            strSQL &= ")"

            Try
                myConnection.Open()

                myCommand.CommandText = strSQL
                myCommand.Connection = myConnection

                ' Any affected-row count other than 1 turns the result into -1. There is no Catch,
                ' so errors from Open or Execute propagate after the Finally block disposes the
                ' objects.
                If myCommand.ExecuteNonQuery = 1 Then
                Else
                    PhysicalInventoryId = -1
                End If
            Finally
                myConnection.Close()

                myCommand.Dispose()
                myConnection.Dispose()
            End Try
        End If

        Return PhysicalInventoryId

    End Function
    ''' <summary>
    ''' Prepares the inventory for physical inventory.
    ''' sets the InPhysicalInventory = NULL 
    ''' </summary>
    Public Sub StartFinalProductPhysicalInventory(CompanyId As Int16, ByVal Status As Integer, _
                                                  ByVal CustomerId As Integer)

        Dim myConnection As SqlClient.SqlConnection = New SqlClient.SqlConnection(Me.dbConnectionString)

        Dim myCommand As New SqlClient.SqlCommand

        Dim strSQL As String

        Dim WorkOrderIdsString As String = ""

        Try
            myConnection.Open()
            myCommand.Connection = myConnection
            myCommand.CommandType = CommandType.Text
            ' Allows this batch up to 1800 seconds, twice the timeout of the other commands here.
            myCommand.CommandTimeout = 1800

            ' For a specific customer, gathers the distinct work orders of boxes in this zone that
            ' belong to that customer's orders, by joining inventory to order lines and order
            ' lines to orders.
            If CustomerId <> -1 Then
                strSQL = "SELECT DISTINCT tblFinalProductInventory.WorkOrderId FROM tblFinalProductInventory INNER JOIN tblOrderLines ON "
                strSQL &= " tblFinalProductInventory.LineId = tblOrderLines.LineId INNER JOIN tblOrders ON "
                strSQL &= " tblOrderLines.OrderId = tblOrders.OrderId "
                strSQL &= " WHERE tblFinalProductInventory.Status = " & Status.ToString
                strSQL &= " AND tblOrders.CustomerId = " & CustomerId.ToString
                Dim dt As DataTable
                ' Runs before the transaction in the later batch begins, so work orders added
                ' between this lookup and the UPDATE are not included.
                dt = GetDataTable(strSQL, 900)
                For Each dr As DataRow In dt.Rows
                    WorkOrderIdsString &= dr("WorkOrderId").ToString & ","
                Next

                ' Drops the trailing comma. For example, work orders 5 and 9 build "5,9," and this
                ' leaves "5,9" for the IN list.
                If WorkOrderIdsString.Length > 0 Then WorkOrderIdsString = WorkOrderIdsString.Substring(0, WorkOrderIdsString.Length - 1)
            End If

            ' Triggers on tblFinalProductInventory are switched off only around this one UPDATE
            ' and back on in the same batch, so resetting InPhysicalInventory does not fire them.
            ' The batch runs in one transaction, so other sessions wait for it and a batch that
            ' does not complete rolls back with the triggers enabled.
            ' Keep any new statement for this table between the two ALTERs only if it should skip
            ' the triggers too.
            strSQL = " SET XACT_ABORT ON; BEGIN TRANSACTION; "
            strSQL &= " ALTER TABLE tblFinalProductInventory DISABLE TRIGGER ALL "
            strSQL &= " UPDATE tblFinalProductInventory SET InPhysicalInventory = NULL "
            strSQL &= " WHERE CompanyId = " & CompanyId.ToString
            strSQL &= " AND InPhysicalInventory = 1"
            strSQL &= " AND Status = " & Status.ToString
            ' When CustomerId is -1, no WorkOrderId filter is added and every counted box of the
            ' company and zone is reset. When no work orders match the customer, no box is reset.
            If WorkOrderIdsString <> "" Then
                strSQL &= " AND WorkOrderId IN (" & WorkOrderIdsString & ")"
            ElseIf CustomerId <> -1 Then
                strSQL &= " AND 1 = 0"
            End If
            strSQL &= " ALTER TABLE tblFinalProductInventory ENABLE TRIGGER ALL "
            strSQL &= " COMMIT TRANSACTION; "

            myCommand.CommandText = strSQL

            ' The whole transaction, including both trigger toggles, is sent to the server in one
            ' round trip.
            myCommand.ExecuteNonQuery()

        Catch ex As Exception
            Throw ex
        Finally
            myConnection.Close()

            myCommand.Dispose()
            myConnection.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Writes the final totals and the finish time to the open session for the zone and customer.
    ''' It returns True only when exactly one still-open row is updated.
    ''' </summary>
    Public Function CloseFinalProductPhysicalInventory(ByVal CompanyId As Integer, _
                                                       ByVal User As String, _
                                                       ByVal Status As Integer, _
                                                       ByVal CustomerId As Integer, _
                                                       ByVal Stems As Integer, _
                                                       ByVal Bunches As Integer, _
                                                       ByVal Amount As Single, _
                                                       ByVal Boxes As Integer) As Boolean

        Dim myConnection As SqlClient.SqlConnection = New SqlClient.SqlConnection(Me.dbConnectionString)

        Dim myCommand As New SqlClient.SqlCommand

        Dim strSQL As String
        Dim dmShipping As New DataManagerShipping(Me.dbConnectionString)
        Dim PhysicalInventoryId As Integer
        Dim ok As Boolean = False


        ' With no open session, the method returns False without touching the database again.
        If HasOpenedPhysicalInventory(Status, CustomerId) = False Then
            Return False
        End If

        ' With CustomerId -1, the check above also counts a customer-specific session, but this
        ' lookup matches only sessions with a NULL customer. It can therefore return -1, in which
        ' case the UPDATE matches no row and the method returns False.
        PhysicalInventoryId = GetOpenedPhysicalInventoryId(Status, CustomerId)

        strSQL = "UPDATE tblFinalProductPhysicalInventories  SET "
        strSQL &= " FinishedDate = GETDATE(),"
        strSQL &= " FinalBoxes = " & Boxes.ToString & ","
        strSQL &= " FinalStems = " & Stems.ToString & ","
        strSQL &= " FinalBunches = " & Bunches.ToString & ","
        strSQL &= " FinalAmount = " & Amount.ToString(System.Globalization.CultureInfo.InvariantCulture) & ","
        strSQL &= " FinishedBy = @FinishedBy"
        myCommand.Parameters.AddWithValue("@FinishedBy", If(User, ""))
        strSQL &= " WHERE PhysicalInventoryId = " & PhysicalInventoryId.ToString & " AND "
        ' Keeps a session from being closed twice. A second call finds FinishedDate set, affects 0
        ' rows and returns False.
        strSQL &= " FinishedDate IS NULL "


        Try
            myConnection.Open()
            myCommand.CommandText = strSQL
            myCommand.Connection = myConnection

            If myCommand.ExecuteNonQuery = 1 Then
                ok = True
            Else
                ok = False
            End If
        Finally
            myConnection.Close()

            myCommand.Dispose()
            myConnection.Dispose()
        End Try


        Return ok


    End Function

    ''' <summary>
    ''' Returns the id of an open session (FinishedDate NULL) for the zone, or -1 if none is open. A
    ''' CustomerId of -1 matches only sessions whose CustomerId IS NULL. With no ORDER BY, the row
    ''' returned when several sessions are open is not fixed.
    ''' </summary>
    Public Function GetOpenedPhysicalInventoryId(ByVal Status As Integer, ByVal CustomerId As Integer) As Integer
        Dim strSQL As String
        strSQL = "SELECT * FROM tblFinalProductPhysicalInventories WHERE "
        strSQL &= " StorageZoneId = " & Status.ToString
        strSQL &= " AND CustomerId " & IIf(CustomerId <> -1, "=" & CustomerId.ToString, " IS NULL")
        strSQL &= " AND FinishedDate IS NULL "
        Dim dt As DataTable = GetDataTable(strSQL)
        If dt.Rows.Count > 0 Then
            Return dt.Rows(0)("PhysicalInventoryId")
        End If

        Return -1

    End Function
    ''' <summary>
    ''' Stamps BatchFileLoadedDate with the server time on the open session. It returns False when
    ''' no session is open or when the UPDATE changes no row.
    ''' </summary>
    Public Function SetBatchFileLoadedDate(ByVal Status As Integer, ByVal CustomerId As Integer) As Boolean
        Dim myConnection As SqlClient.SqlConnection = New SqlClient.SqlConnection(Me.dbConnectionString)

        Dim myCommand As New SqlClient.SqlCommand

        Dim strSQL As String
        Dim PhysicalInventoryId As Integer
        Dim ok As Boolean = False

        Dim PhysicalInventopyIsOpened As Boolean

        PhysicalInventopyIsOpened = HasOpenedPhysicalInventory(Status, CustomerId)

        If PhysicalInventopyIsOpened = False Then
            Return False
        End If

        ' Uses the same HasOpened/GetOpened pair as the close method, so with CustomerId -1 only a
        ' session with a NULL customer is stamped.
        PhysicalInventoryId = GetOpenedPhysicalInventoryId(Status, CustomerId)

        strSQL = "UPDATE tblFinalProductPhysicalInventories SET "
        strSQL &= " BatchFileLoadedDate = GETDATE() "
        strSQL &= " WHERE PhysicalInventoryId = " & PhysicalInventoryId.ToString
        strSQL &= " AND FinishedDate IS NULL "


        Try

            myConnection.Open()

            myCommand.Connection = myConnection
            myCommand.CommandText = strSQL

            ' Any positive count counts as success here, unlike the exact check for 1 used by the
            ' close method.
            If myCommand.ExecuteNonQuery > 0 Then
                ok = True
            Else
                ok = False
            End If
        Catch ex As Exception
            Throw ex
        Finally
            myConnection.Close()
            myCommand.Dispose()
            myConnection.Dispose()
        End Try

        Return ok

    End Function


    ''' <summary>
    ''' Lists every open session for the zone, whatever its customer, with all columns.
    ''' </summary>
    Public Function GetOpenedPhysicalInventories(ByVal Status As Integer) As DataTable
        Dim strSQL As String
        strSQL = "SELECT * FROM tblFinalProductPhysicalInventories WHERE StorageZoneId = " & Status.ToString
        strSQL &= " AND FinishedDate IS NULL"

        Return GetDataTable(strSQL)
    End Function

    ''' <summary>
    ''' Reports whether any session for the zone is still open. When CustomerId is -1, no customer
    ''' filter is added, so an open session for any customer counts.
    ''' </summary>
    Public Function HasOpenedPhysicalInventory(ByVal Status As Integer, _
                                                      ByVal CustomerId As Integer) As Boolean

        Dim myConnection As SqlClient.SqlConnection = New SqlClient.SqlConnection(Me.dbConnectionString)
        Dim myCommand As New SqlClient.SqlCommand

        Dim strSQL As String

        Dim IsOpened As Boolean = False

        strSQL = "SELECT PhysicalInventoryId FROM tblFinalProductPhysicalInventories WHERE "
        strSQL &= " StorageZoneId = " & Status.ToString & " AND "
        If CustomerId <> -1 Then strSQL &= " CustomerId = " & CustomerId.ToString & " AND "
        strSQL &= " FinishedDate IS NULL "

        myConnection.Open()

        Try
            myCommand.Connection = myConnection
            myCommand.CommandText = strSQL

            ' ExecuteScalar returns Nothing only when no row matches, so any matching row counts
            ' as open.
            If myCommand.ExecuteScalar Is Nothing Then
                IsOpened = False
            Else
                IsOpened = True
            End If


        Catch ex As Exception
            Throw ex
        Finally
            myConnection.Close()
            myCommand.Dispose()
            myConnection.Dispose()

        End Try

        Return IsOpened

    End Function

    ''' <summary>
    ''' Ignores the customer completely and gives the same answer as the other overload when it is
    ''' called with CustomerId -1.
    ''' </summary>
    Public Function HasOpenedPhysicalInventory(ByVal Status As Integer) As Boolean

        Dim myConnection As SqlClient.SqlConnection = New SqlClient.SqlConnection(Me.dbConnectionString)
        Dim myCommand As New SqlClient.SqlCommand

        Dim strSQL As String

        Dim IsOpened As Boolean = False

        strSQL = "SELECT PhysicalInventoryId FROM tblFinalProductPhysicalInventories WHERE "
        strSQL &= " StorageZoneId = " & Status.ToString & " AND "
        strSQL &= " FinishedDate IS NULL "

        myConnection.Open()

        Try
            myCommand.Connection = myConnection
            myCommand.CommandText = strSQL

            If myCommand.ExecuteScalar Is Nothing Then
                IsOpened = False
            Else
                IsOpened = True
            End If


        Catch ex As Exception
            Throw ex
        Finally
            myConnection.Close()
            myCommand.Dispose()
            myConnection.Dispose()

        End Try

        Return IsOpened

    End Function
    ''' <summary>
    ''' Resolves a box identifier to its numeric BoxId, reads the box's BoxType, and returns one
    ''' DataTable whose columns depend on that type. It returns Nothing when the type lookup fails.
    ''' </summary>
    Public Function GetFlowerInventoryBox(BoxId As String) As DataTable
        Dim myConnection As SqlClient.SqlConnection = New SqlClient.SqlConnection(Me.dbConnectionString)

        Dim myCommand As New SqlClient.SqlCommand
        Dim BoxIdStr As StringBuilder = New StringBuilder
        Dim BoxType As Integer

        Dim BoxIdInt As Integer?

        ' Get Box Id Int
        Dim dmc As JalriNo.SupplyChain.DataAccess.DBManagerSupplyChain = New JalriNo.SupplyChain.DataAccess.DBManagerSupplyChain(Me.dbConnectionString)
        ' The identifier is turned into the numeric key used in every query below.
        BoxIdInt = dmc.GetBoxIdFromIdentifier(BoxId.ToString)

        ' Get Box Type
        BoxIdStr.AppendFormat(" SELECT BoxType FROM tblFlowersInventory WHERE BoxId = {0}", BoxIdInt.ToString)
        myConnection.Open()
        myCommand.Connection = myConnection
        myCommand.CommandText = BoxIdStr.ToString

        Try
            ' A missing box, a DBNull type or a failed query all end in the Catch or in a failed
            ' conversion. Any exception here sets BoxType to -1, so the method returns Nothing
            ' instead of throwing.
            BoxType = myCommand.ExecuteScalar()
        Catch ex As Exception
            BoxType = -1
        Finally
            myConnection.Close()
            myConnection.Dispose()
            myCommand.Dispose()
        End Try

        If BoxType = -1 Then
            Return Nothing
        End If


        ' The same builder is reused. The text sent below holds the @HistoryMoved assignment
        ' followed by one type-specific SELECT, all in one batch.
        BoxIdStr.Clear()

        BoxIdStr.Append(" Declare @HistoryMoved VARCHAR(MAX)")

        ' Builds an HTML history of the box's unit movements, one fragment per tracking row
        ' ordered by MovementDate. For example, Units 3 gives "3 Units Out to" and -2 gives "-2
        ' Units In to", and a row with no dumping reason shows "Return To Inventory".
        BoxIdStr.Append(" SELECT @HistoryMoved = (SELECT CONCAT('<img src=''../images/dot.gif'' /> ', '<b>', ")
        ' Style 101 gives mm/dd/yyyy and style 108 gives hh:mm:ss. Cutting the result to 16
        ' characters keeps "mm/dd/yyyy hh:mm".
        BoxIdStr.Append(" CAST(CONVERT(varchar, MovementDate, 101) + ' ' + CONVERT(varchar, MovementDate, 108) AS VARCHAR(16)),")
        BoxIdStr.Append(" '</b> ', CAST(Units AS VARCHAR(5)), ' Units ', ")
        BoxIdStr.Append(" CASE WHEN Units > 0 THEN 'Out to ' ELSE 'In to ' END,")
        BoxIdStr.Append(" '<b>', RTRIM(ISNULL(tblFlowerDumpingReasons.Name, 'Return To Inventory')), ")
        BoxIdStr.Append(" '.</b> ', 'It was <b>', CAST(DATEDIFF(DAY, MovementDate, GETDATE()) AS VARCHAR(5)), ")
        BoxIdStr.Append(" '</b> days ago. <br><b>&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;', ")
        BoxIdStr.Append(" CAST(DATEDIFF(DAY, MovementDate, GETDATE()) AS VARCHAR(5)), ")
        BoxIdStr.Append(" '</b> days in inventory.<br><br>'")
        BoxIdStr.Append(" ) AS Box")

        BoxIdStr.Append(" FROM tblFlowersUnitsTracking ")
        BoxIdStr.Append(" INNER JOIN tblFlowersInventory ON tblFlowersUnitsTracking.BoxId = tblFlowersInventory.BoxId")
        BoxIdStr.Append(" LEFT OUTER JOIN tblFlowerDumpingReasons ON tblFlowersUnitsTracking.ReasonId = tblFlowerDumpingReasons.DumpingReasonId")
        BoxIdStr.AppendFormat(" WHERE tblFlowersInventory.BoxId = {0}", BoxIdInt.ToString)
        BoxIdStr.Append(" ORDER BY MovementDate ASC")
        ' FOR XML PATH('') concatenates the fragments into one value. Reading it back with
        ' .value('.') returns the markup as plain text instead of XML-escaped text.
        BoxIdStr.Append(" FOR XML PATH(''), TYPE")
        BoxIdStr.Append(" ).value('.', 'VARCHAR(MAX)');")


        ' Each branch selects columns for its box type and labels them with a literal POType. A
        ' BoxType that matches none of the three branches appends no SELECT of box columns.
        If BoxType = FlowerBoxTypes.Flowers Then

            BoxIdStr.Append(" SELECT tblFlowersInventory.BoxId, tblFlowerColors.Name AS Color, tblFlowerTypes.Name AS Flower, tblFlowerGrades.Name AS Grade, tblFlowers.Variety AS Variety, ")
            BoxIdStr.Append(" tblFlowerOrderLines.BoxCode, tblFlowerOrderLines.Pack, tblFlowersInventory.DumpingReasonId, tblFlowerOrders.POId AS PONumber, tblFlowerOrders.Reference, tblFlowerOrders.DueDate, tblVendors.Name AS Vendor, tblFlowerStorageZones.Name AS Zone, '0' AS POType, ")
            BoxIdStr.Append(" tblFlowersInventory.DateOut, tblFlowersInventory.DateReturned, tblFlowersInventory.DateCreated, tblFlowersInventory.DumpingReasonId, tblFlowersInventory.InPhysicalInventory,ISNULL(tblFlowersInventory.MoveBoxesBy,'') AS EmpleoyeeOut,")
            BoxIdStr.Append(" tblFlowerDumpingReasons.Name AS DumpingReason, tblFlowerTypes.TypeId, tblFlowerColors.ColorId, tblFlowerGrades.GradeId, tblFlowers.FlowerId AS VarietyId,")
            ' EmpleoyeeReturn is the MoveBoxesBy of the most recent entry in the tracking log, or
            ' an empty string when the log has none.
            BoxIdStr.AppendFormat(" ISNULL( (SELECT TOP 1 MoveBoxesBy FROM tblFlowersInventoryTrackingLog WHERE BoxId = {0} ORDER BY MovementDate DESC),'') AS EmpleoyeeReturn,", BoxIdInt.ToString)
            ' PackInventory is the net sum of all tracked units for the box.
            BoxIdStr.AppendFormat(" (SELECT SUM(Units) Units FROM tblFlowersUnitsTracking WHERE BoxId = {0} ) AS PackInventory", BoxIdInt.ToString)
            BoxIdStr.Append(" ,@HistoryMoved AS InventoryMoved ")

            BoxIdStr.Append(" FROM tblFlowersInventory INNER JOIN ")
            BoxIdStr.Append(" tblFlowerOrderLines ON tblFlowersInventory.POLineId = tblFlowerOrderLines.POLineId INNER JOIN ")
            BoxIdStr.Append(" tblFlowerColors ON tblFlowerOrderLines.ColorId = tblFlowerColors.ColorId INNER JOIN ")
            BoxIdStr.Append(" tblFlowerGrades ON tblFlowerOrderLines.GradeId = tblFlowerGrades.GradeId INNER JOIN ")
            BoxIdStr.Append(" tblFlowerTypes ON tblFlowerOrderLines.TypeId = tblFlowerTypes.TypeId INNER JOIN ")
            BoxIdStr.Append(" tblFlowers ON tblFlowerOrderLines.VarietyId = tblFlowers.FlowerId INNER JOIN ")
            BoxIdStr.Append(" tblFlowerOrders ON tblFlowerOrderLines.FlowerOrderId = tblFlowerOrders.FlowerOrderId INNER JOIN ")
            BoxIdStr.Append(" tblFlowerStorageZones ON tblFlowersInventory.ZoneId = tblFlowerStorageZones.ZoneId INNER JOIN tblVendors ON ")
            BoxIdStr.Append(" tblVendors.VendorId = tblFlowerOrders.VendorId LEFT OUTER JOIN ")
            BoxIdStr.Append(" tblFlowerDumpingReasons ON tblFlowersInventory.DumpingReasonId = tblFlowerDumpingReasons.DumpingReasonId ")
            BoxIdStr.AppendFormat(" WHERE tblFlowersInventory.BoxId = {0} ", BoxIdInt.ToString)

        ElseIf BoxType = FlowerBoxTypes.Products Then

            BoxIdStr.Append(" SELECT tblFlowersInventory.BoxId, tblFlowersInventory.DumpingReasonId, tblProductOrderLines.RecipeId, tblProductOrderLines.ProductId, tblProductOrderLines.Name, tblProductOrderLines.Pack, ")
            BoxIdStr.Append(" tblProductOrderLines.BoxCode, tblFlowerOrders.POId AS PONumber, tblFlowerOrders.DueDate, tblVendors.Name AS Vendor, tblFlowerOrders.Reference, tblFlowerStorageZones.Name AS Zone, '1' AS POType, ")
            BoxIdStr.Append(" tblFlowersInventory.DateOut, tblFlowersInventory.DateReturned, tblFlowersInventory.DateCreated, tblFlowersInventory.DumpingReasonId, tblFlowersInventory.InPhysicalInventory,ISNULL(tblFlowersInventory.MoveBoxesBy,'') AS EmpleoyeeOut, ")
            BoxIdStr.Append(" tblFlowerDumpingReasons.Name AS DumpingReason,")
            BoxIdStr.AppendFormat(" ISNULL( (SELECT TOP 1 MoveBoxesBy FROM tblFlowersInventoryTrackingLog WHERE BoxId = {0} ORDER BY MovementDate DESC),'') AS EmpleoyeeReturn,", BoxIdInt.ToString)
            BoxIdStr.AppendFormat(" (SELECT SUM(Units) Units FROM tblFlowersUnitsTracking WHERE BoxId = {0} ) AS PackInventory", BoxIdInt.ToString)
            BoxIdStr.Append(" ,@HistoryMoved AS InventoryMoved ")
            BoxIdStr.Append(" FROM tblFlowersInventory INNER JOIN ")
            BoxIdStr.Append(" tblProductOrderLines ON tblFlowersInventory.POLineId = tblProductOrderLines.POLineId INNER JOIN ")
            BoxIdStr.Append(" tblFlowerOrders ON tblProductOrderLines.FlowerOrderId = tblFlowerOrders.FlowerOrderId INNER JOIN ")
            BoxIdStr.Append(" tblFlowerStorageZones ON tblFlowersInventory.ZoneId = tblFlowerStorageZones.ZoneId INNER JOIN tblVendors ON ")
            BoxIdStr.Append(" tblVendors.VendorId = tblFlowerOrders.VendorId LEFT OUTER JOIN ")
            BoxIdStr.Append(" tblFlowerDumpingReasons ON tblFlowersInventory.DumpingReasonId = tblFlowerDumpingReasons.DumpingReasonId ")
            BoxIdStr.AppendFormat(" WHERE tblFlowersInventory.BoxId = {0}", BoxIdInt.ToString)

        ElseIf BoxType = FlowerBoxTypes.Harvest Then

            ' The harvest branch returns neither PackInventory nor the InventoryMoved history,
            ' even though @HistoryMoved is still computed.
            BoxIdStr.Append("SELECT tblFlowersInventory.BoxId, tblFlowersInventory.DumpingReasonId, tblFlowerStorageZones.Name AS Zone, '2' AS POType, ")
            BoxIdStr.Append(" tblFlowersInventory.DateOut, tblFlowersInventory.DateReturned, tblFlowersInventory.DateCreated, tblFlowersInventory.DumpingReasonId,ISNULL(tblFlowersInventory.MoveBoxesBy,'') AS EmpleoyeeOut,")
            BoxIdStr.Append(" tblFlowersInventory.InPhysicalInventory, tblFlowerDumpingReasons.Name AS DumpingReason, tblFarmHarvestReceptions.FarmHarvestReceptionPackCode AS BoxSizeCode, ")
            BoxIdStr.Append(" qryFlowers.FlowerType, tblFarmHarvestReceptions.ReceptionDate, qryFlowers.TypeId, tblFarmHarvestReceptions.FlowerVarietyId, ")
            BoxIdStr.Append(" qryFlowers.PrimaryColorId,")
            BoxIdStr.AppendFormat(" ISNULL( (SELECT TOP 1 MoveBoxesBy FROM tblFlowersInventoryTrackingLog WHERE BoxId = {0} ORDER BY MovementDate DESC),'') AS EmpleoyeeReturn", BoxIdInt.ToString)
            BoxIdStr.Append(" FROM tblFlowersInventory INNER JOIN")
            BoxIdStr.Append(" tblFlowerStorageZones ON tblFlowersInventory.ZoneId = tblFlowerStorageZones.ZoneId INNER JOIN")
            ' For harvest boxes, POLineId holds a FarmHarvestReceptionId instead of an order line.
            BoxIdStr.Append(" tblFarmHarvestReceptions ON tblFlowersInventory.POLineId = tblFarmHarvestReceptions.FarmHarvestReceptionId INNER JOIN")
            BoxIdStr.Append(" qryFlowers ON tblFarmHarvestReceptions.FlowerVarietyId = qryFlowers.FlowerId LEFT OUTER JOIN")
            BoxIdStr.Append(" tblFlowerDumpingReasons ON tblFlowersInventory.DumpingReasonId = tblFlowerDumpingReasons.DumpingReasonId")
            BoxIdStr.AppendFormat(" WHERE tblFlowersInventory.BoxId = {0}", BoxIdInt.ToString)

        End If

        Return GetDataTable(BoxIdStr.ToString)

    End Function
    ''' <summary>
    ''' Returns a hardgood box's order, vendor and zone details by numeric BoxId. Because every join
    ''' is INNER, a box that lacks any of the related rows returns no row.
    ''' </summary>
    Public Function GetHardgoodInventoryBox(BoxId As Long) As DataTable
        Dim strSQL As String

        strSQL = " SELECT tblHardgoodsInventory.BoxId, tblHardgoodOrderLines.HardgoodId, tblHardgoodOrderLines.Type, tblHardgoodOrderLines.Name, tblHardgoodOrderLines.Pack, "
        strSQL &= " tblHardgoodOrders.POId AS PONumber, tblVendors.Name AS Vendor, tblHardgoodStorageZones.Name AS Zone, tblHardgoodOrders.Reference, "
        strSQL &= " tblHardgoodOrders.DueDate, '2' AS POType, tblHardgoodsInventory.InPhysicalInventory, tblHardgoodsInventory.DateCreated  "
        strSQL &= " FROM tblHardgoodsInventory INNER JOIN "
        strSQL &= " tblHardgoodOrderLines ON tblHardgoodsInventory.POLineId = tblHardgoodOrderLines.POLineId INNER JOIN "
        strSQL &= " tblHardgoodOrders ON tblHardgoodOrderLines.HardgoodOrderId = tblHardgoodOrders.HardgoodOrderId INNER JOIN "
        strSQL &= " tblHardgoodStorageZones ON tblHardgoodsInventory.ZoneId = tblHardgoodStorageZones.ZoneId INNER JOIN "
        strSQL &= " tblVendors ON tblHardgoodOrders.VendorId = tblVendors.VendorId "
        strSQL &= " WHERE tblHardgoodsInventory.BoxId = " & BoxId.ToString

        Return GetDataTable(strSQL)

    End Function
    ''' <summary>
    ''' Returns every tracking row of a hardgood box along with its dumping reason name. The INNER
    ''' JOIN leaves out rows whose DumpingReasonId is NULL or has no matching reason.
    ''' </summary>
    Public Function GetHardgoodUnitsTracking(BoxId As Long) As DataTable
        Dim strSQL As String

        strSQL = " SELECT tblHardgoodUnitsTracking.*, dbo.tblHardgoodDumpingReasons.Name AS DumpingReason "
        strSQL &= " FROM  tblHardgoodUnitsTracking INNER JOIN tblHardgoodDumpingReasons "
        strSQL &= " ON tblHardgoodUnitsTracking.DumpingReasonId = dbo.tblHardgoodDumpingReasons.DumpingReasonId "
        strSQL &= " WHERE BoxId = " & BoxId.ToString

        Return GetDataTable(strSQL)
    End Function
    ''' <summary>
    ''' Runs the MoveFlowerBoxesInLine stored procedure with the caller's parameters and, when a
    ''' batch is given, recalculates that batch. Both calls share one transaction, so either both
    ''' take effect or neither does.
    ''' </summary>
    Public Sub MoveFlowerBoxesInLine(ByVal ScanOrder As Integer?, ByVal ParamArray ArrayParameters() As SqlClient.SqlParameter)

        Dim myConnection As SqlClient.SqlConnection = New SqlClient.SqlConnection(Me.dbConnectionString)
        Dim myTransaction As SqlTransaction = Nothing
        Dim myCommand As New SqlClient.SqlCommand

        Try


            myConnection.Open()

            myTransaction = myConnection.BeginTransaction

            myCommand.Connection = myConnection
            myCommand.CommandType = CommandType.Text
            myCommand.Transaction = myTransaction
            myCommand.CommandTimeout = 900

            myCommand.CommandType = CommandType.StoredProcedure
            myCommand.CommandText = "MoveFlowerBoxesInLine"
            ' The caller's SqlParameter objects are added to this command, so they must not
            ' already belong to another command's parameter collection.
            myCommand.Parameters.Clear()

            If ArrayParameters IsNot Nothing Then
                For Each p As SqlClient.SqlParameter In ArrayParameters
                    myCommand.Parameters.Add(p)
                Next
            End If

            myCommand.ExecuteNonQuery()

            ' Nothing or -1 means no production batch, and then the recalculation is skipped.
            If ScanOrder IsNot Nothing _
            AndAlso ScanOrder <> -1 Then

                myCommand.CommandText = "tblProductionPlanningOrdersBatch_UpdateCalculatedColumns"
                myCommand.CommandType = CommandType.StoredProcedure
                ' Clears the move parameters so that only the batch id is passed to the second
                ' procedure.
                myCommand.Parameters.Clear()

                myCommand.Parameters.Add("@ProductionPlanningOrderBatchId", ScanOrder)

                myCommand.ExecuteNonQuery()

            End If

            ' Commits only after both procedures have succeeded.
            myTransaction.Commit()

        Catch ex As Exception
            ' Rolls back the move if either call fails. The bare Throw keeps the original stack
            ' trace.
            If myTransaction IsNot Nothing Then myTransaction.Rollback()
            Throw
        Finally
            myConnection.Close()
            If myTransaction IsNot Nothing Then myTransaction.Dispose()
            myCommand.Dispose()
            myConnection.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Marks the undumped boxes of one PO line and box type with StatusId 2 as moved out: it sets
    ''' the dumping reason, user, date, customer group, product and batch, then recalculates the
    ''' batch when one is given. The two commands run without a transaction, so the UPDATE stays
    ''' applied if the recalculation fails.
    ''' </summary>
    Public Sub MoveFlowerBoxesInLine(POLineId As Int32, DumpingReasonId As Integer, CustomerGroupId As Integer, ProductId As Integer, BoxTypeId As Integer,
									 DateOut As Date, UserName As String, ScanOrder As Integer)
		Dim cn As System.Data.SqlClient.SqlConnection = New SqlClient.SqlConnection(Me.dbConnectionString)
		Dim cmd As New SqlClient.SqlCommand
		Dim sSQL As String


		cn.Open()
		cmd.Connection = cn
		cmd.CommandTimeout = 900
		Try

			' Sets the session context info to the marker string through SetContextInfo before the
			' UPDATE, and the end of the batch clears it again. This way the marker covers only
			' this statement on the connection.
			sSQL = " DECLARE @ContextInfo varbinary(128); "
			sSQL += " SET @ContextInfo = CONVERT(varbinary(128),'OverrideDateTimeColumns') "
			sSQL += " exec SetContextInfo @ContextInfo; "

			sSQL += " UPDATE tblFlowersInventory SET "
			sSQL += " InPhysicalInventory = NULL,"
			sSQL += " DumpingReasonId = " & DumpingReasonId.ToString & ","
			sSQL += " MoveBoxesBy = @MoveBoxesBy,"
			' UserName.ToString throws on Nothing. That happens inside the Try, before any SQL
			' runs.
			cmd.Parameters.AddWithValue("@MoveBoxesBy", UserName.ToString)
			' New Date (DateTime.MinValue) means that no date was supplied, and the server's
			' GETDATE() is used instead.
			If DateOut <> New Date Then
				sSQL += " DateOut = @DateOut,"
				cmd.Parameters.AddWithValue("@DateOut", DateOut)
			Else
				sSQL += " DateOut = GETDATE(),"
			End If

			' For CustomerGroupId and ProductId, -1 clears the column to NULL instead of writing
			' the value.
			If CustomerGroupId <> -1 Then
				sSQL += " CustomerGroupId = " & CustomerGroupId.ToString & ","
			Else
				sSQL += " CustomerGroupId = NULL,"
			End If

			If ProductId <> -1 Then
				sSQL += " ProductId = " & ProductId.ToString & ","
			Else
				sSQL += " ProductId = NULL, "
			End If

			If ScanOrder <> -1 Then
				' This is the last column in the SET list, so no comma follows it.
				sSQL += " ProductionPlanningOrderBatchId = " & ScanOrder.ToString
			Else
				sSQL += " ProductionPlanningOrderBatchId = NULL"
			End If
			sSQL += " WHERE POLineId = " & POLineId.ToString
			sSQL += " AND BoxType = " & BoxTypeId.ToString
			' The UPDATE always writes a non-null DumpingReasonId, so the same rows no longer
			' match this filter afterwards and a repeated call updates nothing.
			sSQL += " AND DumpingReasonId IS NULL "
			sSQL += " AND StatusId = 2 "
			sSQL += " SET @ContextInfo = CONVERT(varbinary(128),'')"
			sSQL += " exec SetContextInfo @ContextInfo;"

			cmd.CommandText = sSQL
			cmd.ExecuteNonQuery()
			' Reuses the same command. Clearing its parameters drops @MoveBoxesBy and @DateOut
			' before the batch id is added.
			If ScanOrder <> -1 Then
				cmd.CommandText = "tblProductionPlanningOrdersBatch_UpdateCalculatedColumns"
				cmd.CommandType = CommandType.StoredProcedure
				cmd.Parameters.Clear()

				cmd.Parameters.Add("@ProductionPlanningOrderBatchId", ScanOrder)

				cmd.ExecuteNonQuery()
			End If

		Catch ex As Exception
			Throw ex
		Finally
			cn.Close()
			cn.Dispose()
			cmd.Dispose()
		End Try


	End Sub

End Class
