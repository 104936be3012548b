Imports Microsoft.VisualBasic
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions

Partial Public Class DataManagerVendorManagement : Inherits DataManagerCommon

#Region " Constructors "

    ''' <summary>
    ''' The base constructor keeps the connection string that the write methods below use to open
    ''' their own SqlConnection.
    ''' </summary>
    Public Sub New(ByVal ConnectionString As String)
        MyBase.New(ConnectionString)
    End Sub

#End Region

#Region " Districts "

    ''' <summary>
    ''' Inserts or updates one district in a transaction, then passes DistrictsAndStores to
    ''' SaveSuplentMerchandiser. It reports the outcome as an anonymous object with Done and Message
    ''' instead of throwing. A DistrictId of -1 means a new district, and a ManagerId of -1 stores
    ''' NULL.
    ''' </summary>
    Public Function SaveDistrict(ByVal DistrictId As Integer, ByVal CustomerGroupId As Integer, ByVal Name As String, ByVal Code As String, ByVal ManagerId As Integer, ByVal Comments As String, ByVal DistrictsAndStores As String) As Object
        Dim SqlConnection As New SqlConnection(ConnectionString)
        Dim SqlCommand As New SqlCommand
        Dim SqlTransaction As SqlTransaction = Nothing
        Dim SQL As String

        ' IsNewDistrict must be captured before the next line replaces -1 with a real id, because
        ' the choice between insert and update depends on it.
        Dim IsNewDistrict As Boolean = (DistrictId = -1)
        ' IIf evaluates both of its arguments, so GetNextID runs on every call; for an existing
        ' district its result is discarded.
        DistrictId = IIf(DistrictId = -1, GetNextID("tblDistricts", "DistrictId"), DistrictId)

        Dim ManagerIdString As String
        If ManagerId = -1 Then
            ManagerIdString = "NULL"
        Else
            ManagerIdString = ManagerId.ToString
        End If

        ' Name, Comments and Code go through FormatToSQL before the duplicate check and before
        ' being spliced unquoted into the statement, so the SQL relies on the form FormatToSQL
        ' leaves them in.
        FormatToSQL(Name)
        FormatToSQL(Comments)
        FormatToSQL(Code)

        ' A False result means another district already holds this code, so the method returns
        ' before opening a connection and writes no rows.
        If Not GetDistrictByCode(Code, DistrictId) Then
            Return New With {.Done = False, .Message = "Error: Code is already assigned."}
        End If

        Try
            SqlConnection.Open()

            SqlTransaction = SqlConnection.BeginTransaction

            'Set Objects Properties
            SqlCommand.Connection = SqlConnection
            SqlCommand.Transaction = SqlTransaction
            SqlCommand.CommandType = CommandType.Text


            'Set Insert SQL Query
            If IsNewDistrict Then
                SQL = "INSERT INTO tblDistricts (DistrictId, CustomerGroupId, Name, Code, ManagerId, Comments) VALUES "
                ' Comments becomes the literal NULL only when it is Nothing or empty after
                ' FormatToSQL; ManagerIdString already holds NULL for -1.
                SQL += "(" & DistrictId.ToString & "," & CustomerGroupId.ToString & "," & Name & "," & Code & "," & ManagerIdString & "," & IIf(String.IsNullOrEmpty(Comments), "NULL", Comments) & ")"
            Else
                SQL = "UPDATE tblDistricts SET "
                SQL += " CustomerGroupId = " & CustomerGroupId.ToString
                SQL += ", Name = " & Name
                SQL += ", Code = " & Code
                SQL += ", ManagerId = " & ManagerIdString
                SQL += ", Comments = " & IIf(String.IsNullOrEmpty(Comments), "NULL", Comments)
                SQL += " WHERE DistrictId = " & DistrictId.ToString
            End If
            SqlCommand.CommandText = SQL

            'Insert District
            SqlCommand.ExecuteNonQuery()

            'Commit the transaction
            SqlTransaction.Commit()

            'Guardar merchandiser suplente
            SaveSuplentMerchandiser(DistrictId, DistrictsAndStores)

            'District succesfully added
            Return New With {.Done = True, .Message = "Saved Successfully"}
        Catch ex As Exception
            ' The commit happens before SaveSuplentMerchandiser runs on its own connection. Once
            ' committed, the transaction's Connection is Nothing, so an exception from that call
            ' skips the rollback. The district row stays written while the caller gets Done =
            ' False with the exception message.
            If SqlTransaction IsNot Nothing AndAlso SqlTransaction.Connection IsNot Nothing Then SqlTransaction.Rollback()
            Return New With {.Done = False, .Message = ex.Message}
        Finally
            ' The Finally block runs after the Return value has been built, so the result object
            ' still reaches the caller even though the connection and command are disposed here.
            SqlConnection.Close()
            SqlCommand.Dispose()
            SqlConnection.Dispose()
            If SqlTransaction IsNot Nothing Then SqlTransaction.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Passes the district id and the raw MerchandiserData string as parameters to the
    ''' SaveMerchandiser stored procedure, outside any transaction. It returns True on success. On
    ''' failure it throws a new Exception carrying only the original message, so the original
    ''' exception type and stack trace are not passed on.
    ''' </summary>
    Public Function SaveSuplentMerchandiser(ByVal DistrictId As Integer, ByVal MerchandiserData As String) As Boolean
        Dim SqlConnection As New SqlConnection(ConnectionString)
        Dim SqlCommand As New SqlCommand

        Try
            SqlCommand.Connection = SqlConnection
            SqlCommand.CommandType = CommandType.StoredProcedure
            SqlCommand.CommandText = "SaveMerchandiser"
            SqlCommand.Parameters.AddWithValue("@DistrictId", DistrictId)
            SqlCommand.Parameters.AddWithValue("@MerchandiserItems", MerchandiserData)

            ' The connection is opened only when closed, and the Finally block closes it again on
            ' both success and failure.
            If SqlCommand.Connection.State = ConnectionState.Closed Then SqlCommand.Connection.Open()
            SqlCommand.ExecuteNonQuery()
            Return True

        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            If SqlCommand.Connection.State = ConnectionState.Open Then SqlCommand.Connection.Close()
        End Try
    End Function


    ''' <summary>
    ''' Inserts a new district and one tblDistrictsAndStores row for each row of
    ''' dtDistrictsAndStores in a single transaction, so either every row is written or none is. The
    ''' table must carry CustomerId, MerchandiserId and SuplentMerchandiserId columns, as the one
    ''' built by GetDistrictsAndStoresDataTable does. Any failure rolls back and returns False, and
    ''' the exception is not passed on.
    ''' </summary>
    Public Function InsertDistrict(ByRef DistrictId As Integer, ByVal CustomerGroupId As Integer, ByVal Name As String, ByVal Code As String, ByVal ManagerId As Integer, ByVal Comments As String, ByVal dtDistrictsAndStores As DataTable) As Boolean
        Dim SqlConnection As New SqlConnection(ConnectionString)
        Dim SqlCommand As New SqlCommand
        Dim SqlTransaction As SqlTransaction = Nothing
        Dim SQL As String

        Dim ManagerIdString As String
        If ManagerId = -1 Then
            ManagerIdString = "NULL"
        Else
            ManagerIdString = ManagerId.ToString
        End If

        FormatToSQL(Name)
        FormatToSQL(Comments)
        FormatToSQL(Code)

        Try

            SqlConnection.Open()

            SqlTransaction = SqlConnection.BeginTransaction

            'Set Objects Properties
            SqlCommand.Connection = SqlConnection
            SqlCommand.Transaction = SqlTransaction
            SqlCommand.CommandType = CommandType.Text


            'Set Insert SQL Query
            DistrictId = GetNextID("tblDistricts", "DistrictId")
            ' DistrictId is ByRef and was just set from GetNextID, so the caller sees the new id.
            ' It keeps that value even when a later step fails and False is returned.
            SQL = "INSERT INTO tblDistricts (DistrictId, CustomerGroupId, Name, Code, ManagerId, Comments) VALUES "
            ' Unlike SaveDistrict, Comments is spliced as it stands, with no swap to NULL for an
            ' empty value.
            SQL += "(" & DistrictId.ToString & "," & CustomerGroupId.ToString & "," & Name & "," & Code & "," & ManagerIdString & "," & Comments & ")"

            SqlCommand.CommandText = SQL

            'Insert District
            SqlCommand.ExecuteNonQuery()

            'Inserts each customer for this district
            Dim dr As DataRow
            ' An empty table inserts only the district row.
            For Each dr In dtDistrictsAndStores.Rows
                SQL = "INSERT INTO tblDistrictsAndStores (DistrictId, CustomerId, MerchandiserId, SuplentMerchandiserId) VALUES ("
                SQL &= DistrictId.ToString & ","
                SQL &= dr("CustomerId") & ","
                SQL &= dr("MerchandiserId") & ","

                ' A DBNull substitute id is written as SQL NULL. For example, a row with
                ' CustomerId 12, MerchandiserId 5 and no substitute builds VALUES
                ' (DistrictId,12,5, NULL).
                If dr("SuplentMerchandiserId") IsNot DBNull.Value Then
                    SQL &= dr("SuplentMerchandiserId") & ")"
                Else
                    SQL &= " NULL)"
                End If

                SqlCommand.CommandText = SQL
                SqlCommand.ExecuteNonQuery()
            Next

            'Commit the transaction
            SqlTransaction.Commit()

            'District succesfully added
            Return True
        Catch
            ' SqlTransaction is still Nothing when Open fails, so in that case there is nothing to
            ' roll back.
            If SqlTransaction IsNot Nothing Then SqlTransaction.Rollback()
            'An error ocurred
            Return False
        Finally
            SqlConnection.Close()
            SqlCommand.Dispose()
            SqlConnection.Dispose()
            If SqlTransaction IsNot Nothing Then SqlTransaction.Dispose()
        End Try

    End Function


    ''' <summary>
    ''' Updates the district row and reconciles its store assignments against the stored ones, all
    ''' in one transaction. Incoming rows with no exact stored match are inserted, exact matches are
    ''' left alone, and stored rows absent from the incoming table are deleted. Any failure rolls
    ''' back and returns False.
    ''' </summary>
    Public Function UpdateDistrict(ByVal DistrictId As Integer, ByVal CustomerGroupId As Integer, ByVal Name As String, ByVal Code As String, ByVal ManagerId As Integer, ByVal Comments As String, ByVal dtDistrictsAndStores As DataTable) As Boolean
        Dim SqlConnection As New SqlConnection(ConnectionString)
        Dim SqlCommand As New SqlCommand
        Dim SqlTransaction As SqlTransaction = Nothing
        Dim SQL As String

        Dim ManagerIdString As String
        If ManagerId = -1 Then
            ManagerIdString = "NULL"
        Else
            ManagerIdString = ManagerId.ToString
        End If

        FormatToSQL(Name)
        FormatToSQL(Comments)
        FormatToSQL(Code)

        Try
            ' The stored assignments are read through GetDistrictsAndStores on a separate
            ' connection before the transaction begins. Because that query uses inner joins, a
            ' district with no stores yields an empty table, and every incoming row is then
            ' inserted.
            Dim dtDistrictsAndStoresOriginal As DataTable = GetDistrictsAndStores(DistrictId)
            SqlConnection.Open()

            'Get SqlTransaction object for managing transactions
            SqlTransaction = SqlConnection.BeginTransaction

            'Set Objects Properties
            SqlCommand.Connection = SqlConnection
            SqlCommand.CommandType = CommandType.Text
            SqlCommand.Transaction = SqlTransaction

            'Set Updating SQL Query
            SQL = "UPDATE tblDistricts SET "
            SQL += " CustomerGroupId = " & CustomerGroupId.ToString
            SQL += ", Name = " & Name
            SQL += ", Code = " & Code
            SQL += ", ManagerId = " & ManagerIdString
            ' Comments is spliced as it stands, as in InsertDistrict.
            SQL += ", Comments = " & Comments
            SQL += " WHERE DistrictId = " & DistrictId.ToString

            'Set the SQL to the Command
            SqlCommand.CommandText = SQL

            'Update District
            SqlCommand.ExecuteNonQuery()

            'Inserts each customer for this district
            Dim dr As DataRow
            Dim drs As DataRow()
            ' Worked example: the stored rows are (C1,M1,no substitute) and (C2,M2,S3), and the
            ' incoming rows are (C1,M1,no substitute) and (C2,M2,S4). C1 matches and is removed
            ' from the stored copy, while C2 with S4 matches nothing and is inserted. The leftover
            ' (C2,M2,S3) is then deleted, so changing only the substitute becomes an insert plus a
            ' delete.
            For Each dr In dtDistrictsAndStores.Rows
                If dr("SuplentMerchandiserId") IsNot DBNull.Value Then
                    ' The match compares all four key columns; a DBNull substitute takes the other
                    ' branch, which tests IS NULL instead of splicing a value in.
                    drs = dtDistrictsAndStoresOriginal.Select("CustomerId = " & dr("CustomerId") & " AND MerchandiserId = " & dr("MerchandiserId") & " AND SuplentMerchandiserId = " & dr("SuplentMerchandiserId") & " AND DistrictId = " & DistrictId.ToString)
                Else
                    drs = dtDistrictsAndStoresOriginal.Select("CustomerId = " & dr("CustomerId") & " AND MerchandiserId = " & dr("MerchandiserId") & " AND SuplentMerchandiserId IS NULL AND DistrictId = " & DistrictId.ToString)
                End If


                ' If the incoming table repeats a combination, the first copy uses up the stored
                ' match and the second finds none, so it is inserted again.
                If drs.Length <= 0 Then
                    SQL = "INSERT INTO tblDistrictsAndStores (DistrictId, CustomerId, MerchandiserId, SuplentMerchandiserId) VALUES ("
                    SQL &= DistrictId.ToString & ","
                    SQL &= dr("CustomerId") & ","
                    SQL &= dr("MerchandiserId") & ","

                    If dr("SuplentMerchandiserId") IsNot DBNull.Value Then
                        SQL &= dr("SuplentMerchandiserId") & ")"
                    Else
                        SQL &= " NULL)"
                    End If

                    SqlCommand.CommandText = SQL
                    SqlCommand.ExecuteNonQuery()
                Else
                    ' Delete only marks the row as Deleted, and AcceptChanges then removes it from
                    ' the table. That keeps the next Select from matching it again and keeps the
                    ' delete loop below from reading a Deleted row, which would throw.
                    drs(0).Delete()
                    dtDistrictsAndStoresOriginal.AcceptChanges()
                End If
            Next

            ' Whatever remains in the stored copy had no incoming counterpart, so it is deleted
            ' row by row with the same four-column condition.
            For Each dr In dtDistrictsAndStoresOriginal.Rows
                SQL = "DELETE FROM tblDistrictsAndStores WHERE "
                SQL &= " DistrictId = " & DistrictId.ToString & " AND "
                SQL &= " CustomerId = " & dr("CustomerId") & " AND "
                SQL &= " MerchandiserId = " & dr("MerchandiserId") & " "
                If dr("SuplentMerchandiserId") IsNot DBNull.Value Then
                    SQL &= " AND  SuplentMerchandiserId = " & dr("SuplentMerchandiserId")
                Else
                    SQL &= " AND  SuplentMerchandiserId IS NULL"
                End If
                SqlCommand.CommandText = SQL
                SqlCommand.ExecuteNonQuery()
            Next

            'Commit the transaction
            SqlTransaction.Commit()

            'District succesfully updated
            Return True
        Catch ex As Exception
            'An error ocurred
            If SqlTransaction IsNot Nothing Then SqlTransaction.Rollback()
            ' The exception is discarded, so callers see only False.
            Return False
        Finally
            SqlConnection.Close()
            SqlCommand.Dispose()
            SqlConnection.Dispose()
            If SqlTransaction IsNot Nothing Then SqlTransaction.Dispose()
        End Try


    End Function

    ''' <summary>
    ''' Deletes only the tblDistricts row, without a transaction and without touching
    ''' tblDistrictsAndStores. Any exception, such as the database refusing the delete, is reported
    ''' as False.
    ''' </summary>
    Public Function DeleteDistrict(ByVal DistrictId As Integer) As Boolean
        Dim SqlConnection As New SqlConnection(ConnectionString)
        Dim SqlCommand As New SqlCommand
        Dim SQL As String

        Try

            SqlConnection.Open()

            SqlCommand.Connection = SqlConnection
            SqlCommand.CommandType = CommandType.Text

            SQL = "DELETE FROM tblDistricts WHERE DistrictId = " & DistrictId.ToString
            SqlCommand.CommandText = SQL

            SqlCommand.ExecuteNonQuery()

            'District succesfully deleted
            Return True

        Catch
            'An error ocurred
            Return False
        Finally
            SqlConnection.Close()
            SqlCommand.Dispose()
            SqlConnection.Dispose()
        End Try


    End Function

    ''' <summary>
    ''' The inner join to tblCustomerGroups drops a district whose CustomerGroupId has no group row.
    ''' The left join to tblUsers keeps a district with a NULL ManagerId and gives it a NULL
    ''' Manager.
    ''' </summary>
    Public Function GetDistrict(ByVal DistrictId As Integer) As DataTable
        Dim SQL As String

        SQL = "SELECT  tblDistricts.*, tblUsers.Name AS Manager, "
        SQL += " tblCustomerGroups.Name AS GroupName "
        SQL += " FROM tblCustomerGroups INNER JOIN "
        SQL += " tblDistricts ON tblCustomerGroups.GroupId = tblDistricts.CustomerGroupId LEFT OUTER JOIN "
        SQL += " tblUsers ON dbo.tblDistricts.ManagerId = tblUsers.UserId "
        SQL += " WHERE DistrictId = " & DistrictId.ToString

        Return GetDataTable(SQL)

    End Function

    ''' <summary>
    ''' Returns the districts whose name, code or manager name contains SearchParameter, along with
    ''' the store count of each district. A Nothing parameter becomes '%%' in the concatenation and
    ''' matches every non-null name.
    ''' </summary>
    Public Function GetDistrictsBySingleSearchParameter(ByVal SearchParameter As String, ByVal StortBy As String, ByVal SortMode As String) As DataTable
        Dim SQL As String

        ' Doubling single quotes keeps the value inside its string literal; % and _ are not
        ' escaped, so they still act as LIKE wildcards.
        If SearchParameter IsNot Nothing Then SearchParameter = SearchParameter.Replace("'", "''")

        SQL = "SELECT  tblDistricts.*, tblUsers.Name AS Manager, "
        SQL += " TotalStores = (SELECT COUNT(*) FROM tblDistrictsAndStores WHERE tblDistrictsAndStores.DistrictId = tblDistricts.DistrictId), "
        SQL += " tblCustomerGroups.Name AS GroupName "
        SQL += " FROM tblCustomerGroups INNER JOIN "
        SQL += " tblDistricts ON tblCustomerGroups.GroupId = tblDistricts.CustomerGroupId LEFT OUTER JOIN "
        SQL += " tblUsers ON tblDistricts.ManagerId = tblUsers.UserId "
        SQL += " WHERE tblDistricts.Name LIKE '%" & SearchParameter & "%' OR "
        SQL += " tblDistricts.Name LIKE '%" & SearchParameter & "%' OR "
        SQL += " tblDistricts.Code LIKE '%" & SearchParameter & "%' OR "
        SQL += " tblUsers.Name LIKE '%" & SearchParameter & "%' "

        ' In Visual Basic a String compared with Nothing treats Nothing as empty, so both Nothing
        ' and "" skip the ORDER BY.
        If StortBy <> Nothing Then
            SQL += ToOrderBy(StortBy, SortMode)
        End If

        Return GetDataTable(SQL)

    End Function

    ''' <summary>
    ''' CustomerGroupIds is either "-1" for all groups or a comma-separated id list, which ToIdList
    ''' checks and normalizes before it enters the IN clause.
    ''' </summary>
    Public Function GetDistrictsByCustomerGroup(ByVal CustomerGroupIds As String, ByVal StortBy As String, ByVal SortMode As String) As DataTable
        Dim SQL As String

        SQL = "SELECT  tblDistricts.*, tblUsers.Name AS Manager, "
        SQL += " TotalStores = (SELECT COUNT(*) FROM tblDistrictsAndStores "
        SQL += " WHERE tblDistrictsAndStores.DistrictId = tblDistricts.DistrictId), "
        SQL += " tblCustomerGroups.Name AS GroupName "
        SQL += " FROM tblCustomerGroups INNER JOIN "
        SQL += " tblDistricts ON tblCustomerGroups.GroupId = tblDistricts.CustomerGroupId LEFT OUTER JOIN "
        SQL += " tblUsers ON tblDistricts.ManagerId = tblUsers.UserId "

        If CustomerGroupIds <> "-1" Then
            SQL += " WHERE tblCustomerGroups.GroupId IN(" & ToIdList(CustomerGroupIds) & ") "
        End If

        If StortBy <> Nothing Then
            SQL += ToOrderBy(StortBy, SortMode)
        End If

        Return GetDataTable(SQL)
    End Function

    ''' <summary>
    ''' Uses the same column set as the search methods, without any filter.
    ''' </summary>
    Public Function GetDistricts(ByVal StortBy As String, ByVal SortMode As String) As DataTable
        Dim SQL As String

        SQL = "SELECT  tblDistricts.*, tblUsers.Name AS Manager, "
        SQL += " TotalStores = (SELECT COUNT(*) FROM tblDistrictsAndStores WHERE tblDistrictsAndStores.DistrictId = tblDistricts.DistrictId), "
        SQL += " tblCustomerGroups.Name AS GroupName "
        SQL += " FROM tblCustomerGroups INNER JOIN "
        SQL += " tblDistricts ON tblCustomerGroups.GroupId = tblDistricts.CustomerGroupId LEFT OUTER JOIN "
        SQL += " tblUsers ON tblDistricts.ManagerId = tblUsers.UserId "

        If StortBy <> Nothing Then
            SQL += ToOrderBy(StortBy, SortMode)
        End If

        Return GetDataTable(SQL)

    End Function

    ''' <summary>
    ''' A ManagerId of -1 leaves the manager unfiltered, while the CustomerGroupId condition is
    ''' always applied.
    ''' </summary>
    Public Function GetCustomerGroupDistrictsByManagerId(ByVal CustomerGroupId As Integer, ByVal ManagerId As Integer, ByVal StortBy As String, ByVal SortMode As String) As DataTable
        Dim SQL As String

        SQL = "SELECT  tblDistricts.*, tblUsers.Name AS Manager, "
        SQL += " TotalStores = (SELECT COUNT(*) FROM tblDistrictsAndStores WHERE tblDistrictsAndStores.DistrictId = tblDistricts.DistrictId), "
        SQL += " tblCustomerGroups.Name AS GroupName "
        SQL += " FROM tblCustomerGroups INNER JOIN "
        SQL += " tblDistricts ON tblCustomerGroups.GroupId = tblDistricts.CustomerGroupId LEFT OUTER JOIN "
        SQL += " tblUsers ON tblDistricts.ManagerId = tblUsers.UserId "
        SQL += " WHERE CustomerGroupId = " & CustomerGroupId.ToString
        If Not ManagerId = -1 Then
            SQL += " AND ManagerId = " & ManagerId.ToString
        End If

        If StortBy <> Nothing Then
            SQL += ToOrderBy(StortBy, SortMode)
        End If

        Return GetDataTable(SQL)

    End Function

    ''' <summary>
    ''' The right outer join keeps every customer from qryCustomersAndGroups, and the IS NULL test
    ''' keeps only those with no tblDistrictsAndStores row, so DistrictId is NULL in every result
    ''' row.
    ''' </summary>
    Public Function GetCustomersNotInDistricts() As DataTable
        Dim SQL As String = " SELECT qryCustomersAndGroups.CustomerId, qryCustomersAndGroups.Name, qryCustomersAndGroups.Alias, qryCustomersAndGroups.GroupId, tblDistrictsAndStores.DistrictId "
        SQL += " FROM tblDistrictsAndStores RIGHT OUTER JOIN "
        SQL += " qryCustomersAndGroups ON tblDistrictsAndStores.CustomerId = qryCustomersAndGroups.CustomerId "
        SQL += " WHERE tblDistrictsAndStores.DistrictId IS NULL "

        Return GetDataTable(SQL)
    End Function

    ''' <summary>
    ''' Builds an empty table with the columns that InsertDistrict and UpdateDistrict read, plus
    ''' display-name columns. A DBNull in the SuplentMerchandiserId column stands for no substitute.
    ''' </summary>
    Public Function GetDistrictsAndStoresDataTable() As DataTable

        Dim dt As New DataTable

        dt.Columns.Add("DistrictId", Type.GetType("System.Int32"))
        dt.Columns.Add("CustomerId", Type.GetType("System.Int32"))
        dt.Columns.Add("MerchandiserId", Type.GetType("System.Int32"))
        dt.Columns.Add("SuplentMerchandiserId", Type.GetType("System.Int32"))
        dt.Columns.Add("Customer", Type.GetType("System.String"))
        dt.Columns.Add("Merchandiser", Type.GetType("System.String"))
        dt.Columns.Add("SuplentMerchandiser", Type.GetType("System.String"))
        Return dt
    End Function

    ''' <summary>
    ''' Inner joins from qryCustomers through tblDistrictsAndStores to tblDistricts return one row
    ''' per store assignment of the district, and none for a district without stores.
    ''' </summary>
    Public Function GetDistrictsAndStores(ByVal DistrictId As Integer) As DataTable
        Dim SQL As String = "SELECT tblDistricts.DistrictId, tblDistricts.CustomerGroupId, tblDistricts.Name, tblDistricts.ManagerId, tblDistricts.Comments, tblDistricts.Code, "
        SQL += "tblDistrictsAndStores.MerchandiserId, tblDistrictsAndStores.CustomerId, tblDistrictsAndStores.SuplentMerchandiserId, "
        SQL += " tblMerchandisers.FullName AS Merchandiser, qryCustomers.AccountNumber, qryCustomers.Alias, qryCustomers.Name AS Customer, "
        SQL += " qryCustomers.Address, qryCustomers.City, qryCustomers.State, qryCustomers.StateCode, qryCustomers.Country, "
        SQL += " tblMerchandisers_1.FullName AS SuplentMerchandiser"
        SQL += " FROM qryCustomers INNER JOIN"
        SQL += " tblDistrictsAndStores ON qryCustomers.CustomerId = tblDistrictsAndStores.CustomerId INNER JOIN"
        SQL += " tblDistricts ON tblDistrictsAndStores.DistrictId = tblDistricts.DistrictId LEFT OUTER JOIN"
        ' The full outer join to tblMerchandisers can add merchandiser-only rows. Those rows have
        ' NULL district columns, so the WHERE drops them, leaving the result the same as a left
        ' join would give.
        SQL += " tblMerchandisers AS tblMerchandisers_1 ON tblDistrictsAndStores.SuplentMerchandiserId = tblMerchandisers_1.MerchandiserId FULL OUTER JOIN"
        SQL += " tblMerchandisers ON tblDistrictsAndStores.MerchandiserId = tblMerchandisers.MerchandiserId"
        SQL += " WHERE tblDistricts.DistrictId = " & DistrictId.ToString

        Return GetDataTable(SQL)
    End Function

    ''' <summary>
    ''' Sums Amount and RetailAmount per district, period and store for one customer group.
    ''' ProductTypeId, BuyerItemCode and DistrictId use -1 to mean no filter. When lastPeriodIds is
    ''' not empty, it widens the period list.
    ''' </summary>
    Public Function GetWeeklyVendorSalesByDistrict(ByVal ProductTypeId As String, ByVal BuyerItemCode As String, ByVal GroupId As Integer, ByVal DistrictId As Integer, ByVal PeriodIds As String, ByVal lastPeriodIds As String) As DataTable
        Dim SQL As String

        SQL = "SELECT Sum(Amount) As Amount, District, PeriodId, DistrictId, StoreId, Store, Sum(RetailAmount) as RetailAmount FROM qryVendorManagementStoreWeeklySales INNER JOIN tblCustomers ON qryVendorManagementStoreWeeklySales.StoreId = tblCustomers.CustomerId WHERE "
        SQL += " GroupId = " & GroupId.ToString.Trim & " "
        If ProductTypeId <> "-1" Then
            SQL += " AND ProductTypeId IN (" & ToIdList(ProductTypeId) & ")"
        End If
        If BuyerItemCode <> "-1" Then
            ' The comma list becomes a quoted IN list: " A1,B'2 " is trimmed, its quote doubled
            ' and its commas replaced, giving ('A1','B''2'). Items are not trimmed one by one, so
            ' "A1, B2" gives ('A1',' B2').
            SQL += " AND  BuyerItemCode IN ('" & BuyerItemCode.Trim.Replace("'", "''").Replace(",", "','") & "')"
        End If
        ' DistrictId is an Integer compared with the string "-1", which Visual Basic converts, so
        ' -1 still means every district.
        If DistrictId <> "-1" Then
            SQL += " AND DistrictId = " & DistrictId.ToString.Trim
        End If
        ' Both lists go through ToIdList and are joined into one IN clause, so current and earlier
        ' periods come back in one result, told apart only by PeriodId.
        If lastPeriodIds <> "" Then
            SQL += " AND PeriodId IN(" & ToIdList(PeriodIds) & "," & ToIdList(lastPeriodIds) & ") AND StatusId = 1"
        Else
            SQL += " AND PeriodId IN(" & ToIdList(PeriodIds) & ") AND StatusId = 1"
        End If

        SQL += " GROUP BY District, PeriodId, DistrictId, StoreId, Store"
        SQL += " ORDER BY District, PeriodId, DistrictId, StoreId, Store"

        Return GetDataTable(SQL)
    End Function

    ''' <summary>
    ''' Consensus counterpart of the sales query, grouped by store name, period, district and store.
    ''' Here ProductTypeId filters the ProductId column, and there is no earlier-period list.
    ''' </summary>
    Public Function GetWeeklyVendorSalesConsensusByDistrict(ByVal ProductTypeId As String, ByVal BuyerItemCode As String, ByVal GroupId As Integer, ByVal DistrictId As Integer, ByVal PeriodIds As String) As DataTable
        Dim SQL As String

        SQL = "SELECT Sum(Amount) As Amount, qryCustomerGroupStoreWeeklySalesConsensus.Name, PeriodId ,DistrictId, StoreId FROM qryCustomerGroupStoreWeeklySalesConsensus INNER JOIN tblCustomers ON qryCustomerGroupStoreWeeklySalesConsensus.StoreId = tblCustomers.CustomerId  WHERE "
        SQL += " qryCustomerGroupStoreWeeklySalesConsensus.CustomerGroupId = " & GroupId.ToString.Trim
        If ProductTypeId <> "-1" Then
            SQL += " AND ProductId IN (" & ToIdList(ProductTypeId) & ")"
        End If
        If BuyerItemCode <> "-1" Then
            SQL += " AND  BuyerItemCode IN ('" & BuyerItemCode.Trim.Replace("'", "''").Replace(",", "','") & "')"
        End If
        If DistrictId <> "-1" Then
            SQL += " AND DistrictId = " & DistrictId.ToString.Trim
        End If
        SQL += " AND PeriodId IN(" & ToIdList(PeriodIds) & ") AND StatusId = 1"

        SQL += " GROUP BY qryCustomerGroupStoreWeeklySalesConsensus.Name, PeriodId, DistrictId, StoreId"
        SQL += " ORDER BY qryCustomerGroupStoreWeeklySalesConsensus.Name, PeriodId, DistrictId, StoreId"

        Return GetDataTable(SQL)
    End Function

    ''' <summary>
    ''' Counts units per district and period, computed as Bunches times Boxes from store order
    ''' lines. The CTE groups by EstimatedDelivery date and derives the group's calendar period for
    ''' each date through dbo.GetCustomerGroupsCalendarPeriodId. The outer query then filters on
    ''' that computed PeriodId and sums all dates of a period together.
    ''' </summary>
    Public Function GetWeeklyVendorUnitByDistrict(ByVal ProductTypeId As String, ByVal BuyerItemCode As String, ByVal GroupId As Integer, ByVal DistrictId As Integer, ByVal PeriodIds As String) As DataTable
        Dim SQL As String
        SQL = "WITH T AS ( "
        SQL += "SELECT tblDistricts.Name, tblDistricts.DistrictId, tblStoreOrders.EstimatedDelivery,dbo.GetCustomerGroupsCalendarPeriodId(" & GroupId.ToString.Trim & ", tblStoreOrders.EstimatedDelivery) AS Periodid, SUM(tblOrderLines.Bunches * tblOrderLinesAndCustomers.Boxes) AS Units "
        ' The join is nested: tblOrders, tblOrderLines, tblStoreOrders and
        ' tblOrderLinesAndCustomers are joined first. The final ON then links that block to the
        ' district through tblDistrictsAndStores.CustomerId = tblStoreOrders.StoreId.
        SQL += "FROM tblDistrictsAndStores INNER JOIN tblDistricts ON tblDistrictsAndStores.DistrictId = tblDistricts.DistrictId INNER JOIN tblOrders INNER JOIN tblOrderLines ON tblOrders.OrderId = tblOrderLines.OrderId "
        ' Matching both LineId and StoreId against tblOrderLinesAndCustomers keeps only the boxes
        ' for the store of each store order.
        SQL += "INNER JOIN tblStoreOrders ON tblOrders.OrderId = tblStoreOrders.OrderId INNER JOIN tblOrderLinesAndCustomers ON tblOrderLines.LineId = tblOrderLinesAndCustomers.LineId AND "
        SQL += "tblStoreOrders.StoreId = tblOrderLinesAndCustomers.CustomerId ON tblDistrictsAndStores.CustomerId = tblStoreOrders.StoreId "
        SQL += "WHERE(tblDistricts.CustomerGroupId = " & GroupId.ToString.Trim & ") "
        If ProductTypeId <> "-1" Then
            SQL += " AND tblOrderLines.ProductId IN (" & ToIdList(ProductTypeId) & ") "
        End If
        If BuyerItemCode <> "-1" Then
            ' In this query, BuyerItemCode values are matched against tblOrderLines.Slot.
            SQL += " AND  tblOrderLines.Slot IN ('" & BuyerItemCode.Trim.Replace("'", "''").Replace(",", "','") & "') "
        End If
        If DistrictId <> "-1" Then
            SQL += " AND tblDistricts.DistrictId = " & DistrictId.ToString.Trim
        End If
        SQL += " GROUP BY tblDistricts.Name, tblDistricts.DistrictId, tblStoreOrders.EstimatedDelivery ) "

        SQL += "SELECT Name, Districtid, SUM(Units) AS Units,PeriodId "
        SQL += "FROM T "
        SQL += "WHERE  PeriodId IN(" & ToIdList(PeriodIds) & ") "
        SQL += "GROUP BY Name, Districtid, Periodid"

        Return GetDataTable(SQL, 100)
    End Function

    ''' <summary>
    ''' Totals credit and debit adjustment Quantity and Amount per district and period. As in the
    ''' unit query, the CTE groups by ClaimDate and maps each date to a period, so the outer query
    ''' can filter and re-sum by period.
    ''' </summary>
    Public Function GetWeeklyVendorQuantityByDistrict(ByVal ProductTypeId As String, ByVal BuyerItemCode As String, ByVal GroupId As Integer, ByVal DistrictId As Integer, ByVal PeriodIds As String) As DataTable
        Dim SQL As String

        SQL = "WITH T AS ( "
        SQL += "SELECT SUM(tblCreditAndDebitAdjustments.Quantity) AS Quantity, tblDistricts.Name AS District, tblCreditAndDebitAdjustments.ClaimDate, dbo.GetCustomerGroupsCalendarPeriodId(" & GroupId.ToString.Trim & ", tblCreditAndDebitAdjustments.ClaimDate) AS PeriodId, tblDistricts.DistrictId, SUM(tblCreditAndDebitAdjustments.Amount) AS Amount "
        SQL += "FROM tblCreditAndDebitAdjustments INNER JOIN tblDistrictsAndStores ON tblCreditAndDebitAdjustments.CustomerId = tblDistrictsAndStores.CustomerId INNER JOIN "
        SQL += "tblDistricts ON tblDistrictsAndStores.DistrictId = tblDistricts.DistrictId INNER JOIN tblCustomerGroupProductCategoryItems ON "
        ' Item codes are compared after RTRIM on both sides, so trailing spaces do not prevent a
        ' match; the product filter comes through the category table.
        SQL += "RTRIM(tblCustomerGroupProductCategoryItems.BuyerItemCode) = RTRIM(tblCreditAndDebitAdjustments.ItemCode) INNER JOIN tblCustomerGroupProductCategories ON "
        SQL += "tblCustomerGroupProductCategoryItems.CustomerGroupProductCategoryId = tblCustomerGroupProductCategories.CustomerGroupProductCategoryId "
        SQL += "WHERE  (tblDistricts.CustomerGroupId = " & GroupId.ToString.Trim & ") "
        If ProductTypeId <> "-1" Then
            SQL += " AND tblCustomerGroupProductCategories.ProductId IN (" & ToIdList(ProductTypeId) & ")"
        End If
        If BuyerItemCode <> "-1" Then
            SQL += " AND  tblCustomerGroupProductCategoryItems.BuyerItemCode IN ('" & BuyerItemCode.Trim.Replace("'", "''").Replace(",", "','") & "') "
        End If
        If DistrictId <> "-1" Then
            SQL += " AND tblDistricts.DistrictId = " & DistrictId.ToString.Trim
        End If
        SQL += " GROUP BY tblDistricts.Name, tblDistricts.DistrictId, tblCreditAndDebitAdjustments.ClaimDate ) "

        SQL += "SELECT District, Districtid, SUM(Quantity) AS Quantity, SUM(Amount) AS Amount, PeriodId "
        SQL += "FROM T "
        SQL += "WHERE  PeriodId IN(" & ToIdList(PeriodIds) & ") "
        SQL += "GROUP BY District, Districtid, Periodid "
        Return GetDataTable(SQL, 100)
    End Function

    ''' <summary>
    ''' Parses each comma-separated piece as a Long in the invariant culture and writes it back, so
    ''' " 3, 07 ,12" becomes "3,7,12". A non-numeric or empty piece throws FormatException, so an
    ''' empty Ids string fails too. A value beyond the Long range throws OverflowException.
    ''' </summary>
    Private Function ToIdList(ByVal Ids As String) As String
        Dim Parts As String() = Ids.Split(","c)
        For i As Integer = 0 To Parts.Length - 1
            Parts(i) = Long.Parse(Parts(i).Trim, System.Globalization.CultureInfo.InvariantCulture).ToString(System.Globalization.CultureInfo.InvariantCulture)
        Next
        Return String.Join(",", Parts)
    End Function

    ''' <summary>
    ''' Accepts a column made of dot-separated parts, each a plain identifier or a bracketed name,
    ''' and a mode that is empty, ASC or DESC in any letter case. For example, ("tblDistricts.Name",
    ''' "desc") gives " ORDER BY tblDistricts.Name desc". A column of "Name DESC" throws
    ''' ArgumentException because of the space.
    ''' </summary>
    Private Function ToOrderBy(ByVal SortBy As String, ByVal SortMode As String) As String
        ' Every caller here checks that SortBy is not Nothing or empty first, since Trim on
        ' Nothing would throw.
        Dim Column As String = SortBy.Trim
        For Each Part As String In Column.Split("."c)
            If Not Regex.IsMatch(Part, "^(\[[^\]]+\]|[A-Za-z_][A-Za-z0-9_]*)$") Then
                Throw New ArgumentException("Invalid sort column.", "SortBy")
            End If
        Next
        ' A Nothing mode is treated as empty, which leaves the database's default ascending order.
        Dim Mode As String = If(SortMode, String.Empty).Trim
        If Mode <> String.Empty AndAlso Not Mode.Equals("ASC", StringComparison.OrdinalIgnoreCase) AndAlso Not Mode.Equals("DESC", StringComparison.OrdinalIgnoreCase) Then
            Throw New ArgumentException("Invalid sort mode.", "SortMode")
        End If
        Return " ORDER BY " & Column & " " & Mode
    End Function

#End Region


End Class
