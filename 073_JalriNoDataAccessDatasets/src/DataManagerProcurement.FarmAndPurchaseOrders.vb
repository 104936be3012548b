Imports System.Data.SqlClient
Imports System.Text.RegularExpressions

Imports Enums = JalriNo.Enums

Partial Public Class DataManagerProcurement
	Inherits DataManagerCommon

#Region "Farm Orders"

	''' <summary>
	''' Returns one page of farm orders for a company from a due date onward, filtered by optional
	''' end date, vendor, customer and farm-order existence. A single SQL batch copies the matches
	''' into a temp table whose IDENTITY column numbers them in the requested sort order. It then
	''' writes the total match count onto the page's first row, selects the page and drops the
	''' table. Passing -1 for VendorId or CustomerId means no filter on that column.
	''' </summary>
	Public Function GetApprovalFarmOrders(ByVal CompanyId As Integer, ByVal VendorId As Integer, ByVal CustomerId As Integer, ByVal DueDateFrom As String, ByVal DueDateTo As String, ByVal ValidateFarmOrder As Boolean, ByVal ItemsPerPage As Integer, ByVal PageNumber As Integer, ByVal SortBy As String, ByVal SortMode As String) As DataTable

		Dim sql As String
		sql = ""

		sql &= " CREATE TABLE #tempQryFarmOrders ( "
		sql &= " IndexId int IDENTITY (1,1), CompanyId int, OrderId int , InvoiceId int , SequenceNumber int, CustomerId int , Customer varchar(150), DueDate smalldatetime, "
		sql &= " CutoffTime varchar(5) NULL, Cost float NULL, Carrier varchar(12), VendorId int NULL, Vendor varchar(50) NULL, "
		sql &= " Comments varchar(1024) NULL, Boxes int NULL, Reference varchar(50) NULL, CustomerPONumber varchar(50), BoxesInPO int, ApprovedBy varchar(100), FarmOrderId int, TotalItems int NULL ) "
		sql &= " INSERT INTO #tempQryFarmOrders "
		sql &= " SELECT CompanyId, OrderId, InvoiceId, SequenceNumber, CustomerId, Customer, DueDate, CutoffTime, Cost, Carrier, VendorId, Vendor, Comments, Boxes, Reference, "
		' DueDateFrom is always applied and is expected to be date-only, because " 00:00" is
		' appended to it to start at midnight.
		sql &= " CustomerPONumber, BoxesInPO, ApprovedBy, FarmOrderId, NULL AS TotalItems FROM qryFarmOrders WHERE CompanyId = " & CompanyId.ToString & " AND DueDate >= '" & Replace(DueDateFrom, "'", "''") & " 00:00'"

		' When DueDateTo is empty, the range has no upper bound. Otherwise " 23:59" extends it to
		' the last minute of that day, since DueDate is a smalldatetime.
		If DueDateTo <> "" Then
			sql &= " AND DueDate <= '" & DueDateTo.Replace("'", "''") & " 23:59'"
		End If

		If VendorId <> -1 Then
			sql &= " AND VendorId = " & VendorId.ToString
		End If
		If CustomerId <> -1 Then
			sql &= " AND CustomerId = " & CustomerId.ToString
		End If

		' ValidateFarmOrder keeps only rows that already have a FarmOrderId.
		If ValidateFarmOrder Then
			sql &= " AND FarmOrderId IS NOT NULL"
		End If

		' The ORDER BY on INSERT...SELECT fixes the order in which IndexId values are assigned, so
		' IndexId is the row's position in the sorted result. BuildOrderByClause throws
		' ArgumentException before any SQL runs if the sort input does not pass its checks.
		sql &= BuildOrderByClause(SortBy, SortMode)
		sql &= " UPDATE #tempQryFarmOrders SET "
		' The temp table is fresh and its identity starts at 1 with step 1, so MAX(IndexId) equals
		' the number of matching rows. Only the first row of the page gets this count; the other
		' rows keep NULL in TotalItems.
		sql &= " TotalItems = (SELECT MAX(IndexId) FROM #tempQryFarmOrders) "
		sql &= " WHERE IndexId = " & ((PageNumber - 1) * ItemsPerPage + 1)

		sql &= " SELECT * FROM #tempQryFarmOrders "
		' The page is an inclusive IndexId range. For example, PageNumber 3 with ItemsPerPage 20
		' gives rows 41 to 60. A page past the end updates nothing and returns no rows.
		sql &= " WHERE IndexId >= " & ((PageNumber - 1) * ItemsPerPage + 1) & " AND IndexId <= " & (PageNumber - 1) * ItemsPerPage + ItemsPerPage

		sql &= " DROP TABLE #tempQryFarmOrders "

		Return GetDataTable(sql, 3600)

	End Function

	''' <summary>
	''' Unpaged lookup that matches the trimmed Reference anywhere inside the stored Reference, for
	''' example "77" matches "A-1772". Single quotes are doubled so the text stays inside the
	''' literal.
	''' </summary>
	Public Function GetFarmOrders(ByVal CompanyId As Integer, ByVal Reference As String, ByVal SortBy As String, ByVal SortMode As String) As DataTable

		Dim sql As String

		sql = "SELECT * FROM qryFarmOrders WHERE CompanyId = " & CompanyId.ToString
		sql &= " AND Reference LIKE '%" & Reference.Trim.Replace("'", "''") & "%'"
		sql &= BuildOrderByClause(SortBy, SortMode)

		Return GetDataTable(sql, 3600)

	End Function

	''' <summary>
	''' Same temp-table paging as GetApprovalFarmOrders, but filtered by one search text instead of
	''' dates, vendor and customer. A row matches when the text appears in its invoice number,
	''' reference, customer name or vendor name.
	''' </summary>
	Public Function GetFarmOrders(ByVal CompanyId As Integer, ByVal SearchText As String, ByVal ItemsPerPage As Integer, ByVal PageNumber As Integer, ByVal SortBy As String, ByVal SortMode As String) As DataTable

		Dim sql As String
		sql = ""

		sql &= " CREATE TABLE #tempQryFarmOrders ( "
		sql &= " IndexId int IDENTITY (1,1), CompanyId int, OrderId int ,InvoiceId int , SequenceNumber int, CustomerId int , Customer varchar(150), DueDate smalldatetime, "
		sql &= " CutoffTime varchar(5) NULL, Cost float NULL, Carrier varchar(12), VendorId int NULL, Vendor varchar(50) NULL, "
		sql &= " Comments varchar(1024) NULL, Boxes int NULL, Reference varchar(50) NULL, CustomerPONumber varchar(50), BoxesInPO int, ApprovedBy varchar(100), FarmOrderId int, TotalItems int NULL ) "
		sql &= " INSERT INTO #tempQryFarmOrders "
		sql &= " SELECT CompanyId, OrderId, InvoiceId, SequenceNumber, CustomerId, Customer, DueDate, CutoffTime, Cost, Carrier, VendorId, Vendor, Comments, Boxes, Reference, "
		sql &= " CustomerPONumber, BoxesInPO, ApprovedBy, FarmOrderId, NULL AS TotalItems FROM qryFarmOrders WHERE CompanyId = " & CompanyId.ToString
		sql &= " AND ("
		' InvoiceId is converted to varchar so a partial number can match, for example "12" finds
		' invoice 3124.
		sql &= "     Convert(varchar(10),InvoiceId) LIKE '%" & SearchText.Trim.Replace("'", "''") & "%' OR "
		sql &= "     Reference LIKE '%" & SearchText.Trim.Replace("'", "''") & "%' OR "
		sql &= "     Customer LIKE '%" & SearchText.Trim.Replace("'", "''") & "%' OR "
		sql &= "     Vendor LIKE '%" & SearchText.Trim.Replace("'", "''") & "%' "
		sql &= "     )"
		sql &= BuildOrderByClause(SortBy, SortMode)
		sql &= " UPDATE #tempQryFarmOrders SET "
		sql &= " TotalItems = (SELECT MAX(IndexId) FROM #tempQryFarmOrders) "
		sql &= " WHERE IndexId = " & ((PageNumber - 1) * ItemsPerPage + 1)
		sql &= " SELECT * FROM #tempQryFarmOrders "
		sql &= " WHERE IndexId >= " & ((PageNumber - 1) * ItemsPerPage + 1) & " AND IndexId <= " & (PageNumber - 1) * ItemsPerPage + ItemsPerPage
		sql &= " DROP TABLE #tempQryFarmOrders "

		Return GetDataTable(sql, 3600)

	End Function

	''' <summary>
	''' Search-based variant that adds the optional FarmOrderId requirement to the same four-column
	''' text search and paging.
	''' </summary>
	Public Function GetApprovalFarmOrders(ByVal CompanyId As Integer, ByVal SearchText As String, ByVal ValidateFarmOrder As Boolean, ByVal ItemsPerPage As Integer, ByVal PageNumber As Integer, ByVal SortBy As String, ByVal SortMode As String) As DataTable

		Dim sql As String

		sql = " CREATE TABLE #tempQryFarmOrders ( "
		sql &= " IndexId int IDENTITY (1,1), CompanyId int, OrderId int ,InvoiceId int , SequenceNumber int, CustomerId int , Customer varchar(150), DueDate smalldatetime, "
		sql &= " CutoffTime varchar(5) NULL, Cost float NULL, Carrier varchar(12), VendorId int NULL, Vendor varchar(50) NULL, "
		sql &= " Comments varchar(1024) NULL, Boxes int NULL, Reference varchar(50) NULL, CustomerPONumber varchar(50), BoxesInPO int, ApprovedBy varchar(100), FarmOrderId int, TotalItems int NULL ) "
		sql &= " INSERT INTO #tempQryFarmOrders "
		sql &= " SELECT CompanyId, OrderId, InvoiceId, SequenceNumber, CustomerId, Customer, DueDate, CutoffTime, Cost, Carrier, VendorId, Vendor, Comments, Boxes, Reference, "
		sql &= " CustomerPONumber, BoxesInPO, ApprovedBy, FarmOrderId, NULL AS TotalItems FROM qryFarmOrders WHERE CompanyId = " & CompanyId.ToString
		If ValidateFarmOrder Then
			sql &= " AND FarmOrderId IS NOT NULL"
		End If
		' The OR conditions are wrapped in parentheses so a text match cannot get around the
		' company and FarmOrderId filters that are ANDed before them.
		sql &= " AND ("
		sql &= "     Convert(varchar(10),InvoiceId) LIKE '%" & SearchText.Trim.Replace("'", "''") & "%' OR "
		sql &= "     Reference LIKE '%" & SearchText.Trim.Replace("'", "''") & "%' OR "
		sql &= "     Customer LIKE '%" & SearchText.Trim.Replace("'", "''") & "%' OR "
		sql &= "     Vendor LIKE '%" & SearchText.Trim.Replace("'", "''") & "%' "
		sql &= "     )"
		sql &= BuildOrderByClause(SortBy, SortMode)
		sql &= " UPDATE #tempQryFarmOrders SET "
		sql &= " TotalItems = (SELECT MAX(IndexId) FROM #tempQryFarmOrders) "
		sql &= " WHERE IndexId = " & ((PageNumber - 1) * ItemsPerPage + 1)
		sql &= " SELECT * FROM #tempQryFarmOrders "
		sql &= " WHERE IndexId >= " & ((PageNumber - 1) * ItemsPerPage + 1) & " AND IndexId <= " & (PageNumber - 1) * ItemsPerPage + ItemsPerPage
		sql &= " DROP TABLE #tempQryFarmOrders "

		Return GetDataTable(sql, 3600)

	End Function

	''' <summary>
	''' Returns the single farm order for an order, vendor and sequence. It throws when no row or
	''' more than one row matches, so callers can rely on a non-null row.
	''' </summary>
	Public Function GetFarmOrder(ByVal OrderId As Integer, ByVal VendorId As Integer, ByVal SequenceNumber As Integer?) As DataRow

		Dim sql As String
		sql = "  SELECT * FROM qryFarmOrders "
		sql &= " WHERE OrderId = " & OrderId.ToString
		sql &= " AND VendorId = " & VendorId.ToString
		If SequenceNumber.HasValue Then
			sql &= " AND SequenceNumber = " & SequenceNumber.Value.ToString
		Else
			' A Nothing sequence number is matched with IS NULL, because "= NULL" is never true in
			' SQL.
			sql &= " AND SequenceNumber Is NULL "
		End If

		Dim dt As DataTable
		dt = GetDataTable(sql)

		If dt.Rows.Count = 0 Then
			Throw New Exception("There is not Farm Order.")
		ElseIf dt.Rows.Count = 1 Then
			Return dt.Rows(0)
		Else
			Throw New Exception("There are more than one Farm Order.")
		End If

	End Function

	''' <summary>
	''' Reads the ActiveProductModel setting on every call. Zero selects qryFarmOrderLines and any
	''' other value selects qryFarmOrderLinesNewProductModel. Both are filtered and sorted the same
	''' way.
	''' </summary>
	Public Overloads Function GetFarmOrderLines(ByVal OrderId As Integer, ByVal VendorId As Integer, ByVal SequenceNumber As Integer?, ByVal OnlyPendingForPreBooking As Boolean) As DataTable

		Dim sql As String
		Dim dsSettings As New JalriNo.DataAccess.DBManagerSettings(Me.ConnectionString)
		Dim ActiveProductModel As Integer = dsSettings.GetProductsSettings("ActiveProductModel")

		If ActiveProductModel = 0 Then
			sql = "  SELECT * FROM qryFarmOrderLines "
		Else
			sql = "  SELECT * FROM qryFarmOrderLinesNewProductModel "
		End If

		sql &= " WHERE OrderId = " & OrderId.ToString
		sql &= " AND VendorId = " & VendorId.ToString
		If SequenceNumber.HasValue Then
			sql &= " AND SequenceNumber = " & SequenceNumber.Value.ToString
		Else
			sql &= " AND SequenceNumber Is NULL "
		End If
		' Lines pending pre-booking are those with no DatePreBooked. UpdateFarmOrder and
		' UpdateFarmOrderDatePreBooking are the methods here that set this column.
		If OnlyPendingForPreBooking Then
			sql &= " AND DatePreBooked IS NULL "
		End If

		sql &= " ORDER BY SubLineId"

		Dim dt As DataTable = GetDataTable(sql, 3600)
		Return dt

	End Function

	''' <summary>
	''' Looks lines up by FarmOrderId and always reads qryFarmOrderLines, whatever the
	''' ActiveProductModel setting.
	''' </summary>
	Public Overloads Function GetFarmOrderLines(ByVal FarmOrderId As Integer, ByVal OnlyPendingForPreBooking As Boolean) As DataTable

		Dim sql As String

		sql = "SELECT * FROM qryFarmOrderLines WHERE FarmOrderId = " & FarmOrderId.ToString
		If OnlyPendingForPreBooking Then
			sql &= " AND DatePreBooked IS NULL"
		End If

		sql &= " ORDER BY SubLineId"

		Dim dt As DataTable = GetDataTable(sql)
		Return dt

	End Function

	''' <summary>
	''' Saves a farm order header and its lines in one transaction. It inserts or updates the
	''' tblFarmOrders row for the order, vendor and sequence, then writes every dtProducts row onto
	''' tblFarmLines by SubLineId. It also pre-books lines not yet pre-booked and logs the changes
	''' FillFarmOrderChanges collected. On commit it returns the sequence number used; any exception
	''' inside the Try rolls everything back and returns Nothing without rethrowing.
	''' </summary>
	Public Function UpdateFarmOrder(ByVal OrderId As Integer, ByVal VendorId As Integer, ByVal SequenceNumber As Integer?, ByVal Reference As String, ByVal FarmOrderDueDate As Date, ByVal ChangedBy As String, ByVal ImporterCode As String, ByVal OrderReference As String, ByRef dtProducts As DataTable) As Integer?

		Dim sql As String
		Dim dr As DataRow
		Dim farmOrderExists As Boolean
		Dim o As Object
		Dim iSequenceNumber, iFarmOrderId As Integer
		Dim oc() As OrderChanges
		Dim cOrderChanges As OrderChanges
		UpdateFarmOrder = Nothing
		' The existence check runs through GetScalar before the transaction starts, so it is not
		' part of the transaction.
		sql = "  SELECT COUNT(OrderId) AS OrderExists FROM tblFarmOrders "
		sql &= " WHERE OrderId = " & OrderId.ToString
		sql &= " AND VendorId = " & VendorId.ToString
		If SequenceNumber.HasValue Then
			sql &= " AND SequenceNumber = " & SequenceNumber.Value.ToString
		Else
			sql &= " AND SequenceNumber Is NULL "
		End If

		o = GetScalar(sql)

		' Any result that is not a positive count, including DBNull or Nothing, is treated as "no
		' header yet".
		If o Is DBNull.Value Then
			farmOrderExists = False
		ElseIf o Is Nothing Then
			farmOrderExists = False
		ElseIf o = 0 Then
			farmOrderExists = False
		Else
			farmOrderExists = True
		End If

		Dim cn As New SqlConnection(Me.ConnectionString)
		Dim cm As New SqlCommand
		Dim tr As SqlTransaction

		Dim DM As New DataManagerSales(Me.ConnectionString)
		' The change list is built before the connection opens and before any write in this
		' method. Afterward oc is only read, and it may be Nothing.
		FillFarmOrderChanges(OrderId, VendorId, SequenceNumber, Reference, ImporterCode, OrderReference, dtProducts, oc)

		' Open and BeginTransaction sit outside the Try, so failures here reach the caller as
		' exceptions instead of a Nothing result.
		cn.Open()
		tr = cn.BeginTransaction

		cm.Connection = cn
		cm.CommandType = CommandType.Text
		cm.Transaction = tr
		Try

			' Reference is later placed into the INSERT and UPDATE without added quotes, so at
			' those points it must already be a complete SQL value.
			FormatToSQL(Reference)
			' A supplied sequence is kept. Without one, the next number for this order and vendor
			' is MAX + 1: existing 1 and 2 give 3, and no rows give ISNULL(NULL,0)+1 = 1.
			If SequenceNumber.HasValue Then
				iSequenceNumber = Integer.Parse(SequenceNumber.Value)
			Else
				sql = "  SELECT IsNULL(MAX(SequenceNumber),0)+1 FROM tblFarmOrders "
				sql &= " WHERE OrderId = " & OrderId.ToString
				sql &= " AND VendorId = " & VendorId.ToString
				cm.CommandText = sql
				iSequenceNumber = Integer.Parse(cm.ExecuteScalar)
			End If

			' A new header is inserted and its generated FarmOrderId is read back with @@IDENTITY
			' on the same connection.
			If Not farmOrderExists Then
				sql = " INSERT INTO tblFarmOrders (OrderId, VendorId, SequenceNumber, Reference, DueDate, ImporterCode, OrderReference) VALUES ("
				sql &= OrderId.ToString & "," & VendorId.ToString & "," & iSequenceNumber.ToString & "," & Reference.Trim & ",'" & FarmOrderDueDate.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & "','" & ImporterCode.Trim.Replace("'", "''") & "','" & OrderReference.Trim.Replace("'", "''") & "')"
				cm.CommandText = sql
				cm.ExecuteNonQuery()
				sql = "SELECT  @@IDENTITY "
				cm.CommandText = sql
				iFarmOrderId = cm.ExecuteScalar
			Else
				' When SequenceNumber was Nothing, the WHERE matches the NULL-sequence row and
				' this UPDATE assigns it the newly computed number.
				sql = "  UPDATE tblFarmOrders SET Reference = " & Reference.Trim & ", SequenceNumber = " & iSequenceNumber.ToString
				sql &= " , DueDate = '" & FarmOrderDueDate.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & "', ImporterCode = '" & Replace(ImporterCode, "'", "''") & "', OrderReference= '" & Replace(OrderReference, "'", "''") & "' "
				sql &= " WHERE OrderId = " & OrderId.ToString
				sql &= " AND VendorId = " & VendorId.ToString
				sql &= If(SequenceNumber.HasValue, " AND SequenceNumber = " & iSequenceNumber.ToString, " AND SequenceNumber Is NULL ")
				cm.CommandText = sql
				cm.ExecuteNonQuery()

				' The id is looked up by iSequenceNumber rather than IS NULL, because the UPDATE
				' above has already replaced a NULL sequence.
				sql = " SELECT FarmOrderId FROM tblFarmOrders  "
				sql &= " WHERE OrderId = " & OrderId.ToString
				sql &= " AND VendorId = " & VendorId.ToString
				sql &= " AND SequenceNumber = " & iSequenceNumber.ToString
				cm.CommandText = sql
				iFarmOrderId = cm.ExecuteScalar
			End If

			' cm is reused for every statement, so parameters are cleared on each pass. Each line
			' is matched by SubLineId and tied to this header through SequenceNumber and
			' FarmOrderId.
			For Each dr In dtProducts.Rows

				cm.Parameters.Clear()
				cm.Parameters.AddWithValue("@BoxCode", dr("BoxCode"))
				cm.Parameters.AddWithValue("@Boxes", dr("Boxes"))
				cm.Parameters.AddWithValue("@Pack", dr("Pack"))
				cm.Parameters.AddWithValue("@ProductCode", dr("ProductCode"))
				cm.Parameters.AddWithValue("@SleeveCode", dr("SleeveCode"))
				cm.Parameters.AddWithValue("@LabelType", dr("LabelType"))
				cm.Parameters.AddWithValue("@FoodType", dr("FoodType"))
				cm.Parameters.AddWithValue("@Item", dr("Item"))
				cm.Parameters.AddWithValue("@Cost", dr("Cost"))
				cm.Parameters.AddWithValue("@SubLineId", dr("SubLineId"))

				sql = "UPDATE tblFarmLines SET"
				sql &= " BoxCode = @BoxCode"
				sql &= ", Boxes = @Boxes"
				sql &= ", Pack = @Pack"
				sql &= ", ProductCode = @ProductCode"
				sql &= ", SleeveCode = @SleeveCode"
				sql &= ", LabelType = @LabelType"
				sql &= ", FoodType = @FoodType"
				sql &= ", Item = @Item"
				sql &= ", Cost = @Cost"
				sql &= ", SequenceNumber = " & iSequenceNumber.ToString
				sql &= ", FarmOrderId = " & iFarmOrderId.ToString
				sql &= " WHERE SubLineId = @SubLineId"

				cm.CommandText = sql
				cm.ExecuteNonQuery()

				'PreBook Farm line
				sql = "UPDATE tblFarmLines SET"
				' The timestamp comes from the application clock in invariant yyyyMMdd HH:mm:ss
				' form, so SQL Server reads it the same way under any culture.
				sql &= " DatePreBooked = '" & Date.Now.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "'"
				sql &= ", PreBookedBy = '" & ChangedBy.ToString.Replace("'", "''") & "'"
				sql &= " WHERE SubLineId = @SubLineId"
				' Lines already pre-booked keep their original date and user; only lines with no
				' DatePreBooked are stamped.
				sql &= " AND DatePreBooked IS NULL "
				cm.CommandText = sql
				cm.ExecuteNonQuery()

			Next

			' Writes one audit row per change, keyed by OrderId. Null field names and values are
			' stored as empty strings.
			If oc IsNot Nothing Then

				For Each cOrderChanges In oc
					cm.Parameters.Clear()
					cm.Parameters.AddWithValue("@FieldName", If(cOrderChanges.FieldName, ""))
					cm.Parameters.AddWithValue("@OldValue", If(cOrderChanges.OldValue, ""))
					cm.Parameters.AddWithValue("@NewValue", If(cOrderChanges.NewValue, ""))

					sql = "INSERT INTO tblFarmOrdersAndChanges (OrderId, ChangedBy, "
					sql &= "FieldName, OldValue, NewValue, Product, LogDate) VALUES ("
					sql &= OrderId.ToString & ","
					sql &= "'" & ChangedBy.ToString.Replace("'", "''") & "',"
					sql &= "@FieldName,"
					sql &= "@OldValue,"
					sql &= "@NewValue,"
					' In VB, Nothing = "" is True, so both an empty and a missing Product are
					' stored as NULL.
					If Not cOrderChanges.Product = "" Then
						cm.Parameters.AddWithValue("@Product", cOrderChanges.Product)
						sql &= "@Product,"
					Else
						sql &= "NULL,"
					End If
					' LogDate uses the database server clock, while DatePreBooked above uses the
					' application clock.
					sql &= "GetDate()"
					sql &= ")"

					cm.CommandText = sql
					cm.ExecuteNonQuery()
				Next
			End If

			tr.Commit()
			' The returned sequence tells callers which number was assigned when they passed
			' Nothing.
			UpdateFarmOrder = iSequenceNumber
		Catch ex As Exception
			tr.Rollback()
			UpdateFarmOrder = Nothing
		Finally
			cn.Close()
			tr.Dispose()
			cn.Dispose()
			cm.Dispose()
		End Try

	End Function

	''' <summary>
	''' Pre-books a comma-separated list of SubLineIds in one UPDATE, for example "101, 102,103"
	''' becomes IN (101, 102,103). True means the statement committed, not that any line changed.
	''' Lines already pre-booked are left as they are.
	''' </summary>
	Public Function UpdateFarmOrderDatePreBooking(ByVal SubLineIds As String, ByVal PreBookedBy As String) As Boolean

		Dim sql As String
		Dim i As Integer
		UpdateFarmOrderDatePreBooking = False

		' The list goes straight into IN (...), so only digits, commas, whitespace and hyphens are
		' accepted; anything else returns False before connecting. Nothing is checked as "".
		If Not Regex.IsMatch(If(SubLineIds, ""), "^[0-9,\s-]*$") Then
			Return False
		End If

		Dim cn As New SqlConnection(Me.ConnectionString)
		Dim cm As New SqlCommand
		Dim tr As SqlTransaction
		' Unlike UpdateFarmOrder, Open is inside the Try, so a connection failure returns False.
		' In that case tr is still Nothing, which is why the cleanup code tests it.
		Try

			cn.Open()
			tr = cn.BeginTransaction

			cm.Connection = cn
			cm.CommandType = CommandType.Text
			cm.Transaction = tr

			'PreBook Farm line
			sql = "UPDATE tblFarmLines SET"
			sql &= " DatePreBooked = '" & Date.Now.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "'"
			sql &= ", PreBookedBy = '" & PreBookedBy.ToString.Replace("'", "''") & "'"
			sql &= " WHERE SubLineId IN (" & SubLineIds & ")"
			sql &= " AND DatePreBooked IS NULL "

			cm.CommandText = sql
			i = cm.ExecuteNonQuery()

			tr.Commit()
			UpdateFarmOrderDatePreBooking = True
		Catch
			If tr IsNot Nothing Then tr.Rollback()
			UpdateFarmOrderDatePreBooking = False
		Finally
			cn.Close()
			If tr IsNot Nothing Then tr.Dispose()
			cm.Dispose()
			cn.Dispose()

		End Try

	End Function

	''' <summary>
	''' Sums the boxes already placed on product order lines for one farm sub line.
	''' OrderIdNotIncluded leaves out the lines of one FlowerOrderId, so an order's own boxes can be
	''' left out of the total. With the default -1, lines whose FlowerOrderId is -1 are the ones
	''' left out.
	''' </summary>
	Public Function GetBoxesInProductOrders(ByVal FarmSubLineId As Integer, Optional ByVal OrderIdNotIncluded As Integer = -1) As Integer

		Dim sql As String
		Dim dt As New DataTable

		sql = "SELECT SUM(Boxes) AS BoxesInPO FROM tblProductOrderLines"
		sql &= " WHERE FlowerOrderId <> " & OrderIdNotIncluded.ToString
		sql &= " AND FarmSubLineId = " & FarmSubLineId.ToString

		dt = GetDataTable(sql)

		If dt.Rows.Count > 0 Then
			' SUM returns a single NULL row when nothing matches. The function then returns the
			' Integer default of 0.
			If dt.Rows(0)("BoxesInPO") IsNot DBNull.Value Then
				GetBoxesInProductOrders = dt.Rows(0)("BoxesInPO")
			End If
			dt.Dispose()
		End If

	End Function

#End Region

#Region "Purchase Orders"

	''' <summary>
	''' Returns the whole table, which is empty when the id is unknown, rather than a single row.
	''' </summary>
	Public Function GetFlowerOrder(ByVal FlowerOrderId As Integer) As DataTable

		Dim sql As String
		sql = "SELECT * FROM qryFlowerOrders WHERE FlowerOrderId = " & FlowerOrderId.ToString

		Return GetDataTable(sql)

	End Function

	''' <summary>
	''' Chooses the view by PO type and aliases the type's own key as PurchaseOrderId, so callers
	''' read one column name. Flowers and Products both read qryFlowerOrders. The result is Nothing
	''' unless exactly one row matches POId.
	''' </summary>
	Public Function GetPurchaseOrder(ByVal POId As Integer, ByVal POType As Enums.POTypes) As DataRow

		Dim sql As String

		sql = " SELECT * "
		Select Case POType
			Case Enums.POTypes.Flowers
				sql &= ", FlowerOrderId AS PurchaseOrderId FROM qryFlowerOrders"
			Case Enums.POTypes.Products
				sql &= ", FlowerOrderId AS PurchaseOrderId FROM qryFlowerOrders"
			Case Enums.POTypes.Hardgoods
				sql &= ", HardgoodOrderId AS PurchaseOrderId FROM qryHardgoodOrders"

		End Select
		sql &= " WHERE POId = " & POId.ToString

		Dim dt As DataTable = GetDataTable(sql)

		If dt.Rows.Count = 1 Then
			Return dt.Rows(0)
		Else
			Return Nothing
		End If

	End Function

	Public Overloads Function GetFlowerOrderLines(ByVal FlowerOrderId As Integer) As DataTable

		Dim sql As String
		sql = "SELECT * FROM qryFlowerOrderLines WHERE FlowerOrderId = " & FlowerOrderId.ToString

		sql &= " ORDER BY POLineId"
		Dim dt As DataTable = GetDataTable(sql)
		Return dt

	End Function

	''' <summary>
	''' Same query as the single-argument overload, but run through the GetDataTable overload that
	''' takes the caller's SqlCommand.
	''' </summary>
	Public Overloads Function GetFlowerOrderLines(ByVal FlowerOrderId As Integer, ByVal Command As SqlCommand) As DataTable

		Dim sql As String
		sql = "SELECT * FROM qryFlowerOrderLines WHERE FlowerOrderId = " & FlowerOrderId.ToString

		sql &= " ORDER BY POLineId"
		Dim dt As DataTable = GetDataTable(sql, Command)
		Return dt

	End Function

	''' <summary>
	''' Chooses the line view by PO type. Hardgood lines get a constant BoxCode of '-' so every type
	''' returns a BoxCode column. All three are ordered by POLineId.
	''' </summary>
	Public Function GetPurchaseOrderLines(ByVal PurchaseOrderId As Integer, ByVal POType As Enums.POTypes) As DataTable

		Dim sql As String

		Select Case POType
			Case Enums.POTypes.Flowers
				sql = " SELECT * FROM qryFlowerOrderLines WHERE FlowerOrderId = " & PurchaseOrderId.ToString
			Case Enums.POTypes.Products
				sql = " SELECT * FROM qryProductOrderLines WHERE FlowerOrderId = " & PurchaseOrderId.ToString
			Case Enums.POTypes.Hardgoods
				sql = " SELECT *, BoxCode = '-' FROM qryHardgoodOrderLines WHERE HardgoodOrderId = " & PurchaseOrderId.ToString
		End Select
		sql &= " ORDER BY POLineId ASC "
		Return GetDataTable(sql)

	End Function

	Public Function GetPurchaseOrderLinesThatCanBeOnAFlight(ByVal PurchaseOrderId As Integer, ByVal POType As Enums.POTypes) As DataTable

		Dim sql As String

		Select Case POType
			Case Enums.POTypes.Flowers
				sql = " SELECT * FROM qryFlowerOrderLines WHERE FlowerOrderId = " & PurchaseOrderId.ToString
			Case Enums.POTypes.Products

				' Splits each air waybill into everything but its last four characters and the
				' trimmed last four. For example, "123456789012" becomes "12345678" and "9012".
				' Combo lines report Stems as -1, and ScriptMode is the constant 1 on every row.
				sql = "SELECT POId,CustomerAccountNumber, POLineId, Slot, SlotNumber, BoxesInTransit, BoxesReceived, Pack, BoxCode, Name, ProductCode, Vendor, Customer, CustomerAccountNumber, InvoiceId , Reference,"
				sql &= "SUBSTRING(AWBShipment, 1,LEN(AWBShipment) - 4) As FirstSegmentAWBShipment, SUBSTRING(HomeAWB, 1,LEN(HomeAWB) - 4) As FirstSegmentHomeAWB ,RTRIM(RIGHT(AWBShipment,4)) AS LastSegmentAWBShipment,"
				sql &= "RTRIM(RIGHT(HomeAWB,4)) AS LastSegmentAWBHome,VendorCode,Boxes,MIdCode, 1 as ScriptMode, DueDate, IIF(IsCombo = 1, -1, Stems) AS Stems"
				sql &= " FROM qryFlowerOrderShipmentProductOrderLines "
				sql &= " WHERE  FlowerOrderId = " & PurchaseOrderId.ToString

			Case Enums.POTypes.Hardgoods
				sql = " SELECT *, BoxCode = '-' FROM qryHardgoodOrderLines WHERE HardgoodOrderId = " & PurchaseOrderId.ToString
		End Select
		sql &= " ORDER BY POLineId ASC "

		Return GetDataTable(sql)

	End Function

	''' <summary>
	''' Both date bounds are inclusive and use their full time of day. A DateTo at midnight
	''' therefore leaves out rows later on that day. A -1 for vendor or customer means no filter on
	''' that column.
	''' </summary>
	Public Overloads Function GetFlowerOrderLines(ByVal VendorId As Integer, ByVal CustomerId As Integer, ByVal DateFrom As Date, ByVal DateTo As Date, ByVal sortBy As String, ByVal sortMode As String) As DataTable

		Dim sql As String = "SELECT * FROM qryFlowerOrderLines WHERE DueDate >= '" & DateFrom.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "' "
		sql &= " AND DueDate <= '" & DateTo.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "' "
		If VendorId <> -1 Then
			sql &= " AND VendorId = " & VendorId.ToString
		End If
		If CustomerId <> -1 Then
			sql &= " AND CustomerId = " & CustomerId.ToString
		End If
		sql &= BuildOrderByClause(sortBy, sortMode)

		Return GetDataTable(sql)
	End Function

#End Region

#Region "Product Orders"

	''' <summary>
	''' Product order lines share FlowerOrderId as their order key with flower order lines, but come
	''' from qryProductOrderLines.
	''' </summary>
	Public Function GetProductOrderLines(ByVal FlowerOrderId As Integer) As DataTable

		Dim sql As String
		sql = "SELECT * FROM qryProductOrderLines WHERE FlowerOrderId = " & FlowerOrderId.ToString

		sql &= " ORDER BY POLineId"
		Return GetDataTable(sql)

	End Function

	''' <summary>
	''' Same query as the single-argument overload, run through the GetDataTable overload that takes
	''' the caller's SqlCommand.
	''' </summary>
	Public Function GetProductOrderLines(ByVal FlowerOrderId As Integer, ByVal Command As SqlCommand) As DataTable

		Dim sql As String
		sql = "SELECT * FROM qryProductOrderLines WHERE FlowerOrderId = " & FlowerOrderId.ToString

		sql &= " ORDER BY POLineId"
		Return GetDataTable(sql, Command)

	End Function

	''' <summary>
	''' Same date-range, vendor and customer filtering as the flower-line overload, applied to
	''' qryProductOrderLines.
	''' </summary>
	Public Function GetProductOrderLines(ByVal VendorId As Integer, ByVal CustomerId As Integer, ByVal DateFrom As Date, ByVal DateTo As Date, ByVal sortBy As String, ByVal sortMode As String) As DataTable

		Dim sql As String = "SELECT * FROM qryProductOrderLines WHERE DueDate >= '" & DateFrom.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "' "
		sql &= " AND DueDate <= '" & DateTo.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "' "
		If VendorId <> -1 Then
			sql &= " AND VendorId = " & VendorId.ToString
		End If
		If CustomerId <> -1 Then
			sql &= " AND CustomerId = " & CustomerId.ToString
		End If
		sql &= BuildOrderByClause(sortBy, sortMode)

		Return GetDataTable(sql)
	End Function

	''' <summary>
	''' Checks both sort inputs before they are joined into SQL, because every query in this class
	''' appends the result as is. SortBy must be one or more comma-separated names, each a word or a
	''' bracketed name, optionally dotted, each optionally followed by ASC or DESC. For example,
	''' "[Due Date] DESC, dbo.InvoiceId" passes and "Customer)" throws. SortMode may only be blank,
	''' ASC or DESC, in any letter case.
	''' </summary>
	Private Shared Function BuildOrderByClause(ByVal SortBy As String, ByVal SortMode As String) As String

		Dim column As String = "(\[[^\]]+\]|\w+)(\.(\[[^\]]+\]|\w+))*(\s+(ASC|DESC))?"

		' Nothing is checked as "", which fails because the pattern requires at least one column
		' name.
		If Not Regex.IsMatch(If(SortBy, ""), "^\s*" & column & "(\s*,\s*" & column & ")*\s*$", RegexOptions.IgnoreCase) Then
			Throw New ArgumentException("Invalid sort column.", "SortBy")
		End If
		If Not Regex.IsMatch(If(SortMode, ""), "^\s*(ASC|DESC)?\s*$", RegexOptions.IgnoreCase) Then
			Throw New ArgumentException("Invalid sort mode.", "SortMode")
		End If

		Return " ORDER BY " & SortBy & " " & SortMode

	End Function

#End Region

End Class
