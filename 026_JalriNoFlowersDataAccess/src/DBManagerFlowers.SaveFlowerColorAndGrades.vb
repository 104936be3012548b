' Saves flower colors and flower grades to SQL Server and reads the grade list back. Each save
' opens its own connection and transaction. It inserts the parent row when its Id is -1 and
' updates it otherwise, then writes every child code row through the same command, so parent and
' children commit together. New parent keys come from GetNextID inside that transaction, while new
' color code keys come from the table's identity. ToDbValue turns Nothing into DBNull before each
' value is bound as a parameter.
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Common.DataAccess
Imports JalriNo.Enums
Imports JalriNo.Flowers.BusinessEntities
Imports System.Data.SqlClient

Partial Public Class DBManagerFlowers
    Inherits DBManagerCommon

#Region "FlowerColor"
    ''' <summary>
    ''' Returns the same instance it was given, with its Id filled in on insert and each entry of
    ''' ColorCodes given the parent Id and its saved Id. Example: a color with Id -1 and two codes
    ''' ends with Id set to the new ColorId, and both codes carry that value in FlowerColorId.
    ''' </summary>
    Public Function SaveFlowerColor(ByVal FlowerColor As FlowerColor) As FlowerColor

        Dim command As New SqlCommand
        Dim flower = FlowerColor.DeepClone

        command.Connection = New SqlConnection(ConnString)

        Try
            Dim nextId As Integer

            command.Connection.Open()
            ' The transaction is set on the command, so GetNextID, the parent statement and every
            ' SaveFlowerColorCode call run inside it and commit together.
            Dim trans As SqlTransaction = command.Connection.BeginTransaction()
            command.Transaction = trans

            ' -1 marks an entity that has never been saved; any other value is treated as an
            ' existing ColorId.
            If FlowerColor.Id = -1 Then
                ' The key is read through the transactional command, so it is computed inside the
                ' same transaction as the insert that uses it.
                nextId = GetNextID("tblFlowerColors", "ColorId", command)

                'Insert
                command.CommandText = "  INSERT INTO [dbo].[tblFlowerColors] ( "
                command.CommandText += " [ColorId],"
                command.CommandText += " [Name],"
                command.CommandText += " [RgbColor],"
                command.CommandText += " [Active]"
                command.CommandText += " ) VALUES ( "
                command.CommandText += "@ColorId,"
                command.CommandText += "@Name,"
                command.CommandText += "@RgbColor,"
                command.CommandText += "@Active)"
                command.Parameters.Clear()
                command.Parameters.AddWithValue("@ColorId", nextId)
                command.Parameters.AddWithValue("@Name", ToDbValue(FlowerColor.Name))
                command.Parameters.AddWithValue("@RgbColor", ToDbValue(FlowerColor.RgbColor))
                command.Parameters.AddWithValue("@Active", ToDbValue(FlowerColor.Active))
                ' Writing the new key back onto the argument lets the loop below stamp it on each
                ' color code and lets the caller see it after return.
                FlowerColor.Id = nextId
            Else
                'Update
                command.CommandText = " UPDATE [dbo].[tblFlowerColors] SET "
                command.CommandText += "  [Name] = @Name,"
                command.CommandText += "  [RgbColor] = @RgbColor,"
                command.CommandText += "  [Active] = @Active"
                command.CommandText += " WHERE [ColorId] = @ColorId"
                command.Parameters.Clear()
                command.Parameters.AddWithValue("@Name", ToDbValue(FlowerColor.Name))
                command.Parameters.AddWithValue("@RgbColor", ToDbValue(FlowerColor.RgbColor))
                command.Parameters.AddWithValue("@Active", ToDbValue(FlowerColor.Active))
                command.Parameters.AddWithValue("@ColorId", ToDbValue(FlowerColor.Id))
            End If
            command.ExecuteNonQuery()
            command.Parameters.Clear()

            ' Runs after the parent statement, so an inserted color row exists before its codes
            ' reference its Id.
            For Each FC As FlowerColorCode In FlowerColor.ColorCodes
                FC.FlowerColorId = FlowerColor.Id
                ' SaveFlowerColorCode works on a copy, so the saved Id is copied back here onto
                ' the caller's code object.
                FC.Id = SaveFlowerColorCode(FC, command).Id
            Next

            command.Transaction.Commit()
        Catch ex As SqlException
            ' Error number 2627 is rethrown unchanged; any other SqlException falls through and is
            ' replaced by a plain Exception with no message or inner exception.
            Select Case ex.Number
                Case 2627
                    Throw ex
                Case Else

            End Select
            Throw New Exception
        Catch ex As Exception
            ' Only exceptions other than SqlException reach this handler, and each is rethrown as
            ' is.
            command.Connection.Close()
            If command.Transaction IsNot Nothing Then command.Transaction.Rollback()
            Throw ex
        Finally
            command.Connection.Close()
            command.Connection.Dispose()
            command.Dispose()
        End Try

        Return FlowerColor

    End Function

    ''' <summary>
    ''' Writes one color code row. When a command is passed in, it reuses that command's connection
    ''' and transaction and leaves them open. With no command, it opens its own connection, runs
    ''' without a transaction and closes everything in Finally.
    ''' </summary>
    Private Function SaveFlowerColorCode(ByVal FlowerColorCode As FlowerColorCode, Optional ByVal command As SqlCommand = Nothing) As FlowerColorCode
        Dim _sqlCommand As String
        Dim bCloseConn As Boolean = False
        ' The deep clone means the Id assigned below lands on a copy, which is returned; the
        ' argument itself is left unchanged.
        FlowerColorCode = CType(FlowerColorCode.DeepClone(), FlowerColorCode)

        If command Is Nothing Then
            bCloseConn = True
            command = New SqlCommand
            command.Connection = New SqlConnection(ConnString)
            command.Connection.Open()
        End If

        Try
            If FlowerColorCode.Id = -1 Then

                _sqlCommand = "  INSERT INTO [dbo].[tblFlowerColorsCodes]"
                _sqlCommand += " ([FlowerColorId], "
                _sqlCommand += " [CodeTypeId], "
                _sqlCommand += " [Code])"
                _sqlCommand += " VALUES ("
                _sqlCommand += "@FlowerColorId,"
                _sqlCommand += "@CodeTypeId,"
                _sqlCommand += "@Code)"

                command.CommandText = _sqlCommand
                command.Parameters.Clear()
                command.Parameters.AddWithValue("@FlowerColorId", ToDbValue(FlowerColorCode.FlowerColorId))
                command.Parameters.AddWithValue("@CodeTypeId", ToDbValue(FlowerColorCode.CodeTypeId))
                command.Parameters.AddWithValue("@Code", ToDbValue(FlowerColorCode.Code))
                command.ExecuteNonQuery()
                command.Parameters.Clear()

                ' Runs on the same connection right after the insert, so it reads the identity
                ' value generated in this session for the new code row.
                _sqlCommand = "SELECT @@IDENTITY"
                command.CommandText = _sqlCommand
                FlowerColorCode.Id = CType(command.ExecuteScalar(), Integer)

            Else

                ' Only Code changes. The row is matched by both its Id and CodeTypeId, so a code
                ' whose CodeTypeId differs from the stored one updates no row and raises no error.
                _sqlCommand = "  UPDATE [dbo].[tblFlowerColorsCodes]"

                _sqlCommand += " SET [Code] = @Code"
                _sqlCommand += " WHERE "
                _sqlCommand += " FlowerColorCodeId = @FlowerColorCodeId AND "
                _sqlCommand += " CodeTypeId = @CodeTypeId"

                command.CommandText = _sqlCommand
                command.Parameters.Clear()
                command.Parameters.AddWithValue("@Code", ToDbValue(FlowerColorCode.Code))
                command.Parameters.AddWithValue("@FlowerColorCodeId", ToDbValue(FlowerColorCode.Id))
                command.Parameters.AddWithValue("@CodeTypeId", ToDbValue(FlowerColorCode.CodeTypeId))
                command.ExecuteNonQuery()
                command.Parameters.Clear()

            End If

        Catch ex As Exception
            Throw ex
        Finally
            If bCloseConn Then
                command.Connection.Close()
                command.Connection.Dispose()
                command.Dispose()
            End If
        End Try
        Return FlowerColorCode
    End Function

    ''' <summary>
    ''' A SqlParameter whose value is Nothing is not sent as SQL NULL, so Nothing is mapped to
    ''' DBNull.Value; every other value passes through unchanged.
    ''' </summary>
    Private Shared Function ToDbValue(ByVal value As Object) As Object
        If value Is Nothing Then Return DBNull.Value
        Return value
    End Function

#End Region

#Region "FlowerGrades"

    ''' <summary>
    ''' Reads every row of TblFlowerGrades sorted by Name, builds one FlowerGrade per row with
    ''' LoadFlowerGrade, and returns an empty list when the table has no rows.
    ''' </summary>
    Public Function GetFlowerGrades() As List(Of FlowerGrade)

        Dim conn As New SqlConnection(ConnString)
        Dim cmd As New SqlCommand
        Dim dr As SqlDataReader = Nothing
        Dim _sqlCommand As String
        Dim result As New List(Of FlowerGrade)

        _sqlCommand = "SELECT * FROM TblFlowerGrades "
        _sqlCommand += " ORDER BY Name ASC "

        conn.Open()
        cmd.Connection = conn
        cmd.CommandText = _sqlCommand

        Try
            dr = cmd.ExecuteReader()

            While dr.Read()

                Dim g = LoadFlowerGrade(dr)
                result.Add(g)

            End While

        Catch ex As Exception
            Throw ex
        Finally
            ' The reader is closed before the connection it reads from; dr stays Nothing if
            ' ExecuteReader threw.
            If (Not dr Is Nothing) Then
                If Not dr.IsClosed Then dr.Close()
            End If
            conn.Close()
            conn.Dispose()
            cmd.Dispose()
        End Try

        Return result

    End Function

    ''' <summary>
    ''' Unlike SaveFlowerColor, this returns the deep clone. On insert the new GradeId is set on the
    ''' clone only, so the argument keeps Id -1 and the caller must use the return value to get the
    ''' key.
    ''' </summary>
    Public Function SaveFlowerGrade(ByVal FlowerGrade As FlowerGrade) As FlowerGrade

        Dim command As New SqlCommand
        Dim flower = FlowerGrade.DeepClone

        command.Connection = New SqlConnection(ConnString)

        Try
            Dim nextId As Integer

            command.Connection.Open()
            Dim trans As SqlTransaction = command.Connection.BeginTransaction()
            command.Transaction = trans

            If FlowerGrade.Id = -1 Then
                nextId = GetNextID("tblFlowerGrades", "GradeId", command)

                'Insert
                command.CommandText = "  INSERT INTO [dbo].[tblFlowerGrades] ( "
                command.CommandText += " [GradeId],"
                command.CommandText += " [Name],"
                command.CommandText += " [CreationDate],"
                command.CommandText += " [ModIFicationDate],"
                command.CommandText += " [Active]"

                command.CommandText += " ) VALUES ( "
                command.CommandText += "@GradeId,"
                command.CommandText += "@Name,"
                ' CreationDate comes from the server clock at insert time and is never written by
                ' the update branch, while ModificationDate always comes from the entity.
                command.CommandText += "GETDATE(),"
                command.CommandText += "@ModificationDate,"
                command.CommandText += "@Active)"
                command.Parameters.Clear()
                command.Parameters.AddWithValue("@GradeId", nextId)
                command.Parameters.AddWithValue("@Name", ToDbValue(FlowerGrade.Name))
                command.Parameters.AddWithValue("@ModificationDate", ToDbValue(FlowerGrade.ModificationDate))
                command.Parameters.AddWithValue("@Active", ToDbValue(FlowerGrade.Active))

                flower.Id = nextId
            Else
                'Update
                command.CommandText = " UPDATE [dbo].[tblFlowerGrades] SET "
                command.CommandText += "  [Name] = @Name,"
                command.CommandText += "  [ModIFicationDate] = @ModificationDate,"
                command.CommandText += "  [Active] = @Active"
                command.CommandText += " WHERE [GradeId] = @GradeId"
                command.Parameters.Clear()
                command.Parameters.AddWithValue("@Name", ToDbValue(FlowerGrade.Name))
                command.Parameters.AddWithValue("@ModificationDate", ToDbValue(FlowerGrade.ModificationDate))
                command.Parameters.AddWithValue("@Active", ToDbValue(FlowerGrade.Active))
                command.Parameters.AddWithValue("@GradeId", ToDbValue(FlowerGrade.Id))
            End If
            command.ExecuteNonQuery()
            command.Parameters.Clear()

            ' Codes are taken from the clone, so each gets FlowerGradeId from the clone's Id,
            ' which is the new key on insert; the value SaveFlowerGradeCode returns is not used.
            For Each FG As FlowerGradeCode In flower.GradeCodes
                FG.FlowerGradeId = flower.Id
                SaveFlowerGradeCode(FG, command)
            Next

            command.Transaction.Commit()
        Catch ex As SqlException
            ' Same handling as in SaveFlowerColor: 2627 is rethrown, and other SqlExceptions
            ' become a bare Exception.
            Select Case ex.Number
                Case 2627
                    Throw ex
                Case Else

            End Select
            Throw New Exception
        Catch ex As Exception
            command.Connection.Close()
            If command.Transaction IsNot Nothing Then command.Transaction.Rollback()
            Throw ex
        Finally
            command.Connection.Close()
            command.Connection.Dispose()
            command.Dispose()
        End Try

        Return CType(flower, FlowerGrade)

    End Function

#End Region

End Class
