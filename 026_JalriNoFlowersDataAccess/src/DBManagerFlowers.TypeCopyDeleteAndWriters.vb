' The flower-type
' copy/delete and the variety row writer follow the colour versions in DBManagerFlowers.ThinFlowerColors.vb,
' the grade-code writer follows SaveFlowerColorCode in DBManagerFlowers.SaveFlowerColorAndGrades.vb.
Partial Public Class DBManagerFlowers
    Inherits DBManagerCommon

    ''' <summary>
    ''' Inserts the type under its existing Id into the database ConnString points at.
    ''' </summary>
    Public Sub CopyThinFlowerType(ByVal FlowerType As ThinFlowerType)
        ' The connection uses whatever ConnString holds at the moment of the call, so a caller can
        ' point it at another database first. There is no Catch, so any failure reaches the caller
        ' after Finally releases the connection and command.
        Dim MyConnection As New SqlConnection(ConnString)
        Dim MyCommand As New SqlCommand
        Try
            MyConnection.Open()
            MyCommand.Connection = MyConnection
            SaveThinFlowerType(FlowerType, MyCommand, 0)
        Finally
            MyConnection.Close()
            MyConnection.Dispose()
            MyCommand.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' A Global type is removed from the shared database and, in a global module, from every
    ''' company; a Local type from the current database only. On failure the removed rows are
    ''' inserted again.
    ''' </summary>
    Public Sub DeleteThinFlowerType(ByVal FlowerTypeId As Integer, ByVal ModuleName As JalriNoModule)
        Dim DBManagerCompanies As New DBManagerCompanies(ConnString)
        ' The type is read before anything is removed, so the same object can be inserted again if
        ' a later database fails.
        Dim FlowerType As ThinFlowerType = GetThinFlowerType(FlowerTypeId)
        Dim ListThinCompanies As New List(Of ThinCompany)
        Dim MyConnection As SqlConnection
        Dim MyCommand As New SqlCommand
        Dim ListOfConnStringsUpdated As New List(Of String)
        Dim IsDeletingKey As Boolean = New DBManagerCommon(ConnString).IsGlobalModule(ModuleName)
        Dim Targets As New List(Of String)

        ' Companies are loaded only in a global module. Otherwise the list stays empty, and a
        ' Global type goes only to the shared database.
        If IsDeletingKey Then ListThinCompanies = DBManagerCompanies.GetThinCompanies()
        ' A permission that is neither Global nor Local leaves Targets empty, so nothing is
        ' deleted and no error is raised.
        If FlowerType.GlobalPermission = GlobalPermissions.Global Then
            Targets.Add(GlobalConnString)
            Targets.AddRange(ListThinCompanies.Select(Function(c) c.ConnString))
        ElseIf FlowerType.GlobalPermission = GlobalPermissions.Local Then
            Targets.Add(ConnString)
        End If

        Try
            ' For example, a Global type with companies A and B targets the shared database, then
            ' A, then B. If B fails, the updated list holds the shared database and A, a count of
            ' 2.
            For Each Target As String In Targets
                MyConnection = New SqlConnection(Target)
                MyConnection.Open()
                MyCommand.Connection = MyConnection
                DeleteThinFlowerType(FlowerType.Id, MyCommand)
                ' A target is recorded only after its delete succeeds, so the undo loop re-inserts
                ' only into databases that actually lost the row.
                ListOfConnStringsUpdated.Add(Target)
                MyConnection.Close()
            Next
        Catch ex As Exception
            If MyConnection IsNot Nothing Then MyConnection.Dispose()
            ' Outside a global module Targets has at most one entry, so a failure there leaves no
            ' recorded database to restore.
            If IsDeletingKey Then
                For Each StrConn As String In ListOfConnStringsUpdated
                    MyConnection = New SqlConnection(StrConn)
                    MyConnection.Open()
                    MyCommand.Connection = MyConnection
                    ' Action 0 re-inserts the type read at the start under its original Id.
                    SaveThinFlowerType(FlowerType, MyCommand, 0)
                    MyConnection.Close()
                Next
            End If
            ' The original exception is replaced by a message built from the company list and how
            ' many databases were changed before the failure.
            Throw New Exception(GenerateErrorMessage(IsDeletingKey, ListThinCompanies, ListOfConnStringsUpdated.Count, "Flower Type", "delete"))
        Finally
            ' MyConnection is still Nothing when Targets was empty; a second Dispose after the
            ' Catch is harmless.
            If MyConnection IsNot Nothing Then MyConnection.Dispose()
            MyCommand.Dispose()
        End Try
    End Sub

    Private Sub DeleteThinFlowerType(ByVal FlowerTypeId As Integer, ByVal Command As SqlCommand)
        Command.CommandText = "DELETE FROM tblFlowerTypes WHERE TypeId = @TypeId"
        ' The command is shared across every target, so parameters from the previous call are
        ' cleared before @TypeId is added again.
        Command.Parameters.Clear()
        Command.Parameters.AddWithValue("@TypeId", FlowerTypeId)
        Command.ExecuteNonQuery()
        Command.Parameters.Clear()
    End Sub

    ''' <summary>
    ''' Action 0 inserts the variety with its own Id; any other value updates it by Id. As for
    ''' types and colours, an update leaves OwnerCompanyId, CreatedBy and Active as stored.
    ''' Unset ids and measures (-1) are written as NULL; GlobalPermission is written as it is.
    ''' </summary>
    Private Sub SaveThinFlowerVariety(ByVal FlowerVariety As ThinFlowerVariety, ByVal Command As SqlCommand, ByVal Action As Integer)
        Dim V As ThinFlowerVariety = FlowerVariety
        ' Parameters are bound by name, so the column text and the values stay matched whatever
        ' order the keys come out in.
        Dim Columns As New Dictionary(Of String, Object) From {
            {"TypeId", V.TypeId}, {"Variety", V.Name}, {"PrimaryColorId", V.PrimaryColorId}, {"SecondaryColorId", V.SecondaryColorId},
            {"Breeder", V.Breeder}, {"Description", V.Description}, {"SellingPoints", V.SellingPoints},
            {"SubstituteId1", V.SubstituteId1}, {"SubstituteId2", V.SubstituteId2}, {"SubstituteId3", V.SubstituteId3}, {"SubstituteId4", V.SubstituteId4},
            {"VaseLife", V.VaseLife}, {"OpeningPercentage", V.OpeningPercentage}, {"FlowersPerStem", V.FlowersPerStem},
            {"BudSize", V.BudSize}, {"FlowerSize", V.FlowerSize}, {"PrimaryRHS", V.PrimaryRHS}, {"SecondaryRHS", V.SecondaryRHS},
            {"StemStrength", V.StemStrength}, {"StemLength30", V.StemLength30}, {"StemLength40", V.StemLength40}, {"StemLength50", V.StemLength50},
            {"StemLength60", V.StemLength60}, {"StemLength70", V.StemLength70}, {"StemLength80", V.StemLength80},
            {"ProductivityWeek1", V.ProductivityWeek1}, {"ProductivityWeek2", V.ProductivityWeek2}, {"ProductivityWeek3", V.ProductivityWeek3},
            {"ProductivityWeek4", V.ProductivityWeek4}, {"ProductivityWeek5", V.ProductivityWeek5},
            {"Productivity1", V.Productivity1}, {"Productivity2", V.Productivity2}, {"Productivity3", V.Productivity3},
            {"Productivity4", V.Productivity4}, {"Productivity5", V.Productivity5}, {"Scent", V.Scent},
            {"GlobalPermission", V.GlobalPermission}}
        If Action = 0 Then
            Columns.Add("OwnerCompanyId", V.OwnerId)
            Columns.Add("CreatedBy", V.CreatedBy)
            Columns.Add("Active", V.Active)
            ' For example, an insert becomes "INSERT INTO tblFlowers (FlowerId, TypeId, Variety,
            ' ..., Active, CreationDate) VALUES (@FlowerId, @TypeId, @Variety, ..., @Active,
            ' GetDate())".
            Command.CommandText = "INSERT INTO tblFlowers (FlowerId, " & String.Join(", ", Columns.Keys) & ", CreationDate) " &
                                  "VALUES (@FlowerId, @" & String.Join(", @", Columns.Keys) & ", GetDate())"
        Else
            Columns.Add("ModifiedBy", V.ModifiedBy)
            ' For example, an update becomes "UPDATE tblFlowers SET TypeId = @TypeId, ...,
            ' ModifiedBy = @ModifiedBy, DateModified = GetDate(), ModificationDate = GetDate()
            ' WHERE FlowerId = @FlowerId".
            Command.CommandText = "UPDATE tblFlowers SET " & String.Join(", ", Columns.Keys.Select(Function(k) k & " = @" & k)) &
                                  ", DateModified = GetDate(), ModificationDate = GetDate() WHERE FlowerId = @FlowerId"
        End If
        Command.Parameters.Clear()
        ' @FlowerId is added outside the loop because it is the inserted key on an add and the
        ' WHERE key on an update. It is never turned into NULL.
        Command.Parameters.AddWithValue("@FlowerId", V.Id)
        For Each Column As KeyValuePair(Of String, Object) In Columns
            Dim Value As Object = Column.Value
            ' AndAlso binds tighter than OrElse, so only Nothing or a boxed Integer or Double
            ' equal to -1 becomes NULL. A VaseLife of -1 is stored as NULL while 0 stays 0, and an
            ' empty string is kept as "".
            If Value Is Nothing OrElse (TypeOf Value Is Integer OrElse TypeOf Value Is Double) AndAlso CDbl(Value) = -1 Then Value = DBNull.Value
            Command.Parameters.AddWithValue("@" & Column.Key, Value)
        Next
        Command.ExecuteNonQuery()
        Command.Parameters.Clear()
    End Sub

    ''' <summary>
    ''' Id -1 inserts the code and reads its new identity; any other Id updates the Code of that
    ''' code id and code type. Without a command it opens and closes its own connection.
    ''' </summary>
    Private Function SaveFlowerGradeCode(ByVal FlowerGradeCode As FlowerGradeCode, Optional ByVal command As SqlCommand = Nothing) As FlowerGradeCode
        ' bCloseConn records whether this method created the command and therefore owns its
        ' connection.
        Dim bCloseConn As Boolean = command Is Nothing
        If bCloseConn Then
            command = New SqlCommand
            command.Connection = New SqlConnection(ConnString)
            command.Connection.Open()
        End If
        Try
            command.Parameters.Clear()
            command.Parameters.AddWithValue("@CodeTypeId", ToDbValue(FlowerGradeCode.CodeTypeId))
            command.Parameters.AddWithValue("@Code", ToDbValue(FlowerGradeCode.Code))
            If FlowerGradeCode.Id = -1 Then
                ' Both statements run as one batch, and ExecuteScalar reads the @@IDENTITY value
                ' returned by the SELECT into Id.
                command.CommandText = "INSERT INTO [dbo].[tblFlowerGradesCodes] ([FlowerGradeId], [CodeTypeId], [Code]) VALUES (@FlowerGradeId, @CodeTypeId, @Code); SELECT @@IDENTITY"
                ' FlowerGradeId is bound only on insert, so an update never moves a code to
                ' another grade.
                command.Parameters.AddWithValue("@FlowerGradeId", ToDbValue(FlowerGradeCode.FlowerGradeId))
                FlowerGradeCode.Id = CType(command.ExecuteScalar(), Integer)
            Else
                ' A row is changed only when both the code id and the code type match. A mismatch
                ' updates zero rows without raising an error.
                command.CommandText = "UPDATE [dbo].[tblFlowerGradesCodes] SET [Code] = @Code WHERE FlowerGradeCodeId = @FlowerGradeCodeId AND CodeTypeId = @CodeTypeId"
                command.Parameters.AddWithValue("@FlowerGradeCodeId", FlowerGradeCode.Id)
                command.ExecuteNonQuery()
            End If
            command.Parameters.Clear()
        Finally
            ' A command passed in by the caller is left open and undisposed so the caller can keep
            ' using it.
            If bCloseConn Then
                command.Connection.Close()
                command.Connection.Dispose()
                command.Dispose()
            End If
        End Try
        ' The same object is returned, with Id replaced by the new identity after an insert.
        Return FlowerGradeCode
    End Function

End Class
