' Reads flower varieties from tblFlowers and saves them, possibly across several databases. The
' two GetThinFlowerVarieties overloads append optional filters to a query, check the caller's sort
' text with CheckSortExpression, and map each row through LoadThinFlowerVariety. GetVarietyName
' returns one variety's name. SaveThinFlowerVariety treats an Id of -1 as a new variety and any
' other Id as an update. In a global module it writes to the global database and then to company
' databases, and undoes every completed write if any step fails.
Option Strict Off

Imports System
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Common.DataAccess
Imports JalriNo.Companies.DataAccess
Imports JalriNo.Companies.BusinessEntities
Imports JalriNo.Flowers.BusinessEntities

Partial Public Class DBManagerFlowers
    Inherits DBManagerCommon

#Region " Private Members "

#End Region

#Region " Public Methods "

    ''' <summary>
    ''' Each filter left as Nothing is skipped, so passing all three as Nothing returns every row in
    ''' the requested order.
    ''' </summary>
    Public Function GetThinFlowerVarieties(ByVal flowerTypeId As Integer?, ByVal flowerColorId As Integer?, ByVal isActive As Boolean?, ByVal sortBy As String, ByVal sortMode As String) As List(Of ThinFlowerVariety)

        Dim connection As New SqlConnection(ConnString)
        Dim command As New SqlCommand
        Dim dr As SqlDataReader = Nothing

        Dim FlowerVarieties As New List(Of ThinFlowerVariety)

        Try

            connection.Open()
            command.Connection = connection

            ' The constant "WHERE 1=1" lets each optional filter below append " AND ..." without
            ' tracking whether it is the first condition.
            command.CommandText = "  " & _
            "SELECT * " & _
            "FROM tblFlowers " & _
            "WHERE 1=1"

            If Not IsNothing(isActive) Then
                ' Convert.ToInt32 maps the Boolean to 1 or 0, so isActive = True appends " AND
                ' Active = 1".
                command.CommandText &= " AND Active = " & Convert.ToInt32(isActive).ToString()
            End If

            If flowerTypeId.HasValue Then
                command.CommandText &= " AND TypeId = " & flowerTypeId.ToString
            End If

            If flowerColorId.HasValue Then
                command.CommandText &= " AND PrimaryColorId = " & flowerColorId.ToString
            End If

            ' The sort text is checked before it is joined into the query, so a failing expression
            ' throws ArgumentException and no command runs.
            CheckSortExpression(sortBy, sortMode)
            command.CommandText &= " ORDER BY " & sortBy & " " & sortMode

            dr = command.ExecuteReader()

            While dr.Read
                FlowerVarieties.Add(LoadThinFlowerVariety(dr))
            End While

        Catch eEx As ExecutionEngineException
            Throw eEx
        Finally

            ' dr starts as Nothing, so this check also works when Open or ExecuteReader failed
            ' before a reader existed.
            If Not dr Is Nothing Then
                If Not dr.IsClosed Then
                    dr.Close()
                End If
            End If

            connection.Close()

            connection.Dispose()
            command.Dispose()

        End Try

        Return FlowerVarieties

    End Function

    ''' <summary>
    ''' Unlike the first overload, the type filter here is always applied, and IsGlobalFlowerColor
    ''' chooses whether the global or the current database is queried.
    ''' </summary>
    Public Function GetThinFlowerVarieties(ByVal IsGlobalFlowerColor As Boolean, ByVal FlowerTypeId As Integer, ByVal FlowerColorId As Integer, ByVal SortBy As String, ByVal SortMode As String) As List(Of ThinFlowerVariety)

        Dim Connection As SqlConnection
        Dim Command As New SqlCommand
        Dim dr As SqlDataReader

        Dim FlowerVarieties As New List(Of ThinFlowerVariety)

        Try

            If IsGlobalFlowerColor Then
                Connection = New SqlConnection(GlobalConnString)
            Else
                Connection = New SqlConnection(ConnString)
            End If

            Connection.Open()

            Command.Connection = Connection

            Command.CommandText = "SELECT * FROM tblFlowers WHERE TypeId = " & FlowerTypeId.ToString

            'We avoid to filter by PrimaryColor in case of being a Green Foliage
            'due that Green Foliages have in common all Green Foliage colors as primary colors
            'because that, we avoid to acknowledge in each product
            If Not FlowerColorId = -1 Then
                Command.CommandText &= " AND PrimaryColorId = " & FlowerColorId.ToString
            End If

            CheckSortExpression(SortBy, SortMode)
            Command.CommandText &= " ORDER BY " & SortBy & " " & SortMode.ToString

            dr = Command.ExecuteReader()

            While dr.Read
                FlowerVarieties.Add(LoadThinFlowerVariety(dr))
            End While

        Catch eEx As ExecutionEngineException
            Throw eEx
        Finally

            If Not dr Is Nothing Then
                If Not dr.IsClosed Then
                    dr.Close()
                End If
            End If

            Connection.Close()

            Connection.Dispose()
            Command.Dispose()

        End Try

        Return FlowerVarieties

    End Function

    ''' <summary>
    ''' Both a missing row (Nothing) and a NULL column give an empty string instead of an error.
    ''' </summary>
    Public Function GetVarietyName(ByVal VarietyId As Integer) As String

        Dim Sql As String = "SELECT Variety FROM tblFlowers WHERE FlowerId = " & VarietyId.ToString
        Dim O As Object = GetScalar(Sql)
        If O Is Nothing Or O Is DBNull.Value Then
            Return ""
        Else
            Return O.ToString
        End If

    End Function

    ''' <summary>
    ''' Save a flower VARIETY
    ''' </summary>
    Public Function SaveThinFlowerVariety(ByVal FlowerVariety As ThinFlowerVariety, ByVal ModuleName As JalriNoModule) As ThinFlowerVariety

        ' The three-argument SaveThinFlowerVariety overload does the actual write on a prepared
        ' command. This method decides which databases it runs against.
        Dim DBManagerCompanies As New DBManagerCompanies(ConnString)
        Dim DBManagerCommon As New DBManagerCommon(ConnString)
        Dim CompaniesList As New List(Of ThinCompany)

        Dim OldFlowerVariety As New ThinFlowerVariety
        Dim Connection As SqlConnection
        Dim Command As New SqlCommand

        ' The caller's Id is kept so that it can be restored on failure after a new Id has been
        ' assigned.
        Dim FlowerVarietyOldId As Integer = FlowerVariety.Id
        Dim DBsConnStrings As New List(Of String)
        ' ConnString is switched to GlobalConnString temporarily below, and this value is used to
        ' put it back on every path.
        Dim OldGlobalConnString As String = ConnString

        Dim IsGlobalAdd As Integer
        Dim IsGlobalModule As Boolean = DBManagerCommon.IsGlobalModule(ModuleName)

        ' IsGlobalAdd is 0 for an insert (Id -1) and 1 for an update. It is passed to every write
        ' and also chooses between delete and restore during rollback.
        If FlowerVariety.Id = -1 Then
            IsGlobalAdd = 0

        Else
            IsGlobalAdd = 1
        End If

        Dim VarietyId As Integer

        If IsGlobalAdd = 0 Then

            ' A result other than -1 is treated as the Id of an existing variety, and no new
            ' record is created.
            VarietyId = ValidateThinFlowerVariety(FlowerVariety)

            If IsGlobalModule Then
                ConnString = GlobalConnString
            End If

            If VarietyId = -1 Then
                Try
                    ' In a global module the next Id comes from the global table, because
                    ' ConnString points there at this moment. On failure ConnString is restored
                    ' before the exception is rethrown.
                    FlowerVariety.Id = GetNextID("tblFlowers", "FlowerId")
                Catch
                    ConnString = OldGlobalConnString
                    Throw
                End Try
            Else
                Try
                    ConnString = GlobalConnString
                    ' The existing variety is read from the global database. Back on the current
                    ' database, it is copied in only if absent, and the method returns without any
                    ' further writes.
                    FlowerVariety = GetThinFlowerVariety(VarietyId)
                Finally
                    ConnString = OldGlobalConnString
                End Try
                If GetThinFlowerVariety(VarietyId) Is Nothing Then CopyThinFlowerVariety(FlowerVariety)
                Return FlowerVariety
            End If

            ConnString = OldGlobalConnString

        Else
            If IsGlobalModule Then
                ' Only updates in a global module load the company list. Inserts leave it empty
                ' and therefore take the single current-database branch below.
                CompaniesList = DBManagerCompanies.GetThinCompanies
            End If

            ' This snapshot of the stored record is what the rollback re-saves if any database
            ' write fails.
            OldFlowerVariety = GetThinFlowerVariety(FlowerVariety.Id)

        End If

        Try

            ' The global database is written first. Each completed write adds its connection
            ' string to DBsConnStrings, so an update with three companies records four databases.
            If IsGlobalModule Then

                Connection = New SqlConnection(GlobalConnString)
                Connection.Open()

                Command.Connection = Connection

                SaveThinFlowerVariety(FlowerVariety, Command, IsGlobalAdd)
                DBsConnStrings.Add(GlobalConnString)

                Connection.Close()

                If CompaniesList.Count > 0 Then

                    For Each Company As ThinCompany In CompaniesList
                        Connection = New SqlConnection(Company.ConnString)
                        Connection.Open()

                        Command.Connection = Connection

                        SaveThinFlowerVariety(FlowerVariety, Command, IsGlobalAdd)
                        DBsConnStrings.Add(Company.ConnString)

                        Connection.Close()
                    Next

                Else
                    Connection = New SqlConnection(ConnString)
                    Connection.Open()

                    Command.Connection = Connection

                    SaveThinFlowerVariety(FlowerVariety, Command, IsGlobalAdd)
                    DBsConnStrings.Add(ConnString)

                    Connection.Close()
                End If

            Else

                ' Outside a global module nothing is added to DBsConnStrings, so a failure here
                ' has nothing to roll back.
                Connection = New SqlConnection(ConnString)
                Connection.Open()

                Command.Connection = Connection

                SaveThinFlowerVariety(FlowerVariety, Command, IsGlobalAdd)

            End If

        Catch ex As Exception

            If Connection IsNot Nothing Then
                Connection.Dispose()
            End If

            ' This undoes work only in databases that completed a write: a new variety is deleted,
            ' and an updated one is re-saved from its snapshot.
            For Each ConnString As String In DBsConnStrings
                Connection = New SqlConnection(ConnString)
                Connection.Open()

                Command.Connection = Connection

                If IsGlobalAdd = 0 Then
                    DeleteThinFlowerVariety(FlowerVariety.Id, Command)
                Else
                    SaveThinFlowerVariety(OldFlowerVariety, Command, IsGlobalAdd)
                End If

                Connection.Close()
            Next

            FlowerVariety.Id = FlowerVarietyOldId
            ' The message is built from the number of databases already written, and it replaces
            ' the original exception.
            ex = New Exception(GenerateErrorMessage(IsGlobalModule, CompaniesList, DBsConnStrings.Count, "Variety", "save"))
            Throw ex
        Finally

            Connection.Dispose()
            Command.Dispose()

        End Try

        Return FlowerVariety

    End Function

#End Region

#Region " Private Methods "

    ''' <summary>
    ''' The regex accepts a comma-separated list of names made of word characters and dots, each
    ''' optionally followed by ASC or DESC in any case. "Variety" with "desc" passes, while
    ''' "Variety" with "DESC LIMIT" fails.
    ''' </summary>
    Private Shared Sub CheckSortExpression(ByVal sortBy As String, ByVal sortMode As String)

        Dim Expression As String = sortBy & " " & sortMode

        If Not Regex.IsMatch(Expression, "^\s*[\w\.]+(\s+(ASC|DESC))?\s*(,\s*[\w\.]+(\s+(ASC|DESC))?\s*)*$", RegexOptions.IgnoreCase) Then
            Throw New ArgumentException("Invalid sort expression.")
        End If

    End Sub

#End Region

End Class
