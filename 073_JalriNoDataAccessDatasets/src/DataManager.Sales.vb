' Saves store sales data to SQL Server and keeps the weekly sales table in step with the daily
' one. Daily sales lines are inserted or updated row by row inside one transaction. The same open
' command then rebuilds weekly totals for the covered calendar periods, so a failure anywhere
' rolls back the daily writes too. UPC daily sales go whole to a stored procedure as a table
' parameter. Imported files are logged with the stores they touched, and a file can be checked for
' an earlier log row. Sales projections are upserted row by row, each failure recorded on its row,
' before the weekly sale orders for the touched periods are updated in a separate transaction.
Imports System.Text
Imports System.Data.SqlClient
Imports JalriNo.General.DataAccess
Imports JalriNo.DataAccess
Imports JalriNo.Enums
Imports System.Linq
Imports System.IO
Imports Newtonsoft.Json

Partial Public Class DataManagerSales
    Inherits DataManagerCommon


    ''' <summary>
    ''' For each line it finds a stored row for the same store, day, item code and UPC, then updates
    ''' it or inserts a new one, and marks the line in the Saved and Message columns. The weekly
    ''' rebuild runs once after the loop, over the earliest to latest DateSold in the table, using
    ''' the first row's CustomerGroupId, so all lines are assumed to share one group. An empty table
    ''' fails at Rows(0) and rolls back.
    ''' </summary>
    Public Sub SaveVendorManagementGroupStoreDailySalesLines(ByRef dtVendorManagementGroupStoreDailySalesLines As DataTable)

        Dim cnnSave As New SqlConnection(Me.ConnectionString)
        Dim cmdSave As New SqlCommand
        Dim tnxSave As SqlTransaction
        Dim nSql As String, sSql As String, sFields As String
        Dim dmr As Object
        ' Every column not listed here becomes an insert or update column, so the DataTable's
        ' other column names must match the table's columns.
        Dim aFieldsToExcludeFromInsert As String() = New String() {"VendorManagementGroupStoreDailySaleId", "Saved", "Message", "DateCreated"}

        ' Saved and Message are added when absent so the status writes below cannot fail; both are
        ' kept out of the SQL by the exclude list.
        If Not dtVendorManagementGroupStoreDailySalesLines.Columns.Contains("Saved") Then
            dtVendorManagementGroupStoreDailySalesLines.Columns.Add("Saved", Type.GetType("System.Boolean"))
        End If
        If Not dtVendorManagementGroupStoreDailySalesLines.Columns.Contains("Message") Then
            dtVendorManagementGroupStoreDailySalesLines.Columns.Add("Message", Type.GetType("System.String"))
        End If
        cnnSave.Open()
        tnxSave = cnnSave.BeginTransaction()

        cmdSave.Connection = cnnSave
        cmdSave.Transaction = tnxSave
        ' The timeout is in seconds and also covers the weekly rebuild, which runs on this same
        ' command.
        cmdSave.CommandTimeout = 4000

        Dim CustomerGroupId As Integer
        Dim FromDate As Date
        Dim ToDate As Date

        Try
            For Each drLine As DataRow In dtVendorManagementGroupStoreDailySalesLines.Rows
                cmdSave.Parameters.Clear()
                ' The lookup matches any stored row on the same calendar day as DateSold,
                ' because the range runs from the start of that date up to the start of the
                ' next. A line sold at
                ' 14:15 matches a stored row from 09:00 the same day. Text keys are trimmed on
                ' both sides before comparing.
                cmdSave.CommandText = " SELECT VendorManagementGroupStoreDailySaleId FROM tblVendorManagementGroupStoreDailySales " &
                          "WHERE  RTRIM(StoreNumber) = @StoreNumber AND " &
                                    " (DateSold >= @DateSoldFrom AND DateSold < @DateSoldTo) AND " &
                                 " RTRIM(BuyerItemCode) = @BuyerItemCode AND " &
                                 " RTRIM(UPCCode) = @UPCCode"
                ' The value is parsed from its text form, so a DateSold that does not parse throws
                ' and rolls back the whole batch.
                cmdSave.Parameters.AddWithValue("@DateSoldFrom", Date.Parse(drLine("DateSold")).Date)
                cmdSave.Parameters.AddWithValue("@DateSoldTo", Date.Parse(drLine("DateSold")).Date.AddDays(1))
                cmdSave.Parameters.AddWithValue("@StoreNumber", drLine("StoreNumber").ToString.Trim)
                cmdSave.Parameters.AddWithValue("@BuyerItemCode", drLine("BuyerItemCode").ToString.Trim())
                cmdSave.Parameters.AddWithValue("@UPCCode", drLine("UPCCode").ToString.Trim())
                ' ExecuteScalar gives the first column of the first row, or Nothing when no stored
                ' row matches; if several match, only the first returned id is updated.
                dmr = cmdSave.ExecuteScalar

                If dmr Is Nothing Then

                    nSql = " INSERT INTO tblVendorManagementGroupStoreDailySales( "
                    sSql = ""
                    sFields = ""
                    cmdSave.Parameters.Clear()
                    Dim iParam As Integer = 0
                    ' Parameters are numbered in column order, skipping excluded columns: with
                    ' columns CustomerGroupId, Saved, StoreNumber the list is CustomerGroupId,
                    ' StoreNumber and the values are @p0, @p1.
                    For Each col As DataColumn In dtVendorManagementGroupStoreDailySalesLines.Columns
                        If Array.IndexOf(aFieldsToExcludeFromInsert, col.ColumnName) = -1 Then
                            sSql &= QuoteColumnName(col.ColumnName) & ","
                            sFields &= "@p" & iParam.ToString & ","
                            cmdSave.Parameters.AddWithValue("@p" & iParam.ToString, ParameterValue(drLine(col)))
                            iParam += 1
                        End If
                    Next
                    ' Remove drops the trailing comma; if every column were excluded the string
                    ' would be empty and Remove would throw.
                    nSql &= sSql.Remove(sSql.Length - 1, 1) & ")"
                    nSql &= " VALUES ("
                    nSql &= sFields.Remove(sFields.Length - 1, 1) & ")"
                    cmdSave.CommandText = nSql
                    cmdSave.ExecuteNonQuery()
                    ' The insert path sets Saved but leaves Message as it was.
                    drLine("Saved") = True
                Else
                    nSql = " UPDATE tblVendorManagementGroupStoreDailySales SET "
                    Dim sUpdate As String = ""
                    cmdSave.Parameters.Clear()
                    Dim iParam As Integer = 0
                    For Each col As DataColumn In dtVendorManagementGroupStoreDailySalesLines.Columns
                        If Array.IndexOf(aFieldsToExcludeFromInsert, col.ColumnName) = -1 Then
                            sUpdate &= QuoteColumnName(col.ColumnName) & " = @p" & iParam.ToString & ","
                            cmdSave.Parameters.AddWithValue("@p" & iParam.ToString, ParameterValue(drLine(col)))
                            iParam += 1
                        End If
                    Next
                    nSql &= sUpdate.Remove(sUpdate.Length - 1, 1)
                    ' The update rewrites every non-excluded column with the line's values,
                    ' including the match keys, and targets only the id found by the lookup.
                    nSql &= " WHERE VendorManagementGroupStoreDailySaleId = " & dmr.ToString
                    cmdSave.CommandText = nSql
                    cmdSave.ExecuteNonQuery()
                    drLine("Saved") = True
                    drLine("Message") = "CustomerGroupStoreSale Updated. [" & dmr.ToString & "]"
                End If
                ' AcceptChanges marks the row unchanged, so the Saved and Message edits do not
                ' show as pending changes to the caller.
                drLine.AcceptChanges()

            Next
            cmdSave.Parameters.Clear()
            ' Parameters are cleared here because the weekly rebuild reuses this command and its
            ' statements carry no parameters.
            CustomerGroupId = dtVendorManagementGroupStoreDailySalesLines.Rows(0)("CustomerGroupId")
            FromDate = dtVendorManagementGroupStoreDailySalesLines.Compute("MIN(DateSold)", "")
            ToDate = dtVendorManagementGroupStoreDailySalesLines.Compute("MAX(DateSold)", "")

            ' Passing cmdSave keeps the weekly rebuild inside tnxSave, so daily and weekly writes
            ' commit or roll back together.
            Me.SaveVendorManagementGroupStoreWeeklySalesFromDailySales(CustomerGroupId, FromDate, ToDate, cmdSave)

            tnxSave.Commit()
        Catch ex As Exception
            ' Rollback undoes the rows already written, but Saved flags set on earlier lines stay
            ' set in the DataTable.
            tnxSave.Rollback()
            Throw
        Finally
            cnnSave.Close()
            cmdSave.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Sends the whole table as one table-valued parameter, with the trading partner, to the stored
    ''' procedure and returns every result set it selects as tables of a new DataSet. The
    ''' DataTable's columns must fit the procedure's table type. A timeout of 0 means no limit.
    ''' </summary>
    Public Function SaveVendorManagementGroupUPCStoreDailySalesLinesDts(ByRef dtVendorManagementGroupUPCStoreDailySalesLines As DataTable, TradingPartner As String) As DataSet
        Dim cnnSave As New SqlConnection(Me.ConnectionString)
        Dim cmdSave As New SqlCommand
        Dim tnxSave As SqlTransaction
        Dim dtaSave As New SqlDataAdapter
        Dim dtsSave As New DataSet

        cmdSave.CommandText = "ImportVendorManagementGroupUPCStoreDailySales"
        cmdSave.CommandType = CommandType.StoredProcedure
        cmdSave.CommandTimeout = 0
        cmdSave.Transaction = tnxSave
        Try
            cnnSave.Open()
            cmdSave.Connection = cnnSave
            tnxSave = cnnSave.BeginTransaction()
            ' A command on a connection with an open local transaction must carry that
            ' transaction, so it is attached right after BeginTransaction.
            cmdSave.Transaction = tnxSave

            cmdSave.Parameters.AddWithValue("@UPCStoreDailySales", dtVendorManagementGroupUPCStoreDailySalesLines)
            cmdSave.Parameters.AddWithValue("@TradingPartner", TradingPartner)

            dtaSave.SelectCommand = cmdSave

            ' Fill runs the procedure through the adapter; the connection is already open, so Fill
            ' leaves it open for the commit.
            dtaSave.Fill(dtsSave)

            tnxSave.Commit()

        Catch ex As Exception
            ' tnxSave is still Nothing if Open or BeginTransaction failed, hence the guard.
            If tnxSave IsNot Nothing Then tnxSave.Rollback()
            Throw ex
        Finally
            cnnSave.Close()
            cmdSave.Dispose()
            cnnSave.Dispose()

            If tnxSave IsNot Nothing Then tnxSave.Dispose()
        End Try

        Return dtsSave
    End Function

    ''' <summary>
    ''' Same call as the Dts variant, but run with ExecuteNonQuery, so any result sets the procedure
    ''' returns are discarded.
    ''' </summary>
    Public Sub SaveVendorManagementGroupUPCStoreDailySalesLines(ByRef dtVendorManagementGroupUPCStoreDailySalesLines As DataTable, TradingPartner As String)
        Dim cnnSave As New SqlConnection(Me.ConnectionString)
        Dim cmdSave As New SqlCommand
        Dim tnxSave As SqlTransaction

        cmdSave.CommandText = "ImportVendorManagementGroupUPCStoreDailySales"
        cmdSave.CommandType = CommandType.StoredProcedure
        cmdSave.CommandTimeout = 0
        cmdSave.Transaction = tnxSave
        Try
            cnnSave.Open()
            cmdSave.Connection = cnnSave
            tnxSave = cnnSave.BeginTransaction()
            cmdSave.Transaction = tnxSave

            cmdSave.Parameters.AddWithValue("@UPCStoreDailySales", dtVendorManagementGroupUPCStoreDailySalesLines)
            cmdSave.Parameters.AddWithValue("@TradingPartner", TradingPartner)

            cmdSave.ExecuteNonQuery()
            tnxSave.Commit()

        Catch ex As Exception
            If tnxSave IsNot Nothing Then tnxSave.Rollback()
            Throw ex
        Finally
            cnnSave.Close()
            cmdSave.Dispose()
            cnnSave.Dispose()

            If tnxSave IsNot Nothing Then tnxSave.Dispose()
        End Try


    End Sub

    ''' <summary>
    ''' Logs a processed file with metadata taken from FileInfo; read and creation times come from
    ''' the server clock. When dtImportedStores is given, one log row per store is written under the
    ''' new file id. No transaction is used, so a failure in the store loop leaves the file row and
    ''' earlier store rows in place.
    ''' </summary>
    Public Sub SaveExternalInterfacesFiles(ExternalInterfaceType As String, FileInfo As FileInfo, dtImportedStores As DataTable, UserName As String, Optional Message As String = Nothing)
        Dim cnnObject As New SqlConnection(Me.ConnectionString)
        Dim cmdObject As New SqlCommand
        Dim ExternalInterfaceFileId As Integer

        cnnObject.Open()
        cmdObject.Connection = cnnObject
        Try

            cmdObject.CommandText = " INSERT INTO tblExternalInterfacesFiles ( " &
                                " ExternalInterfaceType, FileName, FileExtension, FileDateCreated, FileDateModified, Size, " &
                                " FileDateRead, DateCreated, CreatedBy, Message " &
                                " ) VALUES ( " &
                                "@ExternalInterfaceType," &
                                "@FileName," &
                                "@FileExtension," &
                                "@FileDateCreated," &
                                "@FileDateModified," &
                                "@Size," &
                                "GETDATE()," &
                                "GETDATE()," &
                                "@CreatedBy," &
                                "@Message)"
            cmdObject.Parameters.AddWithValue("@ExternalInterfaceType", ParameterValue(ExternalInterfaceType))
            cmdObject.Parameters.AddWithValue("@FileName", ParameterValue(FileInfo.Name))
            cmdObject.Parameters.AddWithValue("@FileExtension", ParameterValue(FileInfo.Extension))
            cmdObject.Parameters.AddWithValue("@FileDateCreated", FileInfo.CreationTime)
            cmdObject.Parameters.AddWithValue("@FileDateModified", FileInfo.LastWriteTime)
            ' FileInfo.Length throws when the file does not exist, so the file must still be
            ' present when it is logged.
            cmdObject.Parameters.AddWithValue("@Size", FileInfo.Length)
            cmdObject.Parameters.AddWithValue("@CreatedBy", ParameterValue(UserName))
            cmdObject.Parameters.AddWithValue("@Message", ParameterValue(Message))
            cmdObject.ExecuteNonQuery()
            cmdObject.Parameters.Clear()

            If dtImportedStores IsNot Nothing Then

                ' @@IDENTITY returns the last identity generated on this connection in any scope,
                ' so it is read right after the insert on the same open connection.
                cmdObject.CommandText = "SELECT @@IDENTITY"
                ExternalInterfaceFileId = cmdObject.ExecuteScalar

                For Each imported As DataRow In dtImportedStores.Rows
                    cmdObject.Parameters.Clear()
                    cmdObject.CommandText = "INSERT INTO tblVendorManagementStoreDailySalesLog ( " &
                    " ExternalInterfaceFileId, StoreId, StoreNumber, [User] " &
                    " ) VALUES ( @ExternalInterfaceFileId, @StoreId, @StoreNumber, @User)"
                    cmdObject.Parameters.AddWithValue("@ExternalInterfaceFileId", ExternalInterfaceFileId)
                    cmdObject.Parameters.AddWithValue("@StoreId", ParameterValue(imported("StoreId")))
                    ' StoreNumber goes through ToString, so a DBNull store number is saved as an
                    ' empty string, while StoreId goes through ParameterValue, which lets DBNull
                    ' through as NULL.
                    cmdObject.Parameters.AddWithValue("@StoreNumber", imported("StoreNumber").ToString)
                    cmdObject.Parameters.AddWithValue("@User", ParameterValue(UserName))
                    cmdObject.ExecuteNonQuery()

                Next


            End If

        Catch ex As Exception
            Throw ex
        Finally
            cnnObject.Close()
            cmdObject.Dispose()
            cnnObject.Dispose()
        End Try

    End Sub


    ''' <summary>
    ''' Returns True when a log row exists for the same file name and interface type, both trimmed
    ''' on each side; case handling follows the database collation. A Nothing argument throws at
    ''' Trim.
    ''' </summary>
    Public Function ExistsExternalInterfacesFile(ExternalInterfaceType As String, FileName As String) As Boolean
        Dim cnnObject As New SqlConnection(Me.ConnectionString)
        Dim cmdObject As New SqlCommand
        Dim Exists As Boolean = False
        cnnObject.Open()
        cmdObject.Connection = cnnObject
        Try
            cmdObject.CommandText = " SELECT TOP 1 ExternalInterfaceFileId " &
                                    " FROM tblExternalInterfacesFiles  " &
                                    " WHERE RTRIM(FileName) = @FileName AND" &
                                    " RTRIM(ExternalInterfaceType) = @ExternalInterfaceType"
            cmdObject.Parameters.AddWithValue("@FileName", FileName.Trim)
            cmdObject.Parameters.AddWithValue("@ExternalInterfaceType", ExternalInterfaceType.Trim)
            ' Nothing means no row; a row whose id is NULL comes back as DBNull and still counts
            ' as existing.
            If cmdObject.ExecuteScalar() Is Nothing Then
                Exists = False
            Else
                Exists = True
            End If
        Catch ex As Exception
            Throw ex
        Finally
            cnnObject.Close()
            cmdObject.Dispose()
            cnnObject.Dispose()
        End Try

        Return Exists

    End Function

    ''' <summary>
    ''' Rows are upserted one by one without a transaction; a failing row is marked Saved = False
    ''' with the error text and the loop goes on, so earlier rows stay written. Afterwards, inside
    ''' one transaction, weekly sale orders for each distinct PeriodId are updated. The same
    ''' DataTable, now carrying status columns, is returned.
    ''' </summary>
    Public Function SaveSalesProjection(dtSalesProjection As DataTable) As DataTable
        Dim cnnSave As New SqlConnection(Me.ConnectionString)
        Dim cmdSave As New SqlCommand
        Dim tnxSave As SqlTransaction
        Dim sbSql As New Text.StringBuilder
        Dim sbFields As New StringBuilder
        Dim sbUpdate As New StringBuilder
        Dim sbCommandValues As New StringBuilder
        Dim dmr As Object
        ' PeriodId is excluded from the written columns but still drives the lookup and the period
        ' list; DateModified is set by the server on updates only.
        Dim aFieldsToExcludeFromInsert As String() = New String() {"CustomerGroupStoreWeeklySalesProjectionId", "Saved", "Message", "DateCreated", "DateModified", "PeriodId"}
        Dim lPeriods As New List(Of Integer)

        If Not dtSalesProjection.Columns.Contains("Saved") Then
            dtSalesProjection.Columns.Add("Saved", Type.GetType("System.Boolean"))
        End If
        If Not dtSalesProjection.Columns.Contains("Message") Then
            dtSalesProjection.Columns.Add("Message", Type.GetType("System.String"))
        End If
        cnnSave.Open()

        cmdSave.Connection = cnnSave

        For Each drLine As DataRow In dtSalesProjection.Rows
            Try
                cmdSave.Parameters.Clear()
                ' Optional keys join the filter only when the row has a value, so a NULL in the
                ' row matches any stored value: a row with ProductId NULL and CategoryId 5 matches
                ' on store, period, week, CategoryId and CategoryCode only.
                cmdSave.CommandText = " SELECT CustomerGroupStoreWeeklySalesProjectionId FROM tblCustomerGroupStoreWeeklySalesProjections " &
                          "WHERE  RTRIM(StoreNumber) = @StoreNumber AND " &
                                 " PeriodId = @PeriodId AND " &
                                 " WeekForecasted = @WeekForecasted AND " &
                                 IIf(drLine("ProductId") IsNot DBNull.Value, " ProductId = @ProductId AND ", "") &
                                 IIf(drLine("CategoryId") IsNot DBNull.Value, " CategoryId = @CategoryId AND ", "") &
                                 IIf(drLine("BuyerItemCode") IsNot DBNull.Value, " BuyerItemCode = @BuyerItemCode AND ", "") &
                             " CategoryCode = @CategoryCode"
                cmdSave.Parameters.AddWithValue("@StoreNumber", drLine("StoreNumber").ToString.Trim)
                cmdSave.Parameters.AddWithValue("@PeriodId", ParameterValue(drLine("PeriodId")))
                cmdSave.Parameters.AddWithValue("@WeekForecasted", ParameterValue(drLine("WeekForecasted")))
                If drLine("ProductId") IsNot DBNull.Value Then
                    cmdSave.Parameters.AddWithValue("@ProductId", drLine("ProductId"))
                End If
                If drLine("CategoryId") IsNot DBNull.Value Then
                    cmdSave.Parameters.AddWithValue("@CategoryId", drLine("CategoryId"))
                End If
                If drLine("BuyerItemCode") IsNot DBNull.Value Then
                    cmdSave.Parameters.AddWithValue("@BuyerItemCode", drLine("BuyerItemCode").ToString)
                End If
                cmdSave.Parameters.AddWithValue("@CategoryCode", drLine("CategoryCode").ToString)
                dmr = cmdSave.ExecuteScalar

                ' Each period is collected once, after the lookup and before the write, so a row
                ' whose insert or update fails still adds its period.
                If Not lPeriods.Contains(drLine("PeriodId")) Then
                    lPeriods.Add(drLine("PeriodId"))
                End If
                If dmr Is Nothing Then

                    sbSql = New StringBuilder
                    sbSql.Append(" INSERT INTO tblCustomerGroupStoreWeeklySalesProjections( ")
                    sbFields = New StringBuilder
                    sbCommandValues = New StringBuilder
                    cmdSave.Parameters.Clear()
                    Dim iParam As Integer = 0
                    For Each col As DataColumn In dtSalesProjection.Columns
                        If Array.IndexOf(aFieldsToExcludeFromInsert, col.ColumnName) = -1 Then
                            sbFields.Append(QuoteColumnName(col.ColumnName) & ",")
                            sbCommandValues.Append("@p" & iParam.ToString & ",")
                            cmdSave.Parameters.AddWithValue("@p" & iParam.ToString, ParameterValue(drLine(col)))
                            iParam += 1
                        End If
                    Next
                    sbSql.Append(sbFields.ToString.Remove(sbFields.ToString.Length - 1, 1) & ")")
                    sbSql.Append(" VALUES (")
                    sbSql.Append(sbCommandValues.ToString.Remove(sbCommandValues.ToString.Length - 1, 1) & ")")
                    cmdSave.CommandText = sbSql.ToString
                    cmdSave.ExecuteNonQuery()
                    drLine("Saved") = True
                Else
                    sbSql = New StringBuilder
                    sbSql.Append(" UPDATE tblCustomerGroupStoreWeeklySalesProjections SET ")
                    sbUpdate = New StringBuilder
                    cmdSave.Parameters.Clear()
                    Dim iParam As Integer = 0
                    For Each col As DataColumn In dtSalesProjection.Columns
                        If Array.IndexOf(aFieldsToExcludeFromInsert, col.ColumnName) = -1 Then
                            sbUpdate.Append(QuoteColumnName(col.ColumnName) & " = @p" & iParam.ToString & ",")
                            cmdSave.Parameters.AddWithValue("@p" & iParam.ToString, ParameterValue(drLine(col)))
                            iParam += 1
                        End If
                    Next
                    ' sbUpdate keeps its trailing comma because DateModified follows directly,
                    ' giving for example "A = @p0,B = @p1, DateModified = GETDATE()".
                    sbSql.Append(sbUpdate)
                    sbSql.Append(" DateModified = GETDATE() ")
                    sbSql.Append(" WHERE CustomerGroupStoreWeeklySalesProjectionId = " & dmr.ToString)
                    cmdSave.CommandText = sbSql.ToString
                    cmdSave.ExecuteNonQuery()
                    drLine("Saved") = True
                    drLine("Message") = "Sales projection Updated. [" & dmr.ToString & "]"
                End If

            Catch ex As Exception
                ' Per-row errors are recorded on the row and not rethrown, so a caller must read
                ' Saved and Message to learn which rows failed.
                drLine("Saved") = False
                drLine("Message") = ex.Message
            End Try
            drLine.AcceptChanges()
        Next

        cmdSave.CommandText = ""
        cmdSave.Parameters.Clear()

        ' The transaction starts only after the row loop, so it covers the sale-order update and
        ' not the projection writes, which each committed on their own.
        tnxSave = cnnSave.BeginTransaction()
        cmdSave.Transaction = tnxSave
        Try
            Dim CustomerGroupId As Integer
            Try
                ' The first row with a non-null CustomerGroupId supplies the group; if none exists
                ' the indexing throws and -1 skips the sale-order update.
                CustomerGroupId = dtSalesProjection.Select("CustomerGroupId IS NOT NULL")(0)("CustomerGroupId")
            Catch ex As Exception
                CustomerGroupId = -1
            End Try

            If CustomerGroupId <> -1 Then
                ' update SO already created with new Projection:
                Me.UpdateWeeklySaleOrders(CustomerGroupId, lPeriods, 1, cmdSave)
            End If

            tnxSave.Commit()
        Catch ex As Exception
            tnxSave.Rollback()
            Throw
        Finally
            cnnSave.Close()
            cmdSave.Dispose()
        End Try
        cnnSave.Close()
        cmdSave.Dispose()

        Return dtSalesProjection
    End Function

    ''' <summary>
    ''' Deletes weekly rows for the given item codes over the year and week range of the two dates,
    ''' then rebuilds weekly totals for the period range, all in one transaction. An empty code list
    ''' returns before any database work. The week rows come from the customer group calendar.
    ''' </summary>
    Public Sub UpdateVendorManagementGroupStoreWeeklySalesFromDailySales(CustomerGroupId As Integer, DateSoldFrom As Date, DateSoldTo As Date, BuyerItemCodes As List(Of String))
        Dim dtManager As New DataManagerCustomers(Me.ConnectionString)
        Dim cmdSave As New SqlCommand, cnnSave As New SqlConnection(Me.ConnectionString), tnxSave As SqlTransaction
        Dim drWeekStart, drWeekEnd As DataRow, itemCodeList As String

        If BuyerItemCodes.Count = 0 Then
            Return
        End If

        drWeekStart = dtManager.GetCustomerGroupsCalendarWeekByDate(DateSoldFrom, CustomerGroupId)
        drWeekEnd = dtManager.GetCustomerGroupsCalendarWeekByDate(DateSoldTo, CustomerGroupId)

        For Each itemCode As String In BuyerItemCodes
            ' Quotes are doubled and each code wrapped: codes A1 and B'2 give 'A1','B''2' once the
            ' trailing comma is removed below. itemCodeList starts as Nothing, which VB
            ' concatenation treats as empty.
            itemCodeList &= "'" & itemCode.ToString.Replace("'", "''") & "',"
        Next
        itemCodeList = itemCodeList.Remove(itemCodeList.Length - 1, 1)

        cnnSave.Open()
        tnxSave = cnnSave.BeginTransaction()
        cmdSave.Connection = cnnSave
        cmdSave.Transaction = tnxSave
        cmdSave.CommandTimeout = 4000

        ' The delete matches only drWeekStart's Year with the YearWeek bounds of both calendar
        ' rows.
        cmdSave.CommandText = "DELETE FROM tblVendorManagementStoreWeeklySales " &
                               "WHERE YearSold = " & drWeekStart("Year").ToString & " AND " &
                               "(WeekSold >= " & drWeekStart("YearWeek").ToString & " AND WeekSold <= " & drWeekEnd("YearWeek").ToString & ") AND " &
                               "CustomerGroupId = " & CustomerGroupId.ToString & " AND RTRIM(BuyerItemCode) IN (" & itemCodeList & ")"

        Try
            cmdSave.ExecuteNonQuery()


            Me.SaveVendorManagementGroupStoreWeeklySalesFromDailySales(CustomerGroupId, DateSoldFrom, DateSoldTo, cmdSave)

            tnxSave.Commit()
        Catch ex As Exception
            tnxSave.Rollback()
            Throw ex
        Finally
            cnnSave.Close()
            cnnSave.Dispose()
            cmdSave.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds weekly totals on the caller's command, connection and transaction, and returns
    ''' silently when the command has no open connection. First it removes every weekly row whose
    ''' PeriodId lies between the periods of the two dates. Next it re-inserts weekly sums of the
    ''' group's daily rows. Last it sets each price to the quantity-weighted average daily price.
    ''' The caller's command text is overwritten.
    ''' </summary>
    Public Sub SaveVendorManagementGroupStoreWeeklySalesFromDailySales(CustomerGroupId As Integer, DateSoldFrom As Date, DateSoldTo As Date, ContextCommand As SqlCommand)
        If ContextCommand Is Nothing OrElse ContextCommand.Connection Is Nothing OrElse Not ContextCommand.Connection.State = ConnectionState.Open Then
            Return
        End If

        Dim dtManager As New DataManagerCustomers(Me.ConnectionString)
        Dim drWeekStart, drWeekEnd As DataRow, dtWeeks As DataTable
        Dim sql As String, sWhere As String
        Dim dmr As Object, sCompute As String
        Dim FieldsToExcludeFromInsert As String() = New String() {"VendorManagementStoreWeeklySaleId", "DateCreated", "DateModified", "PeriodId"}

        drWeekStart = dtManager.GetCustomerGroupsCalendarWeekByDate(DateSoldFrom, CustomerGroupId)
        drWeekEnd = dtManager.GetCustomerGroupsCalendarWeekByDate(DateSoldTo, CustomerGroupId)

        ' Columns are qualified with the calendar table here because both joined tables are in
        ' scope; the second filter below is unqualified for the weekly table.
        sWhere = " (tblCustomerGroupsCalendar.PeriodId BETWEEN " & drWeekStart("PeriodId").ToString & " AND " & drWeekEnd("PeriodId").ToString & ") "

        ' The INSERT has no column list, so the select order below must match the weekly table's
        ' column order exactly.
        sql = "INSERT INTO tblVendorManagementStoreWeeklySales "
        sql &= " SELECT tblVendorManagementGroupStoreDailySales.CustomerGroupId, tblVendorManagementGroupStoreDailySales.StoreId, "
        sql &= " tblVendorManagementGroupStoreDailySales.ProductId, tblVendorManagementGroupStoreDailySales.CategoryId, "
        ' This subquery must return at most one code per BuyerItemCode, or SQL Server raises an
        ' error and the statement fails.
        sql &= " (SELECT Code FROM tblCustomerGroupProductCategoryItems WHERE BuyerItemCode = tblVendorManagementGroupStoreDailySales.BuyerItemCode) AS CategoryCode, "
        sql &= " tblVendorManagementGroupStoreDailySales.StoreNumber, tblVendorManagementGroupStoreDailySales.BuyerItemCode, "
        sql &= " tblCustomerGroupsCalendar.Year AS YearSold, tblCustomerGroupsCalendar.YearWeek AS WeekSold, "
        ' MAX(Price) is only a first value, replaced by the weighted average below; RetailPrice is
        ' left NULL.
        sql &= " SUM(tblVendorManagementGroupStoreDailySales.QuantitySold) AS QuantitySold, MAX(tblVendorManagementGroupStoreDailySales.Price), NULL AS RetailPrice, "
        sql &= " GETDATE() AS DateCreated, NULL AS DateModified, tblCustomerGroupsCalendar.Period, tblCustomerGroupsCalendar.PeriodWeek "
        sql &= "FROM tblVendorManagementGroupStoreDailySales INNER JOIN "
        ' A daily row joins to every calendar row whose inclusive DateFrom to DateTo range holds
        ' its DateSold, so overlapping calendar rows would count it more than once.
        sql &= " tblCustomerGroupsCalendar ON tblCustomerGroupsCalendar.DateFrom <= tblVendorManagementGroupStoreDailySales.DateSold AND "
        sql &= " tblCustomerGroupsCalendar.DateTo >= tblVendorManagementGroupStoreDailySales.DateSold "
        sql &= " WHERE " & sWhere & " AND tblVendorManagementGroupStoreDailySales.CustomerGroupId = " & CustomerGroupId.ToString & " AND tblCustomerGroupsCalendar.CustomerGroupId = " & CustomerGroupId.ToString
        sql &= " GROUP BY tblVendorManagementGroupStoreDailySales.CustomerGroupId, tblVendorManagementGroupStoreDailySales.StoreId, "
        sql &= " tblVendorManagementGroupStoreDailySales.ProductId, tblVendorManagementGroupStoreDailySales.CategoryId, "
        sql &= " tblVendorManagementGroupStoreDailySales.StoreNumber, tblVendorManagementGroupStoreDailySales.BuyerItemCode, "
        sql &= " tblCustomerGroupsCalendar.Year, tblCustomerGroupsCalendar.YearWeek, "
        sql &= " tblCustomerGroupsCalendar.Period, tblCustomerGroupsCalendar.PeriodWeek "

        sWhere = " (PeriodId BETWEEN " & drWeekStart("PeriodId").ToString & " AND " & drWeekEnd("PeriodId").ToString & ") "
        '052118 -Switched to using Periods.

        Try
            ContextCommand.CommandText = "DELETE FROM tblVendorManagementStoreWeeklySales WHERE " & sWhere
            ContextCommand.ExecuteNonQuery()

            ContextCommand.CommandText = sql
            ContextCommand.ExecuteNonQuery()

            ' The price becomes the sum of quantity times price over matching daily rows divided
            ' by the weekly quantity: daily sales of 2 at 3.00 and 1 at 6.00 give 12 / 3 = 4.00.
            ' Daily rows match on StoreId, trimmed BuyerItemCode and PeriodId, and QuantitySold >
            ' 0 prevents division by zero.
            ContextCommand.CommandText = " UPDATE tblVendorManagementStoreWeeklySales " &
                                          "SET  Price = (convert(decimal(28,10),(select isnull(sum(convert(decimal(28,10),QuantitySold)*convert(decimal(28,10),Price)),0) " &
                                         " from qryVendorManagementGroupStoreDailySales where StoreId = tblVendorManagementStoreWeeklySales.StoreId " &
                                         " And RTRIM(BuyerItemCode) = RTRIM(tblVendorManagementStoreWeeklySales.BuyerItemCode) " &
                                         " And qryVendorManagementGroupStoreDailySales.PeriodId = tblVendorManagementStoreWeeklySales.PeriodId)) " &
                                         " /convert(decimal(28,10),QuantitySold)) " &
                                         " FROM tblVendorManagementStoreWeeklySales " &
                                         " WHERE QuantitySold > 0 AND " & sWhere

            ContextCommand.ExecuteNonQuery()
        Catch ex As Exception
            Throw ex
        End Try


    End Sub

    ''' <summary>
    ''' SqlClient treats a parameter whose value is Nothing as not supplied, so Nothing becomes
    ''' DBNull.Value and is sent as SQL NULL; every other value, DBNull included, passes through
    ''' unchanged.
    ''' </summary>
    Private Shared Function ParameterValue(Value As Object) As Object
        If Value Is Nothing Then
            Return DBNull.Value
        End If
        Return Value
    End Function


End Class
