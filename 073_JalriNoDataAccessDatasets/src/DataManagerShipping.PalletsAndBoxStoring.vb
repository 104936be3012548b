Imports JalriNo.DataAccess
Imports JalriNo.Enums
Imports System.Data.SqlClient
Imports System.Globalization
Imports GenCode128
Imports Newtonsoft.Json
Imports GalviNor.Core
Imports GalviNor.Azure.EventGridV4
Imports GalviNor.Core.Services


Partial Public Class DataManagerShipping
    Inherits DataManagerCommon


    ''' <summary>
    ''' Get Shipping Orders by company
    ''' </summary>
    ''' <param name="SearchFilters">SearchFilters in JSON object</param>
    ''' <returns>Datatable object</returns>
    ''' <remarks>
    ''' Creation     : 2022-11-21
    ''' Modification :
    ''' </remarks>
    Public Function GetShippingOrders(ByVal SearchFilters As String) As DataTable

        ' The whole filter goes as one string to GetShippingOrdersByJSON, which does all
        ' filtering. The connection opens before the Try, so an open failure reaches the
        ' caller directly.
        Dim dt As New DataTable()
        Dim cmd As New SqlClient.SqlCommand
        Dim da As New SqlDataAdapter
        Dim cnn As New SqlClient.SqlConnection(Me.ConnectionString)
        cnn.Open()
        cmd.Connection = cnn

        Try
            cmd.CommandType = CommandType.StoredProcedure
            cmd.CommandText = "GetShippingOrdersByJSON"
            cmd.Parameters.AddWithValue("@SearchFilters", SearchFilters)
            da.SelectCommand = cmd
            da.Fill(dt)
        Catch ex As System.Exception
            Throw ex
        Finally
            cnn.Close()
            cnn.Dispose()
            cmd.Dispose()
        End Try
        Return dt
    End Function
    ''' <summary>
    ''' Get Shipping Orders by company
    ''' </summary>
    ''' <param name="CompanyId">Company ID</param>
    ''' <returns>Datatable object</returns>
    ''' <remarks>
    ''' Creation     : 2022-06-30
    ''' Modification :
    ''' </remarks>
    Public Function GetShippingOrders(ByVal CompanyId As Integer, _
                                      ByVal Customers As String, _
                                      ByVal SalesPersonId As Integer, _
                                      ByVal Status As Integer, _
                                      ByVal OrderStructureType As DataManagerSales.OrderStructureType, _
                                      ByVal DateFrom As String, _
                                      ByVal DateTo As String, _
                                      ByVal PageNumber As Integer, ByVal ItemsPerPage As Integer, _
                                      ByVal SortBy As String, ByVal SortMode As String, _
                                      ByVal TypeSearchDate As Integer _
                                      ) As DataTable

        Dim dt As DataTable

        ' Rows are first copied into #tempOrders in the requested order, so IDENTITY numbers
        ' them 1, 2, 3... in that order. Paging and the total count both read IndexId. The
        ' table lives only in this connection's session, so calls running at the same time do
        ' not share it.
        Dim sql As String = "CREATE TABLE #tempOrders(IndexId int IDENTITY(1,1), OrderId int, InvoiceId int, PONumber varchar(50), DueDate smalldatetime, FulfillmentDate smalldatetime,CutoffTime varchar(5), BillOfLading int, Carrier varchar(12), Customer varchar(150),"
        sql &= " TotalBoxes int, BoxesAssigned int, BoxesShipped int, BoxesInProduction int, FullBoxes decimal(28,4), IsMultiStoreOrder bit, TotalItems int)"
        sql &= " INSERT INTO #tempOrders "
        sql &= " SELECT OrderId, InvoiceId, PONumber, DueDate, FulfillmentDate, CutoffTime, BillOfLading, Carrier, Customer,"
        sql &= " TotalBoxes, BoxesAssigned, BoxesShipped, BoxesInProduction, FullBoxes, IsMultiStoreOrder, NULL AS TotalItems"
        sql &= " FROM qryOrders WHERE CompanyId = " & CompanyId.ToString
        sql &= " AND ShippingLabelsDeleted IS NULL "
        sql &= " AND Released = 1"
        sql &= " AND LocalProduction = 1"
        ' "-1" means all customers. Any other value must be a comma-separated list of whole
        ' numbers, or ToIdList throws.
        If Customers <> "-1" Then
            sql &= " AND CustomerId IN (" & ToIdList(Customers.ToString) & ")"
        End If
        If SalesPersonId <> -1 Then sql &= " AND SalesPersonId = " & SalesPersonId.ToString

        ' The enum's numeric value is compared with the IsMultiStoreOrder bit, so only members
        ' worth 0 or 1 can match rows.
        If OrderStructureType <> DataManagerSales.OrderStructureType.All Then
            sql &= " AND IsMultiStoreOrder = " & CInt(OrderStructureType).ToString
        End If
        ' Only 1 filters on DueDate; every other value, including 0, filters on
        ' FulfillmentDate.
        If TypeSearchDate = 1 Then
            ' @DateFrom is always applied, and @DateTo only when DateTo is not empty. The
            ' strings are joined with a time of day and converted in SQL, so they must be in a
            ' form SQL Server can read as a date.
            sql &= " AND DueDate >= @DateFrom + ' 00:00'"
            If DateTo <> "" Then
                sql &= " AND DueDate <= @DateTo + ' 23:59'"
            End If
        Else
            sql &= " AND FulfillmentDate >= @DateFrom + ' 00:00'"
            If DateTo <> "" Then
                sql &= " AND FulfillmentDate <= @DateTo + ' 23:59'"
            End If
        End If

        ' Status values other than 0 to 3 add no status filter.
        If Status = 0 Then ' Orders not Tracked (Not Assigned)
            sql &= " AND TotalBoxes > BoxesAssigned"
        ElseIf Status = 1 Then ' Orders not Shipped
            sql &= " AND TotalBoxes > BoxesShipped"
        ElseIf Status = 2 Then ' Orders Shipped
            sql &= " AND TotalBoxes = BoxesShipped"
        ElseIf Status = 3 Then  'InProduction
            sql &= " AND BoxesInProduction > 0"
        End If
        ' SortBy and SortMode are pasted into ORDER BY as text, so CheckSort must pass first.
        ' The same sort is used both when filling the table and when reading the page back.
        CheckSort(SortBy, SortMode, New String() {"OrderId", "InvoiceId", "PONumber", "DueDate", "FulfillmentDate", "CutoffTime", "BillOfLading", "Carrier", "Customer",
                                                  "TotalBoxes", "BoxesAssigned", "BoxesShipped", "BoxesInProduction", "FullBoxes", "IsMultiStoreOrder", "TotalItems"})
        ' ORDER BY ': Sort
        sql &= " ORDER BY " & SortBy & " " & SortMode
        '****************************************
        'Obtains Total Items for Pagination page'
        '****************************************
        sql &= " UPDATE #tempOrders SET "
        ' TotalItems is written only on the first row of the requested page. It holds the
        ' whole match count, because IndexId runs from 1 with no gaps. The other rows keep
        ' NULL, and a page past the end returns no rows and so no count.
        sql &= " TotalItems = (SELECT MAX(IndexId) FROM #tempOrders) "
        sql &= " WHERE IndexId = " & ((PageNumber - 1) * ItemsPerPage + 1)
        sql &= " SELECT * FROM #tempOrders "
        'Paginate'
        sql &= " WHERE IndexId >= " & (PageNumber - 1) * ItemsPerPage + 1
        ' Worked example: PageNumber 3 with ItemsPerPage 20 selects IndexId 41 through 60.
        ' Both values must be at least 1 for the range to select anything.
        sql &= " AND IndexId <= " & (PageNumber - 1) * ItemsPerPage + ItemsPerPage
        ' ORDER BY ': Sort
        sql &= " ORDER BY " & SortBy & " " & SortMode
        ' The whole text runs as one batch on one connection, so the temp table exists from
        ' CREATE until this DROP.
        sql &= " DROP TABLE #tempOrders "

        'Call GetDatatable'
        dt = GetDataTableWithParameters(sql, 0, New SqlParameter("@DateFrom", If(DateFrom, "")), New SqlParameter("@DateTo", If(DateTo, "")))

        Return dt
    End Function
    ''' <summary>
    ''' Get Shipping Order Lines by company
    ''' </summary>
    ''' <param name="CompanyId"> Company ID</param>
    ''' <param name="Customers"> Customers </param>
    ''' <param name="SalesPersonId">Sales Person Id</param>
    ''' <param name="Status"> Status </param>
    ''' <param name="OrderStructureType">Order Structure Type </param>
    ''' <param name="DateFrom"> Date From</param>
    ''' <param name="DateTo"> Date To</param>
    ''' <param name="SearchBy"> Search By </param>
    ''' <param name="PONumber"> Purchase order number </param>
    ''' <param name="PageNumber"> Page Number </param>
    ''' <param name="ItemsPerPage"> Items Per Page </param>
    ''' <param name="SortBy">Sort By</param>
    ''' <param name="SortMode"> Sort Mode </param>
    ''' <param name="TypeSearchDate"> Type Search Date</param>
    ''' <param name="HideLinesBoxesZero"> Hide lines with boxes zero </param>
    ''' <returns>Datatable object</returns>
    ''' <remarks>
    ''' Creation: 2022-07-015
    ''' Modification 2022-10-27: Add the Fields of Pack and BoxSizeCode
    ''' Modification 2023-05-17: Add the HideLinesBoxesZero           
    ''' </remarks>
    Public Function GetShippingOrderLines(ByVal CompanyId As Integer,
                                          ByVal Customers As String,
                                          ByVal SalesPersonId As Integer,
                                          ByVal Status As Integer,
                                          ByVal OrderStructureType As DataManagerSales.OrderStructureType,
                                          ByVal DateFrom As String,
                                          ByVal DateTo As String,
                                          ByVal SearchBy As String,
                                          ByVal PONumber As String,
                                          ByVal PageNumber As Integer,
                                          ByVal ItemsPerPage As Integer,
                                          ByVal SortBy As String,
                                          ByVal SortMode As String,
                                          Optional TypeSearchDate As Integer = 0,
                                          Optional HideLinesBoxesZero As Boolean = False) As DataTable

        ' This uses the same paging scheme as GetShippingOrders, but over order lines. The
        ' batch may run for up to 900 seconds before timing out.
        Dim dt As DataTable

        Dim sql As String = "CREATE TABLE #tempOrders(IndexId int IDENTITY(1,1), OrderId int, InvoiceId int, PONumber varchar(50), DueDate smalldatetime,FulfillmentDate smalldatetime, CutoffTime varchar(5), BillOfLading int, Carrier varchar(12), Customer varchar(150), FinalCustomer varchar(150), "
        sql &= " TotalBoxes int, BoxesAssigned int, BoxesShipped int, BoxesInProduction int, IsMultiStoreOrder bit, LineId int, ProductName varchar(100), VendorCode varchar(20), ExternalSequenceNumber int, TotalFullBoxes Decimal(28,10), BoxCode varchar(20), Pack int,FullBoxesAssigned Decimal(28,10), FullBoxesShipped Decimal(28,10), FullBoxesInProduction Decimal(28,10), TotalItems int, BoxSizeCode varchar(2))"
        sql &= " INSERT INTO #tempOrders "
        sql &= " SELECT OrderId, InvoiceId, PONumber, DueDate, FulfillmentDate, CutoffTime, BillOfLading, Carrier, Customer, FinalCustomer, "
        sql &= " TotalBoxes, BoxesAssigned, BoxesShipped, BoxesInProduction, IsMultiStoreOrder, LineId, ProductName, VendorCode, ExternalSequenceNumber, TotalFullBoxes, BoxCode, Pack, "
        ' The full-box equivalents are stored as columns so they can be sorted on. The status
        ' filters below call the same function again on the source view.
        sql &= " ([dbo].[GetFullEquivalentBoxes]([BoxesAssigned], [BoxCode])) AS FullBoxesAssigned, "
        sql &= " ([dbo].[GetFullEquivalentBoxes]([BoxesShipped], [BoxCode])) AS FullBoxesShipped, "
        sql &= " ([dbo].[GetFullEquivalentBoxes]([BoxesInProduction], [BoxCode])) AS FullBoxesInProduction, "
        sql &= " NULL AS TotalItems, BoxSizeCode FROM qrySaleOrderLineBoxesTracking "
        sql &= " WHERE CompanyId = " & CompanyId.ToString
        sql &= " AND ShippingLabelsDeleted IS NULL "
        sql &= " AND Released = 1"
        sql &= " AND LocalProduction = 1"
        'Customers
        If Customers <> "-1" Then
            sql &= " AND CustomerId IN (" & ToIdList(Customers.ToString) & ")"
        End If
        'Sales Person
        If SalesPersonId <> -1 Then
            sql &= " AND SalesPersonId = " & SalesPersonId.ToString
        End If

        If OrderStructureType <> DataManagerSales.OrderStructureType.All Then
            sql &= " AND IsMultiStoreOrder = " & CInt(OrderStructureType).ToString
        End If
        ' Both 0, the default, and 1 filter on DueDate; only other values use FulfillmentDate.
        ' GetShippingOrders treats 0 as FulfillmentDate.
        If TypeSearchDate = 1 Or TypeSearchDate = 0 Then
            sql &= " AND DueDate >= @DateFrom + ' 00:00'"
            If DateTo <> "" Then
                sql &= " AND DueDate <= @DateTo + ' 23:59'"
            End If
        Else
            sql &= " AND FulfillmentDate >= @DateFrom + ' 00:00'"
            If DateTo <> "" Then
                sql &= " AND FulfillmentDate <= @DateTo + ' 23:59'"
            End If
        End If

        ' A PONumber search replaces every Status filter. Quotes are doubled so the value
        ' stays inside the literal, and it may match anywhere in the PO number. Any % or _ in
        ' it still acts as a LIKE wildcard.
        If PONumber <> "" Then
            sql &= " AND  PONumber like '%" & PONumber.Replace("'", "''") & "%'"
        Else
            ' "Boxes" compares raw box counts. Any other SearchBy compares full-box
            ' equivalents from GetFullEquivalentBoxes, so the same Status can match different
            ' lines. Status 3 adds no filter here.
            If SearchBy = "Boxes" Then
                If Status = 0 Then ' Orders not Tracked (Not Assigned)
                    sql &= " AND TotalBoxes > BoxesAssigned"
                ElseIf Status = 1 Then ' Orders not Shipped
                    sql &= " AND TotalBoxes > BoxesShipped"
                ElseIf Status = 2 Then ' Orders Shipped
                    sql &= " AND TotalBoxes = BoxesShipped"
                End If
            Else
                If Status = 0 Then ' Orders not Tracked (Not Assigned)
                    sql &= " AND TotalFullBoxes > ([dbo].[GetFullEquivalentBoxes]([BoxesAssigned], [BoxCode])) "
                ElseIf Status = 1 Then ' Orders not Shipped
                    sql &= " AND TotalFullBoxes > ([dbo].[GetFullEquivalentBoxes]([BoxesShipped], [BoxCode])) "
                ElseIf Status = 2 Then ' Orders Shipped
                    sql &= " AND TotalFullBoxes = ([dbo].[GetFullEquivalentBoxes]([BoxesShipped], [BoxCode])) "
                End If
            End If
        End If

        ' Here we introduce an option to Filter in Shipping Dashboard for do not shows lines with Zero Boxes
        Dim columnName As String = ""
        ' The zero check uses the same measure that SearchBy chose for the status filter.
        If HideLinesBoxesZero Then
            If SearchBy = "Boxes" Then
                columnName = "TotalBoxes"
            Else
                columnName = "TotalFullBoxes"
            End If
            sql &= " AND " & columnName & " <> 0 "
        End If

        ' Rows that tie on SortBy are ordered by OrderId and then LineId. SortMode is written
        ' after LineId, so it sets only LineId's direction. A direction for the chosen column
        ' has to come inside SortBy itself, which CheckSort accepts.
        CheckSort(SortBy, SortMode, New String() {"OrderId", "InvoiceId", "PONumber", "DueDate", "FulfillmentDate", "CutoffTime", "BillOfLading", "Carrier", "Customer", "FinalCustomer",
                                                  "TotalBoxes", "BoxesAssigned", "BoxesShipped", "BoxesInProduction", "IsMultiStoreOrder", "LineId", "ProductName", "VendorCode",
                                                  "ExternalSequenceNumber", "TotalFullBoxes", "BoxCode", "Pack", "FullBoxesAssigned", "FullBoxesShipped", "FullBoxesInProduction",
                                                  "TotalItems", "BoxSizeCode"})

        ' ORDER BY ': Sort
        sql &= " ORDER BY " & SortBy & ", OrderId, LineId " & SortMode
        '****************************************
        'Obtains Total Items for Pagination page'
        '****************************************
        sql &= " UPDATE #tempOrders SET "
        sql &= " TotalItems = (SELECT MAX(IndexId) FROM #tempOrders) "
        sql &= " WHERE IndexId = " & ((PageNumber - 1) * ItemsPerPage + 1)
        sql &= " SELECT * FROM #tempOrders "
        'Paginate'
        sql &= " WHERE IndexId >= " & (PageNumber - 1) * ItemsPerPage + 1
        sql &= " AND IndexId <= " & (PageNumber - 1) * ItemsPerPage + ItemsPerPage
        ' ORDER BY ': Sort
        sql &= " ORDER BY " & SortBy & ", OrderId, LineId " & SortMode
        sql &= " DROP TABLE #tempOrders "

        'Call GetDatatable'
        dt = GetDataTableWithParameters(sql, 900, New SqlParameter("@DateFrom", If(DateFrom, "")), New SqlParameter("@DateTo", If(DateTo, "")))

        Return dt
    End Function
    ''' <summary>
    ''' Store a Box into the Storage Zone
    ''' </summary>
    ''' <param name="CompanyId">Company Id</param>
    ''' <param name="ZoneId">Storage Zone</param>
    ''' <param name="BoxId">Box</param>
    ''' <returns>True if the Box was stored</returns>
    ''' <remarks>
    ''' Creation Date: 2022-08-01
    ''' </remarks>
    Public Function StoreBox(ByVal CompanyId As Integer, ByVal ZoneId As Integer, ByVal BoxId As Long) As Boolean
        ' A box with PalletId set is never touched here. The result reflects the zone update,
        ' or the DateStored stamp when ZoneId is negative.
        Dim sql As String

        Dim cnn As New SqlClient.SqlConnection(Me.ConnectionString)
        Dim cmd As New SqlClient.SqlCommand
        Dim BoxesStored As Integer

        Try
            cnn.Open()
            cmd.Connection = cnn
            cmd.CommandType = CommandType.Text
            ' Sets the DateStored for Box
            sql = "UPDATE tblFinalProductInventory SET"
            sql &= " DateStored = GETDATE()"
            sql &= " WHERE CompanyId = " & CompanyId.ToString
            sql &= " AND BoxId = " & BoxId.ToString
            ' DateStored is stamped only while Status is -1, so a box already in a zone keeps
            ' its first stamp.
            sql &= " AND Status = -1"
            sql &= " AND PalletId IS NULL"
            cmd.CommandText = sql
            BoxesStored = cmd.ExecuteNonQuery()
            ' A negative ZoneId skips the move, so BoxesStored keeps the DateStored count.
            ' Each update commits on its own.
            If ZoneId >= 0 Then
                sql = "UPDATE tblFinalProductInventory SET "
                sql &= " Status = " & ZoneId
                sql &= " WHERE CompanyId = " & CompanyId.ToString
                sql &= " AND BoxId = " & BoxId.ToString
                sql &= " AND PalletId IS NULL"
                cmd.CommandText = sql
                BoxesStored = cmd.ExecuteNonQuery
            End If
            If BoxesStored = 0 Then
                Return False
            End If
            Return True
        Catch
            ' Any error, including a failed connection, is reported as False rather than
            ' thrown.
            Return False
        Finally
            cnn.Close()
            cmd.Dispose()
            cnn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Ships a Box into the Storage Zone
    ''' </summary>
    ''' <param name="CompanyId">Company Id</param>
    ''' <param name="BoxId">Box</param>
    ''' <param name="ShippedBy">Driver</param>
    ''' <returns>True if the Box was Shipped</returns>
    ''' <remarks>
    ''' Creation Date: 2022-08-01
    ''' </remarks>
    Public Function ShipBox(ByVal CompanyId As Integer, ByVal BoxId As Long, ByVal ShippedBy As String) As Boolean
        ' Only a box not on a pallet is shipped here. The result is False when no row matched
        ' or on any error.
        Dim sql As String

        Dim cnn As New SqlClient.SqlConnection(Me.ConnectionString)
        Dim cmd As New SqlClient.SqlCommand
        Dim BoxesShipped As Integer

        Try
            cnn.Open()
            cmd.Connection = cnn
            cmd.CommandType = CommandType.Text
            ' Sets the Shipped status for Box if the Box is not Moved to the Pallet'
            sql = "UPDATE tblFinalProductInventory SET "
            ' ShipPallet writes the same -2 status, date and cleared InPhysicalInventory for
            ' pallet boxes.
            sql &= " Status = -2, DateShipped = GETDATE(), InPhysicalInventory = NULL, ShippedBy = @ShippedBy"
            sql &= " WHERE CompanyId = " & CompanyId.ToString
            sql &= " AND BoxId = " & BoxId.ToString
            sql &= " AND PalletId IS NULL"
            cmd.CommandText = sql
            ' A Nothing ShippedBy is stored as an empty string.
            cmd.Parameters.AddWithValue("@ShippedBy", If(ShippedBy, ""))
            BoxesShipped = cmd.ExecuteNonQuery
            If BoxesShipped = 0 Then
                Return False
            End If
            Return True
        Catch
            Return False
        Finally
            cnn.Close()
            cmd.Dispose()
            cnn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Store the Boxes that belong to the Pallet
    ''' </summary>
    ''' <param name="CompanyId">Company Id</param>
    ''' <param name="ZoneId">Zone Id</param>
    ''' <param name="PalletId">Pallet Id</param>
    ''' <returns>True if the Pallet was Stored</returns>
    ''' <remarks>
    ''' Creation Date: 2022-08-01
    ''' </remarks>
    Public Function StorePallet(ByVal CompanyId As Integer, ByVal ZoneId As Integer, ByVal PalletId As Integer, ByRef BoxesStored As Integer) As Boolean
        Dim sql As String

        Dim cnn As New SqlClient.SqlConnection(Me.ConnectionString)
        Dim cmd As New SqlClient.SqlCommand

        ' BoxesStored is reset first, so callers see 0 on every False path.
        BoxesStored = 0
        Try
            cnn.Open()
            cmd.Connection = cnn
            cmd.CommandType = CommandType.Text
            ' With a negative ZoneId no update runs and the call returns False. Unlike
            ' StoreBox, DateStored is not set here.
            If ZoneId >= 0 Then
                sql = "UPDATE tblFinalProductInventory SET "
                sql &= " Status = " & ZoneId.ToString
                sql &= " WHERE CompanyId = " & CompanyId.ToString
                sql &= " AND PalletId = " & PalletId.ToString
                cmd.CommandText = sql
                ' Every box of the pallet moves, whatever its current Status.
                BoxesStored = cmd.ExecuteNonQuery
            End If
            If BoxesStored = 0 Then
                Return False
            End If
            Return True
        Catch
            Return False
        Finally
            cnn.Close()
            cmd.Dispose()
            cnn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Ships the Boxes that belong to the Pallet
    ''' </summary>
    ''' <param name="CompanyId"></param>
    ''' <param name="PalletId"></param>
    ''' <returns>True if the Pallet was Shipped</returns>
    ''' <remarks>
    ''' Creation Date:
    ''' </remarks>
    Public Function ShipPallet(ByVal CompanyId As Integer, ByVal PalletId As Integer, ByRef BoxesShipped As Integer, ByVal ShippedBy As String) As Boolean
        Dim sql As String

        Dim cnn As New SqlClient.SqlConnection(Me.ConnectionString)
        Dim cmd As New SqlClient.SqlCommand

        BoxesShipped = 0
        Try
            cnn.Open()
            cmd.Connection = cnn
            cmd.CommandType = CommandType.Text
            sql = "UPDATE tblFinalProductInventory SET "
            sql &= " Status = -2, DateShipped = GETDATE(), InPhysicalInventory = NULL, ShippedBy = @ShippedBy"
            sql &= " WHERE CompanyId = " & CompanyId.ToString
            sql &= " AND PalletId = " & PalletId.ToString

            ' All of a pallet's boxes are updated in one statement, which may run for up to an
            ' hour before timing out.
            cmd.CommandTimeout = 3600 ' 1 hr

            cmd.CommandText = sql
            cmd.Parameters.AddWithValue("@ShippedBy", If(ShippedBy, ""))
            BoxesShipped = cmd.ExecuteNonQuery
            ' An empty or unknown pallet gives 0 rows and therefore False.
            If BoxesShipped = 0 Then
                Return False
            End If
            Return True
        Catch
            Return False
        Finally
            cnn.Close()
            cmd.Dispose()
            cnn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Creates a Pallet
    ''' </summary>
    ''' <param name="CompanyId">Company Id</param>
    ''' <param name="PalletId">Pallet Id</param>
    ''' <param name="BoxIds">Boxes that will be assigned to the pallet</param>
    ''' <returns>True if the Pallet was successfully created or not otherwise</returns>
    ''' <remarks>
    ''' Creation Date: 2022-07-20
    ''' </remarks>
    Public Function CreatePallet(ByVal CompanyId As Integer, ByRef PalletId As Integer, ByVal BoxIds As String, ByVal EmployeeId As Integer, ByVal Employee As String, ByVal InvoiceId As Integer) As Boolean
        Dim sql As String
        Dim cnn As New SqlClient.SqlConnection(Me.ConnectionString)
        Dim cmd As New SqlClient.SqlCommand
        Dim tx As SqlClient.SqlTransaction

        'Calculate Boxes per Pallet 
        Dim TotalBoxes As Integer = BoxIds.Split(",").Length

        ' The new PalletId is the larger of the two next-id values. Both are read before the
        ' transaction opens.
        Dim NextIdBox As Integer = GetNextID("tblFinalProductInventory", "PalletId", "CompanyId", CompanyId.ToString)
        Dim NextId As Integer = GetNextID("tblPallets", "PalletId")

        ' Gets the next Id
        If NextIdBox > NextId Then
            PalletId = NextIdBox
        Else
            PalletId = NextId
        End If
        Try
            cnn.Open()
            tx = cnn.BeginTransaction
            cmd.Connection = cnn
            cmd.Transaction = tx
            cmd.CommandType = CommandType.Text

            ' Gets the Date applying the offset of the time zone
            sql = "SELECT [dbo].[GetDateApplyingOffsetTimeZone](getutcdate())"
            cmd.CommandText = sql
            ' The creation time comes from the database server through its time-zone function.
            ' It is inserted back as a quoted string.
            Dim dateCreated As String = CDate(cmd.ExecuteScalar).ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture)

            ' Creates a Pallet'
            sql = "INSERT INTO tblPallets (PalletId, EmployeeId, Employee, Boxes, InvoiceId, DateCreated) VALUES "
            ' Boxes is the count of comma entries in BoxIds, not the number of rows the update
            ' below matches. For example, "5,9,12" gives 3.
            sql &= "(" & PalletId.ToString & "," & EmployeeId.ToString & ",@Employee," & TotalBoxes.ToString & "," & InvoiceId.ToString & ",'" & dateCreated & "' )"
            cmd.CommandText = sql
            cmd.Parameters.AddWithValue("@Employee", Employee.Trim)
            cmd.ExecuteNonQuery()

            ' Update Boxes assigned in the tblFinalProductInventory
            sql = "UPDATE tblFinalProductInventory SET "
            sql &= " PalletId = " & PalletId.ToString
            sql &= " WHERE CompanyId = " & CompanyId.ToString
            ' ToIdList throws on a non-numeric entry, which also rolls back the pallet insert
            ' above.
            sql &= " AND BoxId IN (" & ToIdList(BoxIds) & ")"
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()

            tx.Commit()
            Return True
        Catch
            ' On any failure nothing is kept, and PalletId is set to -1 for the caller.
            If tx IsNot Nothing Then tx.Rollback()
            PalletId = -1
            Return False
        Finally
            cnn.Close()
            If tx IsNot Nothing Then tx.Dispose()
            cmd.Dispose()
            cnn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Update a Pallet with the new list of boxes to pack 
    ''' </summary>
    ''' <param name="PalletId">
    ''' Pallet Id
    ''' </param>
    ''' <param name="BoxId">
    ''' Box that will be assigned to the pallet
    ''' </param>
    ''' <param name="CompanyId">
    ''' Company
    ''' </param>
    ''' <returns></returns>
    ''' <remarks>
    ''' Creation: 2022-07-20
    ''' </remarks>
    Public Function UpdatePallet(ByVal PalletId As Integer, ByVal BoxId As String, ByVal TotalBoxes As Integer, ByVal CompanyId As Integer) As Boolean
        ' Boxes is overwritten with the caller's TotalBoxes, not counted from the table, so
        ' the caller must pass the new total. All updates commit together or not at all.
        Dim sql As String
        Dim cnn As New SqlClient.SqlConnection(Me.ConnectionString)
        Dim cmd As New SqlClient.SqlCommand
        Dim tx As SqlClient.SqlTransaction

        Try
            cnn.Open()
            tx = cnn.BeginTransaction
            cmd.Connection = cnn
            cmd.Transaction = tx
            cmd.CommandType = CommandType.Text

            sql = "UPDATE tblPallets SET Boxes = " & TotalBoxes.ToString & ""
            sql &= " WHERE PalletId = " & PalletId.ToString
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            sql = "UPDATE tblPallets SET Boxes = Boxes - 1"
            sql &= " WHERE PalletId <> " & PalletId.ToString
            sql &= " AND PalletId IN (SELECT PalletId FROM tblFinalProductInventory"
            sql &= " WHERE CompanyId = " & CompanyId.ToString & " AND BoxId = @BoxId)"
            cmd.CommandText = sql
            cmd.Parameters.AddWithValue("@BoxId", BoxId)
            cmd.ExecuteNonQuery()
            ' Update Boxes assigned in the tblFinalProductInventory
            sql = "UPDATE tblFinalProductInventory SET "
            sql &= " PalletId = " & PalletId.ToString
            sql &= " WHERE CompanyId = " & CompanyId.ToString
            ' The box is moved onto this pallet even if it already carries another PalletId;
            ' the count of the pallet it leaves was lowered above.
            sql &= " AND BoxId = @BoxId"
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()

            tx.Commit()
            Return True
        Catch ex As Exception
            If tx IsNot Nothing Then tx.Rollback()
            Return False
        Finally
            cnn.Close()
            If tx IsNot Nothing Then tx.Dispose()
            cmd.Dispose()
            cnn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Return Boxes for a Box Code
    ''' </summary>
    ''' <param name="boxCode">Box Code</param>
    ''' <returns>0 if not found, the Boxes otherwise</returns>
    ''' <remarks>
    ''' Creation Date: 2022-07-26
    ''' </remarks>
    Public Function GetBoxesPerPallet(ByVal boxCode As String) As Integer
        ' boxCode is matched against BoxId. The result is BoxesPerPallet from the first
        ' matching row, or 0 when none matches or on any error.
        Dim sql As String
        Dim cnn As New SqlClient.SqlConnection(Me.ConnectionString)
        Dim cmd As New SqlClient.SqlCommand
        Dim dr As SqlClient.SqlDataReader

        Try
            cnn.Open()
            cmd.Connection = cnn

            sql = "SELECT tblBoxes.BoxesPerPallet FROM tblProductionWorkOrderLines "
            sql &= "INNER JOIN tblFinalProductInventory ON tblFinalProductInventory.WorkOrderId = tblProductionWorkOrderLines.ProductionWorkOrderLineId "
            sql &= "INNER JOIN tblOrderLines ON tblProductionWorkOrderLines.OrderLineId = tblOrderLines.LineId "
            ' LTRIM on both sides lets codes that differ only by leading spaces still join.
            sql &= "INNER JOIN tblBoxes ON LTRIM(tblBoxes.BoxCode) = LTRIM(tblOrderLines.BoxCode) "
            sql &= "WHERE tblFinalProductInventory.BoxId = @BoxId "
            cmd.CommandText = sql
            cmd.Parameters.AddWithValue("@BoxId", boxCode)

            dr = cmd.ExecuteReader
            If dr.Read Then
                Return dr("BoxesPerPallet")
            Else
                Return 0
            End If
        Catch ex As Exception
            Return 0
        Finally
            If dr IsNot Nothing Then
                If Not dr.IsClosed Then
                    dr.Close()
                End If
            End If
            cnn.Close()
            cmd.Dispose()
            cnn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Gets Boxes assigned to a Pallet
    ''' </summary>
    ''' <param name="PalletId">Pallet Id</param>
    ''' <returns></returns>
    ''' <remarks>
    ''' Creation Date: 2022-08-03
    ''' </remarks>
    Public Function GetBoxesInPallet(ByVal PalletId As Integer) As DataTable
        ' Get Pallets header
        Dim sql As String = "SELECT * FROM qryBoxesTracking WHERE PalletId = " & PalletId.ToString
        Return GetDataTable(sql)
    End Function
    ''' <summary>
    ''' Gets the Total Boxes in a Pallet
    ''' </summary>
    ''' <param name="PalletId">PalletId</param>
    ''' <returns>0 in case of no Pallet found or the Total of boxes in the Pallet</returns>
    ''' <remarks>
    ''' Creation Date: 2022-08-03
    ''' </remarks>
    Public Function GetTotalBoxesInPallet(ByVal PalletId As Integer) As Integer
        ' Gets Total Boxes in a Pallet
        Dim sql As String = "SELECT Boxes FROM tblPallets WHERE PalletId = " & PalletId.ToString
        Dim dt As DataTable = GetDataTable(sql)
        ' This reads the stored Boxes value set by CreatePallet or UpdatePallet, not a count
        ' of the boxes now carrying this PalletId.
        Return If(dt.Rows.Count = 0, 0, dt.Rows(0)("Boxes"))
    End Function
    ''' <summary>
    ''' Print the Pallet Summary
    ''' </summary>
    ''' <param name="CompanyId">Company that will be used to print the Pallet Summary</param>
    ''' <param name="PalletId">Pallet Id</param>
    ''' <param name="PageTopMargin">Page Top Margin</param>
    ''' <returns>Th HTML string for priting task</returns>
    ''' <remarks>
    ''' Creation Date : 2022-08-04
    ''' Modification  : 2023-05-18 Add the Filed 'TrailerNumber'
    ''' </remarks>
    Public Function PrintPalletSummary(ByVal CompanyId As Integer, ByVal PalletId As Integer, ByVal PageTopMargin As Single) As String
        Dim strHTML As String
        Dim dm As New DataManagerCompanies(Me.ConnectionString)
        Dim dmSales As New DataManagerSales(Me.ConnectionString)
        Dim dtPallet, dtOrderInfo, dtHTMLItems As DataTable
        Dim dbs As New DBManagerSettings(Me.ConnectionString)
        Dim PackingList As Integer
        Dim strItems, strBoxBarCode As String
        Dim OrderId, InvoiceId As Integer

        Dim sql As String


        ' Gets Company Logo
        Dim logoFilePath As String = dm.GetCompanyInfo(CompanyId).Rows(0)("Logo").ToString.Trim
        ' Obtains the Packing List Style
        PackingList = CInt(dbs.GetProductionSettings()("PackingList"))

        ' Each row is one group of boxes sharing code, order, product, slot and employee, with
        ' Boxes as the count of that group.
        sql = "SELECT Boxes = COUNT(BoxId), BoxCode, OrderId, InvoiceId, CustomerId, Pack, ProductName, Slot, Employee  " & _
              " ,(SELECT TOP(1) TrailerNumber FROM [dbo].[GetTrailerLoadNumber](OrderId))TrailerNumber " & _
              " ,(SELECT TOP(1) LoadNumber FROM [dbo].[GetTrailerLoadNumber](OrderId))LoadNumber " & _
              " , PalletId AS PalletNumber " & _
              " FROM qryBoxesTracking "
        ' Where Pallet Id
        sql &= " WHERE PalletId = " & PalletId.ToString
        ' Group By Pallet Id
        sql &= " GROUP BY BoxCode, OrderId, InvoiceId, CustomerId, Pack, ProductName, Slot, Employee , PalletId "
        ' Order By Box Code'
        sql &= " ORDER BY BoxCode ASC"
        dtPallet = GetDataTable(sql)
        If dtPallet.Rows.Count = 0 Then
            Return ""
        End If
        ' Order, invoice, employee and pallet number all come from the first row, which has
        ' the lowest BoxCode.
        OrderId = CInt(dtPallet.Rows(0)("OrderId"))
        InvoiceId = CInt(dtPallet.Rows(0)("InvoiceId"))
        Dim Employee As String = CStr(dtPallet.Rows(0)("Employee")).Trim
        Dim TrailerNumber As String
        ' TrailerNumber and LoadNumber stay Nothing when the database value is NULL.
        If Not IsNothing(dtPallet.Rows(0)("TrailerNumber")) And Not IsDBNull(dtPallet.Rows(0)("TrailerNumber")) Then
            TrailerNumber = CStr(dtPallet.Rows(0)("TrailerNumber")).Trim
        End If
        Dim LoadNumber As String
        If Not IsNothing(dtPallet.Rows(0)("LoadNumber")) And Not IsDBNull(dtPallet.Rows(0)("LoadNumber")) Then
            LoadNumber = CStr(dtPallet.Rows(0)("LoadNumber")).Trim
        End If
        Dim DueDate As DateTime
        Dim PalletNumber As Integer = dtPallet.Rows(0)("PalletNumber")


        ' Get Order information
        sql = "SELECT tblOrders.CustomerId, tblOrders.PONumber, tblOrders.DueDate," & _
        " tblOrders.CarrierId, tblCarriers.ShortName AS Carrier," & _
        " qryCustomers.AccountNumber, qryCustomers.Name AS Customer" & _
        " FROM tblOrders INNER JOIN" & _
        " qryCustomers ON tblOrders.CustomerId = qryCustomers.CustomerId LEFT OUTER JOIN" & _
        " tblCarriers ON tblOrders.CarrierId = tblCarriers.CarrierId"
        sql &= " WHERE tblOrders.OrderId = " & OrderId.ToString
        dtOrderInfo = GetDataTable(sql)
        ' This throws when the order or its customer row is missing, since the customer join
        ' is an inner join.
        Dim Customer As String = CStr(dtOrderInfo.Rows(0)("Customer")).Trim
        Dim PONumber As String = CStr(dtOrderInfo.Rows(0)("PONumber")).Trim
        DueDate = CDate(dtOrderInfo.Rows(0)("DueDate"))
        Dim Carrier As String
        ' Carrier comes through a LEFT JOIN, so it may be NULL. CStr then throws, and the
        ' carrier is left as an empty string.
        Try
            Carrier = CStr(dtOrderInfo.Rows(0)("Carrier")).Trim
        Catch
            Carrier = ""
        End Try

        ' The function is called with PalletId despite its name, and it filters by pallet.
        Dim storageZone As DataTable = GetStorageZoneAreaByOrderId(PalletId)
        Dim strStorage As String = BuildStorageZoneAreaByOrders(storageZone)
        ' Get HTML of Items'
        dtHTMLItems = getStrHTMLForItems(dtPallet, PackingList)
        strItems = dtHTMLItems.Rows(0)("HTML")

        Dim TotalBoxes As Integer = dtHTMLItems.Rows(0)("TotalBoxes")


        ' Start Bar Bode'
        ' Pallet Summary'

        strHTML = "<div style='position:absolute;width:10in;height:8in;top:" & PageTopMargin.ToString(System.Globalization.CultureInfo.InvariantCulture) & "in;'>"
        strHTML &= "<table border='0' cellspacing='0' width='100%' style='font-size:22pt;'>"
        strHTML &= "<tr vAlign='top'>"
        ' PackingList picks the layout: 0, 1 and 2 each have a builder. Any other value leaves
        ' strBoxBarCode Nothing and its cell empty. Only layout 1 adds the storage-zone row.
        If 1 = PackingList Then
            strBoxBarCode = BuildStrHtmlForBarCode(InvoiceId, PalletId, PalletNumber, OrderId, LoadNumber, PONumber, Customer, Carrier, Employee, DueDate, TotalBoxes)
        End If
        If PackingList = 0 Then
            ' For High Value'
            strBoxBarCode = BuildStrHtmlForDefault(InvoiceId, PalletId, OrderId, LoadNumber, PONumber, Customer, Carrier, Employee, DueDate, TotalBoxes, logoFilePath)
        End If
        If 2 = PackingList Then
            strBoxBarCode = BuildStrHtmlForShipping(InvoiceId, PalletId, PalletNumber, OrderId, LoadNumber, PONumber, Customer, Carrier, Employee, DueDate, TotalBoxes, logoFilePath)
        End If
        ' The trailer cell appears only when a trailer number was found, so this row may have
        ' one or two cells.
        If Not IsNothing(TrailerNumber) And Not IsDBNull(TrailerNumber) Then
            strHTML &= "<td width='250' height='150' style='font-size:18px;font-weight:bold;' align='center' valign='middle'>Trailer:<br><span style='font-size:120px; width: 250px; height: 150px; word-break: break-all; '>" & TrailerNumber.Trim & "</span></td>"
        End If
        strHTML &= "<td>" & strBoxBarCode & "</td>"
        strHTML &= "</tr>"
        If 1 = PackingList Then
            strHTML = strHTML & "<tr><td>" & strStorage & "</td></tr>"
        End If

        ' Break'
        strHTML &= "<tr><td colspan='3'>&nbsp;</td></tr>"
        strHTML &= "<tr>"
        strHTML &= "<td colspan='3'>" & strItems & "</td>"
        strHTML &= "</tr>"

        strHTML &= "</table>"
        strHTML &= "</div>"

        Return strHTML
    End Function
    ''' <summary>
    ''' Get Logistic Zone name by Order Id
    ''' </summary>
    ''' <param name="PalletId"></param>
    ''' <returns></returns>
    ''' <remarks>
    ''' Creation:            2022-08-11
    ''' Modification  :
    ''' </remarks>
    Public Function GetStorageZoneAreaByOrderId(ByVal PalletId As String) As DataTable
        ' Parsing PalletId as a number lets only a plain integer reach the SQL text. A
        ' non-numeric value throws FormatException.
        Dim strSQL As String = " SELECT * FROM [qryGetLocationByPalletd] WHERE PalletId = " & Long.Parse(PalletId, NumberStyles.Integer, CultureInfo.InvariantCulture).ToString(CultureInfo.InvariantCulture)
        Return Me.GetDataTable(strSQL)
    End Function

    ''' <summary>
    ''' A timeout of 0 or less keeps the ADO.NET default of 30 seconds. Connection, command and
    ''' adapter are disposed even when Fill throws.
    ''' </summary>
    Private Function GetDataTableWithParameters(ByVal sql As String, ByVal commandTimeout As Integer, ByVal ParamArray parameters As SqlParameter()) As DataTable
        Dim dt As New DataTable()
        Using cnn As New SqlConnection(Me.ConnectionString)
            Using cmd As New SqlCommand(sql, cnn)
                cmd.CommandType = CommandType.Text
                If commandTimeout > 0 Then cmd.CommandTimeout = commandTimeout
                cmd.Parameters.AddRange(parameters)
                Using da As New SqlDataAdapter(cmd)
                    da.Fill(dt)
                End Using
            End Using
        End Using
        Return dt
    End Function

    ''' <summary>
    ''' The comparison ignores case but not surrounding spaces, so callers trim first.
    ''' </summary>
    Private Shared Function IsSortDirection(ByVal value As String) As Boolean
        Return String.Equals(value, "ASC", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(value, "DESC", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' An empty or whitespace SortMode passes. Each comma part of SortBy must be one listed
    ''' column, optionally in brackets, followed by at most ASC or DESC. An empty SortBy throws.
    ''' SortBy itself is not changed, so the text that passes is exactly what goes into ORDER
    ''' BY.
    ''' </summary>
    Private Shared Sub CheckSort(ByVal SortBy As String, ByVal SortMode As String, ByVal columns As String())
        If Not String.IsNullOrWhiteSpace(SortMode) AndAlso Not IsSortDirection(SortMode.Trim) Then
            Throw New ArgumentException("Invalid sort mode.", "SortMode")
        End If
        For Each part As String In If(SortBy, "").Split(","c)
            Dim words As String() = part.Trim.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
            If words.Length = 0 OrElse words.Length > 2 Then
                Throw New ArgumentException("Invalid sort column.", "SortBy")
            End If
            Dim name As String = words(0).TrimStart("["c).TrimEnd("]"c)
            If Not Array.Exists(columns, Function(c) String.Equals(c, name, StringComparison.OrdinalIgnoreCase)) Then
                Throw New ArgumentException("Invalid sort column.", "SortBy")
            End If
            If words.Length = 2 AndAlso Not IsSortDirection(words(1)) Then
                Throw New ArgumentException("Invalid sort column.", "SortBy")
            End If
        Next
    End Sub
End Class
