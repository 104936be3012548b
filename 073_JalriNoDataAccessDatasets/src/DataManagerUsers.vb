Imports System.Data.SqlClient
Imports System.Configuration.ConfigurationManager
Imports System.Runtime.CompilerServices
Imports JalriNo.DataAccess.DB
Public Class DataManagerUsers
    Inherits DataManagerCommon

    ''' <summary>
    ''' Numeric values match the PermissionId column. GetPermission and GetPermissionUser convert
    ''' the stored integer straight to this enum, so a stored 0 reads as pReadOnly. pAccessDenied
    ''' (-1) is what they return when no row exists.
    ''' </summary>
    Public Enum Permissions
        pAccessDenied = -1
        pReadOnly = 0
        pFullAccess = 1
    End Enum

    ''' <summary>
    ''' One entry of a group's permission list as passed to InsertUserGroup and UpdateUserGroup.
    ''' MenuId goes into the MenuId text column and PermissionId into the PermissionId column. Each
    ''' entry is paired by index with the caller's SpecialPermissionsArray.
    ''' </summary>
    Public Structure PermissionsInfo
        Dim PermissionId As Integer
        Dim MenuId As String
    End Structure

    ''' <summary>
    ''' Hands the connection string to DataManagerCommon, whose ConnectionString, GetDataTable and
    ''' GetScalar members the methods below use; the second base argument is always an empty string.
    ''' </summary>
    Public Sub New(ByVal ConnectionString As String)
        MyBase.New(ConnectionString, "")
    End Sub

    ''' <summary>
    ''' Builds the ORDER BY fragment from caller-supplied text. The column is trimmed, unwrapped if
    ''' it is already in brackets, then requoted with QuoteIdentifier so it is treated as one
    ''' identifier. The direction is DESC only for a case-insensitive "DESC" and ASC for anything
    ''' else. Example: SortBy "[Name] " with SortMode "desc" gives "[Name] DESC", and with SortMode
    ''' Nothing gives "[Name] ASC".
    ''' </summary>
    Private Shared Function BuildSortClause(ByVal SortBy As String, ByVal SortMode As String) As String
        Using builder As New SqlCommandBuilder()
            Dim column As String = If(SortBy, String.Empty).Trim()
            ' Unquoting first keeps a bracketed name from being bracketed twice: QuoteIdentifier
            ' would turn "[Name]" into "[[Name]]]", which names a different column.
            If column.StartsWith("[") AndAlso column.EndsWith("]") Then
                column = builder.UnquoteIdentifier(column)
            End If
            Dim direction As String = If(String.Equals(If(SortMode, String.Empty).Trim(), "DESC", StringComparison.OrdinalIgnoreCase), "DESC", "ASC")
            Return builder.QuoteIdentifier(column) & " " & direction
        End Using
    End Function

    ''' <summary>
    ''' Computes the next key as MAX(IdName) + 1 over the whole table, with table and column names
    ''' placed into the SQL as given. An empty table makes MAX return NULL, which is mapped to 0, so
    ''' the first row gets id 0. Example: existing ids up to 41 give 42.
    ''' </summary>
    Private Function GetNextId(ByVal tableName As String, ByVal IdName As String) As Integer
        Dim dt As New DataTable
        Dim strQuery As String
        Dim nextId As Integer
        strQuery = "SELECT MAX(" & IdName & ") + 1 AS MaxId" & " FROM " & tableName
        dt = GetDataTable(strQuery)
        If dt.Rows(0).Item("MaxId") Is DBNull.Value Then
            nextId = 0
        Else
            nextId = CInt(dt.Rows(0).Item("MaxId"))
        End If
        dt.Dispose()
        Return nextId
    End Function

    ''' <summary>
    ''' Same MAX + 1 rule, restricted to rows where FilterColumn equals FilterCondition.
    ''' FilterCondition goes into the SQL text unquoted, so a text value must arrive already quoted.
    ''' Example: "CompanyId" and "3" give WHERE CompanyId = 3.
    ''' </summary>
    Private Function GetNextId(ByVal TableName As String, ByVal IdName As String, ByVal FilterColumn As String, ByVal FilterCondition As String) As Integer
        Dim dt As New DataTable
        Dim query As String
        Dim nextId As Integer
        query = "SELECT MAX(" & IdName & ") + 1 AS MaxId" & " FROM " & TableName & " WHERE " & FilterColumn & " = " & FilterCondition
        dt = GetDataTable(query)
        If dt.Rows(0).Item("maxId") Is DBNull.Value Then
            nextId = 0
        Else
            nextId = CInt(dt.Rows(0).Item("maxId"))
        End If
        dt.Dispose()
        Return nextId
    End Function

    ''' <summary>
    ''' Matches user name and password either within CompanyId or for any user whose group is -1;
    ''' both values are sent as parameters, with Nothing sent as an empty string. On a match the
    ''' ByRef outputs are filled from the first row, the user's StartLoggedIn and UTCOffset are
    ''' updated, and True is returned. With no match the outputs keep the caller's values and False
    ''' is returned.
    ''' </summary>
    Public Function LogIn(ByVal CompanyId As Integer, ByVal UserName As String, ByVal Password As String, ByRef UserId As Integer, ByRef GroupId As Integer, ByRef Name As String, ByRef EmployeeId As Integer, ByRef SpecialPermissions As Boolean, ByRef UserGroupRole As String,
                          ByVal UTCOffset As String, ByRef UserEmail As String) As Boolean
        Dim dt As DataTable
        Dim r As DataRow
        Dim strQuery As String
        Dim UserLoggedIn As Boolean = False
        ' Group -1 users match on user name and password alone, whatever their CompanyId. TOP 1
        ' has no ORDER BY, so when several rows match, the server chooses which one is returned.
        strQuery = "SELECT TOP 1 UserGroupId, UserId, Name, EmployeeId, SpecialPermissions, UserGroupRole, Email FROM qryUsers WHERE"
        strQuery &= " (CompanyId = " & CompanyId.ToString
        strQuery &= " AND UserName = @UserName"
        strQuery &= " AND Password = @Password)"
        strQuery &= " OR (UserGroupId = -1"
        strQuery &= " AND UserName = @UserName"
        strQuery &= " AND Password = @Password)"
        dt = New DataTable
        ' The lookup uses its own connection, which the Using blocks release before the update
        ' below opens a second one; Fill opens and closes this connection itself.
        Using cnLogIn As New SqlConnection(ConnectionString)
            Using daLogIn As New SqlDataAdapter(strQuery, cnLogIn)
                daLogIn.SelectCommand.Parameters.AddWithValue("@UserName", If(UserName, String.Empty))
                daLogIn.SelectCommand.Parameters.AddWithValue("@Password", If(Password, String.Empty))
                daLogIn.Fill(dt)
            End Using
        End Using

        Dim cn As New SqlConnection(ConnectionString)
        Dim cm As New SqlCommand

        Try
        If dt.Rows.Count > 0 Then
            GroupId = CInt(dt.Rows(0).Item("UserGroupId"))
            UserId = CInt(dt.Rows(0).Item("UserId"))
            Name = CStr(dt.Rows(0).Item("Name")).Trim
            EmployeeId = CInt(dt.Rows(0).Item("EmployeeId"))
            UserGroupRole = dt.Rows(0).Item("UserGroupRole").ToString()
            UserEmail = dt.Rows(0).Item("Email").ToString
            Try
                ' A SpecialPermissions value that cannot be converted, such as NULL, is read as
                ' False instead of failing the login.
                SpecialPermissions = CBool(dt.Rows(0).Item("SpecialPermissions"))
            Catch ex As Exception
                SpecialPermissions = False
            End Try
            UserLoggedIn = True
            cn.Open()
            cm.Connection = cn
            cm.CommandType = CommandType.Text
            ' The offset text is written into the SQL as a number: an empty or non-numeric value
            ' becomes 0, so "-5" is stored as -5 and "abc" as 0. StartLoggedIn is set by the
            ' database function applied to the server's GETDATE().
            strQuery = "UPDATE tblUsers SET StartLoggedIn = [dbo].[GetDateApplyingOffsetTimeZone](GETDATE()), UTCOffset = " & If(UTCOffset = "" OrElse Not IsNumeric(UTCOffset), "0", UTCOffset)
            strQuery &= " WHERE UserId = " & UserId.ToString
            cm.CommandText = strQuery
            cm.ExecuteNonQuery()
        End If
        Finally
        ' Runs whether or not a row matched and whether the update threw. Closing a connection
        ' that was never opened does nothing.
        dt.Dispose()
        cn.Close()
        cm.Dispose()
        cn.Dispose()
        End Try
        Return UserLoggedIn
    End Function

    ''' <summary>
    ''' A group id of -1 skips the query and returns an empty DataTable with no columns.
    ''' GetPermission treats the same group as full access without reading rows.
    ''' </summary>
    Public Function GetPermissions(ByVal CompanyId As Integer, ByVal GroupId As Integer) As DataTable
        Dim dt As New DataTable
        Dim strQuery As String
        If GroupId <> -1 Then
            strQuery = "SELECT * FROM tblUserGroupPermissions"
            strQuery &= " WHERE UserGroupId = " & GroupId.ToString
            strQuery &= " AND CompanyId = " & CompanyId.ToString
            strQuery &= " ORDER BY MenuId"
            dt = GetDataTable(strQuery)
        End If
        Return dt
    End Function

    ''' <summary>
    ''' Inserts a new group, with its id from GetNextId, and its permission rows in one transaction;
    ''' returns True on commit and False after rollback. Id keeps the new value even if a later
    ''' insert fails. Permission rows are written for indexes 0 through Permissions.Length - 2, so 4
    ''' entries write indexes 0, 1 and 2. SpecialPermissionsArray is read at the same indexes and
    ''' must be at least that long.
    ''' </summary>
    Public Function InsertUserGroup(ByRef Id As Integer, ByVal Name As String, ByVal CompanyId As Integer, ByVal Permissions() As PermissionsInfo, ByVal SpecialPermissionsArray() As String) As Boolean
        Dim strQuery As String
        Dim cn As New SqlConnection(ConnectionString)
        Dim cm As New SqlCommand
        Dim tr As SqlTransaction
        Dim cantPermisos As Integer
        Dim i As Integer
        Dim result As Boolean
        cn.Open()
        Try
            tr = cn.BeginTransaction()
            cm.Connection = cn
            cm.CommandType = CommandType.Text
            cm.Transaction = tr
            Id = GetNextId("tblUserGroups", "UserGroupId")
            strQuery = "INSERT INTO tblUserGroups (UserGroupId, CompanyId, Name) VALUES "
            strQuery &= "(" & Id.ToString
            strQuery &= "," & CompanyId.ToString
            ' Apostrophes in the group name become backticks, so "O'Brien" is stored as "O`Brien".
            ' MenuId and the special-permission text below double their apostrophes and keep them.
            strQuery &= ",'" & Name.Replace("'", "`") & "')"
            cm.CommandText = strQuery
            cm.ExecuteNonQuery()
            If Permissions IsNot Nothing Then
                cantPermisos = Permissions.Length - 2
                For i = 0 To cantPermisos
                    strQuery = "INSERT INTO tblUserGroupPermissions (UserGroupId, CompanyId, MenuId, PermissionId, SpecialPermissions) VALUES "
                    strQuery &= "(" & Id.ToString
                    strQuery &= "," & CompanyId.ToString
                    strQuery &= ",'" & If(Permissions(i).MenuId, String.Empty).Replace("'", "''") & "'"
                    strQuery &= "," & Permissions(i).PermissionId.ToString
                    strQuery &= ",'" & SpecialPermissionsArray(i).Replace("'", "''") & "')"
                    cm.CommandText = strQuery
                    cm.ExecuteNonQuery()
                Next
            End If
            result = True
            tr.Commit()
        Catch ex As Exception
            tr.Rollback()
            result = False
        End Try
        cn.Close()
        tr.Dispose()
        cm.Dispose()
        cn.Dispose()
        Return result
    End Function

    ''' <summary>
    ''' Same as the overload above, but also stores the group's UserGroupRole and its
    ''' SpecialPermissions flag: '1' when CountSpecialPermissions is above zero, else '0'. It also
    ''' skips permission entries that repeat an earlier one.
    ''' </summary>
    Public Function InsertUserGroup(ByRef Id As Integer, ByVal Name As String, ByVal CompanyId As Integer, ByVal Permissions() As PermissionsInfo, ByVal SpecialPermissionsArray() As String, ByVal CountSpecialPermissions As Integer, ByVal UserGroupRole As String) As Boolean
        Dim strQuery As String
        Dim cn As New SqlConnection(ConnectionString)
        Dim cm As New SqlCommand
        Dim tr As SqlTransaction
        Dim distinctPermissions As Array
        Dim cantPermisos As Integer
        Dim i As Integer
        Dim result As Boolean
        cn.Open()
        Try
            tr = cn.BeginTransaction()
            cm.Connection = cn
            cm.CommandType = CommandType.Text
            cm.Transaction = tr
            ' distinctPermissions is declared As Array and refers to the same array as
            ' Permissions, so its member reads below are late-bound and wrapped in CStr and CInt.
            distinctPermissions = Permissions
            Id = GetNextId("tblUserGroups", "UserGroupId")
            strQuery = "INSERT INTO tblUserGroups (UserGroupId, CompanyId, Name, SpecialPermissions,UserGroupRole) VALUES "
            strQuery &= "(" & Id.ToString
            strQuery &= "," & CompanyId.ToString
            strQuery &= ",'" & Name.Replace("'", "`") & "',"
            If CountSpecialPermissions > 0 Then
                strQuery &= "'1','" & If(UserGroupRole, String.Empty).Replace("'", "''") & "')"
            Else
                strQuery &= "'0','" & If(UserGroupRole, String.Empty).Replace("'", "''") & "')"
            End If
            cm.CommandText = strQuery
            cm.ExecuteNonQuery()
            If distinctPermissions IsNot Nothing Then
                cantPermisos = distinctPermissions.Length - 2
                For i = 0 To cantPermisos
                    ' Array.IndexOf compares structures field by field, so an entry equal in both
                    ' MenuId and PermissionId to an earlier one returns the earlier index and is
                    ' skipped. Example: A/1, B/0, A/1, C/1 write A and B at indexes 0 and 1 and
                    ' skip index 2; index 3 lies outside the loop range. Entries with the same
                    ' MenuId but different PermissionId are both written.
                    If Array.IndexOf(Permissions, Permissions(i)) < i Then Continue For
                    strQuery = "INSERT INTO tblUserGroupPermissions (UserGroupId, CompanyId, MenuId, PermissionId, SpecialPermissions) VALUES "
                    strQuery &= "(" & Id.ToString
                    strQuery &= "," & CompanyId.ToString
                    strQuery &= ",'" & If(CStr(distinctPermissions(i).MenuId), String.Empty).Replace("'", "''") & "'"
                    strQuery &= "," & CInt(distinctPermissions(i).PermissionId).ToString
                    strQuery &= ",'" & SpecialPermissionsArray(i).Replace("'", "''") & "')"
                    cm.CommandText = strQuery
                    cm.ExecuteNonQuery()
                Next
            End If
            result = True
            tr.Commit()
        Catch ex As Exception
            tr.Rollback()
            result = False
        End Try
        cn.Close()
        tr.Dispose()
        cm.Dispose()
        cn.Dispose()
        Return result
    End Function

    ''' <summary>
    ''' Replaces a group's permissions in one transaction. All of the group's permission rows for
    ''' the company are deleted first, then the name is updated, then rows are inserted for indexes
    ''' 0 through Permissions.Length - 2. Returns True on commit and False after rollback. The
    ''' group's SpecialPermissions and UserGroupRole columns are left as they are.
    ''' </summary>
    Public Function UpdateUserGroup(ByVal CompanyId As Integer,
                                    ByVal Id As Integer,
                                    ByVal Name As String,
                                    ByVal Permissions() As PermissionsInfo,
                                    ByVal SpecialPermissionsArray() As String) As Boolean
        Dim strQuery As String
        Dim cn As New SqlConnection(ConnectionString)
        Dim cm As New SqlCommand
        Dim tr As SqlTransaction
        Dim result As Boolean
        Try
            cn.Open()
            tr = cn.BeginTransaction()
            cm.Connection = cn
            cm.CommandType = CommandType.Text
            cm.Transaction = tr
            ' The old rows are gone inside this transaction, so the COUNT check in the loop only
            ' finds rows inserted earlier in the same loop. When two entries share a MenuId, the
            ' first is kept and later ones are ignored.
            strQuery = "DELETE FROM tblUserGroupPermissions WHERE UserGroupId = " & Id.ToString
            strQuery &= " AND CompanyId = " & CompanyId.ToString
            cm.CommandText = strQuery
            cm.ExecuteNonQuery()
            strQuery = "UPDATE tblUserGroups SET"
            strQuery &= " Name = '" & Name.Replace("'", "`") & "'"
            strQuery &= " WHERE UserGroupId = " & Id.ToString
            strQuery &= " AND CompanyId = " & CompanyId.ToString
            cm.CommandText = strQuery
            cm.ExecuteNonQuery()

            If Permissions IsNot Nothing Then
                Dim cantPermisos = Permissions.Length - 2
                Dim num = 0
                For i = 0 To cantPermisos
                    strQuery = " SELECT COUNT(*) FROM tblUserGroupPermissions WHERE UserGroupId = " & Id.ToString & " AND CompanyId = " & CompanyId.ToString & " AND MenuId = '" & If(Permissions(i).MenuId, String.Empty).Replace("'", "''") & "'"
                    cm.CommandText = strQuery
                    num = CInt(cm.ExecuteScalar())
                    If num = 0 Then
                        strQuery = "INSERT INTO tblUserGroupPermissions (UserGroupId, CompanyId, MenuId, PermissionId, SpecialPermissions) VALUES "
                        strQuery &= "(" & Id.ToString
                        strQuery &= "," & CompanyId.ToString
                        strQuery &= ",'" & If(Permissions(i).MenuId, String.Empty).Replace("'", "''") & "'"
                        strQuery &= "," & Permissions(i).PermissionId.ToString
                        strQuery &= ",'" & SpecialPermissionsArray(i).Replace("'", "''") & "')"
                        cm.CommandText = strQuery
                        cm.ExecuteNonQuery()
                    End If
                Next
            End If
            tr.Commit()
            result = True
        Catch ex As Exception
            ' tr is still Nothing when cn.Open or BeginTransaction threw, which is why rollback
            ' and dispose are guarded.
            If tr IsNot Nothing Then tr.Rollback()
            result = False
        End Try
        cn.Close()
        If tr IsNot Nothing Then tr.Dispose()
        cm.Dispose()
        cn.Dispose()
        Return result
    End Function

    ''' <summary>
    ''' Updates the group's role, its name and its SpecialPermissions flag (1 when
    ''' CountSpecialPermissions is above zero), then upserts each permission entry by MenuId without
    ''' deleting anything first. Menus absent from the array keep their existing rows. Returns True
    ''' on commit and False after rollback.
    ''' </summary>
    Public Function UpdateUserGroup(ByVal CompanyId As Integer, ByVal Id As Integer, ByVal Name As String, ByVal Permissions() As PermissionsInfo, ByVal SpecialPermissionsArray() As String, ByVal CountSpecialPermissions As Integer, ByVal UserGroupRole As String) As Boolean
        Dim strQuery As String
        Dim cn As New SqlConnection(ConnectionString)
        Dim cm As New SqlCommand
        Dim tr As SqlTransaction
        Dim result As Boolean
        Try
            cn.Open()
            tr = cn.BeginTransaction()
            cm.Connection = cn
            cm.CommandType = CommandType.Text
            cm.Transaction = tr
            strQuery = "UPDATE tblUserGroups SET"
            strQuery &= " UserGroupRole = '" & If(UserGroupRole, String.Empty).Replace("'", "''") & "',"
            strQuery &= " Name = '" & Name.Replace("'", "`") & "',"
            If CountSpecialPermissions > 0 Then
                strQuery &= " SpecialPermissions = 1"
            Else
                strQuery &= " SpecialPermissions = 0"
            End If
            strQuery &= " WHERE UserGroupId = " & Id.ToString
            strQuery &= " AND CompanyId = " & CompanyId.ToString
            cm.CommandText = strQuery
            cm.ExecuteNonQuery()
            If Permissions IsNot Nothing Then
                Dim cantPermisos = Permissions.Length - 2
                Dim num = 0
                For i = 0 To cantPermisos
                    ' Looks for an existing row for this group, company and menu. With none it
                    ' inserts; otherwise the parameterized UPDATE rewrites PermissionId and
                    ' SpecialPermissions. If two entries share a MenuId, the second finds the row
                    ' written for the first and overwrites it, so the last entry wins.
                    strQuery = " SELECT COUNT(*) FROM tblUserGroupPermissions WHERE UserGroupId = " & Id.ToString & " AND CompanyId = " & CompanyId.ToString & " AND MenuId = '" & If(Permissions(i).MenuId, String.Empty).Replace("'", "''") & "'"
                    cm.CommandText = strQuery
                    num = CInt(cm.ExecuteScalar())
                    If num = 0 Then
                        strQuery = "INSERT INTO tblUserGroupPermissions (UserGroupId, CompanyId, MenuId, PermissionId, SpecialPermissions) VALUES "
                        strQuery &= "(" & Id.ToString
                        strQuery &= "," & CompanyId.ToString
                        strQuery &= ",'" & If(Permissions(i).MenuId, String.Empty).Replace("'", "''") & "'"
                        strQuery &= "," & Permissions(i).PermissionId.ToString
                        strQuery &= ",'" & SpecialPermissionsArray(i).Replace("'", "''") & "')"
                        cm.CommandText = strQuery
                        cm.ExecuteNonQuery()
                    Else
                        ' This UPDATE matches on UserGroupId and MenuId only, not on CompanyId.
                        ' Its parameters are cleared and re-added for each entry and stay attached
                        ' to cm for the later text commands in the loop, which reference none of
                        ' them.
                        strQuery = "UPDATE tblUserGroupPermissions SET PermissionId = @PermissionId ,SpecialPermissions= @SpecialPermissions WHERE UserGroupId = @UserGroupId AND MenuId = @MenuId"
                        cm.Parameters.Clear()
                        cm.Parameters.AddWithValue("@UserGroupId", Id)
                        cm.Parameters.AddWithValue("@MenuId", Permissions(i).MenuId)
                        cm.Parameters.AddWithValue("@PermissionId", Permissions(i).PermissionId)
                        cm.Parameters.AddWithValue("@SpecialPermissions", SpecialPermissionsArray(i))
                        cm.CommandText = strQuery
                        cm.ExecuteNonQuery()
                    End If
                Next
            End If
            tr.Commit()
            result = True
        Catch ex As Exception
            If tr IsNot Nothing Then tr.Rollback()
            result = False
        End Try
        cn.Close()
        If tr IsNot Nothing Then tr.Dispose()
        cm.Dispose()
        cn.Dispose()
        Return result
    End Function

    ''' <summary>
    ''' Removes a group and its users in one transaction; it returns True or rethrows the failure
    ''' after rolling back. Order matters: customers whose SalespersonId belongs to one of the
    ''' group's users are reset to 0 first, which needs the tblUsers rows that the next statement
    ''' deletes. Then the users, the group's permission rows and the group row are deleted.
    ''' </summary>
    Public Function DeleteUserGroup(ByVal CompanyId As Integer, ByVal Id As Integer) As Boolean
        Dim strQuery As String
        Dim cn As New SqlConnection(ConnectionString)
        Dim cm As New SqlCommand
        Dim tr As SqlTransaction
        Dim result As Boolean = False
        Try
            cn.Open()
            tr = cn.BeginTransaction
            cm.Connection = cn
            cm.CommandType = CommandType.Text
            cm.Transaction = tr
            ' The IF EXISTS test skips the UPDATE when no customer points at the group's users.
            ' The subquery selects users by UserGroupId alone, with no company filter.
            strQuery = "IF EXISTS (SELECT * FROM tblCustomers WHERE SalespersonId IN (SELECT UserId FROM tblUsers WHERE UserGroupId = " & Id.ToString & ")) "
            strQuery &= "UPDATE tblCustomers SET SalespersonId=0 WHERE SalespersonId IN "
            strQuery &= "(SELECT UserId FROM tblUsers WHERE UserGroupId = " & Id.ToString & ")"
            cm.CommandText = strQuery
            cm.ExecuteNonQuery()
            strQuery = "DELETE FROM tblUsers WHERE UserGroupId = " & Id.ToString
            strQuery &= " AND CompanyId = " & CompanyId.ToString
            cm.CommandText = strQuery
            cm.ExecuteNonQuery()
            strQuery = "DELETE FROM tblUserGroupPermissions WHERE UserGroupId = " & Id.ToString
            strQuery &= " AND CompanyId = " & CompanyId.ToString
            cm.CommandText = strQuery
            cm.ExecuteNonQuery()
            strQuery = "DELETE FROM tblUserGroups WHERE UserGroupId = " & Id.ToString
            strQuery &= " AND CompanyId = " & CompanyId.ToString
            cm.CommandText = strQuery
            cm.ExecuteNonQuery()
            tr.Commit()
            result = True
        Catch ex As Exception
            If tr IsNot Nothing Then tr.Rollback()
            Throw
        Finally
            cn.Close()
            If tr IsNot Nothing Then tr.Dispose()
            cm.Dispose()
            cn.Dispose()
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Lists a company's groups by name. With AllowAddUsers True, only groups whose AllowAddUsers
    ''' column is 1 are returned.
    ''' </summary>
    Public Function GetUserGroups(ByVal CompanyId As Integer, Optional ByVal AllowAddUsers As Boolean = False) As DataTable
        Dim strQuery As String
        strQuery = "SELECT * FROM tblUserGroups"
        strQuery &= " WHERE CompanyId = " & CompanyId.ToString
        strQuery &= If(AllowAddUsers, " AND AllowAddUsers = 1 ", String.Empty)
        strQuery &= " ORDER BY Name"
        Return GetDataTable(strQuery)
    End Function


    ''' <summary>
    ''' Passes the BusinessUnits text and the group id to the SaveUserGroupBusinessUnit procedure
    ''' and returns True when it completes. A failure is rethrown as a plain Exception carrying only
    ''' the original message, so callers cannot catch a SqlException here. The connection is closed
    ''' in Finally only if it reached the Open state.
    ''' </summary>
    Public Function SaveUserGroupBusinessUnit(ByVal BusinessUnits As String, ByVal UserGroupId As Integer) As Boolean
        Dim cn As New SqlConnection(ConnectionString)
        Dim cm As New SqlCommand
        Try
            cm.Connection = cn
            cm.CommandType = CommandType.StoredProcedure
            cm.CommandText = "SaveUserGroupBusinessUnit"
            cm.Parameters.AddWithValue("@BusinessUnits", BusinessUnits)
            cm.Parameters.AddWithValue("@UserGroupId", UserGroupId)
            If cm.Connection.State = ConnectionState.Closed Then
                cm.Connection.Open()
            End If
            cm.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            If cm.Connection.State = ConnectionState.Open Then
                cm.Connection.Close()
            End If
        End Try
    End Function


    ''' <summary>
    ''' Inserts one user with an id from GetNextId and returns True, or False on any exception; Id
    ''' keeps the computed value even when the insert fails. Name, UserName, Password and Comments
    ''' have apostrophes turned into backticks, while email and culture double them. A password
    ''' "d'Arcy" is therefore stored as "d`Arcy", and LogIn matches only that stored text.
    ''' </summary>
    Public Function InsertUser(ByVal CompanyId As Integer,
                               ByRef Id As Integer,
                               ByVal Name As String,
                               ByVal UserName As String,
                               ByVal Password As String,
                               ByVal GroupId As Integer,
                               ByVal EmployeeId As Integer,
                               ByVal Comments As String,
                               ByVal email As String,
                               ByVal cultura As String) As Boolean

        Dim strQuery As String
        Dim cn As New SqlConnection(ConnectionString)
        Dim cm As New SqlCommand
        Dim result As Boolean

        Try
            cn.Open()
            cm.Connection = cn
            cm.CommandType = CommandType.Text
            Id = GetNextId("tblUsers", "UserId")
            strQuery = "INSERT INTO tblUsers (UserId, CompanyId, Name, UserName, Password, UserGroupId, EmployeeId, Comments,Email,Culture) VALUES "
            strQuery &= "(" & Id.ToString
            strQuery &= "," & CompanyId.ToString
            strQuery &= ",'" & Name.Replace("'", "`") & "'"
            strQuery &= ",'" & UserName.Replace("'", "`") & "'"
            strQuery &= ",'" & Password.Replace("'", "`") & "'"
            strQuery &= "," & GroupId.ToString

            If EmployeeId <> -1 Then
                strQuery &= "," & EmployeeId.ToString
            Else
                strQuery &= ", NULL"
            End If

            ' VB string comparison treats Nothing as equal to "", so a Nothing Comments, email or
            ' culture is stored as NULL just like an empty one. An EmployeeId of -1 is stored as
            ' NULL as well.
            If Comments = "" Then
                strQuery &= ",NULL"
            Else
                strQuery &= ",'" & Comments.Replace("'", "`") & "'"
            End If
            If email = String.Empty Then
                strQuery &= ", NULL"
            Else
                strQuery &= ",'" & email.Replace("'", "''") & "'"
            End If
            If cultura <> String.Empty Then
                strQuery &= ",'" & cultura.Replace("'", "''") & "')"
            Else
                strQuery &= ", NULL )"
            End If
            cm.CommandText = strQuery
            cm.ExecuteNonQuery()
            result = True
        Catch ex As Exception
            result = False
        End Try

        cn.Close()
        cm.Dispose()
        cn.Dispose()

        Return result
    End Function

    ''' <summary>
    ''' Variant for callers that own the connection and transaction. It runs on contextCommand, sets
    ''' only that command's CommandType and CommandText, and returns the new user id; exceptions
    ''' propagate instead of becoming a False result. Code must not be Nothing, because Replace is
    ''' called on it directly.
    ''' </summary>
    Public Function InsertUser(ByVal CompanyId As Integer, ByRef Id As Integer, ByVal Name As String, ByVal UserName As String, ByVal Password As String, ByVal GroupId As Integer, ByVal EmployeeId As Integer, ByVal Comments As String, ByVal Code As String, ByVal contextCommand As SqlCommand) As Integer
        Dim strQuery As String
        Dim result As Boolean
        Try
            contextCommand.CommandType = CommandType.Text
            Id = GetNextId("tblUsers", "UserId")
            strQuery = "INSERT INTO tblUsers (UserId, CompanyId, Name, UserName, Password, UserGroupId, EmployeeId, Comments,Code) VALUES "
            strQuery &= "(" & Id.ToString
            strQuery &= "," & CompanyId.ToString
            strQuery &= ",'" & Name.Replace("'", "`") & "'"
            strQuery &= ",'" & UserName.Replace("'", "`") & "'"
            strQuery &= ",'" & Password.Replace("'", "`") & "'"
            strQuery &= "," & GroupId.ToString
            If EmployeeId <> -1 Then
                strQuery &= "," & EmployeeId.ToString
            Else
                strQuery &= ", NULL"
            End If
            If Comments = "" Then
                strQuery &= ",NULL"
            Else
                strQuery &= ",'" & Comments.Replace("'", "`") & "'"
            End If
            strQuery &= ",'" & Code.Replace("'", "''") & "')"
            contextCommand.CommandText = strQuery
            Try
                contextCommand.ExecuteNonQuery()
            Catch exSql As SqlException
                ' On SqlException number 2627 or 2601, the insert is retried once with "1"
                ' appended to the user name, made by replacing the ",'user','password'" fragment
                ' in the SQL text. Example: "jdoe" is re-sent as "jdoe1" with the same Id. A
                ' failing retry, or any other SQL error, propagates to the caller.
                If exSql.Number = 2627 OrElse exSql.Number = 2601 Then
                    Dim OldValue = ",'" & UserName.Replace("'", "`") & "','" & Password.Replace("'", "`") & "'"
                    Dim NewValue = ",'" & UserName.Replace("'", "`") & "1" & "','" & Password.Replace("'", "`") & "'"
                    strQuery = strQuery.Replace(OldValue, NewValue)
                    contextCommand.CommandText = strQuery
                    contextCommand.ExecuteNonQuery()
                Else
                    Throw exSql
                End If
            Catch ex As Exception
                Throw ex
            End Try
            Return Id
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Overwrites every listed column of the user matched by id and company, and returns True, or
    ''' False on any exception. Unlike InsertUser, EmployeeId is written as given, so -1 is stored
    ''' as -1 rather than NULL. Empty or Nothing Comments, email and culture become NULL.
    ''' </summary>
    Public Function UpdateUser(ByVal CompanyId As Integer, ByVal Id As Integer, ByVal Name As String, ByVal UserName As String, ByVal Password As String, ByVal GroupId As Integer, ByVal EmployeeId As Integer, ByVal Comments As String, ByVal email As String, ByVal cultura As String) As Boolean
        Dim strQuery As String
        Dim cn As New SqlConnection(ConnectionString)
        Dim cm As New SqlCommand
        Dim result As Boolean
        Try
            cn.Open()
            cm.Connection = cn
            cm.CommandType = CommandType.Text
            strQuery = "UPDATE tblUsers SET"
            strQuery &= " Name = '" & Name.Replace("'", "`") & "'"
            strQuery &= ", UserName = '" & UserName.Replace("'", "`") & "'"
            strQuery &= ", Password = '" & Password.Replace("'", "`") & "'"
            strQuery &= ", UserGroupId = " & GroupId.ToString
            strQuery &= ", EmployeeId = " & EmployeeId.ToString
            If Comments = "" Then
                strQuery &= ", Comments = NULL"
            Else
                strQuery &= ", Comments = '" & Comments.Replace("'", "`") & "'"
            End If
            If email = String.Empty Then
                strQuery &= ", Email = NULL"
            Else
                strQuery &= ", Email = '" & email.Replace("'", "''") & "'"
            End If
            If cultura = String.Empty Then
                strQuery &= ", Culture = NULL"
            Else
                strQuery &= ", Culture = '" & cultura.Replace("'", "''") & "'"
            End If
            strQuery &= " WHERE UserId = " & Id.ToString
            strQuery &= " AND CompanyId = " & CompanyId.ToString
            cm.CommandText = strQuery
            cm.ExecuteNonQuery()
            result = True
        Catch ex As Exception
            result = False
        End Try
        cn.Close()
        cm.Dispose()
        cn.Dispose()
        Return result
    End Function

    ''' <summary>
    ''' Runs on the caller's contextCommand. An empty or Nothing UserName or Password leaves that
    ''' column unchanged, so a blank password keeps the current one. A Nothing Code is stored as an
    ''' empty string. Exceptions are rethrown, so this overload returns True or throws.
    ''' </summary>
    Public Function UpdateUser(ByVal CompanyId As Integer, ByVal Id As Integer, ByVal Name As String, ByVal UserName As String, ByVal Password As String, ByVal GroupId As Integer, ByVal EmployeeId As Integer, ByVal Comments As String, ByVal Code As String, ByVal contextCommand As SqlCommand) As Boolean
        Dim strQuery As String
        Dim result As Boolean
        Try
            contextCommand.CommandType = CommandType.Text
            strQuery = "UPDATE tblUsers SET"
            strQuery &= " Name = '" & Name.Replace("'", "`") & "'"
            If UserName <> "" Then
                strQuery &= ", UserName = '" & UserName.Replace("'", "`") & "'"
            End If
            If Password <> "" Then
                strQuery &= ", Password = '" & Password.Replace("'", "`") & "'"
            End If
            strQuery &= ", UserGroupId = " & GroupId.ToString
            strQuery &= ", EmployeeId = " & EmployeeId.ToString
            If Comments = "" Then
                strQuery &= ", Comments = NULL"
            Else
                strQuery &= ", Comments = '" & Comments.Replace("'", "`") & "'"
            End If
            strQuery &= ", Code = '" & If(Code, String.Empty).Replace("'", "''") & "'"
            strQuery &= " WHERE UserId = " & Id.ToString
            strQuery &= " AND CompanyId = " & CompanyId.ToString
            contextCommand.CommandText = strQuery
            contextCommand.ExecuteNonQuery()
            result = True
        Catch ex As Exception
            result = False
            Throw ex
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Deletes a user in one transaction, returning True or rethrowing after rollback. References
    ''' are cleared before the user row: customers using the user as salesperson and vendors linked
    ''' to the user are set to 0, and the user's customer links and event-log rows are deleted. Only
    ''' the final delete is restricted to CompanyId.
    ''' </summary>
    Public Function DeleteUser(ByVal CompanyId As Integer, ByVal Id As Integer) As Boolean
        Dim strQuery As String
        Dim cn As New SqlConnection(ConnectionString)
        Dim cm As New SqlCommand
        Dim tr As SqlTransaction
        Dim result As Boolean = False
        Try
            cn.Open()
            tr = cn.BeginTransaction()
            cm.Connection = cn
            cm.CommandType = CommandType.Text
            cm.Transaction = tr
            strQuery = "IF EXISTS (SELECT * FROM tblCustomers WHERE SalespersonId = " & Id.ToString & ") "
            strQuery &= "UPDATE tblCustomers SET SalespersonId = 0 WHERE SalespersonId = " & Id.ToString
            cm.CommandText = strQuery
            cm.ExecuteNonQuery()
            strQuery = "DELETE FROM tblCustomersAndUsers WHERE UserId = " & Id.ToString
            cm.CommandText = strQuery
            cm.ExecuteNonQuery()
            strQuery = "UPDATE tblVendors SET UserId = 0 WHERE UserId = " & Id.ToString
            cm.CommandText = strQuery
            cm.ExecuteNonQuery()
            strQuery = "DELETE FROM tblEventLogUsers WHERE UserId = " & Id.ToString
            cm.CommandText = strQuery
            cm.ExecuteNonQuery()
            strQuery = "DELETE FROM tblUsers WHERE UserId = " & Id.ToString
            strQuery &= " AND CompanyId = " & CompanyId.ToString
            cm.CommandText = strQuery
            cm.ExecuteNonQuery()
            tr.Commit()
            result = True
        Catch ex As Exception
            If tr IsNot Nothing Then tr.Rollback()
            Throw
        Finally
            cn.Close()
            If tr IsNot Nothing Then tr.Dispose()
            cm.Dispose()
            cn.Dispose()
        End Try
        Return result
    End Function

    ''' <summary>
    ''' FullName joins the first and last names with a space, and the list is sorted by it. With SQL
    ''' Server's default null handling, a NULL in either name makes FullName NULL.
    ''' </summary>
    Public Function GetEmployees(ByVal CompanyId As Integer) As DataTable
        Dim strQuery As String
        strQuery = "SELECT EmployeeId, FirstName + ' ' + LastName AS FullName FROM tblEmployees"
        strQuery &= " WHERE CompanyId = " & CompanyId.ToString & " ORDER BY FullName"
        Return GetDataTable(strQuery)
    End Function

    ''' <summary>
    ''' Has no declared return type, so it returns Object. The result is True when the group has a
    ''' row for the menu in the company. Otherwise Exist is never assigned and Nothing is returned,
    ''' which becomes False where a Boolean is expected.
    ''' </summary>
    Public Function GetPermissionExistence(ByVal CompanyId As Integer, ByVal GroupId As Integer, ByVal MenuId As String)
        Dim Exist
        Dim dt As New DataTable
        Dim strQuery As String
        strQuery = "SELECT PermissionId FROM tblUserGroupPermissions"
        strQuery &= " WHERE UserGroupId = " & GroupId.ToString
        strQuery &= " AND MenuId = '" & If(MenuId, String.Empty).Replace("'", "''") & "'"
        strQuery &= " AND CompanyId = " & CompanyId.ToString
        dt = GetDataTable(strQuery)
        If dt.Rows.Count > 0 Then
            Exist = True
        Else
            dt.Dispose()
        End If
        Return Exist
    End Function

    ''' <summary>
    ''' Group -1 gets full access without a query. Otherwise the first matching row's PermissionId
    ''' is converted to the enum, so a stored 1 returns pFullAccess; no row returns pAccessDenied.
    ''' </summary>
    Public Function GetPermission(ByVal CompanyId As Integer, ByVal GroupId As Integer, ByVal MenuId As String) As Permissions
        Dim Permission As Permissions = Permissions.pAccessDenied
        Dim dt As New DataTable
        Dim r As DataRow
        Dim strQuery As String
        If GroupId = -1 Then
            Return Permissions.pFullAccess
        End If
        strQuery = "SELECT PermissionId FROM tblUserGroupPermissions"
        strQuery &= " WHERE UserGroupId = " & GroupId.ToString
        strQuery &= " AND MenuId = '" & If(MenuId, String.Empty).Replace("'", "''") & "'"
        strQuery &= " AND CompanyId = " & CompanyId.ToString
        dt = GetDataTable(strQuery)
        If dt.Rows.Count > 0 Then
            Permission = CInt(dt.Rows(0).Item("PermissionId"))
        End If
        dt.Dispose()
        Return Permission
    End Function

    ''' <summary>
    ''' Returns every permission row of the group in the company, unordered. GetPermissions, by
    ''' contrast, sorts by MenuId and skips group -1.
    ''' </summary>
    Public Function GetUserGroupPermission(ByVal CompanyId As Integer, ByVal GroupId As Integer) As DataTable
        Dim strQuery As String
        strQuery = "SELECT UserGroupId,CompanyId,MenuId,PermissionId,SpecialPermissions FROM tblUserGroupPermissions"
        strQuery &= " WHERE UserGroupId = " & GroupId.ToString
        strQuery &= " AND CompanyId = " & CompanyId.ToString
        Return GetDataTable(strQuery)
    End Function

    ''' <summary>
    ''' Group -1 always has special permissions. Otherwise the first matching row's
    ''' SpecialPermissions value is turned into text and parsed by Boolean.Parse, which accepts only
    ''' "True" or "False" in any case, with surrounding spaces allowed. A DBNull value or any other
    ''' text throws rather than returning False. No row returns False.
    ''' </summary>
    Public Function HaveSpecialPermissions(ByVal CompanyId As Integer, ByVal GroupId As Integer, ByVal MenuId As String) As Boolean
        Dim Permission As Boolean = False
        Dim dt As New DataTable
        Dim r As DataRow
        Dim strQuery As String
        If GroupId = -1 Then
            Return True
        End If
        strQuery = "SELECT SpecialPermissions FROM tblUserGroupPermissions"
        strQuery &= " WHERE UserGroupId = " & GroupId.ToString
        strQuery &= " AND MenuId = '" & If(MenuId, String.Empty).Replace("'", "''") & "'"
        strQuery &= " AND CompanyId = " & CompanyId.ToString
        dt = GetDataTable(strQuery)
        If dt.Rows.Count > 0 Then
            Permission = Boolean.Parse(CStr(dt.Rows(0).Item("SpecialPermissions")))
        End If
        dt.Dispose()
        Return Permission
    End Function

    ''' <summary>
    ''' Users of one company, ordered first by the UserGroup column and then by the requested column
    ''' through BuildSortClause.
    ''' </summary>
    Public Function GetUsers(ByVal CompanyId As Integer, ByVal SortBy As String, ByVal SortMode As String) As DataTable
        Dim strQuery As String
        strQuery = "SELECT * FROM qryUsers"
        strQuery &= " WHERE CompanyId = " & CompanyId.ToString
        strQuery &= " ORDER BY UserGroup, " & BuildSortClause(SortBy, SortMode)
        Return GetDataTable(strQuery)
    End Function

    ''' <summary>
    ''' Returns the users of every company except CompanyId -1, in the same order as GetUsers.
    ''' </summary>
    Public Function GetManagerUsers(ByVal SortBy As String, ByVal SortMode As String) As DataTable
        Dim strQuery As String
        strQuery = "SELECT * FROM qryUsers"
        strQuery &= " WHERE CompanyId <> -1 "
        strQuery &= " ORDER BY UserGroup, " & BuildSortClause(SortBy, SortMode)
        Return GetDataTable(strQuery)
    End Function
    Public Function GetUser(ByVal CompanyId As Integer, ByVal UserId As Integer) As DataTable
        Dim strQuery As String
        strQuery = "SELECT * FROM qryUsers WHERE UserId = " & UserId.ToString
        strQuery &= " AND CompanyId = " & CompanyId.ToString
        Return GetDataTable(strQuery)
    End Function

    ''' <summary>
    ''' Gets a User By Email and Password Or UserName And Password
    ''' </summary>
    ''' <param name="UserName"></param>
    ''' <param name="Email"></param>
    ''' <param name="EncryptedPassword"></param>
    ''' <returns></returns>
    Public Function GetUserByEmailOrUserName(ByVal UserName As String, ByVal Email As String, ByVal EncryptedPassword As String) As DataTable
        Dim dt As New DataTable
        Dim cm As New SqlCommand
        Dim sbQuery As New Text.StringBuilder

        sbQuery.Append("SELECT UserId, UserName, [Password], [Name], EmployeeId, UserGroupId, ")
        sbQuery.Append("Comments, StartLoggedIn, Email, Culture, UserGroup, CompanyId, SpecialPermissions, ")
        sbQuery.Append("UserGroupRole, Code, GlobalId, CompanyTypeId FROM qryUsers ")
        ' Email takes precedence: the user name is used only when Email is empty or Nothing. When
        ' both are empty, WHERE 1 = 0 returns an empty table that still has the selected columns.
        ' The password is compared exactly as passed, so it must be in its stored form.
        If String.IsNullOrEmpty(Email) And Not String.IsNullOrEmpty(UserName) Then
            sbQuery.Append("WHERE (UserName = @UserName And [Password] = @EncryptedPassword)")
        ElseIf Not String.IsNullOrEmpty(Email) Then
            sbQuery.Append("WHERE (Email = @Email And [Password] = @EncryptedPassword)")
        Else
            sbQuery.Append("WHERE 1 = 0")
        End If
        Dim query = sbQuery.ToString
        Using cn As New SqlConnection(ConnectionString)
            cm.Connection = cn
            cm.CommandText = query
            cm.Parameters.AddWithValue("@UserName", UserName)
            cm.Parameters.AddWithValue("@Email", Email)
            cm.Parameters.AddWithValue("@EncryptedPassword", EncryptedPassword)
            ' All three parameters are added whichever branch was built. Fill opens the closed
            ' connection and closes it again when done.
            Dim da As New SqlDataAdapter(cm)
            da.Fill(dt)
        End Using
        Return dt
    End Function

    Public Function GetUserGroup(ByVal CompanyId As Integer, ByVal GroupId As Integer) As DataTable
        Dim strQuery As String
        strQuery = "SELECT * FROM tblUserGroups WHERE UserGroupId = " & GroupId.ToString
        strQuery &= " And CompanyId = " & CompanyId.ToString
        Return GetDataTable(strQuery)
    End Function

    ''' <summary>
    ''' Lists the company's users whose EmployeeId is -1, ordered as in GetUsers.
    ''' </summary>
    Public Function GetExternalUsers(ByVal CompanyId As Integer, ByVal SortBy As String, ByVal SortMode As String) As DataTable
        Dim strQuery As String
        strQuery = "SELECT * FROM qryUsers"
        strQuery &= " WHERE  EmployeeId = -1 And CompanyId = " & CompanyId.ToString
        strQuery &= " ORDER BY UserGroup, " & BuildSortClause(SortBy, SortMode)
        Return GetDataTable(strQuery)
    End Function
    ''' <summary>
    ''' The role is matched as quoted text with apostrophes doubled, and Nothing matches an empty
    ''' role.
    ''' </summary>
    Public Function GetUsersByUserGroupRole(ByVal UserGroupRole As String, ByVal CompanyId As Integer, ByVal SortBy As String, ByVal SortMode As String) As DataTable
        Dim strQuery As String
        strQuery = "SELECT * FROM qryUsers"
        strQuery &= " WHERE UserGroupRole='" & If(UserGroupRole, String.Empty).Replace("'", "''") & "' AND CompanyId = " & CompanyId.ToString
        strQuery &= " ORDER BY UserGroup, " & BuildSortClause(SortBy, SortMode)
        Return GetDataTable(strQuery)
    End Function
    ''' <summary>
    ''' Unlike the other user lists, the order starts directly with the requested column, since
    ''' every row has the same UserGroupId.
    ''' </summary>
    Public Function GetUsersByUserGroupId(ByVal UserGroupId As Integer, ByVal CompanyId As Integer, ByVal SortBy As String, ByVal SortMode As String) As DataTable
        Dim strQuery As String
        strQuery = "SELECT * FROM qryUsers"
        strQuery &= " WHERE UserGroupId= " & UserGroupId.ToString & " AND CompanyId = " & CompanyId.ToString
        strQuery &= " ORDER BY " & BuildSortClause(SortBy, SortMode)
        Return GetDataTable(strQuery)
    End Function

    ''' <summary>
    ''' Orders by group name, then by group id so rows of two groups with the same name do not
    ''' interleave, then by the requested column.
    ''' </summary>
    Public Function GetGroupsAndUsers(ByVal CompanyId As Integer, ByVal SortBy As String, ByVal SortMode As String) As DataTable
        Dim strQuery As String
        strQuery = "SELECT * FROM qryGroupsAndUsers"
        strQuery &= " WHERE CompanyId = " & CompanyId.ToString
        strQuery &= " ORDER BY UserGroup, UserGroupId, " & BuildSortClause(SortBy, SortMode)
        Return GetDataTable(strQuery)
    End Function

    ''' <summary>
    ''' Negative group ids return True without a query. Otherwise the group's SpecialPermissions
    ''' value is read by UserGroupId alone, for any company, passed through Math.Abs, and converted
    ''' to Boolean, so a nonzero result gives True.
    ''' </summary>
    Public Function HasSpecialPermissions(ByVal UserGroupId As Integer) As Boolean
        Dim cn As New SqlConnection(ConnectionString)
        Dim cm As New SqlCommand
        Dim result As Boolean = False
        If UserGroupId >= 0 Then
            Dim strQuery As String = "SELECT SpecialPermissions FROM tblUserGroups WHERE UserGroupId = " & UserGroupId.ToString
            cn.Open()
            cm.CommandText = strQuery
            cm.Connection = cn
            result = Math.Abs(cm.ExecuteScalar)
        Else
            result = True
        End If
        cn.Close()
        cn.Dispose()
        cm.Dispose()
        Return result
    End Function

    ''' <summary>
    ''' Returns Object: Nothing when GetScalar yields Nothing or DBNull, otherwise the value parsed
    ''' with Integer.Parse. Saving a template as default clears the user's other defaults, so at
    ''' most one active default row is expected to match.
    ''' </summary>
    Public Function GetUserDefaultMenuTemplateId(ByVal UserId As Integer)
        Dim strQuery As String = "  SELECT * FROM tblUserMenuTemplates "
        strQuery &= " WHERE UserId = " & UserId.ToString & " AND IsDefault = 1 AND IsActive = 1 "
        Dim value = GetScalar(strQuery)
        If value Is Nothing Or value Is DBNull.Value Then Return Nothing
        Return Integer.Parse(value)
    End Function

    Public Function GetUserMenuTemplates(ByVal UserId As Integer, ByVal SortBy As String, ByVal SortMode As String) As DataTable
        Dim strQuery As String
        strQuery = "SELECT * FROM tblUserMenuTemplates"
        strQuery &= " WHERE UserId = " & UserId.ToString
        ' Without a SortBy, no ORDER BY is added and the rows come back in no stated order.
        If Not String.IsNullOrEmpty(SortBy) Then
            strQuery &= " ORDER BY " & BuildSortClause(SortBy, SortMode)
        End If
        Return GetDataTable(strQuery)
    End Function

    ''' <summary>
    ''' Only apostrophes are escaped, so % and _ in SearchText still act as LIKE wildcards. The same
    ''' text is also matched against the text form of IsActive and IsDefault. An empty or Nothing
    ''' SearchText becomes '%%', which matches any non-NULL Name, so the user's templates come back
    ''' essentially unfiltered.
    ''' </summary>
    Public Function GetUserMenuTemplatesBySearchText(ByVal SearchText As String, ByVal UserId As Integer, ByVal SortBy As String, ByVal SortMode As String) As DataTable
        Dim safeSearchText As String = If(SearchText, String.Empty).Replace("'", "''")
        Dim strQuery As String = "SELECT * FROM tblUserMenuTemplates WHERE "
        strQuery &= "("
        strQuery &= "Name LIKE '%" & safeSearchText & "%' OR "
        strQuery &= "IsActive LIKE '%" & safeSearchText & "%' OR "
        strQuery &= "IsDefault LIKE '%" & safeSearchText & "%'"
        strQuery &= ")"
        strQuery &= " AND UserId = " & UserId.ToString
        strQuery &= " ORDER BY " & BuildSortClause(SortBy, SortMode)
        Return GetDataTable(strQuery)
    End Function

    ''' <summary>
    ''' Deletes the template's options before the template row in one transaction, so no option row
    ''' is left with a removed template id. Returns True on commit and False after rollback.
    ''' </summary>
    Public Function DeleteUserMenuTemplate(ByVal UserMenuTemplateId As Integer) As Boolean
        Dim strQuery As String
        Dim cn As New SqlConnection(ConnectionString)
        Dim cm As New SqlCommand
        Dim tr As SqlTransaction
        Dim result As Boolean
        Try
            cn.Open()
            tr = cn.BeginTransaction()
            cm.Connection = cn
            cm.CommandType = CommandType.Text
            cm.Transaction = tr
            strQuery = "DELETE FROM tblUserMenuTemplateOptions WHERE UserMenuTemplateId = " & UserMenuTemplateId.ToString
            cm.CommandText = strQuery
            cm.ExecuteNonQuery()
            strQuery = "DELETE FROM tblUserMenuTemplates WHERE UserMenuTemplateId = " & UserMenuTemplateId.ToString
            cm.CommandText = strQuery
            cm.ExecuteNonQuery()
            tr.Commit()
            result = True
        Catch ex As Exception
            If tr IsNot Nothing Then tr.Rollback()
            result = False
        End Try
        cn.Close()
        If tr IsNot Nothing Then tr.Dispose()
        cm.Dispose()
        cn.Dispose()
        Return result
    End Function

    ''' <summary>
    ''' Saves a user's menu template and rewrites its option list in one transaction. An id of -1
    ''' means a new template: it gets the next id, which the ByRef returns. Any other id updates
    ''' that template and deletes its options first. On any failure, including the duplicate-name
    ''' check, the transaction is rolled back, the ByRef id is set to -1 even for an existing
    ''' template, and the exception is rethrown. MenuIdArray must not be Nothing, since its length
    ''' is read before the connection opens.
    ''' </summary>
    Public Sub SaveUserMenuTemplates(ByRef UserMenuTemplateId As Integer, ByVal Name As String, ByVal IsActive As Boolean, ByVal IsDefault As Boolean, ByVal UserId As Integer, ByVal MenuIdArray() As String)
        Dim strQuery As String
        Dim cn As New SqlConnection(ConnectionString)
        Dim cm As New SqlCommand
        Dim tr As SqlTransaction
        Dim i As Integer
        Dim count As Integer
        count = MenuIdArray.Length
        cn.Open()
        tr = cn.BeginTransaction()
        cm.Connection = cn
        cm.CommandType = CommandType.Text
        cm.Transaction = tr
        Try
            ' Clearing IsDefault on all of the user's templates first leaves the saved one as the
            ' user's only default when IsDefault is True.
            If IsDefault Then
                strQuery = "  UPDATE tblUserMenuTemplates SET IsDefault = 0 "
                strQuery &= " WHERE UserId = " & UserId.ToString
                cm.CommandText = strQuery
                cm.ExecuteNonQuery()
            End If

            ' Names are compared after trimming, and the template being saved is excluded by id,
            ' so keeping a template's own name passes; for a new template, -1 is excluded.
            ' Example: saving "Sales " while another template of the user is named "Sales" throws.
            strQuery = "  SELECT ISNULL(COUNT(*),0) FROM tblUserMenuTemplates "
            strQuery &= " WHERE UserId = " & UserId.ToString & " AND RTRIM(Name) = '" & Name.Trim.Replace("'", "''") & "'"
            strQuery &= " AND UserMenuTemplateId <> " & UserMenuTemplateId.ToString
            cm.CommandText = strQuery
            Dim countValue As Integer = cm.ExecuteScalar()
            If (countValue > 0) Then
                Throw New Exception("Error: Template '" & Name.Trim & "' already exists for this user.")
            End If

            If UserMenuTemplateId = -1 Then 'Modo Agregar
                UserMenuTemplateId = GetNextId("tblUserMenuTemplates", "UserMenuTemplateId")
                strQuery = "INSERT INTO tblUserMenuTemplates (UserMenuTemplateId, Name, IsActive, IsDefault, UserId) VALUES ( "
                strQuery &= FormatSQLString(UserMenuTemplateId) & ","
                strQuery &= FormatSQLString(Name) & ","
                strQuery &= FormatSQLString(IsActive) & ","
                strQuery &= FormatSQLString(IsDefault) & ","
                strQuery &= FormatSQLString(UserId) & ")"
                cm.CommandText = strQuery
                cm.ExecuteNonQuery()
            Else
                strQuery = " UPDATE tblUserMenuTemplates  SET"
                strQuery &= " Name = " & FormatSQLString(Name) & ","
                strQuery &= " IsActive = " & FormatSQLString(IsActive) & ","
                strQuery &= " IsDefault = " & FormatSQLString(IsDefault)
                strQuery &= " WHERE UserMenuTemplateId = " & FormatSQLString(UserMenuTemplateId)
                cm.CommandText = strQuery
                cm.ExecuteNonQuery()
                strQuery = "DELETE FROM tblUserMenuTemplateOptions WHERE UserMenuTemplateId = " & UserMenuTemplateId.ToString
                cm.CommandText = strQuery
                cm.ExecuteNonQuery()
            End If
            ' Writes one option row per array element, including repeated or empty MenuIds; an
            ' empty array leaves the template with no options.
            For i = 0 To count - 1
                strQuery = "INSERT INTO tblUserMenuTemplateOptions (UserMenuTemplateId, MenuId) VALUES ( "
                strQuery &= FormatSQLString(UserMenuTemplateId) & ","
                strQuery &= FormatSQLString(MenuIdArray(i)) & ")"
                cm.CommandText = strQuery
                cm.ExecuteNonQuery()
            Next
            tr.Commit()
        Catch ex As Exception
            UserMenuTemplateId = -1
            tr.Rollback()
            Throw ex
        Finally
            cn.Close()
            cn.Dispose()
            cm.Dispose()
            tr.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Because of the inner join, a template with no option rows returns an empty table, without
    ''' its name or flags.
    ''' </summary>
    Public Function GetUserMenuTemplateOptions(ByVal UserMenuTemplateId As Integer) As DataTable
        Dim strQuery As String
        strQuery = " SELECT tblUserMenuTemplates.Name, tblUserMenuTemplates.IsActive, tblUserMenuTemplates.IsDefault, "
        strQuery &= " tblUserMenuTemplateOptions.UserMenuTemplateOptionId, tblUserMenuTemplateOptions.UserMenuTemplateId, tblUserMenuTemplateOptions.MenuId "
        strQuery &= " FROM tblUserMenuTemplates INNER JOIN tblUserMenuTemplateOptions ON "
        strQuery &= " tblUserMenuTemplates.UserMenuTemplateId = tblUserMenuTemplateOptions.UserMenuTemplateId"
        strQuery &= " WHERE tblUserMenuTemplateOptions.UserMenuTemplateId = " & UserMenuTemplateId.ToString
        Return GetDataTable(strQuery)
    End Function

    ''' <summary>
    ''' UserIds is placed inside IN (...) as given, so it must be a non-empty comma-separated list
    ''' of ids such as "3,7,12". The query runs through the caller's Command.
    ''' </summary>
    Public Function GetUsers(ByVal UserIds As String, ByRef Command As SqlCommand) As DataTable
        Dim strQuery As String
        strQuery = "SELECT * FROM qryUsers"
        strQuery &= " WHERE UserId IN (" & UserIds & ")"
        Return GetDataTable(strQuery, Command)
    End Function

    ''' <summary>
    ''' Per-user counterpart of GetPermission, reading tblUsersPermissions. User -1 gets full
    ''' access, no row gives pAccessDenied, and otherwise the stored PermissionId is returned as the
    ''' enum.
    ''' </summary>
    Public Function GetPermissionUser(ByVal UserId As Integer, ByVal MenuId As String) As Permissions
        Dim Permission As Permissions = Permissions.pAccessDenied
        Dim dt As New DataTable
        Dim r As DataRow
        Dim strQuery As String
        If UserId = -1 Then
            Return Permissions.pFullAccess
        End If

        strQuery = "SELECT PermissionId FROM tblUsersPermissions"
        strQuery &= " WHERE UserId = " & UserId.ToString
        strQuery &= " AND MenuId = '" & If(MenuId, String.Empty).Replace("'", "''") & "'"
        dt = GetDataTable(strQuery)
        If dt.Rows.Count > 0 Then
            Permission = CInt(dt.Rows(0).Item("PermissionId"))
        End If
        dt.Dispose()
        Return Permission
    End Function

    ''' <summary>
    ''' Per-user counterpart of HaveSpecialPermissions with the same Boolean.Parse rules: user -1
    ''' returns True and no row returns False.
    ''' </summary>
    Public Function HaveSpecialPermissionsUser(ByVal UserId As Integer, ByVal MenuId As String) As Boolean
        Dim Permission As Boolean = False
        Dim dt As New DataTable
        Dim r As DataRow
        Dim strQuery As String
        If UserId = -1 Then
            Return True
        End If
        strQuery = "SELECT SpecialPermissions FROM tblUsersPermissions"
        strQuery &= " WHERE UserId = " & UserId.ToString
        strQuery &= " AND MenuId = '" & If(MenuId, String.Empty).Replace("'", "''") & "'"
        dt = GetDataTable(strQuery)
        If dt.Rows.Count > 0 Then
            Permission = Boolean.Parse(CStr(dt.Rows(0).Item("SpecialPermissions")))
        End If
        dt.Dispose()
        Return Permission
    End Function

    ''' <summary>
    ''' Runs the procedure with a 300-second timeout and returns its first result set in a table
    ''' named "dtData"; Fill opens and closes the connection itself.
    ''' </summary>
    Public Function GetSubscriptionUserNotification(ByVal RecipientName As String) As DataTable
        Dim dt As New DataTable("dtData")
        Dim cm As New SqlCommand
        Dim sqlAdapter As SqlDataAdapter

        Using cn As New SqlConnection(ConnectionString)
            cm.Connection = cn
            cm.CommandTimeout = 300
            cm.CommandText = "GetSubscriptionUserNotification"
            cm.CommandType = CommandType.StoredProcedure
            cm.Parameters.AddWithValue("@RecipientName", RecipientName)
            sqlAdapter = New SqlDataAdapter(cm)
            sqlAdapter.Fill(dt)
        End Using

        Return dt
    End Function

    ''' <summary>
    ''' The scalar function's result is converted to text and parsed, so it must read as "True" or
    ''' "False" or Boolean.Parse throws.
    ''' </summary>
    Public Function ValidateUserProductsRestricted(ByVal UserId As Integer) As Boolean
        Return Boolean.Parse(CStr(GetScalar("SELECT [dbo].[GetUserProductsRestricted](" & UserId.ToString & ")")))
    End Function

    ''' <summary>
    ''' Opens the connection itself, so Fill leaves it open. Finally then closes it whether Fill
    ''' succeeded or threw, and exceptions are rethrown unchanged.
    ''' </summary>
    Public Function GetSystemMovementsByUserId(ByVal UserId As Integer) As DataTable
        Dim cn As New SqlConnection(ConnectionString)
        Dim cm As New SqlCommand
        Dim dt As New DataTable
        Dim da As New SqlDataAdapter
        Try
            cm.CommandType = CommandType.StoredProcedure
            cm.CommandText = "GetSystemMovementsByUserId"
            cm.Parameters.AddWithValue("@UserId", UserId)
            cm.Connection = cn
            da.SelectCommand = cm
            If cm.Connection.State = ConnectionState.Closed Then
                cm.Connection.Open()
            End If
            da.Fill(dt)
            Return dt
        Catch ex As Exception
            Throw
        Finally
            If cm.Connection.State = ConnectionState.Open Then
                cm.Connection.Close()
            End If
            cm.Dispose()
            da.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Same pattern as GetSystemMovementsByUserId, with the group id as the procedure's only
    ''' parameter.
    ''' </summary>
    Public Function GetSystemMovementsByUserGroupId(ByVal UserGroupId As Integer) As DataTable
        Dim cn As New SqlConnection(ConnectionString)
        Dim cm As New SqlCommand
        Dim dt As New DataTable
        Dim da As New SqlDataAdapter
        Try
            cm.CommandType = CommandType.StoredProcedure
            cm.CommandText = "GetSystemMovementsByUserGroupId"
            cm.Parameters.AddWithValue("@UserGroupId", UserGroupId)
            cm.Connection = cn
            da.SelectCommand = cm
            If cm.Connection.State = ConnectionState.Closed Then
                cm.Connection.Open()
            End If
            da.Fill(dt)
            Return dt
        Catch ex As Exception
            Throw
        Finally
            If cm.Connection.State = ConnectionState.Open Then
                cm.Connection.Close()
            End If
            cm.Dispose()
            da.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Registers the session id for the user through the FederatedSecurity.CreateUsersSessions
    ''' procedure. Errors propagate to the caller after the connection is closed.
    ''' </summary>
    Public Sub CreateUsersSession(ByVal sessionId As Guid, ByVal userId As Integer)
        Dim cn As New SqlConnection(ConnectionString)
        Dim cm As New SqlCommand
        Try
            cm.Connection = cn
            cm.CommandType = CommandType.StoredProcedure
            cm.CommandText = "FederatedSecurity.CreateUsersSessions"
            cm.Parameters.AddWithValue("@UserId", userId)
            cm.Parameters.AddWithValue("@UserSessionId", sessionId)
            If cm.Connection.State = ConnectionState.Closed Then
                cm.Connection.Open()
            End If
            cm.ExecuteNonQuery()
        Finally
            If cm.Connection.State = ConnectionState.Open Then
                cm.Connection.Close()
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Looks the user up through the GetUserByEmailOrIdentifier procedure, passing the identifier,
    ''' email, company and offset text unchanged. It fills the same ByRef outputs as LogIn from the
    ''' first row. No row returns False and leaves the outputs untouched. Unlike LogIn, it runs no
    ''' UPDATE itself and returns no email.
    ''' </summary>
    Public Function GetUserByEmailOrIdentifier(ByVal Identifier As Guid, ByVal Email As String, ByVal CompanyId As Integer, ByRef UserId As Integer, ByRef GroupId As Integer, ByRef Name As String, ByRef EmployeeId As Integer, ByRef SpecialPermissions As Boolean, ByRef UserGroupRole As String, ByVal UTCOffset As String) As Boolean
        Dim cm As New SqlCommand
        Dim dt As New DataTable
        Dim da As New SqlDataAdapter
        Dim UserLoggedIn As Boolean = False
        Try
            Using cn As New SqlConnection(ConnectionString)
                cm.CommandType = CommandType.StoredProcedure
                cm.CommandText = "GetUserByEmailOrIdentifier"
                cm.Parameters.AddWithValue("@Identifier", Identifier)
                cm.Parameters.AddWithValue("@Email", Email)
                cm.Parameters.AddWithValue("@CompanyId", CompanyId)
                cm.Parameters.AddWithValue("@OffSet", UTCOffset)
                cm.Connection = cn
                da.SelectCommand = cm
                If cm.Connection.State = ConnectionState.Closed Then
                    cm.Connection.Open()
                End If
                da.Fill(dt)
                If cm.Connection.State = ConnectionState.Open Then
                    cm.Connection.Close()
                End If
            End Using

            If dt.Rows.Count > 0 Then
                GroupId = CInt(dt.Rows(0).Item("UserGroupId"))
                UserId = CInt(dt.Rows(0).Item("UserId"))
                Name = CStr(dt.Rows(0).Item("Name")).Trim
                EmployeeId = CInt(dt.Rows(0).Item("EmployeeId"))
                UserGroupRole = dt.Rows(0).Item("UserGroupRole").ToString()
                Try
                    SpecialPermissions = CBool(dt.Rows(0).Item("SpecialPermissions"))
                Catch ex As Exception
                    SpecialPermissions = False
                End Try
                UserLoggedIn = True
            End If
            Return UserLoggedIn
        Catch ex As Exception
            Throw
        Finally
            ' The Using block has already disposed and closed the connection, so this check finds
            ' it closed. The table is disposed only after its values have been copied into the
            ' outputs.
            If cm.Connection.State = ConnectionState.Open Then
                cm.Connection.Close()
            End If
            dt.Dispose()
            cm.Dispose()
            da.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Delegates to GetDataTableInStoredProcedure with the user id as the only parameter.
    ''' </summary>
    Public Function GetUserBookmarksByUserId(ByVal UserId As Integer) As DataTable
        Dim procName As String = "[dbo].[GetUserBookmarksByUserId]"
        Dim parameters As SqlParameter() = {
            New SqlParameter("@UserId", UserId)
        }
        Return GetDataTableInStoredProcedure(procName, parameters)
    End Function

    ''' <summary>
    ''' Returns whatever result set the SaveUserBookmark procedure produces, as a DataTable.
    ''' </summary>
    Public Function SaveUserBookmark(ByVal userId As Integer, ByVal menuItemId As String, ByVal fullPathItem As String) As DataTable
        Dim procName As String = "[dbo].[SaveUserBookmark]"
        Dim parameters As SqlParameter() = {
            New SqlParameter("@UserId", userId),
            New SqlParameter("@MenuId", menuItemId),
            New SqlParameter("@ModulePath", fullPathItem)
        }
        Return GetDataTableInStoredProcedure(procName, parameters)
    End Function

    ''' <summary>
    ''' Returns help entries for one application, oldest CreationDate first. Active entries are
    ''' returned by default, inactive ones when activeManuals is False. The application name is
    ''' quoted with its apostrophes doubled.
    ''' </summary>
    Public Function GetHelpUser(ByVal typeApplication As String, Optional ByVal activeManuals As Boolean = True) As DataTable
        Dim fieldsToSelect = "UserApplicationHelpId, Help_ES, Help_EN, CreationDate, ExpirationDate, Active, Steps, ModuleFileName, Description_EN, Description_ES"
        Dim activeValue = IIf(activeManuals, "1", "0")
        Dim query = String.Format("SELECT {0} FROM tblUserApplicationHelp WHERE Active = {1} AND [Application] = '{2}' ORDER BY CreationDate ASC ", fieldsToSelect, activeValue, If(typeApplication, String.Empty).Replace("'", "''"))
        Return GetDataTable(query)
    End Function

End Class
