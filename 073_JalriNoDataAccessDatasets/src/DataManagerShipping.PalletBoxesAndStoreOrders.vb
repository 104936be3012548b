' Moves boxes of finished product onto pallets, off pallets, into zones and onto store orders, and
' reads box and store-order state back out. AddBoxToPallet, RemoveBoxFromPallet, StoreBox and
' CreatePallet each open their own connection and transaction. They keep tblPallets.Boxes in step
' with the PalletId column of tblFinalProductInventory by changing a count only when the matching
' box update touched a row. The overloads that take a SqlCommand run on the caller's connection
' and any transaction on it. GetMultiStoreShippingOrders sends one batch that fills a temp table,
' numbers its rows in the chosen sort order and returns one page. ToIdList turns comma-separated
' id lists into parsed numbers before they go into IN clauses.
Imports JalriNo.DataAccess
Imports System.Web
Imports System.Web.Configuration
Imports JalriNo.Tools
Imports System.Data.SqlClient
Imports JalriNo.Enums

    ''' <summary>
    ''' Data manager class
    ''' </summary>

Partial Public Class DataManagerShipping
    Inherits DataManagerCommon

    ''' <summary>
    ''' Add a box to a pallet
    ''' </summary>
    ''' <param name="CompanyId">CompanyId</param>
    ''' <param name="BoxId">Box identificator</param>
    ''' <param name="PalletId">Pallet identificator</param>
    Public Function AddBoxToPallet(ByVal CompanyId As Integer, _
                                   ByVal BoxId As Long, _
                                   ByVal PalletId As Integer) As Boolean

        ' The connection and command exist only for this call, and the Finally block closes and
        ' disposes them whether or not an exception occurs.
        Dim cn As SqlConnection = New SqlConnection(ConnectionString)
        Dim cm As SqlCommand = New SqlCommand
        Dim SQL As String
        Dim trans As SqlTransaction

        ' Both updates share one transaction, so the box move and the pallet count change commit
        ' together or roll back together.
        Try
            cn.Open()
            trans = cn.BeginTransaction()
            cm.Connection = cn
            cm.Transaction = trans
            cm.CommandType = CommandType.Text

            SQL = "UPDATE tblFinalProductInventory SET "
            ' The box takes the Status of a box already on the target pallet. When the pallet has
            ' no boxes yet, the subquery yields NULL and the moved box's Status becomes NULL.
            SQL &= " Status = (SELECT TOP 1 Status FROM tblFinalProductInventory WHERE PalletId = " & PalletId.ToString & ")"
            SQL &= ", PalletId = " & PalletId.ToString
            SQL &= " WHERE CompanyId = " & CompanyId.ToString
            SQL &= " AND BoxId = " & BoxId.ToString
            ' A box already on a pallet is left as it is; the pallet count below is raised
            ' only when this update matched the box.
            SQL &= " AND PalletId IS NULL "
            cm.CommandText = SQL
            ' A count of zero also covers an unknown BoxId or a box of another company. In those
            ' cases nothing changes, yet the method still returns True.
            If cm.ExecuteNonQuery() > 0 Then
                SQL = "UPDATE tblPallets SET "
                SQL &= " Boxes = Boxes + 1"
                SQL &= " WHERE PalletId = " & PalletId.ToString
                cm.CommandText = SQL
                cm.ExecuteNonQuery()
            End If
            ' True means the transaction committed, not that a box moved. Only an exception makes
            ' the result False.
            AddBoxToPallet = True
            trans.Commit()
        Catch ex As Exception
            AddBoxToPallet = False
            ' If Open or BeginTransaction threw, trans is still Nothing and the rollback is
            ' skipped.
            If trans IsNot Nothing Then trans.Rollback()
        Finally
            cn.Close()
            If trans IsNot Nothing Then trans.Dispose()
            cm.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Removes a box from a pallet
    ''' </summary>
    ''' <param name="CompanyId">CompanyId</param>
    ''' <param name="BoxId">Box Id</param>
    ''' <param name="PalletId">Pallet Id</param>
    Public Function RemoveBoxFromPallet(ByVal CompanyId As Integer, _
                                     ByVal BoxId As Long, _
                                     ByVal PalletId As Integer) As Boolean


        Dim cn As SqlConnection = New SqlConnection(ConnectionString)
        Dim cm As SqlCommand = New SqlCommand
        Dim SQL As String
        Dim trans As SqlTransaction

        Try
            cn.Open()
            trans = cn.BeginTransaction()
            cm.Connection = cn
            cm.Transaction = trans
            cm.CommandType = CommandType.Text

            ' Clearing CustomerId and DateAssigned together with PalletId means that taking a box
            ' off a pallet also undoes its store assignment.
            SQL = "UPDATE tblFinalProductInventory SET "
            SQL &= "PalletId = NULL "
            SQL &= " ,CustomerId = NULL "
            SQL &= " ,DateAssigned = NULL "
            SQL &= " WHERE CompanyId = " & CompanyId.ToString
            SQL &= " AND BoxId = " & BoxId.ToString
            ' Matching on the given PalletId leaves a box that sits on a different pallet
            ' untouched, so no pallet count changes for it.
            SQL &= " AND PalletId = " & PalletId.ToString
            cm.CommandText = SQL
            If cm.ExecuteNonQuery() > 0 Then
                SQL = "UPDATE tblPallets SET "
                SQL &= " Boxes = Boxes - 1"
                SQL &= " WHERE PalletId = " & PalletId.ToString
                ' The Boxes >= 1 guard keeps the count from going below zero. A pallet already at
                ' 0 stays at 0 even when the box row was updated.
                SQL &= " AND Boxes >= 1"
                cm.CommandText = SQL
                cm.ExecuteNonQuery()
            End If
            ' As in AddBoxToPallet, True only says the transaction committed, including when no
            ' box matched.
            RemoveBoxFromPallet = True
            trans.Commit()
        Catch ex As Exception
            RemoveBoxFromPallet = False
            If trans IsNot Nothing Then trans.Rollback()
        Finally
            cn.Close()
            If trans IsNot Nothing Then trans.Dispose()
            cm.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Gets the current status associated to a box
    ''' </summary>
    Public Sub GetBoxStatus(ByVal CompanyId As Integer, _
                            ByVal BoxId As Long, _
                            ByRef InvoiceId As Object, _
                            ByRef ZoneId As Object, _
                            ByRef PalletId As Object, _
                            ByRef AllowMixPallets As Boolean, _
                            ByRef RecipeId As Integer, _
                            Optional ByRef CustomerGroupId As Integer = -1, _
                            Optional ByRef ProductionGroupId As Integer = -1, _
                            Optional ByRef ProductionWorkOrderId As Integer = -1)

        ' The connection is opened before the Try, so a failed Open goes straight to the caller
        ' without running the Finally cleanup.
        Dim cn As New SqlConnection(ConnectionString)
        Dim cd As New SqlCommand
        cd.Connection = cn
        cn.Open()
        Dim dr As SqlDataReader
        Try

            ' Every join is an inner join, so a box missing an order line, order, customer or
            ' production work order line yields no row and takes the not-found branch. The work
            ' order join links the box's WorkOrderId to a ProductionWorkOrderLineId.
            cd.CommandText = " SELECT tblOrders.InvoiceId," & _
                             "tblCustomers.CustomerGroupId," & _
                             " tblFinalProductInventory.Status," & _
                             " tblFinalProductInventory.PalletId," & _
                             "         tblCustomers.AllowMixPallets," & _
                             " tblOrderLines.RecipeId,tblProductionWorkOrders.ProductionWorkOrderId,tblProductionWorkOrders.ProductionGroupId " & _
                             " FROM tblFinalProductInventory INNER JOIN tblOrderLines" & _
                             "     ON tblFinalProductInventory.LineId = tblOrderLines.LineId" & _
                             "    INNER JOIN tblOrders" & _
                             "     ON tblOrderLines.OrderId = tblOrders.OrderId" & _
                             "    INNER JOIN tblCustomers" & _
                             "     ON tblOrders.CustomerId = tblCustomers.CustomerId " & _
                             " INNER JOIN tblProductionWorkOrderLines ON tblFinalProductInventory.WorkOrderId = tblProductionWorkOrderLines.ProductionWorkOrderLineId " & _
                             " INNER JOIN tblProductionWorkOrders ON tblProductionWorkOrderLines.ProductionWorkOrderId = tblProductionWorkOrders.ProductionWorkOrderId " & _
                             " WHERE tblFinalProductInventory.BoxId = " & BoxId.ToString & _
                             " AND tblFinalProductInventory.CompanyId = " & CompanyId.ToString
            dr = cd.ExecuteReader
            If dr.Read Then
                ' InvoiceId, AllowMixPallets and RecipeId are cast with no DBNull check, so any
                ' matched box must have non-null values in these columns or the cast throws to the
                ' caller.
                InvoiceId = CType(dr("InvoiceId"), Integer)
                If dr("Status") IsNot DBNull.Value Then
                    ' The inventory Status column is returned through ZoneId. Nothing means the
                    ' box has no zone.
                    ZoneId = CType(dr("Status"), Integer)
                Else
                    ZoneId = Nothing
                End If
                AllowMixPallets = CType(dr("AllowMixPallets"), Boolean)
                RecipeId = CType(dr("RecipeId"), Integer)
                If dr("PalletId") IsNot DBNull.Value Then
                    PalletId = CType(dr("PalletId"), Integer)
                Else
                    PalletId = Nothing
                End If
                ' The three optional ByRef outputs use -1 to mean the column was NULL.
                If dr("CustomerGroupId") IsNot DBNull.Value Then
                    CustomerGroupId = CType(dr("CustomerGroupId"), Integer)
                Else
                    CustomerGroupId = -1
                End If
                If dr("ProductionWorkOrderId") IsNot DBNull.Value Then
                    ProductionWorkOrderId = CType(dr("ProductionWorkOrderId"), Integer)
                Else
                    ProductionWorkOrderId = -1
                End If
                If dr("ProductionGroupId") IsNot DBNull.Value Then
                    ProductionGroupId = CType(dr("ProductionGroupId"), Integer)
                Else
                    ProductionGroupId = -1
                End If
            Else
                ' In the not-found branch AllowMixPallets is True and the ids are Nothing or -1.
                ' CustomerGroupId is not assigned here, so it keeps the value the caller passed
                ' in.
                InvoiceId = Nothing
                ZoneId = Nothing
                PalletId = Nothing
                RecipeId = -1
                AllowMixPallets = True
                ProductionGroupId = -1
                ProductionWorkOrderId = -1
            End If
        Catch ex As Exception
            Throw ex
        Finally
            ' The reader is closed before the connection so that its rows are released first. It
            ' is still Nothing when the query itself failed.
            If dr IsNot Nothing Then
                If Not dr.IsClosed Then
                    dr.Close()
                    dr = Nothing
                End If
            End If
            cn.Close()
            cn.Dispose()
            cd.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Gets the number of boxes pending to be assigned in a boxes for store
    ''' </summary>
    ''' <param name="StoreId"></param>
    ''' <param name="LineId"></param>
    Public Function GetStoreBoxesPending(ByVal StoreId As Integer, ByVal LineId As Integer) As Integer
        Dim strSQL As String
        ' ISNULL turns the sums into 0 when no rows match, so the query still returns one row. For
        ' a store with no matching lines the result is 0 - 0 = 0.
        strSQL = "SELECT ISNULL(SUM(StoreBoxes),0) AS StoreBoxes, ISNULL(SUM(BoxesAssignedToStore),0) AS BoxesAssigned FROM qryMultiStoreSalesLines WHERE "
        strSQL &= " LineId = " & LineId.ToString & " AND "
        strSQL &= " CustomerId = " & StoreId.ToString
        Dim dt As DataTable = GetDataTable(strSQL)
        Try
            ' Pending is total store boxes minus boxes already assigned. For example, StoreBoxes
            ' 10 and BoxesAssigned 4 gives 6.
            GetStoreBoxesPending = CType(dt.Rows(0)("StoreBoxes"), Integer) - CType(dt.Rows(0)("BoxesAssigned"), Integer)
        Catch ex As Exception
            ' Any exception while reading or converting the sums returns -1 instead of
            ' propagating.
            GetStoreBoxesPending = -1
        End Try
    End Function

    ''' <summary>
    ''' Transfer the assocoated zone if any for a given box
    ''' </summary>
    ''' <param name="BoxId">Box identificator</param>
    ''' <param name="ZoneId">Zone identificator</param>
    ''' <returns>True if the operation was comlpited wihout problems</returns>
    Public Function StoreBox(ByVal CompanyId As Integer, _
                             ByVal ZoneId As Integer, _
                             ByVal BoxId As Long, _
                             ByVal StoreId As Integer, _
                             ByVal LineId As Integer, _
                             ByVal PalletId As Object) As Boolean


        Dim cn As SqlConnection = New SqlConnection(ConnectionString)
        Dim cm As SqlCommand = New SqlCommand
        Dim SQL As String
        Dim trans As SqlTransaction
        ' Affected starts at 0 and is overwritten by each update below that runs.
        Dim Affected As Integer

        Try
            cn.Open()
            trans = cn.BeginTransaction()
            cm.Connection = cn
            cm.Transaction = trans
            cm.CommandType = CommandType.Text

            'Delete the box from the current pallet
            If PalletId IsNot Nothing Then
                SQL = "UPDATE tblFinalProductInventory SET "
                SQL &= "PalletId = NULL "
                SQL &= " WHERE CompanyId = " & CompanyId.ToString
                SQL &= " AND BoxId = " & BoxId.ToString
                ' PalletId arrives as Object and is appended through its String conversion. The
                ' unlink only matches when the box is actually on that pallet.
                SQL &= " AND PalletId = " & CType(PalletId, String)
                cm.CommandText = SQL
                Affected = cm.ExecuteNonQuery()

                ' The source pallet's count drops only when the unlink touched a row. Unlike
                ' RemoveBoxFromPallet, this unlink keeps the box's CustomerId and DateAssigned.
                If Affected > 0 Then
                    SQL = "UPDATE tblPallets SET "
                    SQL &= " Boxes = Boxes - 1"
                    SQL &= " WHERE PalletId = " & CType(PalletId, String)
                    cm.CommandText = SQL
                    cm.ExecuteNonQuery()
                End If
            End If

            'Store the order&store id only when a box assigment it's done
            If StoreId <> -1 And LineId <> -1 Then
                ' The assignment and zone updates both require PalletId IS NULL. They apply only
                ' to a box that was not on a pallet or was just unlinked above in the same
                ' transaction. Passing -1 for either StoreId or LineId skips the assignment.
                SQL = "UPDATE tblFinalProductInventory SET"
                SQL &= " DateStored = GETDATE(),"
                SQL &= " DateAssigned = GETDATE(),"
                SQL &= " CustomerId = " & StoreId.ToString & ","
                SQL &= " LineId = " & LineId.ToString
                SQL &= " WHERE CompanyId = " & CompanyId.ToString
                SQL &= " AND BoxId = " & BoxId.ToString
                SQL &= " AND PalletId IS NULL"
                cm.CommandText = SQL
                Affected = cm.ExecuteNonQuery()
                ' UpdateBoxesProduced runs on cm and so inside this transaction. It switches the
                ' command to a stored procedure and adds @LineId, which is why CommandType is set
                ' back to Text next. The added parameter stays on cm, but the later text update
                ' does not reference it.
                UpdateBoxesProduced(LineId, cm)
                cm.CommandType = CommandType.Text
            End If

            'Store the zone for a box
            If ZoneId >= 0 Then
                ' A negative ZoneId skips the zone write. Zero and above are stored in Status.
                SQL = "UPDATE tblFinalProductInventory SET "
                SQL &= " Status = " & ZoneId
                SQL &= " WHERE CompanyId = " & CompanyId.ToString
                SQL &= " AND BoxId = " & BoxId.ToString
                SQL &= " AND PalletId IS NULL"
                cm.CommandText = SQL
                Affected = cm.ExecuteNonQuery()
            End If

            ' Affected holds the row count of the last update that stores it. That is the zone
            ' update when ZoneId >= 0, otherwise the store assignment when one is made, otherwise
            ' the pallet unlink when PalletId was given. When none of them runs it stays 0, so
            ' the result is False.
            If Affected = 0 Then
                StoreBox = False
            Else
                StoreBox = True
            End If

            ' The commit also runs when the result is False because Affected was 0, so updates
            ' made earlier in this call are kept. For example, a successful unlink followed by a
            ' zone update that matched nothing still commits.
            trans.Commit()

        Catch ex As Exception
            If trans IsNot Nothing Then trans.Rollback()
            StoreBox = False
        Finally
            cn.Close()
            cm.Dispose()
            cn.Dispose()
            If trans IsNot Nothing Then trans.Dispose()
        End Try


    End Function

    Private Sub UpdateBoxesProduced(ByVal lineId As Integer, ByVal objCommand As SqlClient.SqlCommand)
        If objCommand IsNot Nothing Then
            With objCommand
                .CommandType = CommandType.StoredProcedure
                .CommandText = "UpdateLineBoxesProduced"
                .Parameters.AddWithValue("@LineId", lineId)
                .ExecuteNonQuery()
            End With
        End If
    End Sub

    'Get the box status ordid, zoneid and Pallet Id
    Public Sub GetBoxStatus(ByVal CompanyId As Integer, _
                           ByVal BoxId As Long, _
                           ByRef OrderId As Object, _
                           ByRef ZoneId As Object, _
                           ByRef PalletId As Object, _
                           ByRef RecipeId As Integer, _
                           ByRef StoreId As Object, _
                           ByRef LineId As Object, _
                           ByRef StoreOrderId As Integer)

        Dim _query As Object
        Dim _dt As New DataTable

        ' The StoreOrderId subquery finds the store order for the box's order and store. It yields
        ' NULL when none exists, and the catch further down turns that into -1.
        _query = "SELECT OrderId , Status, PalletId, RecipeId, StoreId, OrderLineId "
        _query += ", StoreOrderId = (SELECT StoreOrderId FROM tblStoreOrders "
        _query += " WHERE OrderId = qryBoxesTracking.OrderId AND StoreId = qryBoxesTracking.StoreId)"
        _query += " FROM qryBoxesTracking WHERE CompanyId = " & CompanyId.ToString
        _query += " AND BoxId = " & BoxId.ToString

        _dt = GetDataTable(_query)

        ' For a box that is not found, StoreId and LineId come back as -1. For a found box whose
        ' columns are NULL, the catches below set them to Nothing, so callers may meet either
        ' value.
        If _dt.Rows.Count = 0 Then
            OrderId = Nothing
            ZoneId = Nothing
            PalletId = Nothing
            StoreOrderId = -1
            RecipeId = -1
            StoreId = -1
            LineId = -1
        Else
            With _dt.Rows(0)
                ' OrderId and RecipeId are cast with no guard, so a DBNull in either throws to the
                ' caller.
                OrderId = CType(.Item("OrderId"), Integer)
                If .Item("Status") IsNot DBNull.Value Then
                    ZoneId = CType(.Item("Status"), Integer)
                Else
                    ZoneId = Nothing
                End If
                RecipeId = CType(.Item("RecipeId"), Integer)
                Try
                    ' CType on a DBNull throws InvalidCastException. Each Try here turns that into
                    ' Nothing, or into -1 for StoreOrderId.
                    PalletId = CType(.Item("PalletId"), Integer)
                Catch
                    PalletId = Nothing
                End Try
                Try
                    LineId = CType(.Item("OrderLineId"), Integer)
                Catch
                    LineId = Nothing
                End Try
                Try
                    StoreId = CType(.Item("StoreId"), Integer)
                Catch
                    StoreId = Nothing
                End Try
                Try
                    StoreOrderId = CType(.Item("StoreOrderId"), Integer)
                Catch
                    StoreOrderId = -1
                End Try
            End With
        End If

    End Sub

    ''' <summary>
    ''' Create a new pallet
    ''' </summary>
    ''' <param name="CompanyId">Company Id</param>
    ''' <param name="PalletId">Pallet Id</param>
    ''' <param name="BoxIds">String array that contains the box ids associated</param>
    ''' <param name="EmployeeId">Employee Id</param>
    ''' <param name="Employee">Employee name</param>
    ''' <param name="InvoiceId">Invoice Id</param>
    ''' <param name="Type">Type of pallet</param>
    ''' <returns>True if the pallet was successfualy created</returns>
    Public Function CreatePallet(ByVal CompanyId As Integer, _
                                ByRef PalletId As Integer, _
                                ByVal BoxIds As String, _
                                ByVal EmployeeId As Integer, _
                                ByVal Employee As String, _
                                ByVal InvoiceId As Integer, _
                                ByVal Type As Integer) As Boolean


        Dim cn As SqlConnection = New SqlConnection(ConnectionString)
        Dim cm As SqlCommand = New SqlCommand
        Dim SQL As String
        Dim trans As SqlTransaction
        ' BoxIds is comma-separated and BoxCount is the number of pieces after the split, so
        ' "12,15,20" gives 3. A repeated id such as "12,12" counts 2 but moves one box row.
        Dim aux() As String = BoxIds.Split(CType(",", Char))
        Dim BoxCount As Integer = aux.Length
        ' PalletId becomes the larger of two GetNextID results, one over this company's inventory
        ' rows and one over tblPallets. Both are read before the transaction opens.
        Dim NextPalletId1 As Integer = CType(GetNextID("tblFinalProductInventory", "PalletId", "CompanyId", CompanyId.ToString), Integer)
        Dim NextPalletId2 As Integer = CType(GetNextID("tblPallets", "PalletId"), Integer)
        Dim fecha As String

        If NextPalletId1 > NextPalletId2 Then
            PalletId = NextPalletId1
        Else
            PalletId = NextPalletId2
        End If

        Try
            cn.Open()
            trans = cn.BeginTransaction()
            cm.Connection = cn
            cm.Transaction = trans
            cm.CommandType = CommandType.Text

            ' The creation time comes from a database function applied to UTC now. It is formatted
            ' with the invariant culture as yyyyMMdd HH:mm:ss, so SQL Server reads the literal the
            ' same way under any application culture.
            SQL = "SELECT [dbo].[GetDateApplyingOffsetTimeZone](getutcdate())"
            cm.CommandText = SQL
            fecha = CDate(cm.ExecuteScalar()).ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture)

            ' Boxes starts at BoxCount, the number of listed ids, not the number of rows the later
            ' update matches. The employee name goes in as the @Employee parameter.
            SQL = "INSERT INTO tblPallets (PalletId, EmployeeId, Employee, Boxes, InvoiceId, DateCreated, Type) VALUES "
            SQL &= "(" & PalletId.ToString & "," & EmployeeId.ToString & ",@Employee," & BoxCount.ToString & "," & InvoiceId.ToString & ",'" & fecha & "'," & Type.ToString & ")"
            cm.Parameters.AddWithValue("@Employee", Employee.Trim)
            cm.CommandText = SQL
            cm.ExecuteNonQuery()

            ' This lowers each old pallet's count by the number of listed boxes it holds. For
            ' example, boxes 5 and 6 on pallet 40 and box 7 on pallet 41 take 2 from 40 and 1 from
            ' 41. It must run before the move, because afterwards every listed box carries the new
            ' PalletId and the join would find nothing.
            SQL = "UPDATE tblPallets SET Boxes = tblPallets.Boxes - Moved.BoxCount"
            SQL &= " FROM tblPallets INNER JOIN (SELECT PalletId, COUNT(*) AS BoxCount FROM tblFinalProductInventory"
            SQL &= " WHERE CompanyId = " & CompanyId.ToString
            ' ToIdList throws on an empty or non-numeric piece. For example, an empty BoxIds lands
            ' in the Catch, and the pallet insert above is rolled back.
            SQL &= " AND BoxId IN (" & ToIdList(BoxIds) & ")"
            SQL &= " AND PalletId IS NOT NULL AND PalletId <> " & PalletId.ToString
            SQL &= " GROUP BY PalletId) AS Moved ON tblPallets.PalletId = Moved.PalletId"
            cm.CommandText = SQL
            cm.ExecuteNonQuery()

            SQL = "UPDATE tblFinalProductInventory SET "
            SQL &= " PalletId = " & PalletId.ToString
            SQL &= " WHERE CompanyId = " & CompanyId.ToString
            ' Listed boxes are set to the new pallet whatever pallet they were on; the counts of
            ' the pallets they leave were lowered above.
            SQL &= " AND BoxId IN (" & ToIdList(BoxIds) & ")"
            cm.CommandText = SQL
            cm.ExecuteNonQuery()
            trans.Commit()
            CreatePallet = True
        Catch ex As Exception
            If trans IsNot Nothing Then trans.Rollback()
            ' On failure the caller gets PalletId -1 and False, and everything done in the
            ' transaction, including the tblPallets insert, is undone.
            PalletId = -1
            CreatePallet = False
        Finally
            cn.Close()
            If trans IsNot Nothing Then trans.Dispose()
            cm.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Inserts one tblStoreOrders row without a transaction. The new id comes from GetNextID before
    ''' the insert and is handed back through the ByRef StoreOrderId. AssignedBy fills both
    ''' CreatedBy and AssignedBy, and both dates are set to GETDATE().
    ''' </summary>
    Public Function InsertStoreOrder(ByRef StoreOrderId As Integer, ByVal OrderId As Integer, _
                                   ByVal StoreId As Integer, ByVal AssignedBy As String, _
                                   ByVal EmployeeId As Integer, _
                                   ByVal EmployeeName As String, _
                                   ByVal Boxes As Integer) As Boolean
        Dim _sql As String
        Dim cn As New SqlConnection(ConnectionString)
        Dim cd As New SqlCommand
        Try
            cn.Open()
            cd.Connection = cn
            cd.CommandType = CommandType.Text
            StoreOrderId = CType(GetNextID("tblStoreOrders", "StoreOrderId"), Integer)
            _sql = " INSERT INTO tblStoreOrders "
            _sql &= " (StoreOrderId, OrderId, StoreId, CreatedBy, DateCreated, AssignedBy, DateAssigned, EmployeeIdAssigned, EmployeeAssigned, Boxes) "
            _sql &= " VALUES ("
            _sql &= StoreOrderId.ToString & ","
            _sql &= OrderId.ToString & ","
            _sql &= StoreId.ToString & ","
            ' String values pass through DataManagerGeneral.FormatSQLString before they are placed
            ' in the statement. Numbers are appended as their text.
            _sql &= DataManagerGeneral.FormatSQLString(AssignedBy) & ","
            _sql &= "GETDATE(),"
            _sql &= DataManagerGeneral.FormatSQLString(AssignedBy) & ","
            _sql &= "GETDATE(),"
            _sql &= EmployeeId.ToString & ","
            _sql &= DataManagerGeneral.FormatSQLString(EmployeeName) & ","
            _sql &= Boxes.ToString
            _sql &= ")"
            cd.CommandText = _sql
            ' ExecuteScalar runs the INSERT and its result is ignored. Success is signalled only
            ' by returning True.
            cd.ExecuteScalar()
            Return True
        Catch ex As Exception
            cd.Dispose()
            cn.Close()
            cn.Dispose()
            ' The exception is rethrown right after this assignment, so the caller sees the
            ' failure as an exception rather than as False. The cleanup here and in Finally both
            ' run, and calling Close and Dispose twice on these objects is allowed.
            InsertStoreOrder = False
            Throw ex
        Finally
            cd.Dispose()
            cn.Close()
            cn.Dispose()
        End Try
    End Function

    Public Function GetStoreOrderId(ByVal OrderId As Integer, _
                                  ByVal StoreId As Integer) As Integer
        Dim _sql As String
        Dim cn As New SqlConnection(ConnectionString)
        Dim cd As New SqlCommand
        Dim _auxValue As Object
        Try
            cn.Open()
            cd.Connection = cn
            cd.CommandType = CommandType.Text
            _sql = " SELECT StoreOrderId FROM tblStoreOrders "
            _sql &= "WHERE OrderId = " & OrderId.ToString & " AND StoreId = " & StoreId.ToString
            cd.CommandText = _sql
            ' ExecuteScalar returns Nothing when no row matches, which becomes -1. Otherwise the
            ' first row's StoreOrderId is returned.
            _auxValue = cd.ExecuteScalar
            If _auxValue IsNot Nothing Then
                Return CType(_auxValue, Integer)
            Else
                Return -1
            End If

        Catch ex As Exception
            Throw ex
        Finally
            cd.Dispose()
            cn.Close()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Runs on the caller's command and so joins its connection and any transaction. It overwrites
    ''' CommandType and CommandText, so the caller must set them again before reusing the command.
    ''' </summary>
    Public Function GetStoreOrderId(ByVal OrderId As Integer, _
                                    ByVal StoreId As Integer, _
                                    ByVal objCommand As SqlCommand) As Integer
        Dim _sql As String
        Dim _auxValue As Object
        Try
            With objCommand
                .CommandType = CommandType.Text
                _sql = " SELECT StoreOrderId FROM tblStoreOrders "
                _sql &= "WHERE OrderId = " & OrderId.ToString & " AND StoreId = " & StoreId.ToString
                .CommandText = _sql
                _auxValue = .ExecuteScalar
                If _auxValue IsNot Nothing Then
                    Return CType(_auxValue, Integer)
                Else
                    Return -1
                End If
            End With
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Returns the first matching row, or Nothing when the id does not exist.
    ''' </summary>
    Public Function GetStoreOrder(ByVal StoreOrderId As Integer) As DataRow
        Dim _dt As DataTable
        Dim _sql As String
        _sql = "SELECT * FROM tblStoreOrders WHERE StoreOrderId = " & StoreOrderId.ToString
        _dt = GetDataTable(_sql)
        If _dt.Rows.Count > 0 Then
            Return _dt.Rows(0)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Same lookup as the overload above, but GetDataTable runs it with the caller's command.
    ''' </summary>
    Public Function GetStoreOrder(ByVal StoreOrderId As Integer, _
                                  ByVal objCommand As SqlCommand) As DataRow
        Dim _dt As DataTable
        Dim _sql As String
        _sql = "SELECT * FROM tblStoreOrders WHERE StoreOrderId = " & StoreOrderId.ToString
        _dt = GetDataTable(_sql, objCommand)
        If _dt.Rows.Count > 0 Then
            Return _dt.Rows(0)
        Else
            Return Nothing
        End If
    End Function


    ''' <summary>
    ''' Without an As clause the function is typed Object. It returns the DataTable built from the
    ''' batch below.
    ''' </summary>
    Public Function GetMultiStoreShippingOrders(ByVal DateFrom As String, _
                                         ByVal DateTo As String, _
                                         ByVal CustomerIds As String, _
                                         ByVal StoreIds As String, _
                                         ByVal Status As Integer, _
                                         ByVal PageNumber As Integer, _
                                         ByVal ItemsPerPage As Integer, _
                                         ByVal SortBy As String, _
                                         ByVal SortMode As String)

        Dim _dt As DataTable
        Dim _sql As String

        ' Everything from here to the DROP is one batch in a single GetDataTable call, because the
        ' temp table lives only in that session. The IDENTITY column numbers rows 1, 2, 3 in
        ' insert order.
        _sql = " CREATE TABLE #tempQryMultiStoreSalesLines (IndexId int IDENTITY (1, 1) NOT NULL, OrderId int, CustomerId int, "
        _sql &= " Invoice int NULL, PONumber varchar(50) , CutOffTime char(5), " & _
                " StoreOrderId int NULL, " & _
                " BOLAcceptedDate smalldatetime NULL, " & _
                " Amount money , Customer varchar(150), " & _
                " StoreBoxes int, BoxesAssigned int, " & _
                " DueDate smalldatetime, BoxesShipped int, StoreId int NULL, TotalItems int NULL) "

        _sql &= " INSERT INTO #tempQryMultiStoreSalesLines "
        _sql &= " SELECT qryMultiStoreSalesLines.OrderId, qryMultiStoreSalesLines.CustomerId, qryMultiStoreSalesLines.Invoice, qryMultiStoreSalesLines.PONumber,"
        _sql &= " qryMultiStoreSalesLines.CutOffTime, tblStoreOrders.StoreOrderid AS StoreOrderid, tblStoreOrders.BOLAcceptedDate,"
        ' Amount sums StoreBoxes × Pack × Price over the grouped lines. The casts to MONEY keep
        ' the product out of integer arithmetic.
        _sql &= " SUM(CAST(StoreBoxes AS MONEY) * CAST(Pack AS MONEY) * Price) AS Amount, "
        _sql &= " qryMultiStoreSalesLines.Customer, SUM(qryMultiStoreSalesLines.StoreBoxes) AS StoreBoxes, "
        _sql &= " SUM(qryMultiStoreSalesLines.BoxesAssignedtoStore) AS BoxesAssigned, qryMultiStoreSalesLines.DueDate, "
        ' For rows that have a store order, BoxesShipped sums shipments to that store over every
        ' line of the order. Without a store order it is 0.
        _sql &= " BoxesShipped = CASE WHEN tblStoreOrders.StoreOrderId IS NOT NULL THEN (SELECT SUM(BoxesShipped) FROM tblOrderLinesAndCustomers WHERE CustomerId = tblStoreOrders.StoreId AND LineId IN ("
        _sql &= " SELECT LineId FROM tblOrderLines WHERE OrderId = qryMultiStoreSalesLines.OrderId)) ELSE 0 END, "
        ' The INSERT fills columns by position, so this select list must keep the temp table's
        ' column order after IndexId. The NULL fills TotalItems, which is set later.
        _sql &= " tblStoreOrders.StoreId, NULL AS TotalBoxes "
        _sql &= " FROM qryMultiStoreSalesLines LEFT OUTER JOIN "
        _sql &= " tblStoreOrders ON qryMultiStoreSalesLines.OrderId = tblStoreOrders.OrderId AND "
        _sql &= " qryMultiStoreSalesLines.CustomerId = tblStoreOrders.StoreId "
        _sql &= " GROUP BY tblStoreOrders.StoreOrderid, qryMultiStoreSalesLines.OrderId, qryMultiStoreSalesLines.OrderCustomerId, qryMultiStoreSalesLines.CustomerId, tblStoreOrders.StoreId, qryMultiStoreSalesLines.Invoice, "
        _sql &= " qryMultiStoreSalesLines.CutOffTime, qryMultiStoreSalesLines.Customer, qryMultiStoreSalesLines.DueDate, tblStoreOrders.BOLAcceptedDate,qryMultiStoreSalesLines.PONumber "
        ' The filter sits in HAVING because it shares the clause with aggregate conditions. A day
        ' string d becomes the range 'd 00:00' to 'd 23:59', with any quote doubled.
        _sql &= " HAVING qryMultiStoreSalesLines.DueDate >='" & Replace(DateFrom, "'", "''") & " 00:00" & "' AND qryMultiStoreSalesLines.DueDate <='" & Replace(DateTo, "'", "''") & " 23:59" & "' "
        ' A value of "-1" means no filter. Otherwise ToIdList parses the ids, and a bad id throws
        ' before any SQL runs.
        If CustomerIds <> "-1" Then
            _sql &= " AND (qryMultiStoreSalesLines.OrderCustomerId IN (" & ToIdList(CustomerIds) & "))"
        End If
        If StoreIds <> "-1" Then
            _sql &= " AND (qryMultiStoreSalesLines.CustomerId IN (" & ToIdList(StoreIds) & "))"
        End If
        If Status <> -1 Then
            ' Status 0 keeps rows with assigned boxes below store boxes. Status 1 keeps rows whose
            ' shipped count is below store boxes. Status 2 keeps rows whose shipped count equals
            ' store boxes. Any other value adds no condition.
            Select Case Status
                Case 0
                    _sql &= " AND (SUM(qryMultiStoreSalesLines.BoxesAssignedtoStore) < SUM(StoreBoxes)) "
                Case 1
                    _sql &= " AND (CASE WHEN tblStoreOrders.StoreOrderId IS NOT NULL THEN (SELECT SUM(BoxesShipped) FROM tblOrderLinesAndCustomers WHERE CustomerId = tblStoreOrders.StoreId AND LineId IN ("
                    _sql &= " SELECT LineId FROM tblOrderLines WHERE OrderId = qryMultiStoreSalesLines.OrderId)) ELSE 0 END) < SUM(StoreBoxes) "
                Case 2
                    _sql &= " AND (CASE WHEN tblStoreOrders.StoreOrderId IS NOT NULL THEN (SELECT SUM(BoxesShipped) FROM tblOrderLinesAndCustomers WHERE CustomerId = tblStoreOrders.StoreId AND LineId IN ("
                    _sql &= " SELECT LineId FROM tblOrderLines WHERE OrderId = qryMultiStoreSalesLines.OrderId)) ELSE 0 END) = SUM(StoreBoxes) "
            End Select
        End If

        Dim _sortDirection As String = "ASC"
        If String.Equals(If(SortMode, "").Trim(), "DESC", StringComparison.OrdinalIgnoreCase) Then
            _sortDirection = "DESC"
        End If
        ' IndexId is given in the chosen sort order, so each page holds the next rows of it.
        _sql &= " ORDER BY [" & If(SortBy, "").Trim().Replace("]", "]]") & "] " & _sortDirection

        ' TotalItems is the highest IndexId, which is the row count. It is written only on the
        ' first row of the requested page, so page 3 at 20 per page stamps IndexId 41.
        _sql &= " UPDATE #tempQryMultiStoreSalesLines SET "
        _sql &= " TotalItems = (SELECT MAX(IndexId) FROM #tempQryMultiStoreSalesLines) "
        _sql &= " WHERE IndexId = " & CType(((PageNumber - 1) * ItemsPerPage) + 1, String)

        ' The same example returns IndexId 41 to 60. A page past the end, or a PageNumber of 0 or
        ' less, returns no rows.
        _sql &= " SELECT * FROM #tempQryMultiStoreSalesLines "
        _sql &= " WHERE IndexId >= " & CType(((PageNumber - 1) * ItemsPerPage) + 1, String) & " AND IndexId <= " & CType((PageNumber - 1) * ItemsPerPage + ItemsPerPage, String)
        ' SortBy is taken as one bracketed name with ] doubled, so it must be a column of the
        ' temp table. Any SortMode but DESC, in any case, sorts ascending.
        _sql &= " ORDER BY [" & If(SortBy, "").Trim().Replace("]", "]]") & "] " & _sortDirection

        ' Dropping the temp table at the end of the batch frees the name for the next call on a
        ' pooled connection.
        _sql &= " DROP TABLE #tempQryMultiStoreSalesLines "
        _dt = GetDataTable(_sql)
        Return _dt
    End Function

    ''' <summary>
    ''' Each comma-separated piece is trimmed and parsed as a Long with the invariant culture,
    ''' allowing a leading sign, then written back. For example, " 3, 17 ,-2" becomes "3,17,-2". An
    ''' empty or non-numeric piece, including an empty or Nothing input, throws FormatException to
    ''' the caller.
    ''' </summary>
    Private Shared Function ToIdList(ByVal ids As String) As String
        Dim parts() As String = If(ids, "").Split(","c)
        Dim values(parts.Length - 1) As String
        For i As Integer = 0 To parts.Length - 1
            values(i) = Long.Parse(parts(i).Trim(), System.Globalization.NumberStyles.Integer, System.Globalization.CultureInfo.InvariantCulture).ToString(System.Globalization.CultureInfo.InvariantCulture)
        Next
        Return String.Join(",", values)
    End Function


End Class
