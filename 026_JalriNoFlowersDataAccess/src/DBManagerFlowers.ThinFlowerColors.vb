' Reads and writes rows of tblFlowerColors with ADO.NET, turning each row into a ThinFlowerColor
' through LoadFlowerColor. The read methods open a connection, build one SELECT from ids, search
' text or sort options, and close the reader, connection and command in a Finally block. For a
' module that IsGlobalModule accepts, the write methods go first to GlobalConnString and then to
' each company connection string. They record every database they have written so that a failure
' can be reverted there. Several methods point the shared ConnString member at GlobalConnString
' and restore it in Finally, so any lookup made in between reads the global database.
Imports System.Data.SqlClient
Imports System.Globalization
Imports JalriNo.Common.DataAccess
Imports JalriNo.BusinessEntities
Imports JalriNo.Flowers.BusinessEntities
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Companies.DataAccess
Imports System.Drawing
Imports JalriNo.Enums
Imports GalviNor.Core.Win.DataAccess
Imports JalriNo.Companies.BusinessEntities

Partial Public Class DBManagerFlowers
    Inherits DBManagerCommon

#Region "FlowerColor"
    ''' <summary>
    ''' Looks up one color by ColorId in whichever database ConnString names at the time of the
    ''' call. The public SaveThinFlowerColor relies on this by switching ConnString before calling
    ''' it. Returns Nothing when no row matches, and maps only the first row read.
    ''' </summary>
    Public Function GetThinFlowerColor(ByVal ColorId As Integer) As ThinFlowerColor
        Dim MyConnection As New SqlConnection(ConnString)
        Dim MyCommand As New SqlCommand
        Dim MyDataReader As SqlDataReader
        Dim FlowerColor As ThinFlowerColor = Nothing

        MyConnection.Open()
        MyCommand.Connection = MyConnection
        MyCommand.CommandText = "SELECT * FROM tblFlowerColors WHERE ColorId = " + ColorId.ToString
        Try
            MyDataReader = MyCommand.ExecuteReader()
            If MyDataReader.Read Then
                FlowerColor = LoadFlowerColor(MyDataReader)
            End If
        Catch ex As Exception
            Throw ex
        Finally
            ' The reader is closed only if it was created and is still open, so this cleanup also
            ' works when ExecuteReader threw and MyDataReader was never assigned.
            If Not MyDataReader Is Nothing AndAlso Not MyDataReader.IsClosed Then MyDataReader.Close()
            MyConnection.Close()
            MyConnection.Dispose()
            MyCommand.Dispose()
        End Try

        Return FlowerColor
    End Function
    ''' <summary>
    ''' Resolves a grade to its color through tblFlowerColorsAndGrades. The subquery is compared
    ''' with '=', so SQL Server raises an error if it returns more than one ColorId for the grade.
    ''' When the grade has no row, nothing matches and the method returns Nothing.
    ''' </summary>
    Public Function GetThinFlowerColorByGrade(ByVal FlowerGradeId As Integer) As ThinFlowerColor
        Dim MyConnection As New SqlConnection(ConnString)
        Dim MyCommand As New SqlCommand
        Dim MyDataReader As SqlDataReader
        Dim FlowerColor As ThinFlowerColor = Nothing

        Try
            MyConnection.Open()
            MyCommand.Connection = MyConnection
            MyCommand.CommandText = "SELECT * FROM tblFlowerColors WHERE ColorId = " + _
                                    "(SELECT ColorId FROM tblFlowerColorsAndGrades " + _
                                    " WHERE GradeId = " + FlowerGradeId.ToString() + ")"
            MyDataReader = MyCommand.ExecuteReader()
            If MyDataReader.Read Then
                FlowerColor = LoadFlowerColor(MyDataReader)
            End If
        Catch ex As Exception
            Throw ex
        Finally
            If Not MyDataReader Is Nothing AndAlso Not MyDataReader.IsClosed Then MyDataReader.Close()
            MyConnection.Close()
            MyConnection.Dispose()
            MyCommand.Dispose()

        End Try
        Return FlowerColor
    End Function
    ''' <summary>
    ''' Returns every color linked to the type in tblFlowerTypesAndColors, or an empty list when
    ''' none are linked. The enum's name text goes straight to SortClause as the direction, whereas
    ''' the String-based methods normalize it through OrderDirection.
    ''' </summary>
    Public Function GetThinFlowerColorsByType(ByVal FlowerTypeId As Integer, _
                                           ByVal SortBy As String, _
                                           ByVal SortMode As SortMode) As List(Of ThinFlowerColor)
        Dim MyConnection As New SqlConnection(ConnString)
        Dim MyCommand As New SqlCommand
        Dim MyDataReader As SqlDataReader
        Dim ListOfColors As New List(Of ThinFlowerColor)
        Dim FlowerColor As ThinFlowerColor = Nothing

        Try
            MyConnection.Open()
            MyCommand.Connection = MyConnection
            MyCommand.CommandText = "SELECT * FROM tblFlowerColors WHERE ColorId IN " + _
                                    "(SELECT ColorId FROM tblFlowerTypesAndColors " + _
                                    " WHERE TypeId = " + FlowerTypeId.ToString() + ")" + _
                                    SortClause(SortBy, SortMode.ToString())
            MyDataReader = MyCommand.ExecuteReader()
            While MyDataReader.Read
                FlowerColor = LoadFlowerColor(MyDataReader)
                ListOfColors.Add(FlowerColor)
            End While
        Catch ex As Exception
            Throw ex
        Finally
            If Not MyDataReader Is Nothing AndAlso Not MyDataReader.IsClosed Then MyDataReader.Close()
            MyConnection.Close()
            MyConnection.Dispose()
            MyCommand.Dispose()
        End Try
        Return ListOfColors
    End Function
    ''' <summary>
    ''' Works like GetThinFlowerColorsByType, but reads links from qryFlowerTypesAndColors and skips
    ''' negative ColorIds. The direction is free text passed through OrderDirection, so ' desc'
    ''' sorts descending and any other text, including Nothing, sorts ascending.
    ''' </summary>
    Public Function GetVarietyColors(ByVal FlowerTypeId As Integer, _
                               ByVal SortBy As String, _
                               ByVal SortMode As String) As List(Of ThinFlowerColor)
        Dim MyConnection As New SqlConnection(ConnString)
        Dim MyCommand As New SqlCommand
        Dim MyDataReader As SqlDataReader
        Dim ListOfColors As New List(Of ThinFlowerColor)
        Dim FlowerColor As ThinFlowerColor = Nothing

        Try
            MyConnection.Open()
            MyCommand.Connection = MyConnection
            MyCommand.CommandText = "SELECT * FROM tblFlowerColors WHERE ColorId IN " + _
                                    "(SELECT DISTINCT ColorId FROM qryFlowerTypesAndColors " + _
                                    " WHERE ColorId >= 0 " + _
                                    " AND TypeId = " + FlowerTypeId.ToString() + ") " + _
                                    SortClause(SortBy, OrderDirection(SortMode))

            MyDataReader = MyCommand.ExecuteReader()
            While MyDataReader.Read
                FlowerColor = LoadFlowerColor(MyDataReader)
                ListOfColors.Add(FlowerColor)
            End While
        Catch ex As Exception
            Throw ex
        Finally
            If Not MyDataReader Is Nothing AndAlso Not MyDataReader.IsClosed Then MyDataReader.Close()
            MyConnection.Close()
            MyConnection.Dispose()
            MyCommand.Dispose()
        End Try
        Return ListOfColors
    End Function
    ''' <summary>
    ''' Reads from the ConnString database with no search text and no id filter. With the default
    ''' False flag, only rows with IsGenericColor = 0 come back. Passing True removes that filter,
    ''' so every row is returned.
    ''' </summary>
    Public Function GetThinFlowerColors(ByVal SortBy As String, _
                                        ByVal SortMode As String, _
                                        Optional ByVal NonGenericFlowerColorsOnly As Boolean = False) As List(Of ThinFlowerColor)
        Return GetThinFlowerColors(False, "", "", SortBy, SortMode, NonGenericFlowerColorsOnly)
    End Function

    ''' <summary>
    ''' FlowerColorIds is comma-separated text, for example '3, 7,,12', which the private overload
    ''' rewrites as '3,7,12'. IsGlobalFlowerColor selects GlobalConnString instead of ConnString.
    ''' </summary>
    Public Function GetThinFlowerColorsByIds(ByVal IsGlobalFlowerColor As Boolean, _
                                             ByVal FlowerColorIds As String, _
                                             ByVal SortBy As String, _
                                             ByVal SortMode As String, Optional ByVal NonGenericFlowerColorsOnly As Boolean = False) As List(Of ThinFlowerColor)
        Return GetThinFlowerColors(IsGlobalFlowerColor, "", FlowerColorIds, SortBy, SortMode, NonGenericFlowerColorsOnly)
    End Function

    ''' <summary>
    ''' Matches Name by substring. The flag keeps its default of False, and every branch of the
    ''' private overload then adds IsGenericColor = 0, so that filter always applies here.
    ''' </summary>
    Public Function SearchThinFlowerColors(ByVal IsGlobalFlowerColor As Boolean, ByVal SearchText As String, ByVal SortBy As String, ByVal SortMode As String) As List(Of ThinFlowerColor)
        Return GetThinFlowerColors(IsGlobalFlowerColor, SearchText, "", SortBy, SortMode)
    End Function

    Private Function GetThinFlowerColors(ByVal IsGlobalFlowerColor As Boolean, _
                                         ByVal SearchText As String, _
                                         ByVal FlowerColorIds As String, _
                                         ByVal SortBy As String, _
                                         ByVal SortMode As String, _
                                         Optional ByRef NonGenericFlowerColorsOnly As Boolean = False _
                                         ) As List(Of ThinFlowerColor)
        Dim MyConnection As SqlConnection
        Dim MyCommand As New SqlCommand
        Dim MyDataReader As SqlDataReader
        Dim ListOfThinFlowerColors As New List(Of ThinFlowerColor)
        Dim FlowerColor As ThinFlowerColor = Nothing
        ' The sort text is built first and appended after whichever WHERE clause is chosen, so
        ' ORDER BY always ends the statement.
        Dim OrderByClause As String = SortClause(SortBy, OrderDirection(SortMode))
        Dim ColorIdList As String = ""
        ' Ids are normalized only when some text was given. When FormatIdList throws on a
        ' non-integer part, the exception occurs before any connection is opened.
        If FlowerColorIds <> "" Then
            ColorIdList = FormatIdList(FlowerColorIds)
        End If

        ' The flag chooses which database every later step of this call reads from.
        If IsGlobalFlowerColor Then
            MyConnection = New SqlConnection(GlobalConnString)
        Else
            MyConnection = New SqlConnection(ConnString)
        End If

        MyConnection.Open()
        MyCommand.Connection = MyConnection
        MyCommand.CommandText = "SELECT * FROM tblFlowerColors "
        If SearchText <> "" Then
            MyCommand.CommandText += "WHERE Name LIKE @SearchText "
            ' The search text is sent as a parameter wrapped in % wildcards, so 'ros' matches any
            ' Name that contains it anywhere.
            MyCommand.Parameters.AddWithValue("@SearchText", "%" + SearchText + "%")
            If NonGenericFlowerColorsOnly = False Then
                MyCommand.CommandText += " AND IsGenericColor = 0"
            End If
        ElseIf FlowerColorIds <> "" Then
            ' The id text is placed in the SQL directly, but only after FormatIdList has reduced
            ' it to parsed integers joined by commas.
            MyCommand.CommandText += "WHERE ColorId IN (" + ColorIdList + ") "
            If NonGenericFlowerColorsOnly = False Then
                MyCommand.CommandText += " AND IsGenericColor = 0"
            End If
        ElseIf SearchText = "" And FlowerColorIds = "" And Not NonGenericFlowerColorsOnly Then
            MyCommand.CommandText += " WHERE IsGenericColor = 0"
        End If
        MyCommand.CommandText += OrderByClause
        Try
            MyDataReader = MyCommand.ExecuteReader()
            While MyDataReader.Read
                FlowerColor = LoadFlowerColor(MyDataReader)
                ListOfThinFlowerColors.Add(FlowerColor)
            End While
        Catch ex As Exception
            Throw ex
        Finally
            If Not MyDataReader Is Nothing AndAlso Not MyDataReader.IsClosed Then MyDataReader.Close()
            MyConnection.Close()
            MyConnection.Dispose()
            MyCommand.Dispose()
        End Try
        Return ListOfThinFlowerColors
    End Function

    ''' <summary>
    ''' Reduces any text to one of two SQL keywords. 'DESC' in any letter case, with surrounding
    ''' spaces, gives DESC: 'desc' and ' Desc ' both give DESC. Anything else, such as 'down', '' or
    ''' Nothing, gives ASC.
    ''' </summary>
    Private Shared Function OrderDirection(ByVal Mode As String) As String
        If Mode IsNot Nothing AndAlso Mode.Trim().Equals("DESC", StringComparison.OrdinalIgnoreCase) Then Return "DESC"
        Return "ASC"
    End Function

    ''' <summary>
    ''' Rebuilds comma-separated id text from parsed integers, so '5, 08 ,,-2' becomes '5,8,-2'.
    ''' Empty entries are dropped, and text with no entries yields ''. A part that is not an integer
    ''' makes Integer.Parse throw FormatException, and a value outside the Int32 range throws
    ''' OverflowException.
    ''' </summary>
    Private Shared Function FormatIdList(ByVal Ids As String) As String
        Dim Values As New List(Of String)
        For Each Part As String In Ids.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)
            Values.Add(Integer.Parse(Part.Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture).ToString(CultureInfo.InvariantCulture))
        Next
        Return String.Join(",", Values.ToArray())
    End Function

    ''' <summary>
    ''' Ignores any sort options and always returns the rows with IsGenericColor = 0 from
    ''' ConnString, ordered by name.
    ''' </summary>
    Public Function GetThinGenericFlowerColors() As List(Of ThinFlowerColor)
        Dim MyConnection As New SqlConnection(ConnString)
        Dim MyCommand As New SqlCommand
        Dim MyDataReader As SqlDataReader
        Dim FlowerColors As New List(Of ThinFlowerColor)
        Dim aux As ThinFlowerColor

        MyConnection.Open()
        MyCommand.Connection = MyConnection
        MyCommand.CommandText = "SELECT * FROM tblFlowerColors WHERE IsGenericColor = 0"

        MyCommand.CommandText += " ORDER BY NAME ASC "
        Try
            MyDataReader = MyCommand.ExecuteReader()
            While MyDataReader.Read
                aux = LoadFlowerColor(MyDataReader)
                FlowerColors.Add(aux)
            End While
        Catch ex As Exception
            Throw ex
        Finally
            If Not MyDataReader Is Nothing AndAlso Not MyDataReader.IsClosed Then MyDataReader.Close()
            MyConnection.Close()
            MyConnection.Dispose()
            MyCommand.Dispose()
        End Try
        Return FlowerColors
    End Function

    ''' <summary>
    ''' Turns the integers into an IN list, so {4, 9} gives '4,9'. Of those ids, only rows with
    ''' IsGenericColor = 0 are returned, ordered by name.
    ''' </summary>
    Public Function GetThinGenericFlowerColorsByIds(ByVal ListFlowerColorIds As List(Of Integer)) As List(Of ThinFlowerColor)
        Dim MyConnection As New SqlConnection(ConnString)
        Dim MyCommand As New SqlCommand
        Dim MyDataReader As SqlDataReader
        Dim FlowerColors As New List(Of ThinFlowerColor)
        Dim aux As ThinFlowerColor
        Dim FlowerColorIds As String = ""

        For Each FlowerColorId As Integer In ListFlowerColorIds
            FlowerColorIds += FlowerColorId.ToString + ","
        Next
        ' Removes the trailing comma left by the loop. An empty input list leaves '' and returns
        ' the empty list before any connection is opened.
        FlowerColorIds = FlowerColorIds.TrimEnd(","c)
        If FlowerColorIds = "" Then Return FlowerColors

        MyConnection.Open()
        MyCommand.Connection = MyConnection
        MyCommand.CommandText = "SELECT * FROM tblFlowerColors WHERE IsGenericColor = 0 AND ColorId IN (" + FlowerColorIds + ")"

        MyCommand.CommandText += " ORDER BY NAME ASC "
        Try
            MyDataReader = MyCommand.ExecuteReader()
            While MyDataReader.Read
                aux = LoadFlowerColor(MyDataReader)
                FlowerColors.Add(aux)
            End While
        Catch ex As Exception
            Throw ex
        Finally
            If Not MyDataReader Is Nothing AndAlso Not MyDataReader.IsClosed Then MyDataReader.Close()
            MyConnection.Close()
            MyConnection.Dispose()
            MyCommand.Dispose()
        End Try
        Return FlowerColors
    End Function

    ''' <summary>
    ''' Inserts when FlowerColor.Id is -1 and updates otherwise. A new color is first looked up by
    ''' name in the global database. If found, the global row is returned instead of inserting, and
    ''' it is copied into ConnString when missing there. For a global module the write goes to the
    ''' global database and then to each company database, or to ConnString when no companies exist.
    ''' Otherwise it goes only to ConnString. Returns the saved entity, or the existing global one.
    ''' </summary>
    Public Function SaveThinFlowerColor(ByVal FlowerColor As ThinFlowerColor, ByVal ModuleName As JalriNoModule) As ThinFlowerColor
        Dim DBManagerCompanies As New DBManagerCompanies(ConnString)
        Dim DBManagerCommon As New DBManagerCommon(ConnString)
        Dim ListThinCompanies As New List(Of ThinCompany)
        Dim OriginalFlowerColor As ThinFlowerColor = New ThinFlowerColor()
        Dim MyConnection As SqlConnection
        Dim MyCommand As New SqlCommand
        Dim OriginalFlowerColorId As Integer = FlowerColor.Id
        Dim ListOfConnStringsUpdated As New List(Of String)
        Dim OriginalConnString As String = ConnString

        Dim Action As Integer
        ' Decides the write scope for both inserts and updates, not only when creating.
        Dim IsCreatingKey As Boolean = DBManagerCommon.IsGlobalModule(ModuleName)

        If OriginalFlowerColorId = -1 Then
            Action = 0
        Else
            Action = 1
        End If

        If Action = 0 Then
            ' validates flower color
            Dim ExistingId As Integer = ValidateThinFlowerColor(FlowerColor.Name)
            ' For a global module the new ColorId comes from the global table, so the same Id is
            ' then written to every company database. The Finally restores ConnString even if
            ' GetNextID throws.
            If IsCreatingKey Then
                ConnString = GlobalConnString
            End If
            If ExistingId = -1 Then
                Try
                    FlowerColor.Id = CInt(GetNextID("tblFlowerColors", "ColorId"))
                Finally
                    ConnString = OriginalConnString
                End Try
            Else
                Try
                    ' ConnString is switched so that GetThinFlowerColor reads the global row. The
                    ' result replaces the caller's argument, so the values the caller passed in
                    ' are not saved.
                    ConnString = GlobalConnString
                    FlowerColor = GetThinFlowerColor(ExistingId)
                Finally
                    ConnString = OriginalConnString
                End Try
                ' ConnString has been restored at this point, so this checks the current database.
                ' If the global row is absent here, it is inserted with the same global Id, and
                ' the multi-database write below is skipped.
                If GetThinFlowerColor(ExistingId) Is Nothing Then CopyThinFlowerColor(FlowerColor)
                Return FlowerColor
            End If
            ConnString = OriginalConnString
        Else
            If IsCreatingKey Then
                ' The company list is loaded only for a global-module update. A global-module
                ' insert keeps an empty list and therefore takes the single-ConnString branch
                ' below.
                ListThinCompanies = DBManagerCompanies.GetThinCompanies()
            End If
            ' Keeps the row as it was before the update, read from ConnString. The Catch writes it
            ' back to every database already changed. For inserts it stays a blank ThinFlowerColor
            ' and is not used.
            OriginalFlowerColor = GetThinFlowerColor(FlowerColor.Id)
        End If

        ' One SqlCommand is reused across databases by reassigning its Connection before each
        ' write.
        Try
            If IsCreatingKey Then
                MyConnection = New SqlConnection(GlobalConnString)

                MyConnection.Open()
                MyCommand.Connection = MyConnection
                SaveThinFlowerColor(FlowerColor, MyCommand, Action)
                ' A connection string is recorded only after its write succeeds, so the Catch
                ' reverts exactly the databases that took the change.
                ListOfConnStringsUpdated.Add(GlobalConnString)
                MyConnection.Close()
                If ListThinCompanies.Count > 0 Then
                    For Each ThinCompany As ThinCompany In ListThinCompanies
                        MyConnection = New SqlConnection(ThinCompany.ConnString)
                        MyConnection.Open()
                        MyCommand.Connection = MyConnection
                        SaveThinFlowerColor(FlowerColor, MyCommand, Action)
                        ListOfConnStringsUpdated.Add(ThinCompany.ConnString)
                        MyConnection.Close()
                    Next
                Else ' only for 1st ABM
                    ' With no companies listed, the row is also written to the current ConnString
                    ' database alongside the global one.
                    MyConnection = New SqlConnection(ConnString)
                    MyConnection.Open()
                    MyCommand.Connection = MyConnection
                    SaveThinFlowerColor(FlowerColor, MyCommand, Action)
                    ListOfConnStringsUpdated.Add(ConnString)
                    MyConnection.Close()
                End If
            Else
                ' Writes to the ConnString database only, without recording it, so a failure here
                ' leaves nothing for the Catch loop to revert.
                MyConnection = New SqlConnection(ConnString)

                MyConnection.Open()
                MyCommand.Connection = MyConnection
                SaveThinFlowerColor(FlowerColor, MyCommand, Action)
            End If

        Catch ex As Exception
            If MyConnection IsNot Nothing Then MyConnection.Dispose()
            ' Applies a compensating write to each recorded database. For an insert it deletes the
            ' new Id. For an update it re-saves the pre-update snapshot.
            For Each StrConn As String In ListOfConnStringsUpdated
                MyConnection = New SqlConnection(StrConn)
                MyConnection.Open()
                MyCommand.Connection = MyConnection
                If Action = 0 Then
                    DeleteThinFlowerColor(FlowerColor.Id, MyCommand)
                Else
                    SaveThinFlowerColor(OriginalFlowerColor, MyCommand, Action)
                End If
                MyConnection.Close()
            Next
            ' Restores the caller's Id, so a failed insert leaves the object back at -1.
            FlowerColor.Id = OriginalFlowerColorId
            ' Replaces the original exception with one whose message GenerateErrorMessage builds
            ' from the scope flag, the company list and how many databases were written.
            Throw New Exception(GenerateErrorMessage(IsCreatingKey, _
                                                     ListThinCompanies, _
                                                     ListOfConnStringsUpdated.Count, _
                                                     "Flower Color", _
                                                     "save"))
        Finally
            MyConnection.Dispose()
            MyCommand.Dispose()
        End Try

        Return FlowerColor
    End Function

    ''' <summary>
    ''' Runs a single INSERT (Action 0) or UPDATE (any other value) on whatever connection Command
    ''' carries, so the caller chooses the database. Values come from the DeepClone result and are
    ''' embedded with FormatSQLString. The INSERT sets ColorId explicitly, so the Id must already be
    ''' assigned. The UPDATE changes only Name, GlobalPermission, ModifiedBy and both modification
    ''' dates, leaving OwnerCompanyId and Active as they were.
    ''' </summary>
    Private Sub SaveThinFlowerColor(ByVal FlowerColor As ThinFlowerColor, ByVal Command As SqlCommand, ByVal Action As Integer)
        FlowerColor = FlowerColor.DeepClone()
        Try
            If Action = 0 Then
                Command.CommandText = "INSERT INTO tblFlowerColors (ColorId, Name, OwnerCompanyId, GlobalPermission, CreationDate, CreatedBy, Active) " +
                                  "VALUES (" + FormatSQLString(FlowerColor.Id) + ", " +
                                  FormatSQLString(FlowerColor.Name) + ", " +
                                  FormatSQLString(FlowerColor.OwnerId) + ", " +
                                  FormatSQLString(FlowerColor.GlobalPermission) + ", " +
                                  "GetDate(), " +
                                  FormatSQLString(FlowerColor.CreatedBy) + ", " +
                                  FormatSQLString(FlowerColor.Active) + ")"
                Command.ExecuteNonQuery()
            Else
                Command.CommandText = "UPDATE tblFlowerColors SET Name = " + FormatSQLString(FlowerColor.Name) + ", " +
                                  "DateModified = GetDate(), " +
                                  "GlobalPermission = " + FormatSQLString(FlowerColor.GlobalPermission) + ", " +
                                  "ModificationDate = GetDate(), " +
                                  "ModifiedBy = " + FormatSQLString(FlowerColor.ModifiedBy) + " " +
                                  "WHERE ColorId = " + FormatSQLString(FlowerColor.Id)

                Command.ExecuteNonQuery()
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Returns the ColorId of a global row whose Name equals the given text, or -1 when no such row
    ''' exists. ConnString points at GlobalConnString only for the GetScalar call and is restored in
    ''' Finally, even if the query throws.
    ''' </summary>
    Private Function ValidateThinFlowerColor(ByVal FlowerColorName As String) As Integer
        Dim OriginalConnString As String = ConnString
        ConnString = GlobalConnString
        Dim Sql As String = "SELECT ColorId FROM tblFlowerColors WHERE Name = " + FormatSQLString(FlowerColorName)
        Dim Result As Object
        Try
            Result = GetScalar(Sql)
        Finally
            ConnString = OriginalConnString
        End Try
        ' Both an absent result and a database NULL map to -1, which the caller treats as "no
        ' existing color".
        If Result Is Nothing Or Result Is DBNull.Value Then Result = -1
        Return CInt(Result)
    End Function

    ''' <summary>
    ''' Reads the row from ConnString first, and its GlobalPermission sets the scope. Global deletes
    ''' from the global database and, for a global module, from every company database. Local
    ''' deletes only from ConnString. Any other value deletes nothing. If no row has that Id,
    ''' reading GlobalPermission throws inside the Try, and the Catch throws the generated message
    ''' with zero databases updated.
    ''' </summary>
    Public Sub DeleteThinFlowerColor(ByVal FlowerColorId As Integer, ByVal ModuleName As JalriNoModule)
        Dim DBManagerCompanies As New DBManagerCompanies(ConnString)
        Dim DBManagerCommon As New DBManagerCommon(ConnString)
        Dim FlowerColor As New ThinFlowerColor
        Dim ListThinCompanies As New List(Of ThinCompany)
        Dim MyConnection As SqlConnection
        Dim MyCommand As New SqlCommand
        Dim ListOfConnStringsUpdated As New List(Of String)

        FlowerColor = GetThinFlowerColor(FlowerColorId)

        Dim IsDeletingKey As Boolean = DBManagerCommon.IsGlobalModule(ModuleName)

        Try
            If IsDeletingKey Then
                ListThinCompanies = DBManagerCompanies.GetThinCompanies()
            End If

            ' For a non-global module the company list stays empty, so a Global color is removed
            ' only from the global database.
            If FlowerColor.GlobalPermission = GlobalPermissions.Global Then
                MyConnection = New SqlConnection(GlobalConnString)
                MyConnection.Open()
                MyCommand.Connection = MyConnection
                DeleteThinFlowerColor(FlowerColor.Id, MyCommand)
                ListOfConnStringsUpdated.Add(GlobalConnString)
                For Each ThinCompany As ThinCompany In ListThinCompanies
                    ' The previous connection is disposed, which also closes it, before the next
                    ' database is opened.
                    MyConnection.Dispose()
                    MyConnection = New SqlConnection(ThinCompany.ConnString)
                    MyConnection.Open()
                    MyCommand.Connection = MyConnection
                    DeleteThinFlowerColor(FlowerColor.Id, MyCommand)
                    ListOfConnStringsUpdated.Add(ThinCompany.ConnString)
                Next

            ElseIf FlowerColor.GlobalPermission = GlobalPermissions.Local Then
                MyConnection = New SqlConnection(ConnString)
                MyConnection.Open()
                MyCommand.Connection = MyConnection
                DeleteThinFlowerColor(FlowerColor.Id, MyCommand)
            End If

        Catch ex As Exception
            ' Re-inserts the row read at the start into each database already deleted from, but
            ' only for a global-module delete. A Local failure is rethrown without any restore.
            If IsDeletingKey Then
                For Each StrConn As String In ListOfConnStringsUpdated
                    MyConnection.Dispose()
                    MyConnection = New SqlConnection(StrConn)
                    MyConnection.Open()
                    MyCommand.Connection = MyConnection
                    SaveThinFlowerColor(FlowerColor, MyCommand, 0)
                Next
            End If
            Throw New Exception(GenerateErrorMessage(IsDeletingKey, _
                                                     ListThinCompanies, _
                                                     ListOfConnStringsUpdated.Count, _
                                                     "Flower Color", _
                                                     "delete"))
        Finally
            ' MyConnection is still Nothing when the failure happened before any connection was
            ' created, for example on a missing row.
            If MyConnection IsNot Nothing Then
                MyConnection.Close()
                MyConnection.Dispose()
            End If
            MyCommand.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Deletes on Command's current connection. When no row has the Id, ExecuteNonQuery affects
    ''' zero rows and no error is raised.
    ''' </summary>
    Private Sub DeleteThinFlowerColor(ByVal FlowerColorId As Integer, _
                                      ByVal Command As SqlCommand)
        Command.CommandText = "DELETE FROM tblFlowerColors WHERE ColorId = " + FlowerColorId.ToString()
        Try
            Command.ExecuteNonQuery()
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Deletes from ConnString only, with no permission check, no company propagation and no
    ''' restore on failure, unlike the public DeleteThinFlowerColor.
    ''' </summary>
    Public Sub RemoveThinFlowerColor(ByVal FlowerColorId As Integer)
        Dim MyConnection As SqlConnection
        Dim MyCommand As New SqlCommand
        Try
            MyConnection = New SqlConnection(ConnString)
            MyConnection.Open()
            MyCommand.Connection = MyConnection

            DeleteThinFlowerColor(FlowerColorId, MyCommand)
        Catch ex As Exception
            Throw ex
        Finally
            MyConnection.Close()
            MyConnection.Dispose()
            MyCommand.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Sets Active on one row in the ConnString database. An unknown Id updates nothing.
    ''' </summary>
    Public Sub SetStatusFlowerColor(ByVal FlowerColorId As Integer, ByVal Status As Boolean)
        Dim MyConnection As New SqlConnection(ConnString)
        Dim MyCommand As New SqlCommand

        Try
            MyConnection.Open()
            MyCommand.Connection = MyConnection
            MyCommand.CommandText = " UPDATE tblFlowerColors SET " + _
                                    " Active = " + FormatSQLString(Status) + _
                                    " WHERE ColorId = " + FlowerColorId.ToString
            MyCommand.ExecuteNonQuery()
        Catch ex As Exception
            Throw ex
        Finally
            MyConnection.Close()
            MyConnection.Dispose()
            MyCommand.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Inserts the entity, keeping its existing Id, into the ConnString database.
    ''' SaveThinFlowerColor uses this to bring a global color into the current database.
    ''' </summary>
    Public Sub CopyThinFlowerColor(ByVal FlowerColor As ThinFlowerColor)
        Dim MyConnection As New SqlConnection(ConnString)
        Dim MyCommand As New SqlCommand
        Try
            MyConnection.Open()
            MyCommand.Connection = MyConnection
            SaveThinFlowerColor(FlowerColor, MyCommand, 0)
        Catch ex As Exception
            Throw ex
        Finally
            MyConnection.Close()
            MyConnection.Dispose()
            MyCommand.Dispose()
        End Try
    End Sub
#End Region
End Class
