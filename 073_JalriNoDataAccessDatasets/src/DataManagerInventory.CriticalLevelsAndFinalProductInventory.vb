' Reads and writes SQL Server rows for hardgood critical levels and for boxed final product in
' storage zones. Read queries are built as SQL text and passed to GetDataTable from the base
' class. Write methods open their own SqlConnection, and those that run several statements wrap
' them in a transaction that commits only after every statement has run. The final-product methods
' depend on two columns of tblFinalProductInventory: the InPhysicalInventory flag and Status,
' where -2 marks a box as out of inventory. ScanInFinalProductInventory sets the flag and moves a
' box to a status, ShipFinalProductBoxes sets unflagged boxes to -2, and the report queries split
' boxes by these two columns.
Imports System.Data.SqlClient
Imports System.Drawing
Imports Image = iTextSharp.text.Image
Imports System.Text.RegularExpressions

Partial Public Class DataManagerInventory
    Inherits DataManagerCommon

#Region "Critical Levels"
    ''' <summary>
    ''' Returns every column of the critical-level rows that match both the hardgood id and the
    ''' type. Single quotes in either value are doubled so the value stays inside its SQL string
    ''' literal, so "a'b" is sent as 'a''b'.
    ''' </summary>
    Public Function GetHargoodsCriticalLevels(ByVal HardgoodId As String, ByVal Type As String) As DataTable
        Dim sSQL As String

        sSQL = "SELECT * "
        sSQL &= " FROM tblHardgoodsInventoryCriticalLevels"
        sSQL &= " WHERE HardgoodId = '" & Replace(HardgoodId, "'", "''") & "'"
        sSQL &= " AND Type = '" & Replace(Type, "'", "''") & "'"


        Return GetDataTable(sSQL)
    End Function
    ''' <summary>
    ''' Keeps one critical-level row per HardgoodId and Type pair. When SafetyTime or OrderLeadTime
    ''' is given, it tries an UPDATE first and runs an INSERT only if no row matched. When both are
    ''' Nothing, it deletes the row, whatever AVGBaseTime holds. It returns True after the
    ''' transaction commits, and False after any exception, rolling back if a transaction was
    ''' started.
    ''' </summary>
    Public Function InsertHardgoodsCriticalLevels(ByVal HardgoodId As Integer, ByVal Type As String,
                                                  ByVal SafetyTime As Object, ByVal OrderLeadTime As Object,
                                                  ByVal AVGBaseTime As Object,
                                                  ByVal CreatedBy As String) As Boolean

        Dim bResult As Boolean = False
        Dim sSQL As String

        Dim oConn As New SqlConnection(ConnectionString)
        Dim oCmd As New SqlCommand
        Dim oTrans As SqlTransaction
        ' DateCreated is written into the INSERT as an unseparated yyyyMMdd HH:mm literal with the
        ' invariant culture. This keeps the text the same on every client culture, and SQL Server
        ' reads the unseparated date form the same way under any language setting.
        Dim sDateCreated As String = Date.Now.ToString("yyyyMMdd HH:mm", System.Globalization.CultureInfo.InvariantCulture)
        Dim iRowsAffected As Int32
        Dim sSafetyTime As Object
        Dim sOrderLeadTime As Object
        Dim sAVGBaseTime As Object

        ' A value that compares equal to Nothing is sent as DBNull, so its column is written as
        ' NULL on both the update and the insert path.
        If Not SafetyTime = Nothing Then
            sSafetyTime = SafetyTime
        Else
            sSafetyTime = DBNull.Value
        End If

        If Not OrderLeadTime = Nothing Then
            sOrderLeadTime = OrderLeadTime
        Else
            sOrderLeadTime = DBNull.Value
        End If
        If Not AVGBaseTime = Nothing Then
            sAVGBaseTime = AVGBaseTime
        Else
            sAVGBaseTime = DBNull.Value
        End If

        Try
            oConn.Open()
            oTrans = oConn.BeginTransaction()

            oCmd.Connection = oConn
            oCmd.CommandType = CommandType.Text
            oCmd.Transaction = oTrans
            ' All six parameters are added once and shared by whichever of the UPDATE, INSERT or
            ' DELETE runs next, because each statement reuses the same command. The DELETE simply
            ' ignores the parameters it does not reference.
            oCmd.Parameters.AddWithValue("@HardgoodId", HardgoodId)
            oCmd.Parameters.AddWithValue("@Type", Type)
            oCmd.Parameters.AddWithValue("@SafetyTime", sSafetyTime)
            oCmd.Parameters.AddWithValue("@OrderLeadTime", sOrderLeadTime)
            oCmd.Parameters.AddWithValue("@AVGBaseTime", sAVGBaseTime)
            ' If CreatedBy is Nothing, the parameter carries DBNull instead, so the column gets
            ' NULL.
            oCmd.Parameters.AddWithValue("@CreatedBy", If(CreatedBy, CObj(DBNull.Value)))
            ' Plain And evaluates both tests. With SafetyTime=5 and OrderLeadTime=Nothing, the
            ' expression is Not (False And True), which is True, so the row is upserted with
            ' OrderLeadTime NULL. Only when both are Nothing does the DELETE branch run.
            If Not (SafetyTime = Nothing And OrderLeadTime = Nothing) Then
                sSQL = "UPDATE tblHardgoodsInventoryCriticalLevels SET "
                sSQL &= " SafetyTime = @SafetyTime"
                sSQL &= ", OrderLeadTime = @OrderLeadTime"
                sSQL &= ", AverageConsumptionTime = @AVGBaseTime"
                sSQL &= " WHERE HardgoodId = @HardgoodId"
                sSQL &= " AND Type = @Type"
                oCmd.CommandText = sSQL
                iRowsAffected = oCmd.ExecuteNonQuery()

                ' Zero affected rows means no row existed yet for this pair. CreatedBy and
                ' DateCreated are therefore set only here, on insert, and later updates leave them
                ' as first written.
                If iRowsAffected = 0 Then
                    sSQL = "INSERT INTO tblHardgoodsInventoryCriticalLevels "
                    sSQL &= "(HardgoodId, Type, CreatedBy, DateCreated,  SafetyTime, OrderLeadTime, AverageConsumptionTime) VALUES ("
                    sSQL &= "@HardgoodId, @Type, @CreatedBy, '" & sDateCreated & "',"
                    sSQL &= "@SafetyTime, @OrderLeadTime, @AVGBaseTime)"
                    oCmd.CommandText = sSQL
                    iRowsAffected = oCmd.ExecuteNonQuery()
                End If
            Else
                sSQL = "DELETE FROM tblHardgoodsInventoryCriticalLevels"
                sSQL &= " WHERE HardgoodId = @HardgoodId"
                sSQL &= " AND Type = @Type"
                oCmd.CommandText = sSQL
                iRowsAffected = oCmd.ExecuteNonQuery()
            End If


            oTrans.Commit()

            bResult = True

        Catch ex As Exception
            ' If Open or BeginTransaction threw, oTrans was never assigned, so there is nothing to
            ' roll back.
            If oTrans IsNot Nothing Then
                oTrans.Rollback()
            End If

            bResult = False
        Finally
            oConn.Close()
            If oTrans IsNot Nothing Then
                oTrans.Dispose()
            End If
            oCmd.Dispose()
            oConn.Dispose()
        End Try

        Return bResult
    End Function
    ''' <summary>
    ''' Averages the units used per day over the last BaseTime days: SUM(Units) divided by BaseTime,
    ''' counting DateOut between GETDATE() minus BaseTime days and now. With BaseTime=30 and a sum
    ''' of 450, the result is 15. A BaseTime of zero makes SQL Server raise a divide-by-zero error.
    ''' </summary>
    Public Function GetAVGConsumptionUnits(ByVal HardgoodId As Integer, ByVal Type As String, ByVal BaseTime As Integer) As Integer
        Dim sSQL As String
        Dim dt As DataTable
        Dim result As Integer
        ' BaseTime is used twice: as the divisor here, and as the number of days subtracted from
        ' GETDATE() in the date window below. Changing one without the other changes the meaning
        ' of the average.
        sSQL = "SELECT SUM(Units)/" & BaseTime.ToString & " AS AVGUnits"
        sSQL &= " FROM qryHardgoodUnitsTracking"
        sSQL &= " WHERE HardgoodId = " & HardgoodId.ToString
        sSQL &= " AND Type = '" & Replace(Type, "'", "''") & "'"
        sSQL &= " AND DateOut <= GETDATE() AND DateOut >= GETDATE() - " & BaseTime.ToString

        dt = GetDataTable(sSQL)

        ' An aggregate without GROUP BY always returns exactly one row, so Rows(0) exists. SUM
        ' over no matching rows is NULL, which is mapped to 0 here.
        If dt.Rows(0)("AVGUnits") Is DBNull.Value Then
            result = 0
        Else
            ' The column value is converted implicitly to Integer when it is assigned to result.
            result = dt.Rows(0)("AVGUnits")
        End If
        dt.Dispose()
        Return result
    End Function
#End Region

    ''' <summary>
    ''' Lists physical-inventory sessions whose StartDate falls between 00:00 on DateFrom and 23:59
    ''' on DateTo, for the given zones. Only the date part of each argument is used. The LEFT OUTER
    ''' JOIN keeps sessions that have no customer, with Customer returned as NULL.
    ''' </summary>
    Public Function GetFinalProductPhysicalInventories(ByVal StorageZoneIds As String, ByVal InventoryStatus As String,
                                                       ByVal DateFrom As Date, ByVal DateTo As Date) As DataTable
        Dim sSQL As String

        sSQL = " SELECT tblFinalProductPhysicalInventories.*, tblCustomers.Name AS Customer "
        sSQL &= " FROM tblFinalProductPhysicalInventories LEFT OUTER JOIN tblCustomers ON "
        sSQL &= " tblFinalProductPhysicalInventories.CustomerId = tblCustomers.CustomerId "
        sSQL &= " WHERE (StartDate >= '" & DateFrom.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 00:00' " &
        "AND StartDate <='" & DateTo.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 23:59') "
        ' Removes every character except digits, commas, whitespace and minus signs before the
        ' list goes into IN (...), so "3, 5,-1" passes unchanged and any letters are dropped. An
        ' empty list, or one with nothing left after stripping, yields IN (), which SQL Server
        ' rejects.
        sSQL &= " AND (StorageZoneId IN (" & Regex.Replace(StorageZoneIds.ToString, "[^0-9,\s-]", "") & ")) "


        ' Any InventoryStatus other than "Finished" or "Pending" adds no filter, so both finished
        ' and open sessions are returned.
        If InventoryStatus = "Finished" Then
            sSQL &= " AND (FinishedDate IS NOT NULL) "
        ElseIf InventoryStatus = "Pending" Then
            sSQL &= " AND (FinishedDate IS NULL) "
        End If

        Return GetDataTable(sSQL)
    End Function

    ''' <summary>
    ''' Get boxed no showing up in physical inventory report
    ''' </summary>
    Public Function GetMissedBoxesInFinalProductInventory(ByVal CompanyId As Integer, ByVal Status As Integer, ByVal CustomerId As Integer,
                                                          ByVal bTotals As Boolean, ByVal ItemsPerPage As Integer,
                                                          ByVal PageNumber As Integer) As DataTable
        ' Lists boxes of the company that sit in the given Status but have not been scanned,
        ' meaning InPhysicalInventory is NULL. Boxes are grouped per invoice, line, customer,
        ' zone, age in days and bill of lading, and COUNT(*) gives the number of boxes in each
        ' group. With bTotals False, one page of groups is returned. With bTotals True, every
        ' group is returned unpaged.
        Dim sSQL As String
        If bTotals = False Then
            ' All statements of this branch go to the server as one batch, so the CREATE, INSERT,
            ' UPDATE, SELECT and DROP share the same session-scoped #temp table. The IDENTITY
            ' column numbers the inserted groups 1, 2, 3 and so on, and those numbers drive the
            ' paging below.
            sSQL = "CREATE TABLE #tempPhysicalInventory(IndexId int IDENTITY (1, 1) NOT NULL, InvoiceId int, CompanyId int,ProductId int, RecipeId int, " &
                   "Name varchar(100), LineId int, Pack int, PONumber varchar(50)," &
                   "BillOfLading tinyint,CustomerId int, Customer varchar(100),Zone varchar(50),Age int,Status int,Boxes int, Amount money," &
                   "Bunches int, Stems int,ExpectedStatus varchar(50),TotalItems int NULL)"

            sSQL &= "INSERT INTO #tempPhysicalInventory(InvoiceId, CompanyId,ProductId,RecipeId,Name,LineId,Pack,PONumber,BillOfLading,CustomerId,Customer," &
                "Zone,Age, Status,Boxes,Amount,Bunches,Stems,ExpectedStatus)  "
            sSQL &= "SELECT tblOrders.InvoiceId, tblFinalProductInventory.CompanyId,tblOrderLines.ProductId, tblOrderLines.RecipeId, tblOrderLines.Name, " &
                   "tblOrderLines.LineId, tblOrderLines.Pack, tblOrders.PONumber, tblOrders.BillOfLading, " &
                    " tblFinalProductInventory.CustomerId, qryCustomers.Name AS Customer, tblStorageZones.Name AS [Zone], DATEDIFF([day], " &
                    " tblFinalProductInventory.DateCreated, GETDATE()) AS Age, tblFinalProductInventory.Status, COUNT(*) AS Boxes, " &
                    " SUM(tblOrderLines.Price * tblOrderLines.Pack) AS Amount, SUM(tblOrderLines.Bunches) AS Bunches, SUM(tblOrderLines.Stems) AS stems, " &
                    " ExpectedStatus = CASE WHEN tblFinalProductInventory.Status = -2 THEN 'Out of Inventory' ELSE 'In Inventory' END "

            ' The zone name is found by matching the box's Status against tblStorageZones.ZoneId,
            ' so a status with no zone of that id leaves Zone NULL.
            sSQL &= "FROM  tblFinalProductInventory INNER JOIN tblOrderLines ON tblFinalProductInventory.LineId = tblOrderLines.LineId INNER JOIN " &
                   "tblOrders ON tblOrderLines.OrderId = tblOrders.OrderId LEFT OUTER JOIN " &
                   "qryCustomers ON tblFinalProductInventory.CustomerId = qryCustomers.CustomerId LEFT OUTER JOIN " &
                   "tblStorageZones ON tblFinalProductInventory.Status = tblStorageZones.ZoneId "

            sSQL &= " WHERE (tblFinalProductInventory.CompanyId = " & CompanyId.ToString & ") "
            sSQL &= " AND (tblFinalProductInventory.InPhysicalInventory IS NULL) "
            sSQL &= " AND (tblFinalProductInventory.Status = " & Status.ToString & ") "
            ' -1 means all customers. Any other value filters on the order's CustomerId, not on
            ' the CustomerId stored on the box.
            If Not CustomerId = -1 Then
                sSQL &= " AND (tblOrders.CustomerId = " & CustomerId.ToString & ") "
            End If


            sSQL &= " GROUP BY  tblOrders.InvoiceId, tblFinalProductInventory.CompanyId,tblOrderLines.ProductId, tblOrderLines.RecipeId, tblOrderLines.Name, " &
                   " tblFinalProductInventory.CustomerId, DATEDIFF([day], tblFinalProductInventory.DateCreated, GETDATE()), qryCustomers.Name, " &
                   " tblOrderLines.LineId, tblOrderLines.Pack, tblOrders.PONumber, " &
                   " tblStorageZones.Name, tblFinalProductInventory.Status, tblOrders.BillOfLading "

            ' Only the first row of the requested page receives TotalItems. Its value is
            ' MAX(IndexId), which equals the number of groups because the identity starts at 1 in
            ' a fresh table. With PageNumber=3 and ItemsPerPage=20, rows 41 to 60 are returned and
            ' row 41 carries the total. A page past the end returns no rows and so no total.
            sSQL &= " UPDATE #tempPhysicalInventory SET "
            sSQL &= " TotalItems = (SELECT MAX(IndexId) FROM #tempPhysicalInventory) "
            sSQL &= " WHERE IndexId = " & ((PageNumber - 1) * ItemsPerPage + 1)
            sSQL &= " SELECT * FROM #tempPhysicalInventory "
            sSQL &= " WHERE IndexId >= " & ((PageNumber - 1) * ItemsPerPage + 1) & " AND IndexId <= " & ((PageNumber - 1) * ItemsPerPage + ItemsPerPage)
            sSQL &= " DROP TABLE #tempPhysicalInventory "
        Else
            ' The totals branch repeats the same SELECT, joins, filters and grouping without the
            ' temp table, so a change to one branch must be copied to the other to keep page and
            ' totals consistent.
            sSQL = "SELECT tblOrders.InvoiceId, tblFinalProductInventory.CompanyId,tblOrderLines.ProductId, tblOrderLines.RecipeId, tblOrderLines.Name, " &
                  "tblOrderLines.LineId, tblOrderLines.Pack, tblOrders.PONumber, tblOrders.BillOfLading, " &
                   " tblFinalProductInventory.CustomerId, qryCustomers.Name AS Customer, tblStorageZones.Name AS [Zone], DATEDIFF([day], " &
                   " tblFinalProductInventory.DateCreated, GETDATE()) AS Age, tblFinalProductInventory.Status, COUNT(*) AS Boxes, " &
                   " SUM(tblOrderLines.Price * tblOrderLines.Pack) AS Amount, SUM(tblOrderLines.Bunches) AS Bunches, SUM(tblOrderLines.Stems) AS stems, " &
                   " ExpectedStatus = CASE WHEN tblFinalProductInventory.Status = -2 THEN 'Out of Inventory' ELSE 'In Inventory' END "

            sSQL &= "FROM  tblFinalProductInventory INNER JOIN tblOrderLines ON tblFinalProductInventory.LineId = tblOrderLines.LineId INNER JOIN " &
                   "tblOrders ON tblOrderLines.OrderId = tblOrders.OrderId LEFT OUTER JOIN " &
                   "qryCustomers ON tblFinalProductInventory.CustomerId = qryCustomers.CustomerId LEFT OUTER JOIN " &
                   "tblStorageZones ON tblFinalProductInventory.Status = tblStorageZones.ZoneId "

            sSQL &= " WHERE (tblFinalProductInventory.CompanyId = " & CompanyId.ToString & ") "
            sSQL &= " AND (tblFinalProductInventory.InPhysicalInventory IS NULL) "
            sSQL &= " AND (tblFinalProductInventory.Status = " & Status.ToString & ") "
            If Not CustomerId = -1 Then
                sSQL &= " AND (tblOrders.CustomerId = " & CustomerId.ToString & ") "
            End If


            sSQL &= " GROUP BY  tblOrders.InvoiceId, tblFinalProductInventory.CompanyId,tblOrderLines.ProductId, tblOrderLines.RecipeId, tblOrderLines.Name, " &
                   " tblFinalProductInventory.CustomerId, DATEDIFF([day], tblFinalProductInventory.DateCreated, GETDATE()), qryCustomers.Name, " &
                   " tblOrderLines.LineId, tblOrderLines.Pack, tblOrders.PONumber, " &
                   " tblStorageZones.Name, tblFinalProductInventory.Status, tblOrders.BillOfLading "


        End If

        Return GetDataTable(sSQL, 1800)
    End Function

    ''' <summary>
    ''' Get boxes over physical inventory report
    ''' </summary>
    Public Function GetBoxesOverInFinalProductInventory(ByVal CompanyId As Integer, ByVal Status As Integer, ByVal bTotals As Boolean, ByVal ItemsPerPage As Integer,
                                                          ByVal PageNumber As Integer) As DataTable
        ' Lists boxes that were scanned (InPhysicalInventory is not NULL) yet have Status -2,
        ' limited to those whose ExpectedZoneId equals the Status argument; ShipFinalProductBoxes
        ' writes ExpectedZoneId. Because the WHERE clause keeps only Status -2, the CASE
        ' expressions always produce Zone 'Out of Inventory' and ExpectedStatus 'Shipped'. Paging
        ' and TotalItems work as in GetMissedBoxesInFinalProductInventory.
        Dim sSQL As String
        If bTotals = False Then

            sSQL = "CREATE TABLE #tempPhysicalInventory(IndexId int IDENTITY (1, 1) NOT NULL, InvoiceId int, CompanyId int,ProductId int, RecipeId int, " &
                   "Name varchar(100), LineId int, Pack int, PONumber varchar(50)," &
                   "BillOfLading tinyint,CustomerId int, Customer varchar(100),Zone varchar(50),Age int,Status int,Boxes int, Amount money," &
                   "Bunches int, Stems int,ExpectedStatus varchar(50),TotalItems int NULL)"

            sSQL &= "INSERT INTO #tempPhysicalInventory(InvoiceId,CompanyId,ProductId,RecipeId,Name,LineId,Pack,PONumber,BillOfLading,CustomerId,Customer," &
                "Zone,Age, Status,Boxes,Amount,Bunches,Stems,ExpectedStatus)  "
            sSQL &= "SELECT tblOrders.InvoiceId,tblFinalProductInventory.CompanyId,tblOrderLines.ProductId, tblOrderLines.RecipeId, tblOrderLines.Name, " &
                   "tblOrderLines.LineId, tblOrderLines.Pack, tblOrders.PONumber, tblOrders.BillOfLading, " &
                    " tblFinalProductInventory.CustomerId, qryCustomers.Name AS Customer, [Zone] = CASE WHEN tblFinalProductInventory.Status = -2 THEN 'Out of Inventory' ELSE tblStorageZones.Name END, DATEDIFF([day], " &
                    " tblFinalProductInventory.DateCreated, GETDATE()) AS Age, tblFinalProductInventory.Status, COUNT(*) AS Boxes, " &
                    " SUM(tblOrderLines.Price * tblOrderLines.Pack) AS Amount, SUM(tblOrderLines.Bunches) AS Bunches, SUM(tblOrderLines.Stems) AS stems, " &
                    " ExpectedStatus = CASE WHEN tblFinalProductInventory.Status = -2 THEN 'Shipped' ELSE 'In Inventory' END "

            sSQL &= "FROM  tblFinalProductInventory INNER JOIN tblOrderLines ON tblFinalProductInventory.LineId = tblOrderLines.LineId INNER JOIN " &
                   "tblOrders ON tblOrderLines.OrderId = tblOrders.OrderId LEFT OUTER JOIN " &
                   "qryCustomers ON tblFinalProductInventory.CustomerId = qryCustomers.CustomerId LEFT OUTER JOIN " &
                   "tblStorageZones ON tblFinalProductInventory.Status = tblStorageZones.ZoneId "

            sSQL &= " WHERE (tblFinalProductInventory.CompanyId = " & CompanyId.ToString & ") "
            sSQL &= " AND (tblFinalProductInventory.InPhysicalInventory IS NOT NULL) "

            sSQL &= " AND (tblFinalProductInventory.Status = -2)"
            sSQL &= " AND (tblFinalProductInventory.ExpectedZoneId =" & Status.ToString & ")"

            sSQL &= " GROUP BY  tblOrders.InvoiceId,tblFinalProductInventory.CompanyId,tblOrderLines.ProductId, tblOrderLines.RecipeId, tblOrderLines.Name, " &
                   " tblFinalProductInventory.CustomerId, DATEDIFF([day], tblFinalProductInventory.DateCreated, GETDATE()), qryCustomers.Name, " &
                   " tblOrderLines.LineId, tblOrderLines.Pack, tblOrders.PONumber, " &
                   " tblStorageZones.Name, tblFinalProductInventory.Status, tblOrders.BillOfLading "


            sSQL &= " UPDATE #tempPhysicalInventory SET "
            sSQL &= " TotalItems = (SELECT MAX(IndexId) FROM #tempPhysicalInventory) "
            sSQL &= " WHERE IndexId = " & ((PageNumber - 1) * ItemsPerPage + 1)
            sSQL &= " SELECT * FROM #tempPhysicalInventory "
            sSQL &= " WHERE IndexId >= " & ((PageNumber - 1) * ItemsPerPage + 1) & " AND IndexId <= " & ((PageNumber - 1) * ItemsPerPage + ItemsPerPage)
            sSQL &= " DROP TABLE #tempPhysicalInventory "
        Else
            ' Unlike the paged branch, this query neither selects nor groups by InvoiceId, so rows
            ' that differ only in invoice are merged into one group with their counts and sums
            ' added together.
            sSQL = "SELECT tblFinalProductInventory.CompanyId,tblOrderLines.ProductId, tblOrderLines.RecipeId, tblOrderLines.Name, " &
                  "tblOrderLines.LineId, tblOrderLines.Pack, tblOrders.PONumber, tblOrders.BillOfLading, " &
                   " tblFinalProductInventory.CustomerId, qryCustomers.Name AS Customer, [Zone] = CASE WHEN tblFinalProductInventory.Status = -2 THEN 'Out of Inventory' ELSE tblStorageZones.Name END, DATEDIFF([day], " &
                   " tblFinalProductInventory.DateCreated, GETDATE()) AS Age, tblFinalProductInventory.Status, COUNT(*) AS Boxes, " &
                   " SUM(tblOrderLines.Price * tblOrderLines.Pack) AS Amount, SUM(tblOrderLines.Bunches) AS Bunches, SUM(tblOrderLines.Stems) AS stems, " &
                   " ExpectedStatus = CASE WHEN tblFinalProductInventory.Status = -2 THEN 'Shipped' ELSE 'In Inventory' END "

            sSQL &= "FROM  tblFinalProductInventory INNER JOIN tblOrderLines ON tblFinalProductInventory.LineId = tblOrderLines.LineId INNER JOIN " &
                   "tblOrders ON tblOrderLines.OrderId = tblOrders.OrderId LEFT OUTER JOIN " &
                   "qryCustomers ON tblFinalProductInventory.CustomerId = qryCustomers.CustomerId LEFT OUTER JOIN " &
                   "tblStorageZones ON tblFinalProductInventory.Status = tblStorageZones.ZoneId "

            sSQL &= " WHERE (tblFinalProductInventory.CompanyId = " & CompanyId.ToString & ") "
            sSQL &= " AND (tblFinalProductInventory.InPhysicalInventory IS NOT NULL) "
            sSQL &= " AND (tblFinalProductInventory.Status = -2)"
            sSQL &= " AND (tblFinalProductInventory.ExpectedZoneId =" & Status.ToString & ")"

            sSQL &= " GROUP BY  tblFinalProductInventory.CompanyId,tblOrderLines.ProductId, tblOrderLines.RecipeId, tblOrderLines.Name, " &
                   " tblFinalProductInventory.CustomerId, DATEDIFF([day], tblFinalProductInventory.DateCreated, GETDATE()), qryCustomers.Name, " &
                   " tblOrderLines.LineId, tblOrderLines.Pack, tblOrders.PONumber, " &
                   " tblStorageZones.Name, tblFinalProductInventory.Status, tblOrders.BillOfLading "


        End If

        Return GetDataTable(sSQL, 1800)
    End Function


    ''' <summary>
    ''' Groups scanned boxes (InPhysicalInventory is not NULL) in the given Status by line,
    ''' customer, zone and age, with -1 for CustomerId meaning all customers. Unlike the two report
    ''' methods above, it reaches the order line through tblWorkOrders rather than through the box's
    ''' own LineId, it takes age from DateStored, and it takes the customer name from tblCustomers.
    ''' No return type is declared, so the result is typed as Object.
    ''' </summary>
    Public Function GetFinalProductInventory(ByVal CompanyId As Integer, ByVal Status As Integer, ByVal CustomerId As Integer)
        Dim sSQL As String

        sSQL = "SELECT tblFinalProductInventory.CompanyId,tblOrderLines.ProductId, tblOrderLines.RecipeId, tblOrderLines.Name, " &
               "tblOrderLines.LineId, tblOrderLines.Pack, tblOrders.PONumber, tblOrders.BillOfLading, " &
                " tblFinalProductInventory.CustomerId, tblCustomers.Name AS Customer, tblStorageZones.Name AS [Zone], DATEDIFF([day], " &
                " tblFinalProductInventory.DateStored, GETDATE()) AS Age, tblFinalProductInventory.Status, COUNT(*) AS Boxes, " &
                " SUM(tblOrderLines.Price * tblOrderLines.Pack) AS Amount, SUM(tblOrderLines.Bunches) AS Bunches, SUM(tblOrderLines.Stems) AS Stems, " &
                " ExpectedStatus = CASE WHEN tblFinalProductInventory.Status = -2 THEN 'Out of Inventory' ELSE 'In Inventory' END "

        sSQL &= "FROM  tblFinalProductInventory INNER JOIN " &
               "tblWorkOrders ON tblFinalProductInventory.WorkOrderId = tblWorkOrders.WorkOrderId INNER JOIN " &
               "tblOrderLines ON tblWorkOrders.LineId = tblOrderLines.LineId INNER JOIN " &
               "tblOrders ON tblOrderLines.OrderId = tblOrders.OrderId LEFT OUTER JOIN " &
               "tblCustomers ON tblFinalProductInventory.CustomerId = tblCustomers.CustomerId LEFT OUTER JOIN " &
               "tblStorageZones ON tblFinalProductInventory.Status = tblStorageZones.ZoneId "

        sSQL &= " WHERE (tblFinalProductInventory.CompanyId = " & CompanyId.ToString & ") "
        sSQL &= " AND (tblFinalProductInventory.InPhysicalInventory IS NOT NULL) "
        sSQL &= " AND (tblFinalProductInventory.Status = " & Status.ToString & ") "
        If Not CustomerId = -1 Then
            sSQL &= " AND (tblOrders.CustomerId = " & CustomerId.ToString & ") "
        End If

        sSQL &= " GROUP BY  tblFinalProductInventory.CompanyId,tblOrderLines.ProductId, tblOrderLines.RecipeId, tblOrderLines.Name, " &
              " tblFinalProductInventory.CustomerId, DATEDIFF([day], tblFinalProductInventory.DateStored, GETDATE()), tblCustomers.Name, " &
              " tblOrderLines.LineId, tblOrderLines.Pack, tblOrders.PONumber, " &
              " tblStorageZones.Name, tblFinalProductInventory.Status, tblOrders.BillOfLading "


        Return GetDataTable(sSQL, 3600)
    End Function
    ''' <summary>
    ''' Returns True when an unfinished physical-inventory session for the zone, and for the
    ''' customer unless -1 is passed, has a BatchFileLoadedDate set. Any exception is swallowed and
    ''' the default False is returned.
    ''' </summary>
    Public Function BatchFileIsLoaded(Status As Integer, CustomerId As Integer) As Boolean
        Dim sSQL As String
        Dim bResult As Boolean
        Dim oConn As New SqlConnection(ConnectionString)
        Dim oCommand As New SqlCommand
        Dim oDataReader As SqlDataReader
        Dim SingleDate As Object
        Try
            oConn.Open()
            oCommand.Connection = oConn

            oCommand.CommandType = CommandType.Text
            sSQL = "SELECT BatchFileLoadedDate FROM tblFinalProductPhysicalInventories"
            sSQL &= " WHERE StorageZoneId = " & Status.ToString
            If Not CustomerId = -1 Then
                sSQL &= " AND CustomerId = " & CustomerId.ToString
            End If
            sSQL &= " AND FinishedDate IS NULL "
            ' A new command replaces the one configured above and carries its own text and
            ' connection. It defaults to CommandType.Text.
            oCommand = New SqlCommand(sSQL, oConn)

            ' ExecuteScalar reads only the first column of the first row. It returns Nothing when
            ' no session matches, and if several unfinished sessions match, only whichever row
            ' comes first is checked.
            SingleDate = oCommand.ExecuteScalar
            If SingleDate Is Nothing OrElse SingleDate Is DBNull.Value Then
                bResult = False
            Else

                bResult = True
            End If

        Catch ex As Exception
        Finally
            oConn.Close()
            oCommand.Dispose()

            oConn.Dispose()
        End Try

        Return bResult
    End Function
    ''' <summary>
    ''' Marks one box as scanned into the physical inventory and moves it to Status, then adjusts
    ''' the box counters on its order line, all in one transaction. Only Status, LineId and
    ''' CustomerId as they were before the update decide which counters change. It returns True on
    ''' commit and False after a rollback.
    ''' </summary>
    Public Function ScanInFinalProductInventory(ByVal CompanyId As Short, ByVal BoxId As String, ByVal Status As Integer) As Boolean
        Dim sSQL As String
        Dim bResult As Boolean

        Dim oConn As New SqlConnection(ConnectionString)
        Dim oCommand As New SqlCommand
        Dim oTrans As SqlTransaction
        Dim oReader As SqlDataReader
        Dim iPreviousStatus As Integer
        Dim iLineId As Integer
        Dim nCustomerId As Integer?

        ' Open is outside the Try, so a connection failure reaches the caller as an exception
        ' instead of a False result.
        oConn.Open()
        Try
            oCommand.Connection = oConn
            oCommand.CommandType = CommandType.Text
            ' CommandTimeout is in seconds and applies to every statement this command runs below.
            oCommand.CommandTimeout = 1800
            ' ALTER TABLE disables the triggers for the whole table, not just this connection.
            ' It runs inside the transaction, so other sessions wait for it and a rollback
            ' turns the triggers back on.
            oTrans = oConn.BeginTransaction()
            oCommand.Transaction = oTrans
            oCommand.CommandText = " ALTER TABLE tblFinalProductInventory DISABLE TRIGGER ALL "
            oCommand.ExecuteNonQuery()

            ' The @BoxId parameter stays on the command and is reused by both the SELECT and the
            ' UPDATE.
            oCommand.Parameters.AddWithValue("@BoxId", BoxId)
            oCommand.CommandText = "SELECT Status, LineId, CustomerId FROM tblFinalProductInventory WHERE BoxId = @BoxId"
            oReader = oCommand.ExecuteReader

            ' If no box has this BoxId, iPreviousStatus and iLineId stay 0. The UPDATE then
            ' changes nothing, and the counter block is skipped because 0 is not below 0.
            If oReader.Read Then
                iPreviousStatus = oReader.Item("Status")
                iLineId = oReader.Item("LineId")

                ' A NULL CustomerId leaves nCustomerId empty, which skips the per-customer counter
                ' updates below.
                If Not oReader.Item("CustomerId") Is DBNull.Value Then
                    nCustomerId = CInt(oReader.Item("CustomerId"))
                End If
            End If
            ' The reader must be closed before the same connection can run the next command.
            oReader.Close()

            ' The status, line and customer are read before the update. The counter updates
            ' below rely on these pre-scan values.


            sSQL = "UPDATE tblFinalProductInventory SET InPhysicalInventory = 1 , Status = " & Status.ToString
            ' The UPDATE also filters on CompanyId, but the SELECT above did not. The counters are
            ' therefore driven by the row found by BoxId alone.
            sSQL &= " WHERE BoxId = @BoxId"
            sSQL &= " AND CompanyId = " & CompanyId.ToString
            oCommand.CommandText = sSQL
            oCommand.ExecuteNonQuery()


            ' Counters change only when the box was previously at a negative status. For example,
            ' previous -2 and new 5 decrements BoxesShipped and increments BoxesInInventory and
            ' the customer's BoxesAssigned. Previous -1 and new 5 only increments the inventory
            ' counters. Previous -2 and new -1 only decrements BoxesShipped. A box whose previous
            ' status was zero or positive changes no counters.
            If iPreviousStatus < 0 Then

                If iPreviousStatus = -2 AndAlso
                    Status > -2 Then
                    oCommand.CommandText = "UPDATE tblOrderLines SET  BoxesShipped = BoxesShipped - 1  WHERE LineId = " & iLineId.ToString
                    oCommand.ExecuteNonQuery()
                    If nCustomerId.HasValue Then
                        oCommand.CommandText = "UPDATE tblOrderLinesAndCustomers SET  BoxesShipped = BoxesShipped - 1  WHERE LineId = " & iLineId.ToString &
                            " AND CustomerId = " & nCustomerId.ToString
                        oCommand.ExecuteNonQuery()
                    End If
                End If
                If Not Status < 0 Then
                    oCommand.CommandText = "UPDATE tblOrderLines SET  BoxesInInventory = BoxesInInventory + 1  WHERE LineId = " & iLineId.ToString
                    oCommand.ExecuteNonQuery()

                    If nCustomerId.HasValue Then
                        oCommand.CommandText = "UPDATE tblOrderLinesAndCustomers SET  BoxesAssigned = BoxesAssigned + 1  WHERE LineId = " & iLineId.ToString &
                            " AND CustomerId = " & nCustomerId.ToString
                        oCommand.ExecuteNonQuery()
                    End If
                End If
            End If

            ' Triggers are re-enabled inside the transaction before the commit, so the re-enable
            ' becomes permanent together with the data changes.
            oCommand.CommandText = " ALTER TABLE tblFinalProductInventory ENABLE TRIGGER ALL "
            oCommand.ExecuteNonQuery()
            oTrans.Commit()
            bResult = True

        Catch ex As Exception
            If Not oTrans Is Nothing Then
                oTrans.Rollback()
            End If
            bResult = False
        Finally
            ' This block runs after both commit and rollback. It closes any reader still open,
            ' because the connection cannot run another command while a reader is open, and it
            ' re-enables the triggers again.
            If oConn.State = ConnectionState.Open Then
                If oReader IsNot Nothing AndAlso Not oReader.IsClosed Then
                    oReader.Close()
                End If
                oCommand.CommandText = " ALTER TABLE tblFinalProductInventory ENABLE TRIGGER ALL "
                oCommand.ExecuteNonQuery()
            End If
            oConn.Close()
            oCommand.Dispose()
            oConn.Dispose()
        End Try

        Return bResult
    End Function
    ''' <summary>
    ''' Sends the whole ListBoxId string, the Status and the CompanyId to the
    ''' ScanBoxesInFinalProductInventoryProcessInBatch stored procedure in a single call. It returns
    ''' False if anything throws, including opening the connection.
    ''' </summary>
    Public Function ScanInFinalProductInventory_ProcessInBatch(ByVal CompanyId As Short, ByVal ListBoxId As String, ByVal Status As Integer) As Boolean
        Dim bResult As Boolean = True

        Try
            Using oConn As New SqlConnection(ConnectionString)
                Dim oCommand As New SqlCommand
                oCommand.CommandText = "ScanBoxesInFinalProductInventoryProcessInBatch"
                oCommand.CommandType = CommandType.StoredProcedure
                oCommand.Parameters.AddWithValue("@BoxIds", ListBoxId)
                oCommand.Parameters.AddWithValue("@Status", Status)
                oCommand.Parameters.AddWithValue("@CompanyId", CompanyId)
                oConn.Open()
                oCommand.Connection = oConn
                oCommand.ExecuteNonQuery()

            End Using
        Catch ex As Exception
            bResult = False
        End Try

        Return bResult
    End Function
    ''' <summary>
    ''' Marks as shipped every box of the company on the listed order lines that has not been
    ''' scanned and is not already at -2. Each such box gets Status -2, the current server time in
    ''' DateShipped, the Status argument in ExpectedZoneId and the shipper's name. It returns True
    ''' even when no rows matched.
    ''' </summary>
    Public Function ShipFinalProductBoxes(ByVal CompanyId As Short, ByVal LineIds As String, ByVal Status As Integer, ByVal ShippedBy As String) As Boolean
        Dim sSQL As String
        Dim bResult As Boolean

        Dim oConn As New SqlConnection(ConnectionString)
        Dim oCommand As New SqlCommand
        Try
            oConn.Open()

            oCommand.Connection = oConn
            oCommand.CommandType = CommandType.Text

            sSQL = "UPDATE tblFinalProductInventory SET"
            sSQL &= " Status = -2 "
            sSQL &= ", DateShipped = GETDATE()"
            sSQL &= ", ExpectedZoneId = " & Status.ToString
            sSQL &= ", ShippedBy = '" & Replace(ShippedBy, "'", "''") & "'"
            ' Uses the same digit, comma, whitespace and minus filter as
            ' GetFinalProductPhysicalInventories. An empty LineIds string yields IN (), which
            ' fails and makes the method return False.
            sSQL &= " WHERE LineId IN ( " & Regex.Replace(LineIds.ToString, "[^0-9,\s-]", "") & ")"
            sSQL &= " AND InPhysicalInventory IS NULL"
            sSQL &= " AND Status <> -2"
            sSQL &= " AND CompanyId = " & CompanyId.ToString
            oCommand.CommandText = sSQL
            oCommand.ExecuteNonQuery()

            bResult = True

        Catch ex As Exception
            bResult = False
        End Try

        ' The cleanup sits after the Try block. It still runs on both paths because the Catch
        ' swallows the exception.
        oConn.Close()
        oCommand.Dispose()

        oConn.Dispose()
        Return bResult
    End Function

End Class
