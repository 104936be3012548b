' Data-access routines for flower varieties and the colours linked to each flower type, covering
' delete, copy, status changes, colour links, sort clauses and flower-code lookups. Most public
' methods open their own SqlConnection and pass one SqlCommand to a private overload that runs the
' SQL on whatever connection the caller attached. Several methods point the shared ConnString
' field at GlobalConnString for a while and must restore it afterwards, because other calls on
' this instance read that field. Deletes in a global module touch the global database first and
' then each company database, and undo the finished ones when a later one fails.
Imports System.Data.SqlClient
Imports JalriNo.Flowers.BusinessEntities
Imports JalriNo.Common.DataAccess
Imports JalriNo.Common.DataAccess.DBManagerCommon
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Companies.DataAccess
Imports JalriNo.Companies.BusinessEntities
Imports JalriNo.General.BusinessEntities
Partial Public Class DBManagerFlowers
    Inherits JalriNo.Common.DataAccess.DBManagerCommon

#Region "Flower varieties"
    ''' <summary>
    ''' Looks up the FlowerId of a variety with the same name, type and primary colour. The result
    ''' is the matching id, or -1 when nothing matches.
    ''' </summary>
    Private Function ValidateThinFlowerVariety(ByVal FlowerVariety As ThinFlowerVariety) As Integer

        Dim TmpString As String = ConnString
        ' ConnString is pointed at the global database only for the GetScalar call, and the
        ' Finally restores it even when the query throws.
        ConnString = GlobalConnString

        Dim SQL As String
        SQL = "SELECT FlowerId FROM tblFlowers " & _
        "WHERE Variety = " + FormatSQLString(FlowerVariety.Name) + " " + _
        "AND TypeId = " + FormatSQLString(FlowerVariety.TypeId) + " " + _
        "AND PrimaryColorId = " + FormatSQLString(FlowerVariety.PrimaryColorId)
        Dim Value As Object
        Try
            Value = GetScalar(SQL)
        Finally
            ConnString = TmpString
        End Try
        ' A query with no row gives Nothing, and a null column gives DBNull. Both are folded into
        ' -1 so callers test one sentinel.
        If Value Is Nothing Or Value Is DBNull.Value Then
            Value = -1
        End If
        Return Value
    End Function

    ''' <summary>
    ''' The stored variety's GlobalPermission decides the scope. Exclusive deletes from the global
    ''' database and, in a global module, from every company database. NonExclusive deletes only
    ''' from the current ConnString. Any other value deletes nothing.
    ''' </summary>
    Public Sub DeleteThinFlowerVariety(ByVal FlowerVarietyId As Integer, ByVal ModuleName As JalriNoModule)
        Dim CompanyDBM As New DBManagerCompanies(ConnString)
        Dim CommonDBM As New DBManagerCommon(ConnString)
        Dim FlowerVariety As New ThinFlowerVariety
        Dim Companies As New List(Of ThinCompany)
        Dim Connection As SqlConnection
        Dim Command As New SqlCommand
        Dim UsedConnStrings As New List(Of String)
        FlowerVariety = GetThinFlowerVariety(FlowerVarietyId)

        Dim IsGlobalModule As Boolean = CommonDBM.IsGlobalModule(ModuleName)

        Try

            If IsGlobalModule Then
                ' Companies stays empty outside a global module, so the Exclusive loop below then
                ' touches only the global database.
                Companies = CompanyDBM.GetThinCompanies
            End If

            If FlowerVariety.GlobalPermission = GlobalPermissions.Exclusive Then

                Connection = New SqlConnection(GlobalConnString)
                Connection.Open()
                Command.Connection = Connection
                DeleteThinFlowerVariety(FlowerVariety.Id, Command)

                ' A connection string is recorded only after its delete succeeds, so the list
                ' holds exactly the databases that need the variety put back if a later step
                ' fails.
                UsedConnStrings.Add(GlobalConnString)

                For Each Company As ThinCompany In Companies

                    ' The previous connection is disposed before the next company's is opened, and
                    ' the single Command is moved onto the new connection.
                    Connection.Dispose()
                    Connection = New SqlConnection(Company.ConnString)
                    Connection.Open()
                    Command.Connection = Connection
                    DeleteThinFlowerVariety(FlowerVariety.Id, Command)

                    UsedConnStrings.Add(Company.ConnString)

                Next

            ElseIf FlowerVariety.GlobalPermission = GlobalPermissions.NonExclusive Then

                Connection = New SqlConnection(ConnString)
                Connection.Open()
                Command.Connection = Connection
                DeleteThinFlowerVariety(FlowerVariety.Id, Command)

            End If

        Catch ex As Exception
            If IsGlobalModule Then

                ' Compensation: the variety read before deleting is saved again into each database
                ' it was already removed from.
                For Each ConnStr As String In UsedConnStrings

                    Connection.Dispose()
                    Connection = New SqlConnection(ConnStr)
                    Connection.Open()
                    Command.Connection = Connection
                    SaveThinFlowerVariety(FlowerVariety, Command, 0)

                Next
            End If

            ' UsedConnStrings.Count tells where the failure happened. Count 0 means the global
            ' delete failed. Count 1 means the global delete succeeded and Companies(0) failed,
            ' and so on.
            ex = New Exception(GenerateErrorMessage(IsGlobalModule, Companies, _
                UsedConnStrings.Count, "Variety", "delete"))
            Throw ex
        Finally
            If Connection IsNot Nothing Then
                Connection.Close()
                Connection.Dispose()
            End If
            Command.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Runs the DELETE on the connection already attached to Command. The caller owns and disposes
    ''' that connection. The id is an Integer, so its text form is a plain number.
    ''' </summary>
    Private Sub DeleteThinFlowerVariety(ByVal FlowerVarietyId As Integer, ByVal [Command] As SqlCommand)
        [Command].CommandText = "DELETE FROM tblFlowers " & _
            "WHERE FlowerId = " & FlowerVarietyId.ToString
        Try
            [Command].ExecuteNonQuery()
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Deletes the variety from the current ConnString only, with no permission check and no spread
    ''' to other databases.
    ''' </summary>
    Public Sub RemoveThinFlowerVariety(ByVal FlowerVarietyId As Integer)
        Dim Connection As SqlConnection
        Dim Command As New SqlCommand

        Try
            Connection = New SqlConnection(ConnString)
            Connection.Open()
            Command.Connection = Connection
            DeleteThinFlowerVariety(FlowerVarietyId, Command)

        Catch ex As Exception

            Throw ex
        Finally
            Connection.Close()
            Connection.Dispose()
            Command.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Sets or clears the Active flag of one variety in the current database, with the Boolean
    ''' formatted by FormatSQLString.
    ''' </summary>
    Public Sub SetStatusFlowerVariety(ByVal FlowerVarietyId As Integer, ByVal Status As Boolean)

        Dim Connection As New SqlConnection(ConnString)
        Dim Command As New SqlCommand

        Try
            Connection.Open()
            Command.Connection = Connection
            Command.CommandText = " UPDATE tblFlowers" & _
                " SET  Active = " + FormatSQLString(Status) + _
                " WHERE FlowerId = " + FlowerVarietyId.ToString

            Command.ExecuteNonQuery()

        Catch ex As Exception
            Throw ex
        Finally
            Connection.Close()
            Connection.Dispose()
            Command.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Copies a variety into the current database inside one transaction. Colours and substitute
    ''' varieties that exist only in the global database are brought along, so the copy's references
    ''' resolve locally.
    ''' </summary>
    Public Sub CopyThinFlowerVariety(ByVal FlowerVariety As ThinFlowerVariety)

        Dim Connection As New SqlConnection(ConnString)
        Dim Command As New SqlCommand
        Dim Tx As SqlTransaction
        Dim UsedColors As New List(Of ThinFlowerColor)
        Dim UsedSubstitutes As New List(Of ThinFlowerVariety)
        Dim CurrentConnString As String = ConnString
        Try
            Connection.Open()
            ' Every write below shares this transaction, so a failure rolls back all colours,
            ' links, substitutes and the variety together.
            Tx = Connection.BeginTransaction
            Command.Connection = Connection
            Command.Transaction = Tx

            CopyThinFlowerVariety(FlowerVariety, UsedColors, UsedSubstitutes, Command)

            ' Colours are saved before any variety, so the varieties saved later can refer to
            ' colours already in place.
            For Each Color As ThinFlowerColor In UsedColors
                SaveThinFlowerColor(Color, Command, 0)
                ' Each colour is linked to the type of every copied variety that uses it.
                Dim LinkedTypes As New List(Of Integer)
                LinkColorToType(Color.Id, FlowerVariety, LinkedTypes, Command)
                For Each UsedVariety As ThinFlowerVariety In UsedSubstitutes
                    LinkColorToType(Color.Id, UsedVariety, LinkedTypes, Command)
                Next
            Next

            ' Substitutes are saved before the main variety, which may point at them through its
            ' SubstituteId fields.
            For Each UsedVariety As ThinFlowerVariety In UsedSubstitutes
                SaveThinFlowerVariety(UsedVariety, Command, 0)
            Next

            SaveThinFlowerVariety(FlowerVariety, Command, 0)
            Tx.Commit()

        Catch ex As Exception
            If Tx IsNot Nothing Then
                Tx.Rollback()
            End If
            Throw ex
        Finally
            If Tx IsNot Nothing Then
                Tx.Dispose()
            End If
            ' The recursive collector switches ConnString back and forth, and this restore
            ' guarantees the caller's value is back even after an exception.
            ConnString = CurrentConnString
            Connection.Close()
            Connection.Dispose()
            Command.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Collects, into the shared lists, the colours and substitute varieties this variety
    ''' references that cannot be found under the current ConnString and must come from the global
    ''' database. It recurses into each substitute fetched this way, so that substitute's own
    ''' colours and substitutes are collected too.
    ''' </summary>
    Private Sub CopyThinFlowerVariety(ByVal FlowerVariety As ThinFlowerVariety, ByVal UsedColors As List(Of ThinFlowerColor), ByVal UsedSubstitutes As List(Of ThinFlowerVariety), ByVal [Command] As SqlCommand)
        Dim Color As ThinFlowerColor = Nothing
        Dim SubstituteFlowerVariety As ThinFlowerVariety = Nothing
        Dim CurrentConnString As String = ConnString

        'Add used PrimaryColorId to UsedColors list
        Color = GetThinFlowerColor(FlowerVariety.PrimaryColorId)
        ' A Nothing result counts as absent locally. -1 means no primary colour, so nothing is
        ' fetched then. Colours that already exist locally are not added to the list.
        If Color Is Nothing And FlowerVariety.PrimaryColorId <> -1 Then
            ConnString = GlobalConnString
            Color = GetThinFlowerColor(FlowerVariety.PrimaryColorId)
            ConnString = CurrentConnString
            AddColor(Color, UsedColors)
        End If

        'Add used SecondaryColorId to UsedColors list
        Color = If(FlowerVariety.SecondaryColorId.HasValue, GetThinFlowerColor(FlowerVariety.SecondaryColorId.Value), Nothing)
        If Color Is Nothing And FlowerVariety.SecondaryColorId.HasValue Then
            ConnString = GlobalConnString
            Color = GetThinFlowerColor(FlowerVariety.SecondaryColorId.Value)
            ConnString = CurrentConnString
            AddColor(Color, UsedColors)
        End If


        'Add used SubstituteId1 to UsedSubstitutes list
        If FlowerVariety.SubstituteId1 > -1 Then
            SubstituteFlowerVariety = GetThinFlowerVariety(FlowerVariety.SubstituteId1)
            If SubstituteFlowerVariety Is Nothing Then
                ConnString = GlobalConnString
                SubstituteFlowerVariety = GetThinFlowerVariety(FlowerVariety.SubstituteId1)
                ConnString = CurrentConnString
                AddSubstitute(SubstituteFlowerVariety, UsedSubstitutes)
                ' Only substitutes missing locally are descended into. One found locally is
                ' assumed complete, so its references are not walked.
                CopyThinFlowerVariety(SubstituteFlowerVariety, UsedColors, UsedSubstitutes, [Command])
                SubstituteFlowerVariety = Nothing
            End If
        End If

        'Add used SubstituteId2 to UsedSubstitutes list
        If FlowerVariety.SubstituteId2 > -1 Then
            SubstituteFlowerVariety = GetThinFlowerVariety(FlowerVariety.SubstituteId2)
            If SubstituteFlowerVariety Is Nothing Then
                ConnString = GlobalConnString
                SubstituteFlowerVariety = GetThinFlowerVariety(FlowerVariety.SubstituteId2)
                ConnString = CurrentConnString
                AddSubstitute(SubstituteFlowerVariety, UsedSubstitutes)
                CopyThinFlowerVariety(SubstituteFlowerVariety, UsedColors, UsedSubstitutes, [Command])
                SubstituteFlowerVariety = Nothing
            End If
        End If

        'Add used SubstituteId3 to UsedSubstitutes list
        If FlowerVariety.SubstituteId3 > -1 Then
            SubstituteFlowerVariety = GetThinFlowerVariety(FlowerVariety.SubstituteId3)
            If SubstituteFlowerVariety Is Nothing Then
                ConnString = GlobalConnString
                SubstituteFlowerVariety = GetThinFlowerVariety(FlowerVariety.SubstituteId3)
                ConnString = CurrentConnString
                AddSubstitute(SubstituteFlowerVariety, UsedSubstitutes)
                CopyThinFlowerVariety(SubstituteFlowerVariety, UsedColors, UsedSubstitutes, [Command])
                SubstituteFlowerVariety = Nothing
            End If
        End If

        'Add used SubstituteId4 to UsedSubstitutes list
        If FlowerVariety.SubstituteId4 > -1 Then
            SubstituteFlowerVariety = GetThinFlowerVariety(FlowerVariety.SubstituteId4)
            If SubstituteFlowerVariety Is Nothing Then
                ConnString = GlobalConnString
                SubstituteFlowerVariety = GetThinFlowerVariety(FlowerVariety.SubstituteId4)
                ConnString = CurrentConnString
                AddSubstitute(SubstituteFlowerVariety, UsedSubstitutes)
                CopyThinFlowerVariety(SubstituteFlowerVariety, UsedColors, UsedSubstitutes, [Command])
                SubstituteFlowerVariety = Nothing
            End If
        End If
    End Sub

    ''' <summary>
    ''' Adds a deep clone of the colour unless one with the same Id is already listed, so the first
    ''' entry for an Id wins and later ones are ignored.
    ''' </summary>
    Private Sub AddColor(ByVal Color As ThinFlowerColor, ByVal Colors As List(Of ThinFlowerColor))
        Dim ColorToAdd As ThinFlowerColor = Color.DeepClone
        For Each SavedColor As ThinFlowerColor In Colors
            If SavedColor.Id = ColorToAdd.Id Then
                Return
            End If
        Next
        Colors.Add(ColorToAdd)
    End Sub

    ''' <summary>
    ''' Same rule as AddColor for varieties: a deep clone is added, and a duplicate Id leaves the
    ''' list unchanged.
    ''' </summary>
    Private Sub AddSubstitute(ByVal Substitute As ThinFlowerVariety, ByVal Substitutes As List(Of ThinFlowerVariety))
        Dim SubstituteToAdd As ThinFlowerVariety = Substitute.DeepClone
        For Each SavedSubstitute As ThinFlowerVariety In Substitutes
            If SavedSubstitute.Id = SubstituteToAdd.Id Then
                Return
            End If
        Next
        Substitutes.Add(SubstituteToAdd)
    End Sub

    ''' <summary>
    ''' Links the colour to the variety's type when the variety uses it and that type is not yet linked.
    ''' </summary>
    Private Sub LinkColorToType(ByVal ColorId As Integer, ByVal Variety As ThinFlowerVariety, ByVal LinkedTypes As List(Of Integer), ByVal [Command] As SqlCommand)
        ' A variety uses the colour when either its primary colour or its set secondary colour
        ' equals ColorId.
        Dim UsesColor As Boolean = Variety.PrimaryColorId = ColorId OrElse _
            (Variety.SecondaryColorId.HasValue AndAlso Variety.SecondaryColorId.Value = ColorId)
        If UsesColor AndAlso Not LinkedTypes.Contains(Variety.TypeId) Then
            ' The called overload also checks the table for an existing pair. LinkedTypes only
            ' avoids repeating that work for the same type within one colour.
            SaveThinFlowerTypeAndColor(Variety.TypeId, ColorId, [Command])
            LinkedTypes.Add(Variety.TypeId)
        End If
    End Sub


#End Region

#Region "Flower and flower type"
    ''' <summary>
    ''' Returns the colours not yet linked to the given type, optionally sorted. For example, if
    ''' type 5 is linked to colours 1 and 2, every other colour row is returned.
    ''' </summary>
    Public Function GetThinFlowerColorsByTypeNotAdded(ByVal FlowerTypeId As Integer, ByVal SortBy As String, _
 ByVal SortMode As SortMode) As List(Of ThinFlowerColor)

        Dim Connection As New SqlConnection(ConnString)
        Dim Command As New SqlCommand
        Dim Reader As SqlDataReader
        Dim FlowerColors As New List(Of ThinFlowerColor)

        Try
            Connection.Open()
            Command.Connection = Connection


            ' The subquery lists the colours already linked to the type, and NOT IN keeps the
            ' rest. SortClause adds no ORDER BY when SortBy is blank, and it passes the SortMode
            ' name through unchanged as the direction.
            Command.CommandText = "SELECT * FROM tblFlowerColors WHERE ColorId " & _
"NOT IN (SELECT ColorId FROM tblFlowerTypesAndColors " & _
"                  WHERE TypeId = " & FlowerTypeId.ToString & ")" & _
SortClause(SortBy, SortMode.ToString)

            Reader = Command.ExecuteReader
            While Reader.Read
                FlowerColors.Add(LoadFlowerColor(Reader))
            End While

        Catch ex As Exception
            Throw ex
        Finally
            ' Reader may never have been assigned if Open or ExecuteReader threw, so it is checked
            ' before closing.
            If Reader IsNot Nothing Then
                If Not Reader.IsClosed Then
                    Reader.Close()
                End If
            End If
            Connection.Close()
            Connection.Dispose()
            Command.Dispose()
        End Try

        Return FlowerColors
    End Function

    ''' <summary>
    ''' Links a colour to a type. In a global module the link is written to the global database and
    ''' then to the current one. Otherwise it is written only to the current one.
    ''' </summary>
    Public Sub SaveThinFlowerTypeAndColor(ByVal FlowerTypeId As Integer, _
    ByVal FlowerColorId As Integer, ByVal ModuleName As JalriNoModule)
        Dim CommonDBM As New DBManagerCommon(ConnString)
        Dim Connection As SqlConnection
        Dim Command As New SqlCommand
        Dim TmpConnString As String = ConnString
        Dim IsGlobalModule As Boolean = CommonDBM.IsGlobalModule(ModuleName)

        If IsGlobalModule Then
            ConnString = GlobalConnString
        End If

        ConnString = TmpConnString

        Try

            If IsGlobalModule Then

                'Save in the global DB
                Connection = New SqlConnection(GlobalConnString)
                Connection.Open()
                Command.Connection = Connection
                ' ConnString is kept equal to the database being written while the private
                ' overload runs, because that overload checks for an existing pair through
                ' GetScalar rather than through Command.
                ConnString = GlobalConnString
                SaveThinFlowerTypeAndColor(FlowerTypeId, FlowerColorId, Command)
                Connection.Close()


                ' The first connection is already closed. A new one is opened on the caller's own
                ' connection string for the second write.
                ConnString = TmpConnString
                Connection = New SqlConnection(ConnString)
                Connection.Open()
                Command.Connection = Connection
                SaveThinFlowerTypeAndColor(FlowerTypeId, FlowerColorId, Command)
                Connection.Close()

            Else
                Connection = New SqlConnection(ConnString)
                Connection.Open()
                Command.Connection = Connection
                SaveThinFlowerTypeAndColor(FlowerTypeId, FlowerColorId, Command)

            End If

        Catch ex As Exception
            Throw ex
        Finally
            ' Restores the caller's ConnString whichever branch ran or failed.
            ConnString = TmpConnString
            If Not Connection.State = ConnectionState.Closed Then
                Connection.Close()
            End If

            Connection.Dispose()
            Command.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Inserts the pair only when the existence check returns no row, which makes repeated calls
    ''' for the same type and colour harmless.
    ''' </summary>
    Private Sub SaveThinFlowerTypeAndColor(ByVal FlowerTypeId As Integer, _
      ByVal FlowerColorId As Integer, ByVal [Command] As SqlCommand)

        Try
            Dim SQL As String = "SELECT TypeId FROM tblFlowerTypesAndColors " & _
            "WHERE TypeId = " + FormatSQLString(FlowerTypeId) + " " + _
            "AND ColorId = " + FormatSQLString(FlowerColorId)

            Dim Value As Object = GetScalar(SQL)


            ' Any non-null scalar means the pair is already present, so the method leaves without
            ' inserting.
            If Value Is Nothing = False And Value Is DBNull.Value = False Then
                Exit Sub

            End If
            [Command].CommandText = "INSERT INTO tblFlowerTypesAndColors " & _
            "  (TypeId, ColorId) VALUES " & _
            "  (" + FormatSQLString(FlowerTypeId) + ", " + FormatSQLString(FlowerColorId) + ")"
            [Command].ExecuteNonQuery()


        Catch ex As Exception
            Throw ex
        End Try

    End Sub

    ''' <summary>
    ''' The same check-then-insert as the private overload, but in the current database through a
    ''' connection of its own. That connection is opened only when an insert is actually needed.
    ''' </summary>
    Public Sub SaveFlowerTypeAndColor(ByVal FlowerTypeId As Integer, _
   ByVal FlowerColorId As Integer)
        Dim Command As New SqlCommand

        Try


            Dim SQL As String = "SELECT TypeId FROM tblFlowerTypesAndColors " & _
            "WHERE TypeId = " + FormatSQLString(FlowerTypeId) + " " + _
            "AND ColorId = " + FormatSQLString(FlowerColorId)

            Dim Value As Object = GetScalar(SQL)

            If Value Is Nothing = False And Value Is DBNull.Value = False Then
                Exit Sub

            End If
            Command.Connection = New SqlConnection(ConnString)
            Command.Connection.Open()
            Command.CommandText = "INSERT INTO tblFlowerTypesAndColors " & _
            "  (TypeId, ColorId) VALUES " & _
            "  (" + FormatSQLString(FlowerTypeId) + ", " + FormatSQLString(FlowerColorId) + ")"
            Command.ExecuteNonQuery()

        Catch ex As Exception
            Throw ex
        Finally
            CloseCommand(Command)
        End Try

    End Sub

    ''' <summary>
    ''' Removes one type and colour pair on the caller's connection.
    ''' </summary>
    Private Sub DeleteThinFlowerTypeAndColor(ByVal FlowerTypeId As Integer, _
       ByVal FlowerColorId As Integer, ByVal [Command] As SqlCommand)

        [Command].CommandText = "DELETE FROM tblFlowerTypesAndColors " & _
            "WHERE TypeId = " & FlowerTypeId.ToString & _
            "AND ColorId = " & FlowerColorId.ToString

        [Command].ExecuteNonQuery()
    End Sub

    ''' <summary>
    ''' Unlinks a colour from a type unless some variety of that type still uses it. The result is
    ''' False when the link is kept and True when the delete ran. For example, with type 3, colour 9
    ''' and a variety whose TypeId is 3 and SecondaryColorId is 9, the result is False.
    ''' </summary>
    Public Function RemoveThinFlowerTypeAndColor(ByVal FlowerTypeId As Integer, ByVal FlowerColorId As Integer) As Boolean
        Dim Connection As SqlConnection
        Dim Command As New SqlCommand

        Try

            Dim SQL As String = "SELECT TypeId FROM tblFlowers " & _
            "WHERE TypeId = " + FormatSQLString(FlowerTypeId) + " " + _
            "AND (PrimaryColorId = " + FormatSQLString(FlowerColorId) + " " + _
            "OR SecondaryColorId = " + FormatSQLString(FlowerColorId) + ")"

            Dim Value As Object = GetScalar(SQL)

            ' Returning here skips the delete, so a colour in use on a type is never unlinked from
            ' it.
            If Value Is Nothing = False And Value Is DBNull.Value = False Then
                Return False

            End If

            Connection = New SqlConnection(ConnString)
            Connection.Open()
            Command.Connection = Connection

            DeleteThinFlowerTypeAndColor(FlowerTypeId, FlowerColorId, Command)

        Catch ex As Exception

            Throw ex
        Finally
            If Connection IsNot Nothing Then
                Connection.Close()
                Connection.Dispose()
            End If
            Command.Dispose()
        End Try


        Return True
    End Function


#End Region

#Region "Helper methods"
    ''' <summary>
    ''' Builds the message thrown after a failed multi-database action. For example, with Action
    ''' "delete", ModuleName "Variety", a global module and 0 used strings, the message is "Error:
    ''' trying delete Variety Global in Global DB!!".
    ''' </summary>
    Private Function GenerateErrorMessage(ByVal IsGlobalModule As Boolean, ByVal Companies As List(Of ThinCompany), ByVal UsedConnStrings As Integer, ByVal ModuleName As String, ByVal Action As String)
        If IsGlobalModule Then

            Dim CompanyCode As String
            If UsedConnStrings > 0 Then
                ' The global database occupies the first slot of the used list, so Count - 1
                ' indexes the company whose step failed.
                CompanyCode = Companies(UsedConnStrings - 1).Code
            Else
                CompanyCode = "Global DB"
            End If
            Return "Error: trying " & Action & " " & ModuleName & " Global in " & CompanyCode & "!!"
        Else
            Return "Error: trying " & Action & " " & ModuleName & "!!"

        End If
    End Function

    ''' <summary>
    ''' Turns a possibly dotted column name into a bracket-quoted identifier. Each part is trimmed
    ''' and has existing brackets removed before QuoteIdentifier wraps it again. For example,
    ''' "dbo.[Name]" becomes "[dbo].[Name]", and a part a]b becomes [a]]b].
    ''' </summary>
    Private Shared Function QuoteSortColumn(ByVal SortBy As String) As String
        Dim Parts As String() = SortBy.Split("."c)
        Using Builder As New SqlCommandBuilder()
            For i As Integer = 0 To Parts.Length - 1
                Dim Part As String = Parts(i).Trim()
                If Part.Length >= 2 AndAlso Part.StartsWith("[") AndAlso Part.EndsWith("]") Then
                    ' Removes one pair of outer brackets and unescapes "]]", so QuoteIdentifier
                    ' does not quote an already quoted part a second time.
                    Part = Part.Substring(1, Part.Length - 2).Replace("]]", "]")
                End If
                Parts(i) = Builder.QuoteIdentifier(Part)
            Next
        End Using
        Return String.Join(".", Parts)
    End Function

    ''' <summary>
    ''' The ORDER BY clause for the quoted SortBy column and its direction, or "" when SortBy is
    ''' blank, so a blank sort column gives no ORDER BY.
    ''' </summary>
    Private Shared Function SortClause(ByVal SortBy As String, ByVal Direction As String) As String
        If String.IsNullOrWhiteSpace(SortBy) Then Return ""
        Return " ORDER BY " & QuoteSortColumn(SortBy) & " " & Direction
    End Function
#End Region

#Region "Flower code"
    ''' <summary>
    ''' Returns the RealCode mapped to an exception code, limited to one code type when CodeType is
    ''' given. No matching row yields Nothing, and an exception while executing is swallowed and
    ''' also yields Nothing.
    ''' </summary>
    Public Function GetJalreRiaFlowersDictionaryException(ByVal FlowerCode As String, Optional ByVal CodeType As StandardCodeType = Nothing) As String

        Dim Connection As New SqlConnection(ConnString)
        Dim Command As New SqlCommand

        Connection.Open()
        Command.Connection = Connection

        If CodeType Is Nothing Then
            Command.CommandText = "SELECT RealCode FROM tblJalreRiaFlowersDictionaryExceptions" & _
            " WHERE ExceptionCode = " + FormatSQLString(FlowerCode)
        Else
            Command.CommandText = "SELECT RealCode FROM tblJalreRiaFlowersDictionaryExceptions" & _
            " WHERE ExceptionCode = " + FormatSQLString(FlowerCode) + _
            " AND CodeTypeId = " + CodeType.Id.ToString
        End If

        Try
            ' Assigning to the function name sets the return value, and the Finally still closes
            ' and disposes both objects afterwards.
            GetJalreRiaFlowersDictionaryException = Command.ExecuteScalar
        Catch ex As Exception

            GetJalreRiaFlowersDictionaryException = Nothing

        Finally
            Connection.Close()
            Command.Dispose()
            Connection.Dispose()

        End Try

    End Function

    ''' <summary>
    ''' Reads every row of qryFlowersCombination and fills in the type, colour, grade and variety
    ''' codes for the requested code type. Each row costs four extra lookups before BuildFlowerCode
    ''' runs.
    ''' </summary>
    Public Function GetFlowerCodes(ByVal CodeType As StandardCodeType) As List(Of FlowerCode)
        Dim Connection As New SqlConnection(ConnString)
        Dim Command As New SqlCommand
        Dim Reader As SqlDataReader
        Dim FlowerCode As FlowerCode
        Dim FlowerCodes As New List(Of FlowerCode)

        Connection.Open()
        Command.Connection = Connection
        Command.CommandText = "SELECT * FROM qryFlowersCombination "

        Try

            Reader = Command.ExecuteReader

            While Reader.Read
                FlowerCode = LoadFlowerCode(Reader)

                FlowerCode.Type.Code = GetFlowerTypeCode(FlowerCode.Type.Id, CodeType)
                FlowerCode.Color.Code = GetFlowerColorCode(FlowerCode.Color.Id, CodeType)
                FlowerCode.Grade.Code = GetFlowerGradeCode(FlowerCode.Grade.Id, CodeType)
                FlowerCode.Variety.Code = GetFlowerCode(FlowerCode.Variety.Id, CodeType)
                ' The standard code and code-type code come from the CodeType argument and are the
                ' same for every row.
                FlowerCode.StandardCode = CodeType.Standard.Code
                FlowerCode.CodeType = CodeType.Code

                BuildFlowerCode(FlowerCode)
                FlowerCodes.Add(FlowerCode)
            End While

        Catch ex As Exception
            ' On failure the list is discarded and the exception propagates, so callers never
            ' receive a partially filled list.
            FlowerCodes = Nothing
            Throw ex
        Finally
            If Reader IsNot Nothing AndAlso Not Reader.IsClosed Then
                Reader.Close()
                Reader.Dispose()
            End If
            Connection.Close()
            Connection.Dispose()
            Command.Dispose()
        End Try

        Return FlowerCodes
    End Function

#End Region
End Class
