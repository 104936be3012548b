Imports System.Data.SqlClient
Imports JalriNo.Enums
Imports JalriNo.BusinessEntities
Imports JalriNo.DataAccess

Partial Public Class DataManagerVendorManagement
    Inherits DataManagerCommon

    ''' <summary>
    ''' Writes every row of the returns table inside one transaction. Rows with LineId, CustomerId
    ''' and StoreOrderId all set update the existing order line and stamp the store order. Other
    ''' rows insert into or update tblStoreOrderReturns, depending on IsSaved. Any exception rolls
    ''' back every statement from this call and is swallowed, so callers see only False. True comes
    ''' back only after the commit.
    ''' </summary>
    Public Function SaveStoreOrderReturns(ByVal StoreOrderReturns As DataTable, ByVal SavedBy As String) As Boolean
        Dim SQL As String
        Dim NextId As Integer
        Dim HasCustomerId As Boolean
        Dim cn As New SqlConnection(ConnectionString), _
             tran As SqlTransaction
        Dim cm As New SqlCommand

        Dim StoreOrderReturn As DataRow

        Dim SavedIds As String
        Dim CustomerId As String
        Try
            cn.Open()
            tran = cn.BeginTransaction
            cm.CommandType = CommandType.Text
            cm.Connection = cn
            cm.Transaction = tran
            ' One command object runs every statement in the batch, so this 900-second limit
            ' applies to each statement separately, not to the whole loop.
            cm.CommandTimeout = 900
            ' The id is fetched once before the loop and raised only when a row is inserted, so
            ' new returns get consecutive ids. For example, if this returns 50 and three unsaved
            ' rows are inserted, they get 50, 51 and 52. Update rows use no id.
            NextId = GetNextID("tblStoreOrderReturns", "StoreOrderReturnId")
            For Each StoreOrderReturn In StoreOrderReturns.Rows
                ' And evaluates all three checks. A row counts as tied to an existing order line
                ' only when none of the three is DBNull. A row with a CustomerId but no LineId
                ' still takes the returns-table branch.
                If StoreOrderReturn.Item("LineId") IsNot DBNull.Value And StoreOrderReturn.Item("CustomerId") IsNot DBNull.Value And _
                    StoreOrderReturn.Item("StoreOrderId") IsNot DBNull.Value Then
                    HasCustomerId = True
                Else
                    HasCustomerId = False
                End If

                If HasCustomerId Then
                    ' Records the returned bunches directly on the order line, which is identified
                    ' by LineId together with CustomerId.
                    SQL = " UPDATE tblOrderLinesAndCustomers SET "
                    SQL = SQL & " BunchesOut = " & StoreOrderReturn.Item("BunchesOut")
                    SQL = SQL & " WHERE LineId = " & StoreOrderReturn.Item("LineId").ToString & " AND "
                    SQL = SQL & " CustomerId = " & StoreOrderReturn.Item("CustomerId").ToString
                    cm.CommandText = SQL
                    cm.ExecuteNonQuery()

                    ' Stamps the store order with the server time and the saver's name. This runs
                    ' once per matching row, so an order with several lines is stamped again for
                    ' each line.
                    SQL = " UPDATE tblStoreOrders SET "
                    SQL = SQL & " DateReturnsSaved = GETDATE(), "
                    SQL = SQL & " ReturnsSavedBy = " & DataManagerGeneral.FormatSQLString(SavedBy)
                    SQL = SQL & " WHERE StoreOrderId = " & StoreOrderReturn.Item("StoreOrderId")
                    cm.CommandText = SQL
                    cm.ExecuteNonQuery()

                    ' Copies the current Boxes into OriginalBoxesShipped only while that column is
                    ' still NULL. The first save keeps the shipped quantity, and later saves leave
                    ' it alone.
                    SQL = " UPDATE tblOrderLinesAndCustomers SET "
                    SQL = SQL & " OriginalBoxesShipped = Boxes"
                    SQL = SQL & " WHERE LineId = " & StoreOrderReturn.Item("LineId").ToString & " AND "
                    SQL = SQL & " CustomerId = " & StoreOrderReturn.Item("CustomerId").ToString & " AND "
                    SQL = SQL & " OriginalBoxesShipped IS NULL "
                    cm.CommandText = SQL
                    cm.ExecuteNonQuery()
                Else
                    'NO LINE ID

                    If StoreOrderReturn.Item("IsSaved") = 0 Then
                        ' The text NULL is concatenated as is, so a missing customer is stored as
                        ' a database NULL rather than as a string.
                        If StoreOrderReturn.Item("CustomerId") IsNot DBNull.Value Then
                            CustomerId = StoreOrderReturn.Item("CustomerId")
                        Else
                            CustomerId = "NULL"
                        End If
                        ' New return rows always get NULL for LineId and BunchesIn. Their date
                        ' invoiced is the server time at insert.
                        SQL = " INSERT INTO tblStoreOrderReturns "
                        SQL = SQL & " (StoreOrderReturnId,StoreOrderId,LineId,CustomerId,BunchesOut,BunchesIn,ProductId,RecipeId,Name,IsCombo,StemsPerBunch, RosesPerBunch, DateInvoiced, Price) "
                        SQL = SQL & " VALUES ("
                        SQL = SQL & (NextId).ToString & ","
                        SQL = SQL & StoreOrderReturn.Item("StoreOrderId") & ","
                        SQL = SQL & "NULL,"
                        SQL = SQL & CustomerId & ","
                        SQL = SQL & StoreOrderReturn.Item("BunchesOut") & ","
                        SQL = SQL & "NULL,"
                        SQL = SQL & StoreOrderReturn.Item("ProductId") & ","
                        SQL = SQL & StoreOrderReturn.Item("RecipeId") & ","
                        ' The name is quoted and each apostrophe is doubled. For example, Baby's
                        ' Breath is written as 'Baby''s Breath'.
                        SQL = SQL & "'" & CStr(StoreOrderReturn.Item("Name")).Replace("'", "''") & "',"
                        ' Math.Abs writes a stored value of -1 as 1, while 0 stays 0.
                        SQL = SQL & Math.Abs(StoreOrderReturn.Item("IsCombo")) & ","

                        ' StemsPerBunch and RosesPerBunch are optional. Writing NULL for a missing
                        ' value keeps each value aligned with its column in the list above.
                        If StoreOrderReturn.Item("StemsPerBunch") IsNot DBNull.Value Then
                            SQL = SQL & StoreOrderReturn.Item("StemsPerBunch") & ","
                        Else
                            SQL = SQL & "NULL,"
                        End If
                        If StoreOrderReturn.Item("RosesPerBunch") IsNot DBNull.Value Then
                            SQL = SQL & StoreOrderReturn.Item("RosesPerBunch") & ","
                        Else
                            SQL = SQL & "NULL,"
                        End If

                        SQL = SQL & "GETDATE(),"
                        SQL = SQL & StoreOrderReturn.Item("Price") & ")"

                        ' The counter moves only after an insert is built, so the next unsaved row
                        ' gets the next id.
                        NextId = NextId + 1
                    Else
                        ' Saved rows change only BunchesOut and Price. The other columns keep the
                        ' values written at insert.
                        SQL = " UPDATE tblStoreOrderReturns SET "
                        SQL = SQL & " BunchesOut = " & StoreOrderReturn.Item("BunchesOut").ToString & ","
                        SQL = SQL & " Price = " & StoreOrderReturn.Item("Price").ToString
                        SQL = SQL & " WHERE StoreOrderReturnId = " & StoreOrderReturn.Item("StoreOrderReturnId").ToString
                    End If

                    ' One execute serves both the insert and the update built in this branch.
                    cm.CommandText = SQL
                    cm.ExecuteNonQuery()
                End If

            Next

            ' Commits only after every row has executed without error.
            tran.Commit()
        Catch ex As Exception
            If tran IsNot Nothing Then tran.Rollback()
            Return False
        Finally
            ' Cleanup runs on both paths. The final Return True is reached only when no exception
            ' occurred, because the Catch returns False.
            cm.Dispose()
            cn.Close()
            cn.Dispose()
            If tran IsNot Nothing Then tran.Dispose()
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Get vendor management store daily sales
    ''' </summary>
    Public Function GetVendorManagementStoreDailySales(ByVal CustomerGroupId As Integer, ByVal DateFrom As String, ByVal DateTo As String, ByVal SortBy As String, ByVal SortMode As String) As DataTable
        ' Returns group daily sales rows that still need mapping: rows with no ProductId, or rows
        ' whose buyer item code matches no category item. The store name and the saved category
        ' item and category come back alongside for display.
        Dim SQL As String = "SELECT tblVendorManagementGroupStoreDailySales.*, tblCustomers.Name AS StoreName, tblCustomerGroupProductCategoryItems.BuyerItemCode AS SavedCategoryItem, "
        SQL &= " tblCustomerGroupProductCategories.ProductId AS SavedCategory "
        SQL &= " FROM tblVendorManagementGroupStoreDailySales LEFT OUTER JOIN "
        SQL &= " tblCustomers ON tblVendorManagementGroupStoreDailySales.StoreId = tblCustomers.CustomerId "
        SQL &= " LEFT OUTER JOIN tblCustomerGroupProductCategoryItems ON "
        ' RTRIM on both sides stops trailing spaces in either table from preventing a match.
        SQL &= " RTRIM(tblVendorManagementGroupStoreDailySales.BuyerItemCode) = RTRIM(tblCustomerGroupProductCategoryItems.BuyerItemCode) "
        ' CustomerGroupId = 0 is part of the join condition, not the WHERE clause. A matched item
        ' whose category belongs to another group still joins, but SavedCategory comes back NULL.
        SQL &= " LEFT OUTER JOIN tblCustomerGroupProductCategories ON tblCustomerGroupProductCategories.CustomerGroupProductCategoryId = tblCustomerGroupProductCategoryItems.CustomerGroupProductCategoryId AND "
        SQL &= " tblCustomerGroupProductCategories.CustomerGroupId = 0 "
        ' A group id of -1 means all groups. Both branches leave an open WHERE, or a trailing AND,
        ' for the mapping condition that follows.
        If CustomerGroupId <> -1 Then
            SQL &= " WHERE tblVendorManagementGroupStoreDailySales.CustomerGroupId = " & CustomerGroupId.ToString & " AND "
        Else
            SQL &= " WHERE "
        End If
        SQL &= " (tblVendorManagementGroupStoreDailySales.ProductId IS NULL OR tblCustomerGroupProductCategoryItems.BuyerItemCode IS NULL) "
        ' The date strings get a time appended, so a range covers whole days. With the same day as
        ' DateFrom and DateTo, rows from 00:00 to 23:59 of that day match. Apostrophes are
        ' doubled, and the strings must be in a form SQL Server can parse as dates.
        SQL &= " AND (tblVendorManagementGroupStoreDailySales.DateSold BETWEEN '" & Replace(DateFrom, "'", "''") & " 00:00' AND '" & Replace(DateTo, "'", "''") & " 23:59') "
        ' FormatOrderBy checks the sort mode and brackets the column, so SortBy is always used as
        ' a column name of this table.
        SQL &= " ORDER BY " & FormatOrderBy("tblVendorManagementGroupStoreDailySales", SortBy, SortMode)
        Return GetDataTable(SQL, 900)
    End Function

    ''' <summary>
    ''' Get vendor management store daily sales
    ''' </summary>
    Public Function GetVendorManagementUPCStoreDailySales(ByVal CustomerGroupId As Integer, ByVal DateFrom As String, ByVal DateTo As String, ByVal SortBy As String, ByVal SortMode As String) As DataTable
        ' The UPC counterpart of the group query, with the same joins, date range and sorting.
        Dim SQL As String = "SELECT tblVendorManagementUPCStoreDailySales.*, tblCustomers.Name AS StoreName, tblCustomerGroupProductCategoryItems.BuyerItemCode AS SavedCategoryItem, "
        SQL &= " tblCustomerGroupProductCategories.ProductId AS SavedCategory "
        SQL &= " FROM tblVendorManagementUPCStoreDailySales LEFT OUTER JOIN "
        SQL &= " tblCustomers ON tblVendorManagementUPCStoreDailySales.StoreId = tblCustomers.CustomerId "
        SQL &= " LEFT OUTER JOIN tblCustomerGroupProductCategoryItems ON "
        SQL &= " RTRIM(tblVendorManagementUPCStoreDailySales.BuyerItemCode) = RTRIM(tblCustomerGroupProductCategoryItems.BuyerItemCode) "
        SQL &= " LEFT OUTER JOIN tblCustomerGroupProductCategories ON tblCustomerGroupProductCategories.CustomerGroupProductCategoryId = tblCustomerGroupProductCategoryItems.CustomerGroupProductCategoryId AND "
        SQL &= " tblCustomerGroupProductCategories.CustomerGroupId = 0 "
        If CustomerGroupId <> -1 Then
            SQL &= " WHERE tblVendorManagementUPCStoreDailySales.CustomerGroupId = " & CustomerGroupId.ToString & " AND "
        Else
            SQL &= " WHERE "
        End If
        ' This test uses the row's own CustomerGroupProductCategoryItemId rather than the join
        ' result. A row whose code matches an item is still returned while its stored item id is
        ' NULL.
        SQL &= " (tblVendorManagementUPCStoreDailySales.ProductId IS NULL OR tblVendorManagementUPCStoreDailySales.CustomerGroupProductCategoryItemId IS NULL) "
        SQL &= " AND (tblVendorManagementUPCStoreDailySales.DateSold BETWEEN '" & Replace(DateFrom, "'", "''") & " 00:00' AND '" & Replace(DateTo, "'", "''") & " 23:59') "
        SQL &= " ORDER BY " & FormatOrderBy("tblVendorManagementUPCStoreDailySales", SortBy, SortMode)
        Return GetDataTable(SQL, 900)
    End Function

    ''' <summary>
    ''' Builds Table.[Column] MODE. The mode may be empty, ASC or DESC, in any case and with any
    ''' surrounding spaces; anything else throws ArgumentException. For example, SortBy DateSold
    ''' with SortMode " desc " gives tbl.[DateSold] DESC. Any ] in the column is doubled, so the
    ''' name stays a single bracketed identifier. An empty mode leaves SQL Server's default
    ''' ascending order.
    ''' </summary>
    Private Shared Function FormatOrderBy(ByVal TableName As String, ByVal SortBy As String, ByVal SortMode As String) As String
        Dim Mode As String = If(SortMode, String.Empty).Trim().ToUpperInvariant()
        If Mode <> String.Empty AndAlso Mode <> "ASC" AndAlso Mode <> "DESC" Then
            Throw New ArgumentException("Invalid sort mode.", "SortMode")
        End If
        Return TableName & ".[" & If(SortBy, String.Empty).Trim().Replace("]", "]]") & "] " & Mode
    End Function


    ''' <summary>
    ''' Save daily sales data
    ''' </summary>
    Public Sub SaveVendorManagementGroupStoreDailySales(ByVal dtVendorManagementGroupStoreDailySales As DataTable)
        ' For each edited row, writes whichever of StoreId, ProductId and CategoryItem are set,
        ' then re-reads the stored row. It collects those rows and the distinct trimmed buyer item
        ' codes, then asks DataManagerSales to rebuild weekly sales over the dates covered. There
        ' is no transaction: each update stands on its own.
        Dim dmSales As New DataManagerSales(ConnectionString)
        Dim cn As New SqlConnection(ConnectionString)
        Dim cm As New SqlCommand
        Dim SQL As String
        Dim BuyerItemCodes As New List(Of String)
        Dim dtBuyerItemCode As DataTable

        ' An empty table with the sales table's columns. It holds the rows as re-read after
        ' updating, so the weekly refresh works from stored values.
        Dim dtUpdatedData As DataTable = GetDataTableStructure("tblVendorManagementGroupStoreDailySales")

        cn.Open()
        cm.Connection = cn

        Try
            For Each DailySale As DataRow In dtVendorManagementGroupStoreDailySales.Rows
                ' The SET clause holds only the fields that are set. A comma goes in only when an
                ' earlier field was written. For example, ProductId 5 and CategoryItem X with no
                ' StoreId gives ProductId = 5,BuyerItemCode = 'X'.
                SQL = "UPDATE tblVendorManagementGroupStoreDailySales SET "

                If DailySale.Item("StoreId") IsNot DBNull.Value Then
                    SQL &= "StoreId = " & DailySale.Item("StoreId").ToString
                End If
                If DailySale.Item("ProductId") IsNot DBNull.Value Then
                    If DailySale.Item("StoreId") IsNot DBNull.Value Then
                        SQL &= ","
                    End If
                    SQL &= "ProductId = " & DailySale.Item("ProductId").ToString
                End If

                If DailySale.Item("CategoryItem") IsNot DBNull.Value Then
                    If DailySale.Item("StoreId") IsNot DBNull.Value Or DailySale.Item("ProductId") IsNot DBNull.Value Then
                        SQL &= ","
                    End If
                    ' CategoryItem is trimmed and saved into the BuyerItemCode column.
                    SQL &= "BuyerItemCode = " & FormatSQLString(DailySale.Item("CategoryItem").ToString.Trim)
                End If

                SQL &= " WHERE VendorManagementGroupStoreDailySaleId = " & DailySale.Item("VendorManagementGroupStoreDailySaleId").ToString
                ' When all three fields are DBNull the SET clause would be empty, so the update is
                ' skipped. The row is still re-read and counted below.
                If DailySale.Item("StoreId") IsNot DBNull.Value Or DailySale.Item("ProductId") IsNot DBNull.Value Or DailySale.Item("CategoryItem") IsNot DBNull.Value Then
                    cm.CommandText = SQL
                    cm.ExecuteNonQuery()
                End If

                ' The re-read goes by the row's id. An id with no stored row makes Rows(0) throw,
                ' and the Catch passes that on.
                dtBuyerItemCode = GetDataTable("SELECT * FROM tblVendorManagementGroupStoreDailySales  WHERE VendorManagementGroupStoreDailySaleId = " & DailySale.Item("VendorManagementGroupStoreDailySaleId").ToString)

                dtUpdatedData.ImportRow(dtBuyerItemCode.Rows(0))
                ' Codes are compared after trimming, so A1 and "A1 " count once.
                If Not BuyerItemCodes.Contains(dtBuyerItemCode.Rows(0).Item("BuyerItemCode").ToString.Trim) Then
                    BuyerItemCodes.Add(dtBuyerItemCode.Rows(0).Item("BuyerItemCode").ToString.Trim)

                End If
            Next
        Catch ex As Exception
            ' Any failure reaches the caller after the Finally closes the connection. The weekly
            ' refresh below is then skipped, but updates already executed remain.
            Throw (ex)
        Finally
            cn.Close()
            cm.Dispose()
            cn.Dispose()
        End Try

        ' Runs only when at least one row was processed. The CustomerGroupId of the first re-read
        ' row is used for the whole batch. MIN and MAX of DateSold over all re-read rows give the
        ' range; for example, rows sold on a Monday and on the following Wednesday rebuild that
        ' span.
        If dtUpdatedData.Rows.Count > 0 Then
            dmSales.UpdateVendorManagementGroupStoreWeeklySalesFromDailySales( _
             dtUpdatedData.Rows(0).Item("CustomerGroupId"), _
             dtUpdatedData.Compute("MIN(DateSold)", ""), _
             dtUpdatedData.Compute("MAX(DateSold)", ""), _
             BuyerItemCodes)
        End If
    End Sub
    ''' <summary>
    ''' Save daily sales data
    ''' </summary>
    Public Sub SaveVendorManagementUPCStoreDailySales(ByVal dtVendorManagementUPCStoreDailySales As DataTable)
        ' The UPC counterpart of the group save. It also fills StoreNumber from the customer's
        ' AccountNumber and resolves CustomerGroupProductCategoryItemId from the trimmed buyer
        ' item code. Updated rows and distinct codes are collected in the same way.
        Dim dmSales As New DataManagerSales(ConnectionString)
        Dim cn As New SqlConnection(ConnectionString)
        Dim cm As New SqlCommand
        Dim SQL As String
        Dim BuyerItemCodes As New List(Of String)
        Dim dtBuyerItemCode As DataTable

        Dim dtUpdatedData As DataTable = GetDataTableStructure("tblVendorManagementUPCStoreDailySales")

        cn.Open()
        cm.Connection = cn

        Try
            For Each DailySale As DataRow In dtVendorManagementUPCStoreDailySales.Rows
                SQL = "UPDATE tblVendorManagementUPCStoreDailySales SET "

                If DailySale.Item("StoreId") IsNot DBNull.Value Then
                    SQL &= "StoreId = " & DailySale.Item("StoreId").ToString & ","
                    ' StoreNumber comes from the chosen customer's AccountNumber. With no such
                    ' customer, the subquery yields NULL.
                    SQL &= "StoreNumber = (SELECT AccountNumber FROM tblCustomers WHERE CustomerId = " & DailySale.Item("StoreId").ToString & ")"
                End If
                If DailySale.Item("ProductId") IsNot DBNull.Value Then
                    If DailySale.Item("StoreId") IsNot DBNull.Value Then
                        SQL &= ","
                    End If
                    SQL &= "ProductId = " & DailySale.Item("ProductId").ToString
                End If

                If DailySale.Item("CategoryItem") IsNot DBNull.Value Then
                    If DailySale.Item("StoreId") IsNot DBNull.Value Or DailySale.Item("ProductId") IsNot DBNull.Value Then
                        SQL &= ","
                    End If
                    ' The trailing comma is followed by the item-id assignment, so the clause
                    ' stays well formed. If no item has this code, the id becomes NULL. If several
                    ' items share the code, the subquery returns more than one value and the
                    ' update fails.
                    SQL &= "BuyerItemCode = " & FormatSQLString(DailySale.Item("CategoryItem").ToString.Trim) & ","
                    SQL &= "CustomerGroupProductCategoryItemId = (SELECT CustomerGroupProductCategoryItemId FROM tblCustomerGroupProductCategoryItems "
                    SQL &= " WHERE RTRIM(BuyerItemCode) = " & FormatSQLString(DailySale.Item("CategoryItem").ToString.Trim) & ") "
                End If

                SQL &= " WHERE VendorManagementUPCStoreDailySaleId = " & DailySale.Item("VendorManagementUPCStoreDailySaleId").ToString
                If DailySale.Item("StoreId") IsNot DBNull.Value Or DailySale.Item("ProductId") IsNot DBNull.Value Or DailySale.Item("CategoryItem") IsNot DBNull.Value Then
                    cm.CommandText = SQL
                    cm.ExecuteNonQuery()
                End If

                ' Reads back the stored row by id, in the same way as the group save.
                dtBuyerItemCode = GetDataTable("SELECT * FROM tblVendorManagementUPCStoreDailySales WHERE VendorManagementUPCStoreDailySaleId = " & DailySale.Item("VendorManagementUPCStoreDailySaleId").ToString)

                dtUpdatedData.ImportRow(dtBuyerItemCode.Rows(0))
                If Not BuyerItemCodes.Contains(dtBuyerItemCode.Rows(0).Item("BuyerItemCode").ToString.Trim) Then
                    BuyerItemCodes.Add(dtBuyerItemCode.Rows(0).Item("BuyerItemCode").ToString.Trim)

                End If
            Next
        Catch ex As Exception
            Throw (ex)
        Finally
            cn.Close()
            cm.Dispose()
            cn.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' True when any district lists the user as ManagerId. ExecuteScalar returns Nothing only when
    ''' the query finds no row.
    ''' </summary>
    Public Function IsDistrictManager(ByVal UserId As Integer) As Boolean
        Dim cn As New SqlConnection(ConnectionString)
        Dim cm As New SqlCommand
        cn.Open()
        cm.Connection = cn
        cm.CommandText = "SELECT DistrictId FROM tblDistricts WHERE ManagerId = " & UserId.ToString
        Try
            If cm.ExecuteScalar() Is Nothing Then
                Return False
            Else
                Return True
            End If
        Catch ex As Exception
            Throw (ex)
        Finally
            cn.Close()
            cm.Dispose()
            cn.Dispose()
        End Try
        Return IsDistrictManager
    End Function

    ''' <summary>
    ''' Returns -1 when the user has no merchandiser row. Otherwise the query runs a second time,
    ''' and that result is converted to Integer.
    ''' </summary>
    Public Function GetMerchandiserId(ByVal UserId As Integer) As Integer
        Dim cn As New SqlConnection(ConnectionString)
        Dim cm As New SqlCommand
        cn.Open()
        cm.Connection = cn
        cm.CommandText = "SELECT MerchandiserId FROM tblMerchandisers WHERE UserId = " & UserId.ToString
        Try
            If cm.ExecuteScalar() Is Nothing Then
                Return -1
            Else
                Return CInt(cm.ExecuteScalar)
            End If
        Catch ex As Exception
            Throw (ex)
        Finally
            cn.Close()
            cm.Dispose()
            cn.Dispose()

        End Try

    End Function

    'Utility function used to format the specific code for SQl insertion
    Private Sub FormatToSQL(ByRef strVar As String)
        ' Changes the caller's variable through ByRef. Nothing and empty both become the literal
        ' NULL. Other text is quoted, with apostrophes replaced by backticks rather than doubled;
        ' for example, O'Neil becomes 'O`Neil'.
        If strVar = "" Then
            strVar = "NULL"
        Else
            strVar = "'" + strVar.Replace("'", "`") + "'"
        End If
    End Sub

    'Validate the specified short name isn't been used by another District
    Private Function GetDistrictByCode(ByVal Code As String, ByVal DistrictId As Integer) As Boolean
        ' True when no other district uses the code. A DistrictId of -1 checks every district, and
        ' any other id excludes that district from the check. Under SQL Server's default null
        ' handling, an empty code becomes Code = NULL, which matches nothing, so the result is
        ' True.
        Dim cn As New SqlConnection(ConnectionString)
        Dim cm As New SqlCommand
        Dim SQL As String

        FormatToSQL(Code)

        SQL = "SELECT * FROM tblDistricts WHERE Code = " + Code.ToString
        If DistrictId <> -1 Then
            SQL &= " AND DistrictId <> " & DistrictId.ToString
        End If


        cn.Open()
        cm.Connection = cn
        cm.CommandText = SQL

        Try
            If cm.ExecuteScalar Is Nothing Then
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            Throw (ex)
        Finally
            cn.Close()
            cm.Dispose()
            cn.Dispose()
        End Try

    End Function

    ''' <summary>True when no other merchandiser than MerchandiserId uses the code.</summary>
    Private Function ValidateMerchadiserCode(ByVal Code As String, ByVal MerchandiserId As Integer) As Boolean
        ' Parameterised check that returns True when no merchandiser other than MerchandiserId has
        ' the code. A Nothing code is sent as an empty string. Using disposes the command and the
        ' connection when the method returns.
        Using cn As New SqlConnection(ConnectionString), cm As New SqlCommand("SELECT MerchandiserId FROM tblMerchandisers WHERE Code = @Code AND MerchandiserId <> @MerchandiserId", cn)
            cm.Parameters.AddWithValue("@Code", If(Code, String.Empty))
            cm.Parameters.AddWithValue("@MerchandiserId", MerchandiserId)
            cn.Open()
            Return cm.ExecuteScalar Is Nothing
        End Using
    End Function

    'Validate the name of the merchandiser is unique
    Private Function ValidateNameMerchandiser(ByVal FirstName As String, ByVal LastName As String, ByVal MerchandiserId As Integer) As Boolean
        ' True when no merchandiser other than MerchandiserId has the same first and last name.
        ' Both names pass through FormatToSQL, so an empty name compares with NULL and matches no
        ' row.
        Dim cn As New SqlConnection(ConnectionString)
        Dim cm As New SqlCommand
        Dim SQL As String

        FormatToSQL(FirstName)
        FormatToSQL(LastName)

        SQL = "SELECT * FROM tblMerchandisers WHERE FirstName = " + FirstName.ToString
        SQL += " AND LastName = " + LastName.ToString
        SQL += " AND MerchandiserId <> " + MerchandiserId.ToString

        cn.Open()
        cm.Connection = cn
        cm.CommandText = SQL

        Try
            If cm.ExecuteScalar Is Nothing Then
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            Throw (ex)
        Finally
            cn.Close()
            cm.Dispose()
            cn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Counts district-to-store links for a group, or for one district of it when DistrictId is
    ''' zero or more. A negative group id throws. SQL starts as Nothing, which VB string
    ''' concatenation treats as empty.
    ''' </summary>
    Public Function GetTotalStoresInDistrict(ByVal CustomerGroupId As Integer, ByVal DistrictId As Integer) As Integer
        If CustomerGroupId >= 0 Then
            Dim SQL As String
            SQL += " SELECT ISNULL(COUNT(*),0) "
            SQL += " FROM tblDistricts INNER JOIN "
            SQL += " tblDistrictsAndStores ON tblDistricts.DistrictId = tblDistrictsAndStores.DistrictId "
            SQL += " WHERE tblDistricts.CustomerGroupId = " & CustomerGroupId.ToString

            If DistrictId >= 0 Then
                SQL += " AND tblDistricts.DistrictId = " & DistrictId.ToString
            End If

            ' GetScalar's result is parsed as text into an Integer.
            Return Integer.Parse(GetScalar(SQL))
        Else
            Throw (New Exception("Error: Customer group is not defined."))
        End If
    End Function

    ''' <summary>
    ''' Counts the distinct weekdays on which the store had sales within one calendar week of the
    ''' group calendar. For example, sales on Monday, Monday and Wednesday give 2. If no calendar
    ''' row exists, the bounds are NULL, no sales match, and the result is 0.
    ''' </summary>
    Public Function GetVendorManagementDaysOfSalesByPeriodWeek(ByVal CustomerGroupId As Integer, ByVal StoreId As Integer, ByVal Year As Integer, ByVal Period As Integer, ByVal PeriodWeek As Integer) As Integer
        Dim SQL As String = "  SELECT DatePart(dw, DateSold)"
        SQL &= " FROM tblVendorManagementGroupStoreDailySales "
        SQL &= " WHERE StoreId = " & StoreId.ToString
        SQL &= " AND DateSold >= ("
        SQL &= "                   SELECT DateFrom FROM tblCustomerGroupsCalendar "
        SQL &= "                   WHERE CustomerGroupId = " & CustomerGroupId.ToString & " AND Year = " & Year.ToString
        SQL &= "                   AND Period = " & Period.ToString & " AND PeriodWeek = " & PeriodWeek.ToString
        SQL &= "                  )"
        SQL &= " AND DateSold <= ("
        SQL &= "                   SELECT DateTo FROM tblCustomerGroupsCalendar "
        SQL &= "                   WHERE CustomerGroupId = " & CustomerGroupId.ToString & " AND Year = " & Year.ToString
        SQL &= "                   AND Period = " & Period.ToString & " AND PeriodWeek = " & PeriodWeek.ToString
        SQL &= "                  )"
        SQL &= " GROUP BY DATEPART(dw,DateSold) "
        Dim dtDaysOfSales As DataTable = GetDataTable(SQL)
        Return dtDaysOfSales.Rows.Count
    End Function

    ''' <summary>
    ''' Lists every category item in all groups, with its category's ProductId and its shrink
    ''' limits. The left join gives NULL limits for items never saved.
    ''' </summary>
    Public Function GetVendorManagementStoreCategoryItemShrinkLimits() As DataTable
        Dim SQL As String
        SQL = " SELECT tblCustomerGroupProductCategories.ProductId, " & _
        " tblCustomerGroupProductCategoryItems.CustomerGroupProductCategoryItemId, " & _
        " tblCustomerGroupProductCategoryItems.BuyerItemCode, " & _
        " tblCustomerGroupProductCategoryItems.Code, " & _
        " tblCustomerGroupProductCategoryItems.Name, " & _
        " tblVendorManagementStoreCategoryItemShrinkLimits.ShrinkMinLimit, " & _
        " tblVendorManagementStoreCategoryItemShrinkLimits.ShrinkMaxLimit " & _
        " FROM tblCustomerGroupProductCategoryItems INNER JOIN " & _
        " tblCustomerGroupProductCategories ON " & _
        " tblCustomerGroupProductCategoryItems.CustomerGroupProductCategoryId = tblCustomerGroupProductCategories.CustomerGroupProductCategoryId LEFT OUTER JOIN " & _
        " tblVendorManagementStoreCategoryItemShrinkLimits ON " & _
        " tblCustomerGroupProductCategoryItems.CustomerGroupProductCategoryItemId = tblVendorManagementStoreCategoryItemShrinkLimits.CustomerGroupProductCategoryItemId "
        Return GetDataTable(SQL)

    End Function

    ''' <summary>
    ''' Upserts each row by CustomerGroupProductCategoryItemId: it looks up an existing limit id,
    ''' inserts when there is none and otherwise updates that row. There is no transaction, so rows
    ''' written before a failure stay saved.
    ''' </summary>
    Public Sub SaveVendorManagementStoreCategoryItemShrinkLimits(ByVal dtVendorManagementStoreCategoryItemShrinkLimits As DataTable)
        Dim cn As New SqlConnection(ConnectionString)
        Dim cm As New SqlCommand
        cn.Open()
        cm.Connection = cn

        Try
            Dim ShrinkLimitId As Object
            For Each VendorManagementStoreCategoryItemShrinkLimit As DataRow In dtVendorManagementStoreCategoryItemShrinkLimits.Rows
                'First check if exists
                cm.CommandText = "SELECT VendorManagementStoreCategoryItemShrinkLimitId FROM tblVendorManagementStoreCategoryItemShrinkLimits " & _
                 " WHERE CustomerGroupProductCategoryItemId = " & VendorManagementStoreCategoryItemShrinkLimit.Item("CustomerGroupProductCategoryItemId").ToString
                ' ExecuteScalar returns Nothing when no limit row exists yet, and that choice
                ' selects the insert.
                ShrinkLimitId = cm.ExecuteScalar()
                If ShrinkLimitId Is Nothing Then
                    cm.CommandText = "INSERT INTO tblVendorManagementStoreCategoryItemShrinkLimits(CustomerGroupProductCategoryItemId, ShrinkMinLimit, ShrinkMaxLimit) " & _
                     "VALUES ( " & _
                     VendorManagementStoreCategoryItemShrinkLimit.Item("CustomerGroupProductCategoryItemId").ToString & "," & FormatSQLString(VendorManagementStoreCategoryItemShrinkLimit.Item("ShrinkMinLimit")) & _
                     "," & FormatSQLString(VendorManagementStoreCategoryItemShrinkLimit.Item("ShrinkMaxLimit")) & ")"
                Else
                    cm.CommandText = "UPDATE tblVendorManagementStoreCategoryItemShrinkLimits SET ShrinkMinLimit = " & FormatSQLString(VendorManagementStoreCategoryItemShrinkLimit.Item("ShrinkMinLimit")) & _
                    ",ShrinkMaxLimit = " & FormatSQLString(VendorManagementStoreCategoryItemShrinkLimit.Item("ShrinkMaxLimit")) & _
                    " WHERE VendorManagementStoreCategoryItemShrinkLimitId = " & ShrinkLimitId.ToString
                End If
                cm.ExecuteNonQuery()
            Next
        Catch ex As Exception
            Throw (ex)
        Finally
            cn.Close()
            cm.Dispose()
            cn.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Removes one district-to-customer link. It returns True even when no row matched, and False
    ''' on any exception, which is swallowed.
    ''' </summary>
    Public Function DeleteDistrictAndStores(ByVal DistrictId As Integer, ByVal CustomerId As Integer) As Boolean
        Dim cn As New SqlConnection(ConnectionString), _
            SQL As String
        Dim cm As New SqlCommand

        Try
            cn.Open()
            cm.Connection = cn
            cm.CommandType = CommandType.Text

            SQL = "DELETE FROM tblDistrictsAndStores WHERE DistrictId = " & DistrictId.ToString & " AND CustomerId = " & CustomerId.ToString
            cm.CommandText = SQL
            cm.ExecuteNonQuery()

            Return True
        Catch
            Return False
        Finally
            cn.Close()
            cm.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' The exact text Merchandiser sets the main MerchandiserId. Any other UpdateBy value sets
    ''' SuplentMerchandiserId, which is cleared to NULL when MerchandiserId has no value. Failures
    ''' are swallowed and return False.
    ''' </summary>
    Public Function UpdateDistrictAndStores(ByVal DistrictId As Integer, ByVal CustomerId As Integer, ByVal MerchandiserId As System.Nullable(Of Integer), ByVal UpdateBy As String) As Boolean
        Dim cn As New SqlConnection(ConnectionString), _
             SQL As String
        Dim cm As New SqlCommand
        Try
            cn.Open()
            cm.Connection = cn
            cm.CommandType = CommandType.Text
            SQL = "UPDATE tblDistrictsAndStores SET "
            If UpdateBy = "Merchandiser" Then
                SQL &= " MerchandiserId = " & MerchandiserId.ToString
            Else
                If MerchandiserId.HasValue Then
                    SQL &= " SuplentMerchandiserId = " & MerchandiserId.ToString
                Else
                    SQL &= " SuplentMerchandiserId = NULL"
                End If
            End If

            SQL &= " WHERE DistrictId = " & DistrictId.ToString & " AND CustomerId = " & CustomerId.ToString

            cm.CommandText = SQL
            cm.ExecuteNonQuery()

            Return True
        Catch
            Return False
        Finally
            cn.Close()
            cm.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists every customer from qryCustomersAndGroups with the district of each link. The right
    ''' join keeps customers with no district, whose DistrictId is NULL. A customer linked to
    ''' several districts appears once per district.
    ''' </summary>
    Public Function GetCustomersNotInDistrictsByDistrict() As DataTable
        Dim SQL As String
        SQL = " SELECT qryCustomersAndGroups.CustomerId, qryCustomersAndGroups.Name, qryCustomersAndGroups.Alias, qryCustomersAndGroups.GroupId, tblDistrictsAndStores.DistrictId "
        SQL += " FROM tblDistrictsAndStores RIGHT OUTER JOIN "
        SQL += " qryCustomersAndGroups ON tblDistrictsAndStores.CustomerId = qryCustomersAndGroups.CustomerId "

        Return GetDataTable(SQL)

    End Function

End Class
