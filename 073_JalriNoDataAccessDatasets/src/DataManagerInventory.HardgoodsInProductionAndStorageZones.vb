Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Globalization
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Common.DataAccess
Imports JalriNo.Inventory.BusinessEntities
Imports JalriNo.DataAccess
Imports System.Text
Imports JalriNo.Tools
Imports JalriNo.Edi.BusinessEntities
Imports JalriNo.Edi.DataAccess
Imports Newtonsoft.Json
Imports System.Web
Imports GenCode128


Partial Public Class DataManagerInventory
    Inherits DataManagerCommon

#Region "SetMasterBox"

#Region "Stage 1 - Count and Enter non-associated boxes into general inventory (Production) "

#Region "GetHardgoodBoxesInProduction"

    ''' <summary>
    ''' Returns one row per box that still holds units in the general (non-production) pool for a
    ''' company. It sums Units from qryHardgoodUnitsTracking over rows whose DumpingReasonId is 0
    ''' and groups them by box, invoice, customer, name and type. HAVING drops boxes whose total is
    ''' zero or negative: a box with rows +10 and -10 sums to 0 and is left out. Type "-1" turns the
    ''' type filter off. Any other value is compared with the trimmed Type column, with single
    ''' quotes doubled so the literal stays closed. Rows are ordered by BoxId.
    ''' </summary>
    Public Function GetHardgoodBoxesInProduction(CompanyId As Short, Type As String) As DataTable
        Dim SQL As String
        SQL = "SELECT CompanyId, BoxId, InvoiceId, Customer, Name, Type, SUM(Units) AS Units"
        SQL = SQL & " FROM qryHardgoodUnitsTracking"
        SQL = SQL & " WHERE CompanyId = " & CompanyId.ToString
        SQL = SQL & " AND DumpingReasonId = 0"
        If Type <> "-1" Then
            SQL = SQL & " AND RTRIM(Type) = '" & Type.Replace("'", "''") & "'"
        End If
        SQL = SQL & " GROUP BY CompanyId, BoxId, InvoiceId, Customer, Name, Type"
        SQL = SQL & " HAVING SUM(Units)>0"
        SQL = SQL & " ORDER BY BoxId"
        Return GetDataTable(SQL)
    End Function

#End Region

#Region "Associate Boxes To Production"

    ''' <summary>
    ''' Moves a box's units from the general pool (reason 0) into production (reason -1) by writing
    ''' two ledger rows to tblHardgoodUnitsTracking in one transaction. The first row is -Units
    ''' under reason 0 and the second is +Units under reason -1. With Units = 12, the rows are -12/0
    ''' and +12/-1, so a box whose reason-0 total was 12 drops out of GetHardgoodBoxesInProduction.
    ''' Returns True on commit. On any exception it rolls back and returns False, so the cause is
    ''' not passed back.
    ''' </summary>
    Public Function SetHardgoodUnitsInProduction(CompanyId As Short, BoxId As String, Units As Integer) As Boolean
        Dim SQL As String
        Dim Result As Boolean

        Dim Connection As New SqlConnection(Me.ConnectionString)
        Dim Command As New SqlCommand
        Dim Transaction As SqlTransaction

        Try
            Connection.Open()
            Transaction = Connection.BeginTransaction
            Command.Connection = Connection
            Command.CommandType = CommandType.Text
            Command.Transaction = Transaction
            ' The BoxId parameter is added once and reused by both INSERT statements, because one
            ' command object runs them in turn and only its CommandText changes.
            Command.Parameters.AddWithValue("@BoxId", BoxId)

            'insert to unit tracking table
            SQL = "INSERT INTO tblHardgoodUnitsTracking "
            SQL = SQL & "(CompanyId, BoxId, DateOut, DumpingReasonId, Units) VALUES ("
            ' CompanyId and Units are numeric types, so they are concatenated directly; only
            ' BoxId, a string, goes through a parameter.
            SQL = SQL & CompanyId.ToString & ","
            SQL = SQL & "@BoxId,"
            SQL = SQL & "GETDATE(),"
            'out reason
            SQL = SQL & "0,"
            'negative units to take box to zero
            SQL = SQL & (-1 * Units).ToString & ")"

            ' The reason-0 offset brings the box to zero only when Units equals its current
            ' reason-0 total; any other value leaves a remainder in the general pool.
            Command.CommandText = SQL
            Command.ExecuteNonQuery()

            'insert new
            SQL = "INSERT INTO tblHardgoodUnitsTracking "
            SQL = SQL & "(CompanyId, BoxId, DateOut, DumpingReasonId, Units) VALUES ("
            SQL = SQL & CompanyId.ToString & ","
            SQL = SQL & "@BoxId,"
            SQL = SQL & "GETDATE(),"
            'Set box to production -1
            SQL = SQL & "-1,"
            'actual number of units to the new box
            SQL = SQL & (Units).ToString & ")"
            Command.CommandText = SQL
            Command.ExecuteNonQuery()

            ' Commit runs only after both inserts succeed, so the ledger never holds one half of
            ' the move without the other.
            Transaction.Commit()
            Result = True
        Catch ex As Exception
            ' Transaction stays Nothing when Open or BeginTransaction throws before it is
            ' assigned; the check keeps Rollback from being called on Nothing.
            If Transaction IsNot Nothing Then Transaction.Rollback()
            Result = False
        Finally
            Connection.Close()
            If Transaction IsNot Nothing Then Transaction.Dispose()
            Command.Dispose()
            Connection.Dispose()
        End Try

        Return Result
    End Function

#End Region


#End Region
#End Region


#Region "AssiociateBoxesAndDeleteInventory"

    ''' <summary>
    ''' Undoes the receipt of flower or product boxes for one or more purchase order lines.
    ''' Change-log rows are built first, before any connection is opened. In one transaction it then
    ''' resets the lines' label and receipt flags, deletes the inventory boxes, deletes each linked
    ''' inventory item, and has DBManagerInventories update the order's received date on the same
    ''' command. Last, it writes the change log. After commit it returns the USDA identifiers of the
    ''' removed items that are not plain numbers. On failure it rolls back and rethrows.
    ''' </summary>
    Public Function DeleteReceivedFlowerBoxes(CompanyId As Short, POLineId As String, BoxType As DataManagerInventory.FlowerBoxTypes, UserName As String, ArrayBoxesSelected As String(), ArrayProducts As String(), OrderId As Integer) As List(Of String)
        Dim SQL As String

        Dim Connection As New SqlConnection(Me.ConnectionString)
        Dim Command As New SqlCommand
        Dim Transaction As SqlTransaction
        Dim Items As Integer = 0
        Dim dtmanagerProduct As DataManagerProcurement = New DataManagerProcurement(Me.ConnectionString)
        Dim dblManagerBox As DBManagerInventories = New DBManagerInventories(Me.ConnectionString)
        Dim Changes As DataTable
        Dim change As DataRow
        Dim ArrayUSDA As New List(Of String)
        Dim _Operator As String
        _Operator = "Deleting Boxes"
        ' Runs before the transaction begins, so it sees the data as it stood before any of the
        ' deletes below.
        Changes = FillFlowerOrderChanges(POLineId, UserName, BoxType, ArrayBoxesSelected, ArrayProducts, _Operator, OrderId)

        Try
            Connection.Open()
            Transaction = Connection.BeginTransaction
            Command.Connection = Connection
            Command.CommandType = CommandType.Text
            Command.Transaction = Transaction
            ' The 900-second timeout applies to every statement run through this shared command,
            ' including the per-item deletes and the command handed to the other managers.
            Command.CommandTimeout = 900
            ' ToIdList parses each comma-separated entry as a Long and rejoins them, so " 5, 7"
            ' becomes "5,7". A non-numeric entry throws here, inside the Try, which rolls back the
            ' transaction that has already begun.
            Dim POLineIdList As String = ToIdList(POLineId)

            ' Flowers lines live in tblFlowerOrderLines and Products lines in
            ' tblProductOrderLines; the SET and WHERE clauses below are appended to whichever
            ' UPDATE head was picked here.
            If (BoxType = DataManagerInventory.FlowerBoxTypes.Flowers) Then
                SQL = "UPDATE tblFlowerOrderLines SET "
            Else
                If (BoxType = DataManagerInventory.FlowerBoxTypes.Products) Then
                    SQL = "UPDATE tblProductOrderLines SET "
                End If
            End If


            ' Clearing DateLabelsPrinted, LabelsPrinted and BoxesReceived returns the lines to
            ' their not-yet-labelled, not-yet-received state.
            SQL = SQL & " DateLabelsPrinted = NULL"
            SQL = SQL & ", LabelsPrinted = 0"
            SQL = SQL & ", BoxesReceived = 0"
            SQL = SQL & " WHERE POLineId IN (" & POLineIdList & ")"
            Command.CommandText = SQL
            Items = Command.ExecuteNonQuery

            'delete received boxes
            SQL = "DELETE FROM tblFlowersInventory "
            SQL = SQL & " WHERE CompanyId = " & CompanyId.ToString
            SQL = SQL & " AND POLineId IN (" & POLineIdList & ")"
            ' BoxType is stored as its integer enum value, so only boxes of the requested kind are
            ' removed from tblFlowersInventory for these lines.
            SQL = SQL & " AND BoxType = " & CType(BoxType, Integer).ToString
            Command.CommandText = SQL
            Items = Command.ExecuteNonQuery

            Dim i As Integer = 0
            Dim listPolines As String() = POLineId.Split(",")
            Dim DTFlowers_Items As DataTable = New DataTable()

            ' Each pass reads the link rows for the listed lines through the transaction's command
            ' and merges them into DTFlowers_Items for the USDA scan after commit. It then deletes
            ' each linked inventory item.
            For i = 0 To listPolines.Length - 1

                Dim dtFlowers_tmp As DataTable = New DataTable()
                ' BoxType's integer value is passed as POTypeId, the same enum value used for
                ' tblFlowersInventory.BoxType. Passing Command makes the read run inside the open
                ' transaction, so it sees this transaction's own earlier changes.
                dtFlowers_tmp = GetPurchaseOrderInventoryItemsByPolineId(POLineIdList, BoxType, Command)
                DTFlowers_Items.Merge(dtFlowers_tmp)

                For Each r As DataRow In dtFlowers_tmp.Rows()
                    'delete table relation with inventory items
                    SQL = " DELETE FROM tblPurchaseOrderInventoryItems WHERE InventoryItemId = '" & r("InventoryItemId").ToString().Replace("'", "''") & "'"
                    Command.CommandText = SQL
                    Items = Command.ExecuteNonQuery

                    SQL = " DELETE FROM tblInventoryItems WHERE InventoryItemId = '" & r("InventoryItemId").ToString().Replace("'", "''") & "'"
                    Command.CommandText = SQL
                    Items = Command.ExecuteNonQuery
                Next
            Next

            'there are no items in the purchase order, set null Date Reveived
            dblManagerBox.UpdateDateReveivedPurchaseOrders(Command, OrderId, UserName)


            ' Each change row becomes one insert into tblFlowerOrdersAndChanges. OrderId, OldValue
            ' and NewValue are written unquoted, so they must already be valid SQL text. The
            ' string columns go through FormatSQLString.
            For Each change In Changes.Rows()
                SQL = " INSERT INTO tblFlowerOrdersAndChanges (FlowerOrderId, ChangedBy, FieldName, OldValue, NewValue, Product, LogDate) VALUES ("
                SQL = SQL & change("OrderId").ToString & ","
                SQL = SQL & DataManagerCommon.FormatSQLString(change("ChangeBy")) & ","
                SQL = SQL & DataManagerCommon.FormatSQLString(change("FieldName")) & ","
                SQL = SQL & change("OldValue").ToString & ","
                SQL = SQL & change("NewValue").ToString & ","
                SQL = SQL & DataManagerCommon.FormatSQLString(change("Product")) & ","
                SQL = SQL & DataManagerCommon.FormatSQLString(change("LogDate")) & ")"
                Command.CommandText = SQL

                Command.ExecuteNonQuery()
            Next

            ' The USDA scan runs only after commit, so identifiers are returned only when the
            ' deletion has taken effect.
            Transaction.Commit()

            For Each dr As DataRow In DTFlowers_Items.Rows()
                ' Keeps values that are non-blank and not numeric after trimming: "  " and "12345"
                ' are skipped, "AB-12" is kept. The value added is the untrimmed text.
                If (Not String.IsNullOrWhiteSpace(dr("USDAIdentifier").ToString()) AndAlso Not (IsNumeric(dr("USDAIdentifier").ToString().Trim()))) Then
                    ArrayUSDA.Add(dr("USDAIdentifier").ToString())
                End If

            Next

        Catch
            ' The bare Throw rethrows the original exception with its stack after rollback, so
            ' callers see the real cause instead of a flag.
            If Transaction IsNot Nothing Then Transaction.Rollback()
            Throw
        Finally
            Connection.Close()
            If Transaction IsNot Nothing Then Transaction.Dispose()
            Command.Dispose()
            Connection.Dispose()
        End Try

        Return ArrayUSDA
    End Function

    ''' <summary>
    ''' Reads the purchase-order link rows for the given lines and type through the caller's
    ''' command, so the query runs inside the caller's transaction. POLineId goes through ToIdList,
    ''' so a comma list is accepted and a non-numeric entry throws.
    ''' </summary>
    Public Function GetPurchaseOrderInventoryItemsByPolineId(POLineId As String, POTypeId As Integer, ByRef Command As SqlClient.SqlCommand) As DataTable
        Dim SQL As String
        SQL = "SELECT * FROM tblPurchaseOrderInventoryItems WHERE POLineId IN (" & ToIdList(POLineId) & ") AND POTypeId = " & POTypeId.ToString()

        Return GetDataTable(SQL, Command)
    End Function



#End Region

#Region "Hardgoods Delete Boxes"
    ''' <summary>
    ''' Hardgoods counterpart of the flower deletion, all in one transaction. It clears the label
    ''' flags on tblHardgoodOrderLines and removes the tracking rows of the lines' boxes. When MRP
    ''' is active it removes their MRP labels. It then deletes the boxes, recalculates average cost
    ''' once per line and writes the change log. BoxesReceived is not reset here. Returns True on
    ''' commit; any exception rolls back and returns False.
    ''' </summary>
    Public Function DeleteReceivedHardgoodBoxes(CompanyId As Short, POLineIds As String, BoxType As DataManagerInventory.FlowerBoxTypes, UserName As String, ArrayBoxesSelected As String(), ArrayProducts As String(), OrderId As Integer) As Boolean
        Dim SQL As String
        Dim Result As Boolean = False

        Dim Connection As New SqlConnection(Me.ConnectionString)
        Dim mrpSetting As New DBManagerSettings(Me.ConnectionString)
        Dim Command As New SqlCommand
        Dim Transaction As SqlTransaction
        Dim Items As Integer = 0
        Dim changes As DataTable
        Dim change As DataRow
        Dim POLineIarray As String()
        Dim _Operator As String
        Dim i As Integer = 0
        ' The raw split array, untrimmed, drives the per-line cost loop further down; the parsed
        ' POLineIdList is used for the SQL.
        POLineIarray = POLineIds.Split(",")
        _Operator = "DeleteBoxesHardgoods"
        changes = FillFlowerOrderChanges(POLineIds, UserName, BoxType, ArrayBoxesSelected, ArrayProducts, _Operator, OrderId)

        Try
            Connection.Open()
            Transaction = Connection.BeginTransaction
            Command.Connection = Connection
            Command.CommandType = CommandType.Text
            Command.Transaction = Transaction
            Dim POLineIdList As String = ToIdList(POLineIds)

            SQL = "UPDATE tblHardgoodOrderLines SET "
            SQL = SQL & " DateLabelsPrinted = NULL"
            SQL = SQL & ", LabelsPrinted = 0"
            SQL = SQL & " WHERE POLineId IN (" & POLineIdList & ")"
            Command.CommandText = SQL
            Items = Command.ExecuteNonQuery

            'Delete associate box relations
            SQL = "DELETE FROM tblHardgoodUnitsTracking"
            ' Tracking rows are found by BoxId through a subquery on tblHardgoodsInventory. This
            ' delete must run before the boxes themselves are deleted; afterwards the subquery
            ' would match nothing and the tracking rows would stay behind.
            SQL = SQL & " WHERE BoxId IN (SELECT BoxId FROM tblHardgoodsInventory WHERE CompanyId = " & CompanyId.ToString & " AND POLineId IN (" & POLineIdList & "))"
            SQL = SQL & " And CompanyId = " & CompanyId.ToString

            Command.CommandText = SQL
            Command.ExecuteNonQuery()

            'delete lables MRP
            If mrpSetting.IsMRPActive() Then
                SQL = String.Format("EXEC DeleteLablesPoLinesId '{0}'", POLineIdList)
                Command.CommandText = SQL
                Command.ExecuteNonQuery()
            End If

            'delete received boxes
            SQL = "DELETE FROM tblHardgoodsInventory "
            SQL = SQL & " WHERE CompanyId = " & CompanyId.ToString
            SQL = SQL & " And POLineId In (" & POLineIdList & ")"
            Command.CommandText = SQL
            ' Items now holds the total number of box rows deleted across all the lines, and that
            ' one total is passed to every per-line call below.
            Items = Command.ExecuteNonQuery

            ' One RecalculateAverageCost call per entry, run on the transaction's command; CInt
            ' converts each raw entry to the line id.
            For i = 0 To POLineIarray.Length - 1
                RecalculateAverageCost(CInt(POLineIarray(i)), Items, Command)
            Next

            ' Log rows follow the same rules as the flower path: OrderId, OldValue and NewValue go
            ' in unquoted and the text columns through FormatSQLString, this time into
            ' tblHardgoodOrdersAndChanges.
            For Each change In changes.Rows
                SQL = " INSERT INTO tblHardgoodOrdersAndChanges (HardgoodOrderId, ChangedBy, FieldName, OldValue, NewValue, Product, LogDate) VALUES ("
                SQL = SQL & change("OrderId").ToString & ","
                SQL = SQL & DataManagerCommon.FormatSQLString((change("ChangeBy"))) & ","
                SQL = SQL & DataManagerCommon.FormatSQLString((change("FieldName"))) & ","
                SQL = SQL & change("OldValue").ToString & ","
                SQL = SQL & change("NewValue").ToString & ","
                SQL = SQL & DataManagerCommon.FormatSQLString((change("Product"))) & ","
                SQL = SQL & DataManagerCommon.FormatSQLString((change("LogDate"))) & ")"

                Command.CommandText = SQL
                Command.ExecuteNonQuery()
            Next

            Transaction.Commit()
            Result = True
        Catch ex As Exception
            ' Failure is reported only as False; the exception is swallowed after rollback.
            If Transaction IsNot Nothing Then Transaction.Rollback()
            Result = False
        Finally
            Connection.Close()
            If Transaction IsNot Nothing Then Transaction.Dispose()
            Command.Dispose()
            Connection.Dispose()
        End Try

        Return Result
    End Function

#End Region

#Region "StoreBoxes"

#Region "FloweStorageZones"

    ''' <summary>
    ''' QuoteSortColumn wraps the column in brackets and doubles any closing bracket. SortDirection
    ''' yields DESC only for "desc" in any case, and ASC otherwise. For example, SortBy "Name" with
    ''' SortMode " desc " gives ORDER BY [Name] DESC.
    ''' </summary>
    Public Function GetFlowerStorageZones(SortBy As String, SortMode As String) As DataTable
        Dim SQL As String
        SQL = "Select * FROM tblFlowerStorageZones"
        SQL = SQL & " ORDER BY " & QuoteSortColumn(SortBy) & " " & SortDirection(SortMode)
        Return GetDataTable(SQL)
    End Function

    ''' <summary>
    ''' Reads DefaultStorageZoneId from [Settings.Procurement] with ExecuteScalar. An empty table
    ''' gives 0, because CInt of Nothing is 0. A NULL value makes CInt throw, which returns -1. Open
    ''' runs before the Try, so a connection failure throws instead of returning -1.
    ''' </summary>
    Public Function GetDefaultStorageZone() As Integer
        Dim SQL As String
        Dim Connection As New SqlConnection(Me.ConnectionString)
        Dim Command As New SqlCommand
        SQL = "Select DefaultStorageZoneId FROM [Settings.Procurement]"
        Connection.Open()
        Command.Connection = Connection
        Command.CommandText = SQL
        Try
            Return CInt(Command.ExecuteScalar)
        Catch ex As Exception
            Return -1
        Finally
            Connection.Close()
            Connection.Dispose()
            Command.Dispose()
        End Try
    End Function
#End Region


#Region "HardgoodsStorageZones"
    ''' <summary>
    ''' Same sort handling as GetFlowerStorageZones: a bracketed column and ASC unless the mode is
    ''' "desc".
    ''' </summary>
    Public Function GetHardgoodStorageZones(SortBy As String, SortMode As String) As DataTable
        Dim SQL As String
        SQL = "Select * FROM tblHardgoodStorageZones"
        SQL = SQL & " ORDER BY " & QuoteSortColumn(SortBy) & " " & SortDirection(SortMode)
        Return GetDataTable(SQL)
    End Function

    Public Function GetHardgoodStorageZones() As DataTable
        Dim dt As DataTable = New DataTable

        Using Connection As New SqlConnection(Me.ConnectionString)
            Using Command As New SqlCommand("GetHardgoodStorageZones", Connection)
                Command.CommandType = CommandType.StoredProcedure
                Command.Connection.Open()
                Command.Parameters.AddWithValue("@IsAuxiliary", False)
                Using Adaptador As New SqlDataAdapter
                    Adaptador.SelectCommand = Command
                    Adaptador.Fill(dt)
                End Using
            End Using
        End Using

        Return dt
    End Function

    ''' <summary>
    ''' Sets ZoneId on every tblFlowersInventory row with this BoxId. The affected-row count is
    ''' ignored, so it returns True even when no box matched, and False on any exception.
    ''' </summary>
    Public Function StoreFlowerBox(ZoneId As Integer, BoxId As Integer) As Boolean

        Dim SQL As String
        Dim Connection As New SqlConnection(Me.ConnectionString)
        Dim Command As New SqlCommand

        Try
            Connection.Open()
            Command.Connection = Connection
            Command.CommandType = CommandType.Text

            'tblFlowersInventory
            SQL = "UPDATE tblFlowersInventory Set "
            SQL = SQL & " ZoneId = " & ZoneId.ToString
            SQL = SQL & " WHERE BoxId = " & BoxId.ToString
            Command.CommandText = SQL
            Command.ExecuteNonQuery()

            Return True
        Catch
            Return False
        Finally
            Connection.Close()
            Command.Dispose()
            Connection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Same as StoreFlowerBox but on tblHardgoodsInventory: True even when no row matches, False on
    ''' any exception.
    ''' </summary>
    Public Function StoreHardgoodBox(ZoneId As Integer, BoxId As Integer) As Boolean

        Dim SQL As String
        Dim Connection As New SqlConnection(Me.ConnectionString)
        Dim Command As New SqlCommand

        Try
            Connection.Open()
            Command.Connection = Connection
            Command.CommandType = CommandType.Text

            'tblHardgoodsInventory
            SQL = "UPDATE tblHardgoodsInventory Set "
            SQL = SQL & " ZoneId = " & ZoneId.ToString
            SQL = SQL & " WHERE BoxId = " & BoxId.ToString
            Command.CommandText = SQL
            Command.ExecuteNonQuery()

            Return True
        Catch
            Return False
        Finally
            Connection.Close()
            Command.Dispose()
            Connection.Dispose()
        End Try
    End Function

#End Region


#End Region

#Region "StorateZones"

#Region "MaintenanceFlowersStorageZones"

    ''' <summary>
    ''' ZoneId -1 returns every zone; any other value filters to that id and may return no rows.
    ''' </summary>
    Public Function GetFlowerStorageZone(ZoneId As Integer) As DataTable
        Dim SQL As String
        SQL = "Select * FROM tblFlowerStorageZones "
        If ZoneId <> -1 Then
            SQL = SQL & " WHERE ZoneId = " & ZoneId.ToString
        End If
        Return GetDataTable(SQL)
    End Function

    ''' <summary>
    ''' Name is passed to FormatToSQL and then concatenated as is, with no quotes added here.
    ''' IsStagingZone goes through FormatSQLString. Returns True after the insert and False on any
    ''' exception.
    ''' </summary>
    Public Function InsertFlowerStorageZone(ByRef ZoneId As Integer, Name As String, Optional IsStagingZone As Boolean = False) As Boolean
        Dim SQL As New StringBuilder
        Dim Connection As New SqlConnection(Me.ConnectionString)
        Dim Command As New SqlCommand

        FormatToSQL(Name)
        Try
            Connection.Open()
            Command.Connection = Connection
            Command.CommandType = CommandType.Text

            ' The id is written to the ByRef parameter before the insert runs, so after a failure
            ' the caller still holds the computed id while False is returned.
            ZoneId = GetNextID("tblFlowerStorageZones", "ZoneId")
            SQL.AppendLine("INSERT INTO tblFlowerStorageZones (ZoneId, Name, IsStagingZone) VALUES ")
            SQL.AppendLine("(" & ZoneId.ToString & "," & Name & ", " & DataManagerCommon.FormatSQLString(IsStagingZone) & ")")
            Command.CommandText = SQL.ToString
            Command.ExecuteNonQuery()
            Return True
        Catch
            Return False
        Finally
            Connection.Close()
            Command.Dispose()
            Connection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Same Name and IsStagingZone handling as the insert. It returns True whether or not a row
    ''' with this ZoneId existed.
    ''' </summary>
    Public Function UpdateFlowerStorageZone(ZoneId As Integer, Name As String, Optional IsStagingZone As Boolean = False) As Boolean
        Dim SQL As New StringBuilder
        Dim Connection As New SqlConnection(Me.ConnectionString)
        Dim Command As New SqlCommand

        FormatToSQL(Name)
        Try
            Connection.Open()
            Command.Connection = Connection
            Command.CommandType = CommandType.Text

            SQL.AppendLine("UPDATE tblFlowerStorageZones SET ")
            SQL.AppendLine(" Name = " & Name & ",")
            SQL.AppendLine(" IsStagingZone = " & DataManagerCommon.FormatSQLString(IsStagingZone))
            SQL.AppendLine(" WHERE ZoneId = " & ZoneId.ToString)
            Command.CommandText = SQL.ToString
            Command.ExecuteNonQuery()
            Return True
        Catch
            Return False
        Finally
            Connection.Close()
            Command.Dispose()
            Connection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Deletes a flower zone only when no tblFlowersInventory box references it. The count and the
    ''' delete share one transaction. A nonzero count throws "Flower storage zone contains boxes",
    ''' which rolls back and is rethrown to the caller. So the method returns True or throws and
    ''' never returns False. Open and BeginTransaction run before the Try, so their failures
    ''' propagate without rollback.
    ''' </summary>
    Public Function DeleteFlowerStorageZone(ZoneId As Integer) As Boolean
        Dim SQL As String
        Dim Connection As New SqlConnection(Me.ConnectionString)
        Dim Command As New SqlCommand
        Connection.Open()

        Dim Transaction As SqlTransaction = Connection.BeginTransaction
        Command.Connection = Connection
        Command.CommandType = CommandType.Text
        Command.Transaction = Transaction
        Try

            SQL = " Select COUNT(*) FROM tblFlowersInventory WHERE ZoneId = " & ZoneId.ToString
            Command.CommandText = SQL
            Dim result As Integer = CInt(Command.ExecuteScalar)
            If result = 0 Then
                'Delete cooler
                SQL = "DELETE FROM tblFlowerStorageZones WHERE ZoneId = " & ZoneId.ToString
                Command.CommandText = SQL
                Command.ExecuteNonQuery()
            Else

                Throw New Exception("Flower storage zone contains boxes")

            End If
            Transaction.Commit()
            Return True
        Catch ex As Exception
            Transaction.Rollback()
            Throw ex
        Finally
            Connection.Close()
            Transaction.Dispose()
            Command.Dispose()
            Connection.Dispose()
        End Try
    End Function

#End Region

#Region "MaintenanceHardgoodsStorageZones"
    ''' <summary>
    ''' ZoneId -1 returns every hardgood zone; any other value filters to that id.
    ''' </summary>
    Public Function GetHardgoodStorageZone(ZoneId As Integer) As DataTable
        Dim SQL As String
        SQL = "Select * FROM tblHardgoodStorageZones "
        If ZoneId <> -1 Then
            SQL = SQL & " WHERE ZoneId = " & ZoneId.ToString
        End If
        Return GetDataTable(SQL)
    End Function

    ''' <summary>
    ''' A -1 in Planning or Auxiliary becomes 1, so inputs (-1, 0) store UsedInPlanning 1 and
    ''' IsAuxiliary 0. The new id comes from GetNextID and is returned through the ByRef ZoneId
    ''' before the insert runs.
    ''' </summary>
    Public Function InsertHardgoodStorageZone(ByRef ZoneId As Integer, Name As String, Auxiliary As Integer, Planning As Integer) As Boolean
        Dim SQL As String
        Dim Connection As New SqlConnection(Me.ConnectionString)
        Dim Command As New SqlCommand
        If Planning = -1 Then Planning = 1
        If Auxiliary = -1 Then Auxiliary = 1
        FormatToSQL(Name)
        Try
            Connection.Open()
            Command.Connection = Connection
            Command.CommandType = CommandType.Text

            ZoneId = GetNextID("tblHardgoodStorageZones", "ZoneId")
            SQL = "INSERT INTO tblHardgoodStorageZones (ZoneId, Name,UsedInPlanning,IsAuxiliary) VALUES "
            SQL = SQL & "(" & ZoneId.ToString & "," & Name & "," & Planning.ToString & "," & Auxiliary.ToString & ")"
            Command.CommandText = SQL
            Command.ExecuteNonQuery()
            Return True
        Catch
            Return False
        Finally
            Connection.Close()
            Command.Dispose()
            Connection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Applies the same -1 to 1 rule and Name formatting as InsertHardgoodStorageZone, then
    ''' overwrites all three columns for the zone.
    ''' </summary>
    Public Function UpdateHardgoodStorageZone(ZoneId As Integer, Name As String, Auxiliary As Integer, Planning As Integer) As Boolean
        Dim SQL As String
        Dim Connection As New SqlConnection(Me.ConnectionString)
        Dim Command As New SqlCommand

        If Planning = -1 Then Planning = 1
        If Auxiliary = -1 Then Auxiliary = 1
        FormatToSQL(Name)
        Try
            Connection.Open()
            Command.Connection = Connection
            Command.CommandType = CommandType.Text

            SQL = "UPDATE tblHardgoodStorageZones Set "
            SQL = SQL & " Name = " & Name & ","
            SQL = SQL & " UsedInPlanning = " & Planning.ToString & ","
            SQL = SQL & " IsAuxiliary = " & Auxiliary.ToString
            SQL = SQL & " WHERE ZoneId = " & ZoneId.ToString
            Command.CommandText = SQL
            Command.ExecuteNonQuery()
            Return True
        Catch
            Return False
        Finally
            Connection.Close()
            Command.Dispose()
            Connection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Deletes the zone without counting its boxes. ValidateBoxesHardgoodStorageZone returns a
    ''' per-zone scalar that can be checked first. Any exception returns False.
    ''' </summary>
    Public Function DeleteHardgoodStorageZone(ZoneId As Integer) As Boolean
        Dim SQL As String
        Dim Connection As New SqlConnection(Me.ConnectionString)
        Dim Command As New SqlCommand
        Try
            Connection.Open()
            Command.Connection = Connection
            Command.CommandType = CommandType.Text

            'Delete cooler
            SQL = "DELETE FROM tblHardgoodStorageZones WHERE ZoneId = " & ZoneId.ToString
            Command.CommandText = SQL
            Command.ExecuteNonQuery()
            Return True
        Catch
            Return False
        Finally
            Connection.Close()
            Command.Dispose()
            Connection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Sends the zone's values, an action and a user to the SaveLogHardgoodStorageZone procedure.
    ''' No return type is declared, so it returns Object, and the value is always Nothing.
    ''' Exceptions propagate to the caller.
    ''' </summary>
    Public Function SaveLogHardgoodStorageZone(ZoneId As Integer, Name As String, Auxiliary As Integer, Planning As Integer, Action As String, User As String)

        Using Connection As New SqlConnection(Me.ConnectionString)
            Using Command As New SqlCommand("SaveLogHardgoodStorageZone", Connection)
                Command.CommandType = CommandType.StoredProcedure
                Command.Parameters.AddWithValue("@Id", ZoneId)
                Command.Parameters.AddWithValue("@Name", Name)
                Command.Parameters.AddWithValue("@UsedInPlanning", Planning)
                Command.Parameters.AddWithValue("@IsAuxiliary", Auxiliary)
                Command.Parameters.AddWithValue("@Action", Action)
                Command.Parameters.AddWithValue("@User", User)

                Command.Connection.Open()
                Command.ExecuteNonQuery()
            End Using
        End Using
        Return Nothing
    End Function
    ''' <summary>
    ''' Returns the procedure's scalar through an implicit conversion to Integer. A Nothing result
    ''' becomes 0, and a non-numeric value throws.
    ''' </summary>
    Public Function ValidateBoxesHardgoodStorageZone(ZoneId As Integer) As Integer

        Using Connection As New SqlConnection(Me.ConnectionString)
            Using Command As New SqlCommand("ValidateBoxesHardgoodStorageZone", Connection)
                Command.CommandType = CommandType.StoredProcedure
                Command.Parameters.AddWithValue("@ZoneId", ZoneId)
                Command.Connection.Open()
                Return Command.ExecuteScalar
            End Using
        End Using

    End Function

#End Region

#End Region


#Region "CriticalLevels"
    ''' <summary>
    ''' The RIGHT OUTER JOIN keeps every critical-level row. Vendors and hardgoods are inner-joined
    ''' first, so a hardgood with no matching vendor also comes back with null Name, VendorId and
    ''' Vendor.
    ''' </summary>
    Public Function GetHardgoodsWithCriticalLevels(sortBy As String, sortMode As String) As DataTable
        Dim SQL As String
        SQL = "Select tblHardgoods.Name As Name, tblHardgoodsInventoryCriticalLevels.HardgoodId As HardgoodId, tblHardgoodsInventoryCriticalLevels.Type,tblHardgoodsInventoryCriticalLevels.CreatedBy, tblHardgoodsInventoryCriticalLevels.DateCreated, tblHardgoodsInventoryCriticalLevels.OrderLeadTime, tblHardgoodsInventoryCriticalLevels.SafetyTime, tblHardgoodsInventoryCriticalLevels.AverageConsumptionTime, tblVendors.VendorId As VendorId, tblVendors.Name As Vendor"
        SQL = SQL & " FROM tblVendors INNER JOIN"
        SQL = SQL & " tblHardgoods On tblVendors.VendorId = tblHardgoods.VendorId RIGHT OUTER JOIN"
        SQL = SQL & " tblHardgoodsInventoryCriticalLevels On tblHardgoods.HardgoodId = tblHardgoodsInventoryCriticalLevels.HardgoodId"
        SQL = SQL & " ORDER BY " & QuoteSortColumn(sortBy) & " " & SortDirection(sortMode)
        Return GetDataTable(SQL)
    End Function
    ''' <summary>
    ''' Sums Pack over the rows in physical inventory for one hardgood and type. For example, rows
    ''' with Pack 24 and 12 give 36. SUM over no rows yields NULL, which maps to 0.
    ''' </summary>
    Public Function GetInventoryQuantity(HardgoodId As String, Type As String) As Integer
        Dim SQL As String
        Dim Table As DataTable
        Dim Amount As Integer
        SQL = "Select InventoryQty = sum(Pack) FROM qryHardgoodsInventory"
        SQL = SQL & " WHERE HardgoodId =" & ToIdList(HardgoodId)
        SQL = SQL & " And Type = '" & Type.ToString.Replace("'", "''") & "'"
        SQL = SQL & " AND InPhysicalInventory = 1 "
        Table = GetDataTable(SQL)
        If Table.Rows(0).Item("InventoryQty") Is DBNull.Value Then
            Amount = 0
        Else
            Amount = CInt(Table.Rows(0).Item("InventoryQty"))
        End If
        Table.Dispose()

        Return Amount
    End Function

    ''' <summary>
    ''' Counts units still expected from order lines due between now and TotalTime days ahead. Each
    ''' line adds (Boxes - BoxesReceived) * Pack, so Boxes 10, BoxesReceived 4 and Pack 25
    ''' contribute 150. ISNULL already turns no rows into 0.
    ''' </summary>
    Public Function GetHardgoodsPending(TotalTime As Integer, HardgoodId As String, Type As String) As Double
        Dim SQL As String
        Dim Table As DataTable
        Dim Amount As Double

        SQL = "SELECT UnitsPending = ISNULL(SUM((Boxes - BoxesReceived)*Pack),0)"
        SQL = SQL & " FROM qryHardgoodOrderLines"
        SQL = SQL & " WHERE HardgoodId =" & ToIdList(HardgoodId)
        SQL = SQL & " AND Type = '" & Type.ToString.Replace("'", "''") & "'"
        ' Both bounds use GETDATE(), which includes the time of day, so a line whose DueDate is
        ' earlier today falls outside the window.
        SQL = SQL & " AND DueDate>=GETDATE()"
        SQL = SQL & " AND DueDate<=DATEADD(day," & TotalTime.ToString & ", GETDATE())"

        Table = GetDataTable(SQL)
        If Table.Rows(0).Item("UnitsPending") Is DBNull.Value Then
            Amount = 0
        Else
            Amount = CType(Table.Rows(0).Item("UnitsPending"), Double)
        End If
        Table.Dispose()

        Return Amount
    End Function

    ''' <summary>
    ''' Type always filters. An empty HardgoodId, HardgoodName or VendorCode, or a Vendor of "-1",
    ''' skips that filter. The name matches with LIKE and % on both sides, so % or _ typed by a user
    ''' act as wildcards.
    ''' </summary>
    Public Function GetHardgoodsInventory(HardgoodType As String, HardgoodId As String, HardgoodName As String, Vendor As String, VendorCode As String, sortBy As String, sortMode As String) As DataTable
        Dim SQL As String
        SQL = "SELECT * FROM qryHardgoodsInventoryCriticalLevels"
        SQL = SQL & " WHERE Type = '" & Replace(HardgoodType, "'", "''") & "'"
        If HardgoodId <> "" Then
            SQL = SQL & " AND HardgoodId IN (" & ToIdList(HardgoodId) & ")"
        End If

        If HardgoodName <> "" Then
            SQL = SQL & " AND Name LIKE '%" & Replace(HardgoodName, "'", "''") & "%'"
        End If

        If Vendor <> "-1" Then
            SQL = SQL & " AND Vendor = '" & Replace(Vendor, "'", "''") & "'"
        End If

        If VendorCode <> "" Then
            SQL = SQL & " AND VendorCode = '" & Replace(VendorCode, "'", "''") & "'"
        End If
        SQL = SQL & " ORDER BY " & QuoteSortColumn(sortBy) & " " & SortDirection(sortMode)

        Return GetDataTable(SQL)
    End Function

    ''' <summary>
    ''' Parses every comma-separated entry as a Long using the invariant culture, then rejoins them.
    ''' " 12, 007" gives "12,7". An empty string or a non-numeric entry throws FormatException, so
    ''' callers must pass at least one id.
    ''' </summary>
    Private Shared Function ToIdList(Ids As String) As String
        Dim Parts As String() = Ids.Split(","c)
        For i As Integer = 0 To Parts.Length - 1
            Parts(i) = Long.Parse(Parts(i).Trim(), CultureInfo.InvariantCulture).ToString(CultureInfo.InvariantCulture)
        Next
        Return String.Join(",", Parts)
    End Function

    ''' <summary>
    ''' Brackets the name as one identifier and doubles any closing bracket: "Name" gives "[Name]"
    ''' and "a]b" gives "[a]]b]".
    ''' </summary>
    Private Shared Function QuoteSortColumn(Column As String) As String
        Return "[" & Column.Replace("]", "]]") & "]"
    End Function

    ''' <summary>
    ''' Nothing, "", "asc" or any other text gives ASC; only "desc" in any case, after trimming,
    ''' gives DESC.
    ''' </summary>
    Private Shared Function SortDirection(Mode As String) As String
        If Mode IsNot Nothing AndAlso String.Equals(Mode.Trim(), "DESC", StringComparison.OrdinalIgnoreCase) Then
            Return "DESC"
        End If
        Return "ASC"
    End Function

#End Region
End Class
