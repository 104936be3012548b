Imports JalriNo.BusinessEntities
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Common.DataAccess
Imports System.Data.SqlClient
Imports JalriNo.Integration.Core

Public Class DBManagerUsers
    Inherits DBManagerCommon

#Region " Constructors "

    ''' <summary>
    ''' Each method below opens its own SqlConnection from the inherited ConnString
    ''' (GenerateUserToken reads connectionString instead), so no connection is held open between
    ''' calls.
    ''' </summary>
    Public Sub New(ByVal ConnectionString As String, Optional ByVal GlobalConnectionString As String = "")
        MyBase.New(ConnectionString)
    End Sub


#End Region

    ''' <summary>
    ''' Maps the row the reader is on into a User without advancing the reader, so callers must call
    ''' Read and get True first. UserName, Password and Name are trimmed and go through CStr, which
    ''' throws InvalidCastException on DBNull, so those columns must be non-null. Email is the only
    ''' column given a fallback; it becomes "" when null. LogIn, GetUser, GetUserByUserName,
    ''' GetUserByName, GetUsers and GetUsersByUserGroup all build their User objects here, so a new
    ''' column added here reaches all of them.
    ''' </summary>
    Private Function LoadUser(ByVal DataReader As IDataReader) As User

        Dim User As New User

        ' UserId and UserGroupId are assigned without explicit conversion, so they rely on the
        ' reader value converting implicitly to the property types.
        User.Id = DataReader("UserId")
        User.UserName = CStr(DataReader("UserName")).Trim
        User.Password = CStr(DataReader("Password")).Trim
        User.CompleteName = CStr(DataReader("Name")).Trim
        User.Email = If(DataReader("Email") Is DBNull.Value, "", CStr(DataReader("Email")).Trim)
        User.UserGroupId = DataReader("UserGroupId")

        Return User

    End Function


    ''' <summary>
    ''' Looks up a user whose UserName and Password both equal the arguments, and returns Nothing
    ''' when no row matches. On a match it stamps the login time through StartLoggedIn before
    ''' returning. Query errors are rethrown here rather than turned into Nothing as in GetUser and
    ''' GetUserByUserName, so callers can tell a failed lookup from wrong credentials.
    ''' </summary>
    Public Function LogIn(ByVal UserName As String, ByVal Password As String) As User

        'we indicate which connection and which transaction we intend to use
        Dim Conn As New SqlClient.SqlConnection(ConnString)
        Dim Command As New SqlClient.SqlCommand
        Dim DataReader As SqlClient.SqlDataReader
        Dim User As User

        ' With TOP 1, if several rows share the same name and password, only the first row the
        ' server returns is loaded.
        Dim SQLCommand As String = "  SELECT TOP 1 * FROM tblUsers "
        SQLCommand += " WHERE UserName = " + DBManagerCommon.FormatSQLString(UserName)
        SQLCommand += " AND Password = " + DBManagerCommon.FormatSQLString(Password)

        ' Open runs before the Try, so a connection failure goes straight to the caller without
        ' passing through the Finally.
        Conn.Open()
        Command.Connection = Conn
        Command.CommandText = SQLCommand

        Try
            DataReader = Command.ExecuteReader

            If DataReader.Read Then

                User = LoadUser(DataReader)
                ' StartLoggedIn opens a second connection while this reader is still open. Its
                ' Boolean result is ignored, so a failed timestamp update does not stop the login
                ' from returning the user.
                Me.StartLoggedIn(User.Id)
            Else

                User = Nothing

            End If

        Catch Ex As Exception

            ' A bare Throw keeps the original stack trace, and the Finally below still closes the
            ' reader and connection.
            Throw

        Finally

            ' DataReader stays Nothing when ExecuteReader itself threw, which is why it is checked
            ' before closing.
            If DataReader IsNot Nothing AndAlso Not DataReader.IsClosed Then
                DataReader.Close()
                DataReader.Dispose()
            End If

            Conn.Close()
            Conn.Dispose()
            Command.Dispose()

        End Try

        Return User

    End Function


    ''' <summary>
    ''' Loads one user by numeric id and, like LogIn, stamps the login time on a hit. Any exception
    ''' while reading, including a mapping failure in LoadUser, is caught and reported as Nothing,
    ''' so a missing user and a database error look the same to the caller.
    ''' </summary>
    Public Function GetUser(ByVal UserId As Integer) As User

        'we indicate which connection and which transaction we intend to use
        Dim Conn As New SqlClient.SqlConnection(ConnString)
        Dim Command As New SqlClient.SqlCommand
        Dim DataReader As SqlClient.SqlDataReader
        Dim User As User

        Dim SQLCommand As String = "  SELECT * FROM tblUsers "
        SQLCommand += " WHERE UserId= " + DBManagerCommon.FormatSQLString(UserId)

        Conn.Open()
        Command.Connection = Conn
        Command.CommandText = SQLCommand

        Try
            DataReader = Command.ExecuteReader

            If DataReader.Read Then

                User = LoadUser(DataReader)
                Me.StartLoggedIn(User.Id)
            Else

                User = Nothing

            End If

        Catch Ex As Exception

            ' Because the error is swallowed, the caller only sees Nothing; the Finally still
            ' releases the reader and connection.
            User = Nothing

        Finally

            If DataReader IsNot Nothing AndAlso Not DataReader.IsClosed Then
                DataReader.Close()
                DataReader.Dispose()
            End If

            Conn.Close()
            Conn.Dispose()
            Command.Dispose()

        End Try

        Return User

    End Function

    ''' <summary>
    ''' Writes the server's current time (GETDATE) into StartLoggedIn for the given user. It returns
    ''' True whenever the UPDATE runs without error, even if no row has that UserId, and returns
    ''' False only when execution throws. Opening the connection happens before the Try, so a
    ''' failure there throws instead of returning False.
    ''' </summary>
    Public Function StartLoggedIn(ByVal UserId As Integer) As Boolean

        'we indicate which connection and which transaction we intend to use
        Dim Conn As New SqlClient.SqlConnection(ConnString)
        Dim Command As New SqlClient.SqlCommand
        Dim SQLStr As String

        SQLStr = "UPDATE tblUsers SET StartLoggedIn = GETDATE() "
        SQLStr &= " WHERE UserId = " & UserId.ToString
        Conn.Open()
        Command.Connection = Conn
        Command.CommandText = SQLStr

        Try
            Command.ExecuteNonQuery()
            Return True
        Catch Ex As Exception
            Return False
        Finally
            Conn.Close()
            Conn.Dispose()
            Command.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Reads the SpecialPermissions flag of a user group. ExecuteScalar returns Nothing when the
    ''' group does not exist, and CBool(Nothing) is False, so an unknown group reads as having no
    ''' special permissions. A DBNull value makes CBool throw, and the Catch turns that into False
    ''' too.
    ''' </summary>
    Public Function HasSpecialPermissions(ByVal UserGroupId As Integer) As Boolean

        'we indicate which connection and which transaction we intend to use
        Dim Conn As New SqlClient.SqlConnection(ConnString)
        Dim Command As New SqlClient.SqlCommand
        Dim SQLStr As String

        SQLStr = "SELECT SpecialPermissions FROM tblUserGroups "
        SQLStr &= " WHERE UserGroupId = " & UserGroupId.ToString
        Conn.Open()
        Command.Connection = Conn
        Command.CommandText = SQLStr

        Try
            Return CBool(Command.ExecuteScalar)
        Catch Ex As Exception
            Return False
        Finally
            Conn.Close()
            Conn.Dispose()
            Command.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Appends one row to tblUserAccessing recording which menu entry and resource a user opened,
    ''' stamped with server time. GetNextId computes the key first on its own connection, and the
    ''' INSERT then runs on this one, so no transaction joins the two steps. Returns False instead
    ''' of throwing when the INSERT fails.
    ''' </summary>
    Public Function RegisterUserAccess(UserId As Integer, UserName As String, MenuId As String, ResourcePath As String, MenuCaption As String) As Boolean
        Dim Conn As New SqlClient.SqlConnection(ConnString)
        Dim Command As New SqlClient.SqlCommand

        Dim Id As Integer
        Dim SQLStr As String = ""

        ' For example, if the highest UserAccessId is 41 the new row gets 42. On an empty table,
        ' or on any error inside GetNextId, the key is 0.
        Id = GetNextId("tblUserAccessing", "UserAccessId")
        SQLStr = "INSERT INTO tblUserAccessing (UserAccessId, UserId, UserName, LogDate, MenuId, ResourcePath, MenuCaption) "
        SQLStr &= " VALUES ( "
        SQLStr &= Id.ToString & ","
        SQLStr &= UserId.ToString & ","
        SQLStr += DBManagerCommon.FormatSQLString(UserName) + ","
        SQLStr &= "GETDATE(),"
        SQLStr += DBManagerCommon.FormatSQLString(MenuId) + ","
        SQLStr += DBManagerCommon.FormatSQLString(ResourcePath) + ","
        SQLStr += DBManagerCommon.FormatSQLString(MenuCaption) + ")"

        Conn.Open()
        Command.Connection = Conn
        Command.CommandText = SQLStr

        Try
            Command.ExecuteNonQuery()
            Return True
        Catch Ex As Exception
            Return False
        Finally
            Conn.Close()
            Command.Dispose()
            Conn.Dispose()
        End Try

    End Function


    ''' <summary>
    ''' Returns every user of the group sorted by Name, or an empty list when the group has none.
    ''' Errors while reading are rethrown, so the caller gets either the full list or an exception,
    ''' never a partial list.
    ''' </summary>
    Public Function GetUsersByUserGroup(ByVal UserGroupId As Integer) As List(Of User)
        'we indicate which connection and which transaction we intend to use
        Dim Conn As New SqlClient.SqlConnection(ConnString)
        Dim Command As New SqlClient.SqlCommand
        Dim DataReader As SqlClient.SqlDataReader
        Dim Users As List(Of User) = New List(Of User)

        Dim SQLCommand As String = "  SELECT * FROM tblUsers "
        SQLCommand &= " WHERE UserGroupId = " & UserGroupId.ToString
        SQLCommand &= " ORDER BY Name "

        Conn.Open()
        Command.Connection = Conn
        Command.CommandText = SQLCommand

        Try
            DataReader = Command.ExecuteReader

            While DataReader.Read

                Users.Add(LoadUser(DataReader))

            End While

        Catch Ex As Exception
            Users = Nothing
            Throw Ex
        Finally

            If DataReader IsNot Nothing AndAlso Not DataReader.IsClosed Then
                DataReader.Close()
                DataReader.Dispose()
            End If

            Conn.Close()
            Conn.Dispose()
            Command.Dispose()
        End Try

        Return Users

    End Function

    ''' <summary>
    ''' Returns every row of tblUsers as a User, sorted by Name. EncryptUserPasswords takes its
    ''' input from here, so the passwords it sees have already been trimmed by LoadUser.
    ''' </summary>
    Public Function GetUsers() As List(Of User)
        'we indicate which connection and which transaction we intend to use
        Dim Conn As New SqlClient.SqlConnection(ConnString)
        Dim Command As New SqlClient.SqlCommand
        Dim DataReader As SqlClient.SqlDataReader
        Dim Users As List(Of User) = New List(Of User)

        Dim SQLCommand As String = "  SELECT * FROM tblUsers "
        SQLCommand &= " ORDER BY Name "

        Conn.Open()
        Command.Connection = Conn
        Command.CommandText = SQLCommand

        Try
            DataReader = Command.ExecuteReader

            While DataReader.Read

                Users.Add(LoadUser(DataReader))

            End While

        Catch Ex As Exception
            Users = Nothing
            Throw Ex
        Finally

            If DataReader IsNot Nothing AndAlso Not DataReader.IsClosed Then
                DataReader.Close()
                DataReader.Dispose()
            End If

            Conn.Close()
            Conn.Dispose()
            Command.Dispose()
        End Try

        Return Users

    End Function
    ''' <summary>
    ''' Builds the grid query over qryUsers, excluding rows with CompanyId -1 and always sorting by
    ''' UserGroup first. A caller-chosen SortBy is appended only after it is checked against the
    ''' view's real columns. SortMode is appended only when it equals ASC or DESC after trimming and
    ''' upper-casing.
    ''' </summary>
    Function GetManagerUsers(ByVal SortBy As String, ByVal SortMode As String) As DataTable
        Dim SQLCommand As String

        SQLCommand = "SELECT * FROM qryUsers"
        SQLCommand += " WHERE CompanyId <> -1 "
        SQLCommand += " ORDER BY UserGroup"

        Dim SortColumn As String = If(SortBy, String.Empty).Trim
        If SortColumn.Length > 0 Then
            ' TOP 0 returns no rows but still fills the column schema, which gives the list of
            ' valid column names without reading any data.
            Dim Schema As DataTable = GetDataTable("SELECT TOP 0 * FROM qryUsers")
            If Schema IsNot Nothing AndAlso Schema.Columns.Contains(SortColumn) Then
                ' The column name is taken from the schema rather than from SortBy, wrapped in
                ' brackets with any ] doubled. For example, SortBy " Name " with SortMode "desc"
                ' gives "ORDER BY UserGroup, [Name] DESC". SortMode "down" is dropped, leaving the
                ' server's default ascending order.
                SQLCommand += ", [" & Schema.Columns(SortColumn).ColumnName.Replace("]", "]]") & "]"

                ' Direction is only read when the column passed the check, so a valid SortMode
                ' with an unknown SortBy adds nothing.
                Dim Direction As String = If(SortMode, String.Empty).Trim.ToUpperInvariant
                If Direction = "ASC" OrElse Direction = "DESC" Then
                    SQLCommand += " " & Direction
                End If
            End If
        End If

        Return GetDataTable(SQLCommand)

    End Function
    ''' <summary>
    ''' Replaces each stored password in tblUsers with the value EncryptPassword returns for it
    ''' under the "Security" argument. Users are read first through GetUsers on a separate
    ''' connection, then all UPDATEs run in one transaction. Either every password is rewritten or,
    ''' on the first failure, none are and the exception is rethrown. Each run transforms whatever
    ''' is stored at that moment, so a second run takes the output of the first as its input.
    ''' </summary>
    Public Sub EncryptUserPasswords()
        Dim Conn As New SqlClient.SqlConnection(ConnString)
        Dim Command As New SqlClient.SqlCommand
        Dim Transaction As SqlClient.SqlTransaction
        Dim SQLCommand As String
        Dim Users As List(Of User) = New List(Of User)
        Dim EncryptedPassword As String
        Dim Namespace1 As String = "Security"

        Users = Me.GetUsers
        'we first open the connection in which we are going to run the series of
        'INSERT and UPDATE Commands
        Conn.Open()

        'we start a transaction on this connection
        Transaction = Conn.BeginTransaction
        ' Every UPDATE in the loop reuses this one command, so all of them enlist in the same
        ' transaction; only CommandText changes per user.
        Command.Connection = Conn
        Command.Transaction = Transaction

        Try
            For Each User As User In Users
                EncryptedPassword = EncryptPassword(User.Password, Namespace1)
                SQLCommand = " UPDATE tblUsers SET Password = " + DBManagerCommon.FormatSQLString(EncryptedPassword)
                SQLCommand &= " WHERE UserId = " & User.Id.ToString
                Command.CommandText = SQLCommand
                Command.ExecuteNonQuery()
            Next

            'if we got here, we can safely commit the transaction
            Transaction.Commit()

        Catch Ex As Exception
            'we rollback the transaction
            Transaction.Rollback()
            ' The rollback undoes the UPDATEs already run for earlier users before the exception
            ' reaches the caller.
            Throw Ex
        Finally
            Conn.Close()
            Conn.Dispose()
            Command.Dispose()
        End Try
    End Sub


    ''' <summary>
    ''' Mirrors the local users in dtUsers into System.Users and links each one to SystemClient in
    ''' System.SystemClientsUsers, all in one transaction on one command. The first loop resolves or
    ''' creates a global user for each row, and the second makes sure a client link exists for each.
    ''' An optional DELETE then removes the links listed in usersGlobalIdsToDelete. Any exception
    ''' rolls everything back, and the method returns Nothing instead of throwing. dtUsers must
    ''' supply UserName, Password, Name and GlobalId columns.
    ''' </summary>
    Function SynchornizeVendorAndUsers(ByVal dtUsers As DataTable, ByVal SystemClient As BusinessEntities.SystemClient, ByVal usersGlobalIdsToDelete As String) As List(Of BusinessEntities.SystemUsers)

        Dim Conn As New SqlClient.SqlConnection(ConnString)
        Dim Command As New SqlClient.SqlCommand
        Dim Transaction As SqlClient.SqlTransaction
        Dim SQLCommand As String
        Dim dtGlobalUsers As New DataTable
        Dim difference As Integer
        Dim systemUsers As New List(Of BusinessEntities.SystemUsers)
        Dim dr As BusinessEntities.SystemUsers
        Dim drClientUser As BusinessEntities.SystemClientUsers
        Dim SystemClientUsers As New List(Of BusinessEntities.SystemClientUsers)
        Dim GlobalUserName As String
        Dim IsDifferent As Boolean
        Dim index As Integer

        Try

            ' Open and BeginTransaction are inside the Try, so a failure there is also reported as
            ' Nothing. Transaction may still be unset at that point, hence the IsNot Nothing test
            ' in the Catch.
            Conn.Open()
            Transaction = Conn.BeginTransaction

            With Command
                .Connection = Conn
                .CommandType = CommandType.Text
                .Transaction = Transaction
            End With

            'Set temporary system users
            For Each rowCustomerUsers As DataRow In dtUsers.Rows

                GlobalUserName = rowCustomerUsers("UserName").ToString.Trim
                dr = New BusinessEntities.SystemUsers


                'set criteria to get global user names
                IsDifferent = True

                ' Passing True restricts the lookup to an exact UserName match, so a row comes
                ' back only when the name already exists globally. That row also carries its
                ' DIFFERENCE score against the name.
                dtGlobalUsers = GetGlobalSystemUsersDataTable(GlobalUserName, Command, IsDifferent)

                'First value of the  is the most similar 
                If dtGlobalUsers.Rows.Count < 1 Then
                    ' Worked cases: no global row gives 0, and a new global user is created. A row
                    ' plus a non-null GlobalId forces 4, and the GlobalId is reused. A row with a
                    ' null GlobalId uses its DIFFERENCE score (0 to 4, 4 closest). A non-null
                    ' GlobalId with no matching global row still gives 0, so a new user is created
                    ' and that GlobalId goes unused.
                    difference = 0
                Else
                    difference = dtGlobalUsers.Rows(0)("Difference")
                    If Not rowCustomerUsers("GlobalId") Is DBNull.Value Then
                        difference = 4
                    End If

                End If

                index = 0

                'Because the difference is 3 or less (less than 75% of acurracy), then no similiarities found create a new one
                If difference < 4 Then

                    ' An empty UserId tells InsertGlobalSystemUsers to INSERT a new row under a
                    ' fresh NEWID; a non-empty one makes it UPDATE instead.
                    dr.UserId = ""
                    dr.SystemClient = SystemClient
                    dr.UserName = rowCustomerUsers("UserName").ToString.Trim
                    dr.Password = rowCustomerUsers("Password").ToString.Trim
                    dr.DisplayName = rowCustomerUsers("Name").ToString.Trim
                    dr.IsActive = True
                    dr.CreationUtcDate = DateTime.UtcNow
                    dr.DateOffSet = 1
                    ' dr is replaced by the returned object, which carries the generated UserId
                    ' that the linking loop below needs.
                    dr = InsertGlobalSystemUsers(dr, Command)


                Else
                    ' A stored GlobalId takes precedence over the matched row's UserId.
                    If Not rowCustomerUsers("GlobalId") Is DBNull.Value Then
                        dr.UserId = rowCustomerUsers("GlobalId").ToString.Trim
                    Else
                        dr.UserId = dtGlobalUsers.Rows(0)("UserId").ToString
                    End If

                    dr.SystemClient = SystemClient
                    dr.UserName = rowCustomerUsers("UserName").ToString.Trim
                    dr.Password = rowCustomerUsers("Password").ToString.Trim
                    dr.DisplayName = rowCustomerUsers("Name").ToString.Trim
                    ' With a non-empty UserId this call takes the UPDATE branch, which writes only
                    ' UserName and DisplayName of the existing global user.
                    dr = InsertGlobalSystemUsers(dr, Command)

                End If

                'Add all user managed
                systemUsers.Add(dr)

            Next


            ' This loop runs only after every row has been resolved, so each user here already has
            ' a global UserId.
            For Each user As BusinessEntities.SystemUsers In systemUsers
                drClientUser = New BusinessEntities.SystemClientUsers
                'Insert global clients user 
                drClientUser = GetGlobalSystemClientUser(user, SystemClient, Command)
                ' GetGlobalSystemClientUser returns a freshly constructed entity when no link row
                ' exists. A Nothing SystemClientUserId is read as that case, and a new non-owner
                ' link is inserted.
                If Not drClientUser.SystemClientUserId Is Nothing Then
                    SystemClientUsers.Add(drClientUser)
                Else

                    drClientUser = New BusinessEntities.SystemClientUsers
                    ' Writes through SystemClient and SystemUser of the new entity without
                    ' creating them, relying on the same construction LoadSystemClientUsers uses.
                    drClientUser.SystemClient.SystemClientId = SystemClient.SystemClientId
                    drClientUser.SystemUser.UserId = user.UserId
                    drClientUser.IsOwner = False

                    drClientUser = InsertGlobalSystemClientUser(drClientUser, Command)
                    SystemClientUsers.Add(drClientUser)

                End If

            Next


            If usersGlobalIdsToDelete.Length > 0 Then

                ' usersGlobalIdsToDelete goes into the IN list as given, so it must already be a
                ' comma-separated list of SQL literals. A Nothing value makes Length throw, which
                ' ends in rollback and a Nothing result.
                SQLCommand = " DELETE FROM System.SystemClientsUsers WHERE SystemClientId = " + FormatSQLString(SystemClient.SystemClientId) + " AND UserId  IN (" + usersGlobalIdsToDelete + ")"
                Command.CommandText = SQLCommand
                Command.ExecuteNonQuery()

            End If


            'Commit transaction
            Transaction.Commit()


        Catch Ex As Exception
            'we rollback the transaction
            If Transaction IsNot Nothing Then Transaction.Rollback()
            ' The exception is swallowed here, so Nothing is the only failure signal the caller
            ' gets.
            systemUsers = Nothing
        Finally
            Conn.Close()
            Conn.Dispose()
            Command.Dispose()
        End Try


        Return systemUsers

    End Function

    ''' <summary>
    ''' Gives the link a new GUID from GetNewID on the caller's command, then inserts it, so both
    ''' statements run in whatever transaction that command carries. Only CommandText of the ByRef
    ''' command is changed. Returns the same entity with its new SystemClientUserId set.
    ''' </summary>
    Function InsertGlobalSystemClientUser(SystemClientUsers As BusinessEntities.SystemClientUsers, ByRef Command As SqlClient.SqlCommand) As BusinessEntities.SystemClientUsers

        Dim SQLCommand As String

        Try
            'Get new ID for Global System Client Users
            SystemClientUsers.SystemClientUserId = Me.GetNewID(Command)

            'insert Global System Client Users
            SQLCommand = " INSERT INTO System.SystemClientsUsers (SystemClientUserId,"
            SQLCommand &= " SystemClientId,"
            SQLCommand &= " UserId,"
            SQLCommand &= " IsOwner) VALUES ("

            SQLCommand += DBManagerCommon.FormatSQLString(SystemClientUsers.SystemClientUserId) + ","
            SQLCommand += DBManagerCommon.FormatSQLString(SystemClientUsers.SystemClient.SystemClientId) + ","
            SQLCommand += DBManagerCommon.FormatSQLString(SystemClientUsers.SystemUser.UserId) + ","
            SQLCommand += DBManagerCommon.FormatSQLString(SystemClientUsers.IsOwner) + ")"

            Command.CommandText = SQLCommand
            Command.ExecuteNonQuery()

        Catch Ex As Exception

            Throw Ex

        End Try

        Return SystemClientUsers

    End Function


    ''' <summary>
    ''' Chooses between INSERT and UPDATE by UserId. An empty value, or Nothing (which VB's string =
    ''' treats as equal to ""), gets a new GUID and a full INSERT into System.Users. Any other value
    ''' updates UserName and DisplayName of that row. Both paths run on the caller's command and
    ''' transaction, and the entity is returned with UserId filled in.
    ''' </summary>
    Function InsertGlobalSystemUsers(SystemUser As BusinessEntities.SystemUsers, ByRef Command As SqlClient.SqlCommand) As BusinessEntities.SystemUsers

        Dim SQLCommand As String

        Try
            'Get new ID for Global system users
            If SystemUser.UserId = "" Then
                SystemUser.UserId = Me.GetNewID(Command)

                'insert Global System Client Users
                SQLCommand = " INSERT INTO System.Users (UserId,"
                SQLCommand &= " SystemClientId,"
                SQLCommand &= " UserName,"
                SQLCommand &= " Password,"
                SQLCommand &= " DisplayName,"
                SQLCommand &= " PersonId,"
                SQLCommand &= " IsActive,"
                SQLCommand &= " CreationUtcDate,"
                SQLCommand &= " DateOffset,"
                SQLCommand &= " DateTimeZone) VALUES ("

                SQLCommand += DBManagerCommon.FormatSQLString(SystemUser.UserId) + ","
                SQLCommand += DBManagerCommon.FormatSQLString(SystemUser.SystemClient.SystemClientId) + ","
                SQLCommand += DBManagerCommon.FormatSQLString(SystemUser.UserName) + ","
                SQLCommand += DBManagerCommon.FormatSQLString(SystemUser.Password) + ","
                SQLCommand += DBManagerCommon.FormatSQLString(SystemUser.DisplayName) + ","
                SQLCommand += DBManagerCommon.FormatSQLString(SystemUser.PersonId) + ","
                SQLCommand += DBManagerCommon.FormatSQLString(SystemUser.IsActive) + ","
                SQLCommand += DBManagerCommon.FormatSQLString(SystemUser.CreationUtcDate) + ","
                SQLCommand += DBManagerCommon.FormatSQLString(SystemUser.DateOffSet) + ","
                SQLCommand += DBManagerCommon.FormatSQLString(SystemUser.DateTimeZone) + ")"

                Command.CommandText = SQLCommand
                Command.ExecuteNonQuery()

            Else

                SQLCommand = " UPDATE System.Users SET " +
                    " UserName=" + DBManagerCommon.FormatSQLString(SystemUser.UserName) +
                    ",DisplayName = " + DBManagerCommon.FormatSQLString(SystemUser.DisplayName) +
                    " WHERE UserId = " + DBManagerCommon.FormatSQLString(SystemUser.UserId)

                Command.CommandText = SQLCommand
                Command.ExecuteNonQuery()

            End If

        Catch Ex As Exception

            Throw Ex

        End Try

        Return SystemUser

    End Function

    ''' <summary>
    ''' Uses the caller's command, so the NEWID query joins its transaction and replaces its
    ''' CommandText. ExecuteScalar runs up to three times: twice for the Nothing and DBNull checks
    ''' and once more for the returned value. The GUID returned therefore comes from the last
    ''' execution, not from the ones checked. Returns "" only when the server gives Nothing or
    ''' DBNull.
    ''' </summary>
    Protected Function GetNewID(ByVal Command As SqlClient.SqlCommand) As String

        Command.CommandText = "SELECT NEWID()"

        If Command.ExecuteScalar() Is Nothing OrElse Command.ExecuteScalar Is DBNull.Value Then
            Return ""
        Else
            Return Command.ExecuteScalar().ToString()
        End If
    End Function


    ''' <summary>
    ''' Returns at most one System.Users row plus a "difference" column holding SQL Server's
    ''' DIFFERENCE score of the SOUNDEX codes (0 to 4, higher is closer). With Mode False it is the
    ''' closest-sounding user in the whole table; of rows scoring 2 and 4, the 4 row is returned.
    ''' With Mode True only exact UserName matches qualify, so the result is empty or that user.
    ''' Runs on the caller's command and transaction through GetDataTable.
    ''' </summary>
    Public Function GetGlobalSystemUsersDataTable(ByVal UserName As String, ByRef Command As SqlClient.SqlCommand, Optional ByVal Mode As Boolean = False) As DataTable
        Dim SQLCommand As String

        SQLCommand = " SELECT TOP(1) *, Difference(UserName, " + FormatSQLString(UserName) + ") AS difference From System.Users "

        If Mode Then
            SQLCommand += " WHERE UserName =" + FormatSQLString(UserName)
        End If

        SQLCommand += " ORDER BY Difference(UserName," + FormatSQLString(UserName) + ") DESC"

        Return GetDataTable(SQLCommand, Command)

    End Function

    ''' <summary>
    ''' Reads the link between SystemClient and SystemUser from System.SystemClientsUsers on the
    ''' caller's command. If several rows match, the last one read wins; if none match, the freshly
    ''' constructed entity comes back unchanged.
    ''' </summary>
    Public Function GetGlobalSystemClientUser(SystemUser As BusinessEntities.SystemUsers, SystemClient As BusinessEntities.SystemClient, ByRef Command As SqlClient.SqlCommand) As BusinessEntities.SystemClientUsers

        Dim DataReader As SqlClient.SqlDataReader
        Dim dr As BusinessEntities.SystemClientUsers = New BusinessEntities.SystemClientUsers
        Dim SQLCommand As String

        SQLCommand = " SELECT *  FROM  System.SystemClientsUsers WHERE SystemClientId = " + FormatSQLString(SystemClient.SystemClientId)
        SQLCommand += " AND UserId = " + FormatSQLString(SystemUser.UserId)

        Command.CommandText = SQLCommand

        Try
            DataReader = Command.ExecuteReader
            While DataReader.Read
                dr = LoadSystemClientUsers(DataReader)
            End While

        Catch Ex As Exception
            Throw
        Finally

            ' Closing the reader matters beyond cleanup. The same connection runs more statements
            ' right after this, and ADO.NET refuses a new command on a connection while a reader
            ' on it is still open, unless multiple active result sets are enabled.
            If DataReader IsNot Nothing AndAlso Not DataReader.IsClosed Then
                DataReader.Close()
                DataReader.Dispose()
            End If

        End Try

        Return dr

    End Function

    ''' <summary>
    ''' Maps the current row into a SystemClientUsers. The id columns use ToString, so a DBNull
    ''' becomes "" rather than throwing.
    ''' </summary>
    Public Function LoadSystemClientUsers(ByVal DataReader As IDataReader) As BusinessEntities.SystemClientUsers

        Dim SystemClientUsers As New BusinessEntities.SystemClientUsers

        SystemClientUsers.SystemClientUserId = DataReader("SystemClientUserId").ToString
        SystemClientUsers.SystemClient.SystemClientId = DataReader("SystemClientId").ToString
        SystemClientUsers.SystemUser.UserId = DataReader("UserId").ToString
        SystemClientUsers.IsOwner = Cast(DataReader("IsOwner"), TypeCode.Boolean, False)

        Return SystemClientUsers

    End Function

    ''' <summary>
    ''' Finds a user by UserName alone and stamps the login time through StartLoggedIn on a hit.
    ''' Returns Nothing both when no row matches and when the query fails.
    ''' </summary>
    Public Function GetUserByUserName(ByVal UserName As String) As User

        'we indicate which connection and which transaction we intend to use
        Dim Conn As New SqlClient.SqlConnection(ConnString)
        Dim Command As New SqlClient.SqlCommand
        Dim DataReader As SqlClient.SqlDataReader
        Dim User As User

        Dim SQLCommand As String = "  SELECT TOP 1 * FROM tblUsers "
        SQLCommand += " WHERE UserName = " + DBManagerCommon.FormatSQLString(UserName)

        Conn.Open()
        Command.Connection = Conn
        Command.CommandText = SQLCommand

        Try
            DataReader = Command.ExecuteReader

            If DataReader.Read Then

                User = LoadUser(DataReader)
                Me.StartLoggedIn(User.Id)
            Else

                User = Nothing

            End If

        Catch Ex As Exception

            User = Nothing

        Finally

            If DataReader IsNot Nothing AndAlso Not DataReader.IsClosed Then
                DataReader.Close()
                DataReader.Dispose()
            End If

            Conn.Close()
            Conn.Dispose()
            Command.Dispose()

        End Try

        Return User

    End Function

    ''' <summary>
    ''' Matches the stored Name after RTRIM, so trailing spaces in the column do not block a match;
    ''' the argument itself is not trimmed here. Unlike the other single-user lookups, it does not
    ''' call StartLoggedIn. Errors come back as Nothing.
    ''' </summary>
    Public Function GetUserByName(ByVal Name As String) As User

        'we indicate which connection and which transaction we intend to use
        Dim Conn As New SqlClient.SqlConnection(ConnString)
        Dim Command As New SqlClient.SqlCommand
        Dim DataReader As SqlClient.SqlDataReader
        Dim User As User

        Dim SQLCommand As String = "  SELECT TOP 1 * FROM tblUsers "
        SQLCommand += " WHERE RTRIM(Name) = " + DBManagerCommon.FormatSQLString(Name)

        Conn.Open()
        Command.Connection = Conn
        Command.CommandText = SQLCommand

        Try
            DataReader = Command.ExecuteReader

            If DataReader.Read Then

                User = LoadUser(DataReader)
            Else

                User = Nothing

            End If

        Catch Ex As Exception

            User = Nothing

        Finally

            If DataReader IsNot Nothing AndAlso Not DataReader.IsClosed Then
                DataReader.Close()
                DataReader.Dispose()
            End If

            Conn.Close()
            Conn.Dispose()
            Command.Dispose()

        End Try

        Return User

    End Function

    ''' <summary>
    ''' Saves the user through dbo.SaveUsers and takes the procedure's scalar result as the user's
    ''' id. That id is written back to user.Id so SaveEventLogUsers can store subscriptions against
    ''' it. The event-log step uses its own connection after the procedure completes, so an error
    ''' there reaches the caller after the user row is already saved. The returned string is the
    ''' String.Empty set at the start.
    ''' </summary>
    Function SaveUser(user As User) As String

        Dim Conn As New SqlClient.SqlConnection(ConnString)
        Dim Command As New SqlClient.SqlCommand
        Dim Successful As Boolean = False
        Dim EncryptedPassword As String = String.Empty
        Dim userId As Integer

        Conn.Open()
        Command.Connection = Conn

        Try

            Command.CommandType = CommandType.StoredProcedure
            Command.CommandText = "dbo.SaveUsers"

            Command.Parameters.Add("@UserId", Convert.ToInt32(user.Id))
            Command.Parameters.Add("@Name", user.CompleteName)
            Command.Parameters.Add("@UserName", user.UserName)
            Command.Parameters.Add("@Password", user.Password)
            Command.Parameters.Add("@UserGroupId", Convert.ToInt32(user.UserGroupId))
            Command.Parameters.Add("@EmployeeId", Convert.ToInt32(user.EmployeeId))
            Command.Parameters.Add("@Comments", user.Comments)
            Command.Parameters.Add("@Email", user.Email)
            Command.Parameters.Add("@Culture", user.Culture)


            ' CInt of the scalar throws when the procedure returns no value or DBNull. That
            ' exception is rethrown before SaveEventLogUsers runs.
            userId = CInt(Command.ExecuteScalar)

            user.Id = userId
            SaveEventLogUsers(user)

        Catch Ex As Exception
            Throw Ex
        Finally
            Conn.Close()
            Command.Dispose()
        End Try

        Return EncryptedPassword

    End Function

    ''' <summary>
    ''' Counts users whose trimmed UserName equals the argument and returns the count as a DataSet
    ''' with one table holding a single UserCount row. For example, stored names "ana" and "ana  "
    ''' both count for "ana", giving 2. A Nothing argument is sent as "".
    ''' </summary>
    Public Function ValidateUser(UserName As String) As DataSet

        Dim Conn As New SqlClient.SqlConnection(ConnString)
        Dim Command As New SqlClient.SqlCommand
        Dim DataSet As New DataSet

        Command.Connection = Conn
        Command.Connection.Open()

        Try
            Command.CommandText = "SELECT COUNT(*) UserCount FROM tblusers WHERE RTRIM(UserName) = @UserName"
            Command.Parameters.AddWithValue("@UserName", If(UserName, String.Empty))
            Dim Adapter As New SqlClient.SqlDataAdapter(Command)
            Adapter.Fill(DataSet)

        Catch Ex As Exception

            Throw Ex

        Finally

            ' Fill on an already open connection leaves it open, so this branch normally runs and
            ' both closes the connection and disposes the command.
            If Conn.State = ConnectionState.Open Then
                Command.Connection.Close()
                Command.Dispose()
            End If

        End Try

        Return DataSet
    End Function

    ''' <summary>
    ''' Passes the six arguments unchanged to dbo.SaveUserOrUserGroupPermissions. It returns True
    ''' once the procedure has run and otherwise throws, so False is never returned.
    ''' </summary>
    Function SaveUserOrUserGroupPermissions(userId As Integer, userGroupId As Integer, menuId As String, permissionId As Integer, specialPermissions As Integer, saveType As Integer) As Boolean

        Dim Conn As New SqlClient.SqlConnection(ConnString)
        Dim Command As New SqlClient.SqlCommand
        Dim Successful As Boolean = False

        Conn.Open()
        Command.Connection = Conn

        Try

            Command.CommandType = CommandType.StoredProcedure
            Command.CommandText = "dbo.SaveUserOrUserGroupPermissions"

            Command.Parameters.Add("@UserId", userId)
            Command.Parameters.Add("@UserGroupId", userGroupId)
            Command.Parameters.Add("@MenuId", menuId)
            Command.Parameters.Add("@PermissionId", permissionId)
            Command.Parameters.Add("@SpecialPermissions", specialPermissions)
            Command.Parameters.Add("@SaveType", saveType)

            Command.ExecuteNonQuery()
            Successful = True

        Catch Ex As Exception
            Throw Ex
        Finally
            Conn.Close()
            Command.Dispose()
        End Try

        Return Successful

    End Function

    ''' <summary>
    ''' Syncs the user's event-log subscriptions through dbo.spSaveEventLogUsers, choosing a mode by
    ''' comparing the incoming count with what dbo.spGetEventLogUsers reports as stored.
    ''' RegisterType -1 sends every incoming subscription, one call each. RegisterType 0 makes a
    ''' single call with a comma-separated list of stored EventLogUserIds. Called from SaveUser once
    ''' user.Id holds the saved id.
    ''' </summary>
    Private Sub SaveEventLogUsers(ByVal user As User)

        Dim UserEventCount As Integer = user.EventLogUsers.Count
        Dim DBUserEventCount As Integer = 0
        Dim Successful As Boolean = True
        Dim DBUser As User
        Dim RegisterType As Integer = 0
        Dim DeleteEventIds As String = String.Empty

        Dim Conn As New SqlClient.SqlConnection(ConnString)
        Dim Command As New SqlClient.SqlCommand
        Dim Saved As Boolean = False


        Conn.Open()
        Command.Connection = Conn

        Try

            Command.CommandType = CommandType.StoredProcedure
            Command.CommandText = "dbo.spSaveEventLogUsers"

            DBUser = GetUserSuscriptionNotification(user)

            ' Worked cases: nothing stored, or an incoming count at least the stored count (3
            ' incoming vs 2 stored, or 2 vs 2), takes the -1 path. 1 incoming vs 3 stored takes
            ' the list path. Or evaluates both sides, so DBUser.EventLogUsers must be readable
            ' even when the first test is already True.
            If DBUser.EventLogUsers.Count = 0 Or user.EventLogUsers.Count >= DBUser.EventLogUsers.Count Then
                RegisterType = -1
            Else
                DBUserEventCount = DBUser.EventLogUsers.Count
            End If


            If RegisterType = -1 Then
                ' With zero incoming subscriptions this loop does not run, and nothing is sent.
                For idx As Integer = 0 To UserEventCount - 1
                    Command.Parameters.Add("@RegisterType", RegisterType)
                    Command.Parameters.Add("@EventLogUserId", user.EventLogUsers(idx).Id)
                    Command.Parameters.Add("@UserId", user.Id)
                    Command.Parameters.Add("@EventLogRecipientId", Convert.ToInt32(user.EventLogUsers(idx).EventLogRecipient.Id))
                    Command.Parameters.Add("@EventTypeId", Convert.ToInt32(user.EventLogUsers(idx).EventType))
                    Command.Parameters.Add("@CreationUtcDate", DateTime.UtcNow)
                    Command.Parameters.Add("@CreatedBy", user.CompleteName)
                    Command.ExecuteNonQuery()
                    ' Clearing after each call lets the next iteration add the same parameter
                    ' names again on the reused command.
                    Command.Parameters.Clear()
                Next
            Else

                For idx As Integer = 0 To DBUserEventCount - 1

                    ' With no incoming subscriptions, every stored id of the same user goes into
                    ' the list. Otherwise only stored entries whose recipient id and event type
                    ' equal some incoming entry are listed.
                    If UserEventCount = 0 Then

                        If DBUser.Id = user.Id Then
                            DeleteEventIds &= ","
                            DeleteEventIds &= DBUser.EventLogUsers(idx).Id.ToString
                        End If

                    Else
                        For i As Integer = 0 To UserEventCount - 1

                            If DBUser.Id = user.Id And DBUser.EventLogUsers(idx).EventLogRecipient.Id = user.EventLogUsers(i).EventLogRecipient.Id And _
                                DBUser.EventLogUsers(idx).EventType = user.EventLogUsers(i).EventType Then

                                DeleteEventIds &= ","
                                DeleteEventIds &= DBUser.EventLogUsers(idx).Id.ToString

                            End If

                        Next
                    End If

                Next

                ' Every id was added with a leading comma, so removing the first character turns
                ' ",5,9" into "5,9". An empty list is sent as "".
                If DeleteEventIds.Length > 0 Then DeleteEventIds = DeleteEventIds.Remove(0, 1)
                Command.Parameters.Add("@RegisterType", RegisterType)
                Command.Parameters.Add("@UserId", user.Id)
                Command.Parameters.Add("@EventLogUserIds", DeleteEventIds.ToString)
                Command.ExecuteNonQuery()
                Command.Parameters.Clear()
                DeleteEventIds = String.Empty

            End If

        Catch Ex As Exception
            Throw Ex
        Finally
            Conn.Close()
            Command.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Returns MAX(IdName) + 1 from tableName, with both names pasted into the SQL, so they must be
    ''' plain table and column names like those RegisterUserAccess passes. On an empty table MAX is
    ''' NULL, the reader yields DBNull whose ToString is "", and the result is 0. Any exception is
    ''' swallowed and the Integer default 0 is returned. Example: a highest id of 41 returns 42.
    ''' </summary>
    Private Function GetNextId(ByVal tableName As String, ByVal IdName As String) As Integer

        Dim dr As SqlClient.SqlDataReader
        Dim nextId As Integer
        Dim Command As New SqlClient.SqlCommand
        Dim SQLStr As String
        Dim Conn As New SqlClient.SqlConnection(ConnString)

        SQLStr = "SELECT MAX(" & IdName & ") + 1 AS MaxId FROM " & tableName

        Conn.Open()
        Command.Connection = Conn
        Command.CommandText = SQLStr

        Try
            dr = Command.ExecuteReader

            If dr.Read Then
                If String.IsNullOrEmpty(dr("MaxId").ToString) Then
                    nextId = 0
                Else
                    nextId = Convert.ToInt32(dr("MaxId"))
                End If
            End If

        Catch Ex As Exception
            'Do nothing
        Finally
            If dr IsNot Nothing AndAlso Not dr.IsClosed Then
                dr.Close()
                dr.Dispose()
            End If
            Conn.Close()
            Conn.Dispose()
            Command.Dispose()
        End Try

        Return nextId

    End Function

    ''' <summary>
    ''' Loads the user's stored subscriptions from dbo.spGetEventLogUsers into a new User holding
    ''' only Id and EventLogUsers. Both are set from the rows, so when the procedure returns none,
    ''' the User keeps its constructed defaults. Each row becomes one EventLogUser, with EventTypeId
    ''' cast to EventLogType.
    ''' </summary>
    Private Function GetUserSuscriptionNotification(user As User) As User
        Dim Successful As Boolean = False
        Dim Conn As New SqlClient.SqlConnection(ConnString)
        Dim Command As New SqlClient.SqlCommand
        Dim DataReader As SqlClient.SqlDataReader
        Dim SubscribedUser As New User
        Dim EventLogUsersList As New List(Of EventLogUser)

        Conn.Open()
        Command.Connection = Conn

        Try

            Command.CommandType = CommandType.StoredProcedure
            Command.CommandText = "dbo.spGetEventLogUsers"

            Command.Parameters.Add("@UserId", user.Id)

            DataReader = Command.ExecuteReader

            While DataReader.Read

                If DataReader.HasRows Then
                    Dim EventLogUser As New EventLogUser
                    SubscribedUser.Id = CInt(DataReader("UserId"))
                    EventLogUser.Id = DataReader("EventLogUserId")
                    EventLogUser.EventLogRecipient = New Common.BusinessEntities.EventLogRecipient
                    EventLogUser.EventLogRecipient.Id = CInt(DataReader("EventLogRecipientId"))
                    EventLogUser.EventType = CType(DataReader("EventTypeId"), Common.BusinessEntities.EventLogType)
                    EventLogUsersList.Add(EventLogUser)
                    ' The same list is reassigned on every row, so after the loop the object holds
                    ' every row read.
                    SubscribedUser.EventLogUsers = EventLogUsersList

                End If
            End While

        Catch Ex As Exception
            Throw Ex
        Finally

            If DataReader IsNot Nothing AndAlso Not DataReader.IsClosed Then
                DataReader.Close()
                DataReader.Dispose()
            End If

            Conn.Close()
            Conn.Dispose()
            Command.Dispose()

        End Try

        Return SubscribedUser

    End Function

    ''' <summary>
    ''' Returns the qryUsers rows for one user within one company. Both ids are Integers, so the SQL
    ''' gets only digits, and an empty table means no match.
    ''' </summary>
    Public Function GetUser(CompanyId As Integer, UserId As Integer) As DataTable
        Dim SQLCommand As String

        SQLCommand = "SELECT * FROM qryUsers WHERE UserId = " & UserId.ToString
        SQLCommand &= " AND CompanyId = " & CompanyId.ToString
        Return GetDataTable(SQLCommand)

    End Function


    ''' <summary>
    ''' Returns UserId and Name of every user with exactly this Email, for spotting duplicates.
    ''' Single quotes are doubled, so o'neil becomes 'o''neil'. A Nothing argument throws
    ''' NullReferenceException from Replace.
    ''' </summary>
    Function GetEmailsRepeats(ByVal Email As String) As DataTable

        Dim SQLCOmmand As String

        SQLCOmmand = String.Empty


        SQLCOmmand = "  SELECT  UserId, Name"
        SQLCOmmand &= " FROM qryUSers"
        SQLCOmmand &= " WHERE Email = '" & Email.Replace("'", "''") & "'"

        Return GetDataTable(SQLCOmmand)

    End Function

    ''' <summary>
    ''' Runs the ResetPassword procedure for one user and returns whatever its result set holds, in
    ''' a table named dtData. The Using block closes the connection even if Fill throws.
    ''' </summary>
    Function SaveResetPassworRequest(UserId As Integer) As DataTable

        Dim dt As New DataTable("dtData")

        Using SQLDBConnection As New SqlConnection(ConnString)

            ' The procedure name and connection are both given to the constructor; CommandType
            ' must still be set to StoredProcedure before Fill.
            Dim SQLCmd As New SqlCommand("ResetPassword", SQLDBConnection)
            Dim SQLDtAdapter As New SqlDataAdapter
            Dim Param As SqlParameter
            SQLCmd.CommandType = CommandType.StoredProcedure
            Param = New SqlParameter("@IdUser", UserId)
            SQLCmd.Parameters.Add(Param)
            SQLDBConnection.Open()

            SQLDtAdapter.SelectCommand = SQLCmd
            SQLDtAdapter.Fill(dt)

        End Using

        Return dt

    End Function

    ''' <summary>
    ''' Resolves a reset-request ID to its user by joining tblResetPasswordRequests to tblUsers. It
    ''' returns a new User rather than Nothing when the ID is unknown, so callers must check the
    ''' filled fields, such as Id, to tell a valid request from an invalid one. If several rows
    ''' matched, the last one read would win.
    ''' </summary>
    Public Function IsValidRequestToResetPassword(RequestId As String) As User

        Dim User As User = New User
        Dim Conn As New SqlClient.SqlConnection(ConnString)
        Dim Command As New SqlClient.SqlCommand
        Dim SQLCommand As String = String.Empty
        Dim DataReader As SqlClient.SqlDataReader

        Try
            Conn.Open()
            Command.Connection = Conn
            SQLCommand = " SELECT tblusers.UserId,tblUsers.Name,tblUsers.UserName,tblUsers.[Password],TblUsers.UserGroupId"
            SQLCommand &= " ,tblUsers.EmployeeId,tblUsers.Comments,tblUsers.Culture,tblUsers.Email"
            SQLCommand &= " FROM tblResetPasswordRequests"
            SQLCommand &= " INNER JOIN tblUsers ON tblResetPasswordRequests.UserId = tblUsers.UserId"
            SQLCommand &= " WHERE tblResetPasswordRequests.ID = @RequestId"
            Command.CommandText = SQLCommand
            Command.Parameters.AddWithValue("@RequestId", If(RequestId, String.Empty))
            DataReader = Command.ExecuteReader

            While DataReader.Read

                If DataReader.HasRows Then

                    ' Convert.ToInt32 throws on DBNull, so UserId, UserGroupId and EmployeeId must
                    ' be non-null. The string columns use ToString and become "" when null.
                    User.Id = Convert.ToInt32(DataReader("UserId"))
                    User.CompleteName = DataReader("Name").ToString
                    User.UserName = DataReader("UserName").ToString
                    User.Password = DataReader("Password").ToString
                    User.UserGroupId = Convert.ToInt32(DataReader("UserGroupId"))
                    User.EmployeeId = Convert.ToInt32(DataReader("EmployeeId"))
                    User.Comments = DataReader("Comments").ToString
                    User.Email = DataReader("Email").ToString
                    User.Culture = DataReader("Culture").ToString

                End If
            End While

        Catch Ex As Exception
            Throw Ex
        Finally
            Command.Dispose()
            Conn.Dispose()
        End Try

        Return User

    End Function

    ''' <summary>
    ''' Deletes the reset request with this ID. An unknown ID deletes nothing and raises no error; a
    ''' Nothing ID is sent as "".
    ''' </summary>
    Public Sub DeleteRequestPasswordReset(RequestId As String)

        Dim Conn As New SqlClient.SqlConnection(ConnString)
        Dim Command As New SqlClient.SqlCommand
        Dim SQLCommand As String = String.Empty

        Try

            Conn.Open()
            Command.Connection = Conn
            SQLCommand = " DELETE FROM tblResetPasswordRequests WHERE ID = @RequestId"
            Command.CommandText = SQLCommand
            Command.Parameters.AddWithValue("@RequestId", If(RequestId, String.Empty))
            Command.ExecuteNonQuery()

        Catch Ex As Exception

            Throw Ex

        Finally

            Conn.Dispose()
            Command.Dispose()

        End Try


    End Sub

    ''' <summary>
    ''' Loads the permission rows for one group in one company. When UserId is supplied,
    ''' dbo.GetGroupIdRestricted is asked for that user's group, and its result replaces GroupId
    ''' unless it is -1. For example, a result of 12 queries group 12, while -1 keeps GroupId. With
    ''' UserId Nothing the value is -1, so GroupId applies directly. Returns an empty list when no
    ''' rows match.
    ''' </summary>
    Function GetUserGroupPermission(CompanyId As Integer, GroupId As Integer, Optional UserId As String = Nothing) As List(Of UserGroupPermission)

        Dim dt As New DataTable
        Dim SQLCOmmand As String
        Dim UserGroupPermissions As New List(Of UserGroupPermission)
        ' Integer.Parse needs the scalar's text to be a valid integer, so a null or non-numeric
        ' result from the function throws.
        Dim groupCompaniesId As Integer = If(IsNothing(UserId), -1, Integer.Parse(CStr(GetScalar("SELECT [dbo].[GetGroupIdRestricted]('" & If(UserId, String.Empty).Replace("'", "''") & "')"))))

        SQLCOmmand = "SELECT UserGroupId,CompanyId,MenuId,PermissionId,SpecialPermissions FROM tblUserGroupPermissions"
        SQLCOmmand &= " WHERE UserGroupId = " & If(groupCompaniesId = -1, GroupId.ToString, groupCompaniesId.ToString)
        SQLCOmmand &= " AND CompanyId = " & CompanyId.ToString

        dt = GetDataTable(SQLCOmmand)

        If dt.Rows.Count > 0 Then

            For Each rw As DataRow In dt.Rows
                Dim UserGroupPermission As New UserGroupPermission

                UserGroupPermission.CompanyId = Convert.ToInt32(rw("CompanyId"))
                UserGroupPermission.UserGroupId = Convert.ToInt32(rw("UserGroupId"))
                UserGroupPermission.MenuId = rw("MenuId").ToString
                UserGroupPermission.PermissionId = Convert.ToInt32(rw("PermissionId"))
                ' Convert.ToBoolean accepts a bit column directly, but a DBNull in
                ' SpecialPermissions would throw here.
                UserGroupPermission.SpecialPermission = Convert.ToBoolean(rw("SpecialPermissions"))

                UserGroupPermissions.Add(UserGroupPermission)

            Next

        End If

        Return UserGroupPermissions

    End Function

    ''' <summary>
    ''' Inserts or updates the setting for UserId and Key: a COUNT query decides, then one statement
    ''' on the same command writes it. When rows exist, Value is updated on every row with that key
    ''' and Description is ignored. Otherwise a new row stores Description, Key and Value. The
    ''' method declares no return type and has no Return, so callers receive Nothing.
    ''' </summary>
    Public Function SaveUserSetting(UserId As Integer, Key As String, Value As String, Description As String)

        Dim Conn As New SqlClient.SqlConnection(ConnString)
        Dim Command As New SqlClient.SqlCommand
        Dim SQLdt As String

        SQLdt = "SELECT COUNT(UserSettingId) FROM tblUserSettings WHERE UserId = " & UserId.ToString _
        & " AND [Key] = @Key"

        Conn.Open()
        Command.Connection = Conn
        Command.CommandText = SQLdt
        ' @Key stays on the command after the COUNT, so the following UPDATE or INSERT reuses it
        ' instead of adding it again.
        Command.Parameters.AddWithValue("@Key", If(Key, String.Empty))
        ' Open and this COUNT run before the Try, so an exception here reaches the caller
        ' directly.
        Dim SETCount As Object = CType(Command.ExecuteScalar(), Integer)

        If SETCount >= 1 Then
            SQLdt = "UPDATE tblUserSettings SET Value = @Value WHERE UserId = " & UserId.ToString & " AND [Key] = @Key "
            Command.Parameters.AddWithValue("@Value", If(Value, String.Empty))
        Else
            SQLdt = "INSERT INTO tblUserSettings(UserId,Description,[Key],Value) VALUES (" & UserId.ToString & ",@Description," _
                & "@Key" & ",@Value)"
            Command.Parameters.AddWithValue("@Description", If(Description, String.Empty))
            Command.Parameters.AddWithValue("@Value", If(Value, String.Empty))
        End If

        Try
            Command.CommandText = SQLdt
            Command.ExecuteNonQuery()
        Catch ex As Exception
            Throw
        Finally
            Conn.Close()
            Conn.Dispose()
            Command.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Returns every stored setting row for the user; the Integer id puts only digits into the SQL.
    ''' </summary>
    Public Function GetUserSettings(UserId As Integer) As DataTable

        Dim SQLCOmmand As String

        SQLCOmmand = "SELECT * FROM tblUserSettings WHERE UserId = " & UserId.ToString
        Return GetDataTable(SQLCOmmand)

    End Function
    ''' <summary>
    ''' Returns the user's rows for one key. Quotes in keyName are doubled, and Nothing is treated
    ''' as "".
    ''' </summary>
    Public Function GetUserSettings(UserId As Integer, keyName As String) As DataTable

        Dim SQLCOmmand As String

        SQLCOmmand = "SELECT * FROM tblUserSettings WHERE UserId = " & UserId.ToString & " AND [Key] = '" & If(keyName, String.Empty).Replace("'", "''") & "'"
        Return GetDataTable(SQLCOmmand)

    End Function

    ''' <summary>
    ''' Runs the GenerateUserToken procedure for the user and returns its result set as a DataTable.
    ''' The connection is built from the inherited connectionString member rather than ConnString.
    ''' </summary>
    Public Function GenerateUserToken(ByVal UserId As Integer) As DataTable

        Dim conn As New SqlConnection(connectionString)
        Dim comm As New SqlCommand()
        Dim dt As New DataTable
        Dim da As New SqlDataAdapter

        Try

            comm.CommandType = CommandType.StoredProcedure
            comm.CommandText = "GenerateUserToken"

            comm.Parameters.AddWithValue("@UserId", UserId)

            comm.Connection = conn
            da.SelectCommand = comm

            If comm.Connection.State = ConnectionState.Closed Then comm.Connection.Open()
            da.Fill(dt)

            Return dt

        Catch ex As Exception
            Throw
        Finally
            ' This Finally runs after the Return inside the Try as well as after an exception, so
            ' the connection is closed once Fill has finished either way.
            If comm.Connection.State = ConnectionState.Open Then comm.Connection.Close()
            comm.Dispose()
            da.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns the user's Email from qryUsers as a string. ExecuteScalar gives Nothing when no row
    ''' matches and DBNull when the column is null, and Convert.ToString turns both into "". So ""
    ''' covers both an unknown user and a user without an email.
    ''' </summary>
    Public Function GetUserEmailByUserId(ByVal UserId As Integer) As String

        Dim Conn As New SqlClient.SqlConnection(ConnString)
        Dim Command As New SqlClient.SqlCommand
        Dim Email As String = String.Empty

        Command.Connection = Conn
        Command.CommandText = String.Format("SELECT Email FROM qryUsers WHERE UserId = {0}", UserId)

        Try
            If Command.Connection.State = ConnectionState.Closed Then Command.Connection.Open()
            Email = Convert.ToString(Command.ExecuteScalar)
            Return Email

        Catch ex As Exception
            Throw
        Finally
            If Command.Connection.State = ConnectionState.Open Then Command.Connection.Close()
            Command.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Asks a remote service at LEUrlAPI to run the [System].[GetEmailAccountsByAccountType]
    ''' procedure and returns the raw response text. The request is a single-quoted JSON-style
    ''' envelope with a fresh GUID as RequestID and AccountType pasted in as given, sent as an HTTP
    ''' POST body. Request and response are both converted with Encoding.Default. Any failure is
    ''' rethrown as a new Exception whose message is the fixed prefix followed directly by the
    ''' original message.
    ''' </summary>
    Public Function GetEmailAccountsByAccountType(ByVal AccountType As String, ByVal LEUrlAPI As String) As String

        Try

            Dim webClient As New System.Net.WebClient()

            Dim result As Byte()
            Dim postData As String = "{'Session':{'SessionId':null,'UserId':null,'SystemClientId':null,'InstanceCode':null,'Culture':null},'RequestID': '" & Guid.NewGuid.ToString & "','ServiceName':'BaseDataAccess','MethodName':'ExecuteProcedure','Params':[{'Name':'args','Value':{'Name':'[System].[GetEmailAccountsByAccountType]','Parameters':[{'Name':'AccountType','Value':'" & AccountType & "','Type':null,'Direction':1,'SerializedValue':false}]},'Type':null,'Direction':1,'SerializedValue':true}],'GenericParams':null,'Args':null,'FullName':'','Serialized':true,'SerializerType':'GalviNor.Core.Serialization.JsonSerializer, GalviNor.Core.Serialization'}"
            Dim postArray As Byte() = System.Text.Encoding.Default.GetBytes(postData)

            ' UploadData sends postArray as the body, blocks until the server answers and returns
            ' the response body bytes. A non-success status throws WebException, which the Catch
            ' below wraps.
            result = webClient.UploadData(LEUrlAPI, "POST", postArray)
            Dim json As String = System.Text.Encoding.Default.GetString(result)
            Return json
        Catch ex As Exception
            Throw New System.Exception("Error getting account information" & ex.Message)
        End Try

    End Function

End Class
