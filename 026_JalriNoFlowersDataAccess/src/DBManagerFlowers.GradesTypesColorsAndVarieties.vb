' Reads and writes flower grades, types, colors and varieties in SQL Server for DBManagerFlowers.
' Every method opens its own connection from ConnString and closes and disposes it in Finally.
' Each insert takes the row id from the caller and writes it into the entity before building the
' statement, so ids are allocated elsewhere. Integer ids, owner and permission are spliced into
' the SQL as text, while names and user fields travel as parameters with single quotes turned into
' backticks. The grade insert, grade delete and type delete span several tables inside one
' transaction. On failure, updates, deletes and the grade and variety inserts return False, the
' single-item reads, color reads and type and color inserts rethrow, and the variety list reads
' return Nothing.
Imports GalviNor
Imports GalviNor.Core.DataAccess
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Collections.Generic
Imports System.Text.RegularExpressions
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Common.DataAccess
Imports JalriNo.Flowers.BusinessEntities
Imports JalriNo.General.DataAccess
Imports JalriNo.Common.DataAccess.ModuleCode


Partial Public Class DBManagerFlowers
    Inherits JalriNo.Common.DataAccess.DBManagerCommon

#Region "FlowerGrade"

    ''' <summary>
    ''' Inserta el nuevo grado de flor
    ''' </summary>
    Public Function InsertFlowerGrade(ByVal FlowerType As Integer, _
                                      ByVal FlowerGrade As FlowerGrade, _
                                      ByVal FlowerGradeId As Integer) As Boolean
        ' Returns True only when both the grade row and its link to FlowerType are committed. Any
        ' exception inside Try, including a Nothing Name hitting Replace, rolls back and returns
        ' False.
        Dim objConnection As New SqlConnection(Me.ConnString)
        Dim objCommand As New SqlCommand()
        ' The supplied id is stored on the entity first, and both inserts read it from there, so
        ' the grade row and the link row always carry the same GradeId.
        FlowerGrade.Id = FlowerGradeId
        Dim strCommand As String
        Dim Result As Boolean
        ' CInt turns the permission into the plain number written to the GlobalPermission column.
        Dim Permissions As Integer = CInt(FlowerGrade.GlobalPermission)
        Dim objTransaction As SqlTransaction = Nothing
        Try
            objConnection.Open()
            ' One transaction covers both inserts. If the link insert fails, the grade row is
            ' rolled back too, so no grade is left without its type link.
            objTransaction = objConnection.BeginTransaction()
            objCommand.Connection = objConnection
            objCommand.CommandType = CommandType.Text
            objCommand.Transaction = objTransaction
            strCommand = "INSERT INTO tblFlowerGrades (GradeId, Name, OwnerCompanyId, GlobalPermission," & _
                    "CreationDate, CreatedBy, DateModified, ModifiedBy) VALUES "
            ' Id, owner and permission are integers spliced as text. For example, Id 12, owner 5
            ' and permission 1 produce "(12,@Name, 5, 1, ".
            strCommand = strCommand & "(" & _
                                FlowerGrade.Id.ToString & ",@Name, " & _
                                FlowerGrade.OwnerId.ToString & ", " & _
                                Permissions.ToString & ", "
            ' Both the creation and modification dates come from the server clock through
            ' GETDATE(), not from the client.
            strCommand = strCommand & "GETDATE(), @CreatedBy, GETDATE() , @ModifiedBy)"

            objCommand.CommandText = strCommand
            ' Single quotes in the name are stored as backticks, so O'Hara is saved as O`Hara. The
            ' same swap is applied to every name written in this file.
            objCommand.Parameters.AddWithValue("@Name", FlowerGrade.Name.Replace("'", "`"))
            ' A missing CreatedBy or ModifiedBy is stored as an empty string, not NULL.
            objCommand.Parameters.AddWithValue("@CreatedBy", If(FlowerGrade.CreatedBy, ""))
            objCommand.Parameters.AddWithValue("@ModifiedBy", If(FlowerGrade.ModifiedBy, ""))
            objCommand.ExecuteNonQuery()
            ' The same command object is reused, so the link insert runs on the same connection
            ' and inside the same transaction as the grade insert.
            strCommand = "INSERT INTO tblFlowerTypesAndGrades (TypeId, GradeId) VALUES "
            strCommand = strCommand & "(" & _
                                FlowerType.ToString & "," & _
                                FlowerGrade.Id.ToString & ")"

            objCommand.CommandText = strCommand
            objCommand.ExecuteNonQuery()

            ' Commit is reached only after both statements ran without error. Only then does the
            ' result become True.
            objTransaction.Commit()
            Result = True
        Catch ex As Exception
            ' objTransaction is still Nothing when Open or BeginTransaction threw, so in that case
            ' there is nothing to roll back.
            If objTransaction IsNot Nothing Then objTransaction.Rollback()
            Result = False
        Finally
            objConnection.Close()
            If objTransaction IsNot Nothing Then objTransaction.Dispose()
            objCommand.Dispose()
            objConnection.Dispose()
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Actualiza el grado de flor
    ''' </summary>
    Public Function UpdateFlowerGrade(ByVal FlowerGrade As FlowerGrade) As Boolean
        ' Name must not be Nothing, because the statement and its parameters are built before Try.
        ' A Nothing Name throws to the caller instead of returning False.
        Dim objConnection As New SqlConnection(Me.ConnString)
        Dim objCommand As New SqlCommand()
        Dim lstParameters As New List(Of SqlParameter)
        ' Only Name, DateModified and ModifiedBy change. Owner, permission and the creation fields
        ' keep their inserted values.
        Dim strCommand As String = "UPDATE tblFlowerGrades SET Name = @Name"
        lstParameters.Add(New SqlParameter("@Name", FlowerGrade.Name.Replace("'", "`")))
        strCommand = strCommand & "" & _
                    ", DateModified = GETDATE()"
        strCommand = strCommand & _
                    ", ModifiedBy = @ModifiedBy"
        lstParameters.Add(New SqlParameter("@ModifiedBy", If(FlowerGrade.ModifiedBy, "")))
        ' The id is spliced as integer text, so Id 12 ends the statement with " WHERE GradeId =
        ' 12". The affected row count is not checked, so an id that matches no row still returns
        ' True.
        strCommand = strCommand & _
                    " WHERE GradeId = " & FlowerGrade.Id.ToString
        Dim Result As Boolean
        Try
            objConnection.Open()
            ' A new command is built from the finished text, and the parameters collected above
            ' are attached in one step.
            objCommand = New SqlCommand(strCommand, objConnection)
            objCommand.Parameters.AddRange(lstParameters.ToArray())
            objCommand.ExecuteNonQuery()
            Result = True
        Catch
            Result = False
        Finally
            objCommand.Dispose()
            objConnection.Close()
            objConnection.Dispose()
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Borra el grado de flor
    ''' </summary>
    Public Function DeleteFlowerGrade(ByVal FlowerGradeId As Integer) As Boolean
        Dim objConnection As New SqlConnection(Me.ConnString)
        Dim objCommand As New SqlCommand()
        Dim strCommand As String
        Dim Result As Boolean
        Dim objTransaction As SqlTransaction = Nothing
        Try
            objConnection.Open()
            ' Link rows in tblFlowerTypesAndGrades are deleted before the grade row, both inside
            ' one transaction. The grade is never removed while links still name it, and a failure
            ' in either step restores both.
            objTransaction = objConnection.BeginTransaction()
            objCommand.Connection = objConnection
            objCommand.CommandType = CommandType.Text
            objCommand.Transaction = objTransaction

            strCommand = "DELETE FROM tblFlowerTypesAndGrades WHERE "
            strCommand = strCommand & "GradeId = " & FlowerGradeId.ToString
            objCommand.CommandText = strCommand
            objCommand.ExecuteNonQuery()

            strCommand = "DELETE FROM tblFlowerGrades WHERE "
            strCommand = strCommand & "GradeId = " & FlowerGradeId.ToString
            objCommand.CommandText = strCommand
            objCommand.ExecuteNonQuery()
            objTransaction.Commit()
            Result = True
        Catch ex As Exception
            If objTransaction IsNot Nothing Then objTransaction.Rollback()
            Result = False
        Finally
            objConnection.Close()
            If objTransaction IsNot Nothing Then objTransaction.Dispose()
            objCommand.Dispose()
            objConnection.Dispose()
        End Try

        Return Result
    End Function

#End Region

#Region "Flower Types"

    ''' <summary>
    ''' Retorna un tipo de flor.
    ''' </summary>
    Public Function GetFlowerType(ByVal FlowerTypeId As Integer) As FlowerType
        ' Returns the row with this TypeId mapped by LoadFlowerType, or Nothing when no row
        ' matches.
        Dim objConnection As New SqlConnection(Me.ConnString)
        Dim objCommand As New SqlCommand()
        Dim dtrResults As SqlDataReader = Nothing
        Dim strCommand As String
        Dim ResultObject As FlowerType

        strCommand = "SELECT * FROM tblFlowerTypes "
        strCommand = strCommand & " WHERE TypeId = " & FlowerTypeId.ToString

        ' Open runs before Try, so a connection failure reaches the caller without the Finally
        ' cleanup running.
        objConnection.Open()
        objCommand.Connection = objConnection
        objCommand.CommandText = strCommand

        Try
            dtrResults = objCommand.ExecuteReader()
            ' Only the first row is read. Any further rows with the same TypeId are ignored.
            If dtrResults.Read() Then
                ResultObject = Me.LoadFlowerType(dtrResults)
            Else
                ResultObject = Nothing
            End If
        Catch ex As Exception
            ' Errors from the query or from LoadFlowerType are rethrown after Finally has closed
            ' the reader and the connection.
            Throw ex
        Finally
            ' The reader is still Nothing when ExecuteReader itself threw, hence the check before
            ' closing it.
            If Not dtrResults Is Nothing Then
                If Not dtrResults.IsClosed Then
                    dtrResults.Close()
                End If
            End If
            objConnection.Close()
            objConnection.Dispose()
            objCommand.Dispose()
        End Try

        Return ResultObject
    End Function

    ''' <summary>
    ''' Inserta el nuevo tipo de flor
    ''' </summary>
    Public Function InsertFlowerType(ByVal FlowerType As FlowerType, _
                                     ByVal FlowerTypeId As Integer) As Integer
        ' On success, returns the supplied id, which is now stored in FlowerType.Id. On failure,
        ' the exception is rethrown instead of returning a value.
        Dim objConnection As New SqlConnection(Me.ConnString)
        Dim objCommand As New SqlCommand()
        FlowerType.Id = FlowerTypeId
        Dim strCommand As String
        Dim lstParameters As New List(Of SqlParameter)
        Dim Permissions As Integer = CInt(FlowerType.GlobalPermission)
        ' Uses the same column layout as the grade insert, but writes no link row. Types stand
        ' alone, and grades, colors and varieties point at them.
        strCommand = "INSERT INTO tblFlowerTypes (TypeId, Name, OwnerCompanyId, GlobalPermission," & _
                "CreationDate, CreatedBy, DateModified, ModifiedBy) VALUES "
        strCommand = strCommand & "(" & _
                            FlowerType.Id.ToString & ", @Name, " & _
                            FlowerType.OwnerId.ToString & ", " & _
                            Permissions.ToString & ", "
        ' A Nothing Name throws here, before Try, straight to the caller.
        lstParameters.Add(New SqlParameter("@Name", FlowerType.Name.Replace("'", "`")))
        strCommand = strCommand & "GETDATE(), @CreatedBy, GETDATE() , @ModifiedBy)"
        lstParameters.Add(New SqlParameter("@CreatedBy", If(FlowerType.CreatedBy, "")))
        lstParameters.Add(New SqlParameter("@ModifiedBy", If(FlowerType.ModifiedBy, "")))

        Try
            objConnection.Open()
            objCommand = New SqlCommand(strCommand, objConnection)
            objCommand.Parameters.AddRange(lstParameters.ToArray())
            objCommand.ExecuteNonQuery()
        Catch ex As Exception
            Throw ex
        Finally
            objConnection.Close()
            objCommand.Dispose()
            objConnection.Dispose()
        End Try

        Return FlowerType.Id
    End Function

    ''' <summary>
    ''' Actualiza el tipo de flor
    ''' </summary>
    Public Function UpdateFlowerType(ByVal FlowerType As FlowerType) As Boolean
        ' Mirrors UpdateFlowerGrade: only Name and the modification fields change, and any failure
        ' inside Try returns False.
        Dim objConnection As New SqlConnection(Me.ConnString)
        Dim objCommand As New SqlCommand()
        Dim lstParameters As New List(Of SqlParameter)
        Dim strCommand As String = "UPDATE tblFlowerTypes SET Name = @Name"
        lstParameters.Add(New SqlParameter("@Name", FlowerType.Name.Replace("'", "`")))
        strCommand = strCommand & "" & _
                    ", DateModified = GETDATE()"
        strCommand = strCommand & _
                    ", ModifiedBy = @ModifiedBy"
        lstParameters.Add(New SqlParameter("@ModifiedBy", If(FlowerType.ModifiedBy, "")))
        ' For example, Id 3 ends the statement with " WHERE TypeId = 3". A missing row still
        ' counts as success.
        strCommand = strCommand & _
                    " WHERE TypeId = " & FlowerType.Id.ToString
        Dim Result As Boolean
        Try
            objConnection.Open()
            objCommand = New SqlCommand(strCommand, objConnection)
            objCommand.Parameters.AddRange(lstParameters.ToArray())
            objCommand.ExecuteNonQuery()
            Result = True
        Catch
            Result = False
        Finally
            objCommand.Dispose()
            objConnection.Close()
            objConnection.Dispose()
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Borra el tipo de flor
    ''' </summary>
    Public Function DeleteFlowerType(ByVal FlowerTypeId As Integer) As Boolean
        Dim objConnection As New SqlConnection(Me.ConnString)
        Dim objCommand As New SqlCommand()
        Dim strCommand As String
        Dim Result As Boolean
        Dim objTransaction As SqlTransaction = Nothing
        Try
            objConnection.Open()
            ' Color links, grade links and then the type row are deleted in that order within one
            ' transaction, and any failure rolls back all three. Rows in tblFlowerGrades are not
            ' deleted, only their links to this type.
            objTransaction = objConnection.BeginTransaction()
            objCommand.Connection = objConnection
            objCommand.CommandType = CommandType.Text
            objCommand.Transaction = objTransaction
            strCommand = "DELETE FROM tblFlowerTypesAndColors WHERE TypeId = " & FlowerTypeId.ToString
            objCommand.CommandText = strCommand
            objCommand.ExecuteNonQuery()
            strCommand = "DELETE FROM tblFlowerTypesAndGrades WHERE TypeId = " & FlowerTypeId.ToString
            objCommand.CommandText = strCommand
            objCommand.ExecuteNonQuery()
            strCommand = "DELETE FROM tblFlowerTypes WHERE TypeId = " & FlowerTypeId.ToString
            objCommand.CommandText = strCommand
            objCommand.ExecuteNonQuery()
            objTransaction.Commit()
            Result = True
        Catch
            If objTransaction IsNot Nothing Then objTransaction.Rollback()
            Result = False
        Finally
            objConnection.Close()
            If objTransaction IsNot Nothing Then objTransaction.Dispose()
            objCommand.Dispose()
            objConnection.Dispose()
        End Try

        Return Result
    End Function

#End Region

#Region "Flower Colors"

    ''' <summary>
    ''' Retorna un tipo de color de flor.
    ''' </summary>
    Public Function GetFlowerColor(ByVal FlowerColorId As Integer) As FlowerColor
        ' Returns the color with this ColorId mapped by LoadFlowerColor, or Nothing when no row
        ' matches. Errors are rethrown, as in GetFlowerType.
        Dim objConnection As New SqlConnection(Me.ConnString)
        Dim objCommand As New SqlCommand()
        Dim dtrResults As SqlDataReader = Nothing
        Dim strCommand As String
        Dim ResultObject As FlowerColor

        strCommand = "SELECT * FROM tblFlowerColors "
        strCommand = strCommand & " WHERE ColorId = " & FlowerColorId.ToString

        objConnection.Open()
        objCommand.Connection = objConnection
        objCommand.CommandText = strCommand

        Try
            dtrResults = objCommand.ExecuteReader()
            ' Only the first matching row is mapped.
            If dtrResults.Read() Then
                ResultObject = Me.LoadFlowerColor(dtrResults)
            Else
                ResultObject = Nothing
            End If
        Catch ex As Exception
            Throw ex
        Finally
            If Not dtrResults Is Nothing Then
                If Not dtrResults.IsClosed Then
                    dtrResults.Close()
                End If
            End If
            objConnection.Close()
            objConnection.Dispose()
            objCommand.Dispose()
        End Try

        Return ResultObject
    End Function

    ''' <summary>
    ''' Retorna la lista completa de tipos de color de flor.
    ''' </summary>
    Public Function GetFlowerColors(ByVal SortBy As String, ByVal SortMode As String) As _
    List(Of FlowerColor)
        ' Returns every color row, in the requested order when the sort text passes the pattern
        ' check and by Name ascending otherwise.
        Dim objConnection As New SqlConnection(Me.ConnString)
        Dim objCommand As New SqlCommand()
        Dim dtrResults As SqlDataReader = Nothing
        Dim strCommand As String
        Dim ResultList As New List(Of FlowerColor)
        strCommand = "SELECT * FROM tblFlowerColors "
        ' Column names cannot be passed as parameters, so the sort text is spliced into ORDER
        ' BY. It is used only when the combined "SortBy SortMode" is a comma-separated list of
        ' column names, each optionally dotted or bracketed and optionally followed by ASC or
        ' DESC. For example, "Name" with
        ' "DESC" gives " ORDER BY Name DESC", while a value containing ";" or "'" falls back
        ' to the default.
        If Not String.IsNullOrEmpty(SortBy) AndAlso Regex.IsMatch(SortBy & " " & SortMode, "^\s*(\w+|\[[\w\s]+\])(\.(\w+|\[[\w\s]+\]))*(\s+(ASC|DESC))?(\s*,\s*(\w+|\[[\w\s]+\])(\.(\w+|\[[\w\s]+\]))*(\s+(ASC|DESC))?)*\s*$", RegexOptions.IgnoreCase) Then
            ' An empty SortMode still passes the pattern, because trailing spaces are allowed.
            ' "Name" with "" gives " ORDER BY Name ", which sorts ascending by the database
            ' default.
            strCommand &= " ORDER BY " & SortBy & " " & SortMode
        Else
            ' Falls back to this default when SortBy is empty or the combined text fails the
            ' pattern. That includes a valid column paired with a bad mode, such as "Name DOWN".
            strCommand &= " ORDER BY Name ASC "
        End If
        ' Open sits outside Try, so connection errors propagate without the reader and command
        ' cleanup in Finally.
        objConnection.Open()

        Try
            objCommand.Connection = objConnection
            objCommand.CommandText = strCommand
            dtrResults = objCommand.ExecuteReader()

            ' Each row becomes one FlowerColor through LoadFlowerColor, in query order. An empty
            ' table gives an empty list, not Nothing.
            While dtrResults.Read()
                ResultList.Add(LoadFlowerColor(dtrResults))
            End While
        Catch ex As Exception
            Throw ex
        Finally
            If Not dtrResults Is Nothing Then
                If Not dtrResults.IsClosed Then
                    dtrResults.Close()
                End If
            End If

            objCommand.Dispose()
            objConnection.Close()
            objConnection.Dispose()
        End Try

        Return ResultList

    End Function

    ''' <summary>
    ''' Returns the primary color of the variety, because the join matches only
    ''' tblFlowers.PrimaryColorId and SecondaryColorId is never consulted. Each tblFlowers row with
    ''' this FlowerId contributes its primary color, and an unknown id gives an empty list.
    ''' </summary>
    Public Function GetFlowerColorsByVarietyId(ByVal FlowerVarietyId As Integer) As List(Of FlowerColor)
        Dim objConnection As New SqlConnection(Me.ConnString)
        Dim objCommand As New SqlCommand()
        Dim dtrResults As SqlDataReader = Nothing
        Dim strCommand As String
        Dim ResultList As New List(Of FlowerColor)
        strCommand = "  SELECT tblFlowerColors.* "
        strCommand &= " FROM tblFlowerColors INNER JOIN tblFlowers "
        strCommand &= " ON tblFlowerColors.ColorId = tblFlowers.PrimaryColorId"
        strCommand &= " WHERE tblFlowers.FlowerId = " & FlowerVarietyId.ToString
        objConnection.Open()
        objCommand.Connection = objConnection
        objCommand.CommandText = strCommand
        Try
            dtrResults = objCommand.ExecuteReader()

            While dtrResults.Read()
                ResultList.Add(LoadFlowerColor(dtrResults))
            End While
        Catch ex As Exception
            Throw ex
        Finally
            ' Close and Dispose run only for a reader that exists and is still open. A reader that
            ' is already closed is left as is.
            If Not dtrResults Is Nothing AndAlso Not dtrResults.IsClosed Then
                dtrResults.Close()
                dtrResults.Dispose()
            End If
            objCommand.Dispose()
            objConnection.Close()
            objConnection.Dispose()
        End Try

        Return ResultList

    End Function

    ''' <summary>
    ''' Inserta el nuevo color de flor.
    ''' </summary>
    Public Function InsertFlowerColor(ByVal FlowerColor As FlowerColor, _
                                      ByVal FlowerColorId As Integer) As Integer
        ' On success, returns the supplied id, now stored in FlowerColor.Id. Failures are
        ' rethrown, as in InsertFlowerType.
        Dim objConnection As New SqlConnection(Me.ConnString)
        Dim objCommand As New SqlCommand()
        FlowerColor.Id = FlowerColorId
        Dim strCommand As String
        Dim lstParameters As New List(Of SqlParameter)
        Dim Permissions As Integer = CInt(FlowerColor.GlobalPermission)
        strCommand = "INSERT INTO tblFlowerColors (ColorId, Name, OwnerCompanyId, GlobalPermission," & _
                "CreationDate, CreatedBy, DateModified, ModifiedBy) VALUES "
        ' For example, Id 9, owner 5 and permission 1 produce "(9, @Name, 5, 1, ", followed by the
        ' server dates and the user parameters.
        strCommand = strCommand & "(" & FlowerColor.Id.ToString & ", @Name, " & _
                    FlowerColor.OwnerId.ToString & ", " & _
                    Permissions.ToString & ", "
        lstParameters.Add(New SqlParameter("@Name", FlowerColor.Name.Replace("'", "`")))
        strCommand = strCommand & "GETDATE(), @CreatedBy, GETDATE() , @ModifiedBy)"
        lstParameters.Add(New SqlParameter("@CreatedBy", If(FlowerColor.CreatedBy, "")))
        lstParameters.Add(New SqlParameter("@ModifiedBy", If(FlowerColor.ModifiedBy, "")))
        Try
            objConnection.Open()
            objCommand = New SqlCommand(strCommand, objConnection)
            objCommand.Parameters.AddRange(lstParameters.ToArray())
            objCommand.ExecuteNonQuery()
        Catch ex As Exception
            Throw ex
        Finally
            objConnection.Close()
            objCommand.Dispose()
            objConnection.Dispose()
        End Try

        Return FlowerColor.Id
    End Function

    ''' <summary>
    ''' Actualiza el color de flor.
    ''' </summary>
    Public Function UpdateFlowerColor(ByVal FlowerColor As FlowerColor) As Boolean
        ' Mirrors the type and grade updates: only Name, DateModified and ModifiedBy change, keyed
        ' by ColorId, and errors return False.
        Dim objConnection As New SqlConnection(Me.ConnString)
        Dim objCommand As New SqlCommand()
        Dim lstParameters As New List(Of SqlParameter)
        Dim strCommand As String = "UPDATE tblFlowerColors SET Name = @Name"
        lstParameters.Add(New SqlParameter("@Name", FlowerColor.Name.Replace("'", "`")))
        strCommand = strCommand & "" & _
                    ", DateModified = GETDATE()"
        strCommand = strCommand & _
                    ", ModifiedBy = @ModifiedBy"
        lstParameters.Add(New SqlParameter("@ModifiedBy", If(FlowerColor.ModifiedBy, "")))
        strCommand = strCommand & _
                    " WHERE ColorId = " & FlowerColor.Id.ToString
        Dim Result As Boolean
        Try
            objConnection.Open()
            objCommand = New SqlCommand(strCommand, objConnection)
            objCommand.Parameters.AddRange(lstParameters.ToArray())
            objCommand.ExecuteNonQuery()
            Result = True
        Catch
            Result = False
        Finally
            objCommand.Dispose()
            objConnection.Close()
            objConnection.Dispose()
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Borra el color de flor.
    ''' </summary>
    Public Function DeleteFlowerColor(ByVal FlowerColorId As Integer) As Boolean
        ' Unlike the type delete, this removes only the color row, without a transaction and
        ' without touching tblFlowerTypesAndColors. If the database rejects the delete, False is
        ' returned.
        Dim objConnection As New SqlConnection(Me.ConnString)
        Dim objCommand As New SqlCommand()
        Dim strCommand As String = "DELETE FROM tblFlowerColors WHERE ColorId = " & FlowerColorId.ToString
        Dim Result As Boolean
        Try
            objConnection.Open()
            objCommand = New SqlCommand(strCommand, objConnection)
            objCommand.ExecuteNonQuery()
            Result = True
        Catch
            Result = False
        Finally
            objCommand.Dispose()
            objConnection.Close()
            objConnection.Dispose()
        End Try

        Return Result
    End Function

#End Region

#Region "Flower Varieties"

    ''' <summary>
    ''' Retorna una variedad de flor.
    ''' </summary>
    Public Function GetFlowerVariety(ByVal FlowerVarietyId As Integer) As FlowerVariety
        ' Varieties live in tblFlowers keyed by FlowerId. Returns the first matching row mapped by
        ' LoadFlowerVariety, or Nothing.
        Dim objConnection As New SqlConnection(Me.ConnString)
        Dim objCommand As New SqlCommand()
        Dim dtrResults As SqlDataReader = Nothing
        Dim strCommand As String
        Dim ResultObject As FlowerVariety

        strCommand = "SELECT * FROM tblFlowers "
        strCommand = strCommand & " WHERE FlowerId = " & FlowerVarietyId.ToString

        objConnection.Open()
        objCommand.Connection = objConnection
        objCommand.CommandText = strCommand

        Try
            dtrResults = objCommand.ExecuteReader()
            ' A missing id yields Nothing rather than an exception. Query and mapping errors are
            ' rethrown.
            If dtrResults.Read() Then
                ResultObject = Me.LoadFlowerVariety(dtrResults)
            Else
                ResultObject = Nothing
            End If
        Catch ex As Exception
            Throw ex
        Finally
            If Not dtrResults Is Nothing Then
                If Not dtrResults.IsClosed Then
                    dtrResults.Close()
                End If
            End If
            objConnection.Close()
            objConnection.Dispose()
            objCommand.Dispose()
        End Try

        Return ResultObject
    End Function

    ''' <summary>
    ''' Retorna las variedades de flor con los Ids indicados.
    ''' </summary>
    Public Function GetFlowerVarieties(ByVal FlowerIds As List(Of Integer)) As List(Of FlowerVariety)
        ' Builds one IN query for all requested ids, so a single round trip serves the whole list.
        Dim objConnection As New SqlConnection(Me.ConnString)
        Dim objCommand As New SqlCommand()
        Dim dtrResults As SqlDataReader = Nothing
        Dim strCommand As String
        Dim ResultList As New List(Of FlowerVariety)
        Dim strIds As String = ""
        ' Each id gets a trailing comma, so {3, 7} becomes "3,7,".
        For Each FlowerId As Integer In FlowerIds
            strIds &= FlowerId.ToString & ","
        Next
        ' Removing the last character drops the final comma, giving "3,7" and the filter "FlowerId
        ' IN(3,7)".
        strIds = strIds.Remove(strIds.Length - 1, 1)
        strCommand = "SELECT * FROM tblFlowers "
        strCommand &= " WHERE FlowerId IN(" & strIds & ")"
        objConnection.Open()
        objCommand.Connection = objConnection
        objCommand.CommandText = strCommand
        Try
            dtrResults = objCommand.ExecuteReader()
            ' Rows come back in database order, not in the order of FlowerIds. A duplicate id in
            ' the list does not duplicate a row, because IN matches each row once.
            While dtrResults.Read()
                ResultList.Add(LoadFlowerVariety(dtrResults))
            End While
        Catch ex As Exception
            ' Any query or mapping error returns Nothing instead of a partial list, so callers
            ' must tell Nothing apart from an empty result.
            ResultList = Nothing
        Finally
            If Not dtrResults Is Nothing Then
                If Not dtrResults.IsClosed Then
                    dtrResults.Close()
                End If
            End If
            objCommand.Dispose()
            objConnection.Close()
            objConnection.Dispose()
        End Try

        Return ResultList

    End Function

    ''' <summary>
    ''' Retorna las variedades de flor cuyo nombre contiene el texto indicado.
    ''' </summary>
    Public Function GetFlowerVarietiesByName(ByVal Name As String) As List(Of FlowerVariety)
        ' Searches the Variety column, which is where InsertFlowerVariety stores
        ' FlowerVariety.Name.
        Dim objConnection As New SqlConnection(Me.ConnString)
        Dim objCommand As New SqlCommand()
        Dim dtrResults As SqlDataReader = Nothing
        Dim strCommand As String
        Dim ResultList As New List(Of FlowerVariety)

        strCommand = "SELECT * FROM tblFlowers "
        ' The text is wrapped in % on the server, so "rose" matches any Variety containing it.
        ' Characters such as % or _ inside the text keep their LIKE meaning.
        strCommand &= " WHERE Variety LIKE '%' + @Name + '%'"
        objConnection.Open()
        objCommand.Connection = objConnection
        objCommand.CommandText = strCommand
        ' A Nothing name becomes "", giving the pattern "%%", which matches every row with a
        ' non-NULL Variety.
        objCommand.Parameters.AddWithValue("@Name", If(Name, ""))

        Try
            dtrResults = objCommand.ExecuteReader()

            While dtrResults.Read()
                ResultList.Add(LoadFlowerVariety(dtrResults))
            End While
        Catch ex As Exception
            ' As in GetFlowerVarieties, errors return Nothing rather than throwing.
            ResultList = Nothing
        Finally
            If Not dtrResults Is Nothing Then
                If Not dtrResults.IsClosed Then
                    dtrResults.Close()
                End If
            End If
            objCommand.Dispose()
            objConnection.Close()
            objConnection.Dispose()
        End Try

        Return ResultList

    End Function


    ''' <summary>
    ''' Inserta la nueva variedad de flor.
    ''' </summary>
    Public Function InsertFlowerVariety(ByVal FlowerType As Integer, _
                                        ByVal FlowerVariety As FlowerVariety, _
                                        ByVal FlowerVarietyId As Integer) As Boolean
        ' Returns True when the insert ran without error and False when an error occurs inside
        ' Try. The statement is built before Try, so a Nothing Name throws to the caller instead.
        Dim objConnection As New SqlConnection(Me.ConnString)
        Dim objCommand As New SqlCommand()
        FlowerVariety.Id = FlowerVarietyId
        Dim strCommand As String
        Dim Result As Boolean
        Dim lstParameters As New List(Of SqlParameter)
        Dim Permissions As Integer = CInt(FlowerVariety.GlobalPermission)
        ' The column list has 18 entries, and the VALUES text below must supply them in the same
        ' order. That order is id, type, name, two colors, breeder, description, selling points,
        ' four substitutes, owner, permission, then the four audit fields.
        strCommand = "INSERT INTO tblFlowers (FlowerId, TypeId, Variety"
        strCommand &= ", PrimaryColorId, SecondaryColorId, Breeder, [Description]"
        strCommand &= ", SellingPoints, SubstituteId1, SubstituteId2, SubstituteId3, SubstituteId4,"
        strCommand &= " OwnerCompanyId, GlobalPermission,CreationDate, CreatedBy, DateModified, ModifiedBy) VALUES "
        ' FlowerType goes straight into the TypeId column; there is no link table as with grades.
        ' For id 40, type 2 and primary color 9, this produces "(40,2,@Name,9". PrimaryColor is
        ' always written as a number and never as NULL.
        strCommand = strCommand & "(" & FlowerVarietyId.ToString & "," & FlowerType.ToString & "," & _
                    "@Name," & FlowerVariety.PrimaryColor.ToString
        lstParameters.Add(New SqlParameter("@Name", FlowerVariety.Name.Replace("'", "`")))
        ' SecondaryColor uses -1 alone to mean none: -1 writes NULL, and any other value,
        ' including other negatives, is written as given.
        If FlowerVariety.SecondaryColor <> -1 Then
            strCommand = strCommand & "," & FlowerVariety.SecondaryColor.ToString
        Else
            strCommand &= ",NULL"
        End If

        ' In VB, a Nothing string compares equal to "", so both Nothing and empty Breeder,
        ' Description and SellingPoints store NULL instead of throwing at Replace.
        If FlowerVariety.Breeder <> "" Then
            strCommand = strCommand & ",@Breeder"
            lstParameters.Add(New SqlParameter("@Breeder", FlowerVariety.Breeder.Replace("'", "`")))
        Else
            strCommand &= ",NULL"
        End If

        If FlowerVariety.Description <> "" Then
            strCommand = strCommand & ",@Description"
            lstParameters.Add(New SqlParameter("@Description", FlowerVariety.Description.Replace("'", "`")))
        Else
            strCommand &= ",NULL"
        End If

        If FlowerVariety.SellingPoints <> "" Then
            strCommand = strCommand & ",@SellingPoints"
            lstParameters.Add(New SqlParameter("@SellingPoints", FlowerVariety.SellingPoints.Replace("'", "`")))
        Else
            strCommand &= ",NULL"
        End If

        ' Substitutes use a different rule from SecondaryColor: any negative id writes NULL and 0
        ' or more is stored. SubstituteId1 = 0 stores 0, while -1 stores NULL.
        If FlowerVariety.SubstituteId1 >= 0 Then
            strCommand = strCommand & "," & FlowerVariety.SubstituteId1.ToString
        Else
            strCommand &= ",NULL"
        End If

        If FlowerVariety.SubstituteId2 >= 0 Then
            strCommand = strCommand & "," & FlowerVariety.SubstituteId2.ToString
        Else
            strCommand &= ",NULL"
        End If

        If FlowerVariety.SubstituteId3 >= 0 Then
            strCommand = strCommand & "," & FlowerVariety.SubstituteId3.ToString
        Else
            strCommand &= ",NULL"
        End If

        If FlowerVariety.SubstituteId4 >= 0 Then
            strCommand = strCommand & "," & FlowerVariety.SubstituteId4.ToString
        Else
            strCommand &= ",NULL"
        End If


        ' Continuing the example with four negative substitutes, owner 5 and permission 1, the
        ' text now ends ",NULL,NULL,NULL,NULL, 5, 1, ".
        strCommand = strCommand & ", " & _
                                    FlowerVariety.OwnerId.ToString & ", " & _
                                    Permissions.ToString & ", "

        ' The audit fields close the statement: server time for both dates, with Nothing users
        ' stored as empty strings.
        strCommand = strCommand & "GETDATE(), @CreatedBy, GETDATE() , @ModifiedBy)"
        lstParameters.Add(New SqlParameter("@CreatedBy", If(FlowerVariety.CreatedBy, "")))
        lstParameters.Add(New SqlParameter("@ModifiedBy", If(FlowerVariety.ModifiedBy, "")))
        Try
            objConnection.Open()
            objCommand = New SqlCommand(strCommand, objConnection)
            objCommand.Parameters.AddRange(lstParameters.ToArray())
            objCommand.ExecuteNonQuery()
            Result = True
        Catch
            Result = False
        Finally
            objCommand.Dispose()
            objConnection.Close()
            objConnection.Dispose()
        End Try

        Return Result
    End Function

#End Region

End Class
