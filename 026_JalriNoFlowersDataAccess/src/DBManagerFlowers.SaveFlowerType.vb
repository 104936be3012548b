Imports JalriNo.BusinessEntities
Imports JalriNo.Common
Imports JalriNo.Flowers.BusinessEntities
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Companies.BusinessEntities
Imports JalriNo.General.BusinessEntities
Imports JalriNo.General.DataAccess
Imports JalriNo.Common.DataAccess
Imports JalriNo.Companies.DataAccess
Imports System.Data.SqlClient
Partial Public Class DBManagerFlowers
    Inherits DBManagerCommon

#Region "Update/Save"

#Region "FLOWERS"
    ''' <summary>
    ''' Inserts when Id is -1 and otherwise updates the row by TypeId. It then writes Discontinued
    ''' to the flowers of this type and saves each type code. All of these statements run on one
    ''' command, one connection and one transaction, so they commit or roll back together. The
    ''' caller gets back ReturnValue with its Id filled in.
    ''' </summary>
    Public Overloads Function SaveFlowerType(ByVal FlowerType As FlowerType) As FlowerType
        Dim command As New SqlCommand
        'Hago una copia para no cambiar el estado del objeto que me pasaron por parámetro
        Dim ReturnValue = FlowerType.DeepClone
        Try
            command.Connection = New SqlClient.SqlConnection(ConnString)
            command.Connection.Open()
            Dim objTrans As SqlTransaction
            ' The transaction is attached to the shared command before any statement runs.
            ' GetNextID and SaveFlowerTypeCode both receive this same command, so the Commit or
            ' Rollback below covers everything they run through it.
            objTrans = command.Connection.BeginTransaction()
            command.Transaction = objTrans

            ' An Id of -1 marks a new type and selects the INSERT path; any other Id is treated as
            ' an existing row.
            If FlowerType.Id = -1 Then
                ' The open command is passed in here rather than a connection string, so the Id
                ' lookup can take part in this connection's transaction.
                Dim newFlowerTypeID As Integer = GetNextID("tblFlowerTypes", "TypeId", command)

                With command
                    .CommandText = "  INSERT INTO [dbo].[tblFlowerTypes] ( "
                    .CommandText &= " [TypeId],"
                    .CommandText &= " [Name],"
                    .CommandText &= " [OwnerCompanyId],"
                    .CommandText &= " [ForeignId],"
                    .CommandText &= " [DateModIFied],"
                    .CommandText &= " [DateTransferred],"
                    .CommandText &= " [GlobalPermission],"
                    .CommandText &= " [CreationDate],"
                    .CommandText &= " [CreatedBy],"
                    .CommandText &= " [ModificationDate],"
                    .CommandText &= " [ModifiedBy],"
                    .CommandText &= " [Active],"
                    .CommandText &= " [Discontinued],"
                    .CommandText &= " [GramsPerBunch],"
                    .CommandText &= " [StemsPerBunch]"
                    .CommandText &= " ) VALUES ( "
                    .CommandText &= FormatSQLString(newFlowerTypeID) & ","
                    .CommandText &= FormatSQLString(FlowerType.Name) & ","
                    ' OwnerId and ForeignId use -1 for "none", and that value is stored as NULL
                    ' rather than as -1.
                    If FlowerType.OwnerId = -1 Then
                        .CommandText &= " NULL,"
                    Else
                        .CommandText &= FormatSQLString(FlowerType.OwnerId) & ","
                    End If
                    If FlowerType.ForeignId = -1 Then
                        .CommandText &= " NULL,"
                    Else
                        .CommandText &= FormatSQLString(FlowerType.ForeignId) & ","
                    End If
                    .CommandText &= FormatSQLString(FlowerType.DateModified) & ","
                    .CommandText &= FormatSQLString(FlowerType.DateTransferred) & ","
                    .CommandText &= FormatSQLString(FlowerType.GlobalPermission) & ","
                    .CommandText &= FormatSQLString(FlowerType.CreationDate) & ","
                    .CommandText &= FormatSQLString(FlowerType.CreatedBy) & ","
                    ' The ModificationDate column is filled from DateModified, the same value
                    ' written to DateModIFied two columns earlier; the UPDATE path does the same.
                    .CommandText &= FormatSQLString(FlowerType.DateModified) & ","
                    .CommandText &= FormatSQLString(FlowerType.ModifiedBy) & ","
                    .CommandText &= FormatSQLString(FlowerType.Active) & ","
                    .CommandText &= FormatSQLString(FlowerType.Discontinued) & ","
                    ' GramsPerBunch treats Nothing and 0 alike, so both are stored as NULL.
                    ' StemsPerBunch becomes NULL only for Nothing, so a value of 0 is stored as 0.
                    ' For example, grams 0 with stems 0 gives "NULL,0)".
                    If FlowerType.GramsPerBunch IsNot Nothing AndAlso FlowerType.GramsPerBunch <> 0 Then
                        .CommandText &= FormatSQLString(FlowerType.GramsPerBunch) & ","
                    Else
                        .CommandText &= "NULL,"
                    End If

                    If FlowerType.StemsPerBunch IsNot Nothing Then
                        .CommandText &= FormatSQLString(FlowerType.StemsPerBunch) & ")"
                    Else
                        .CommandText &= "NULL)"
                    End If

                    ' The new Id goes onto the returned object, because the TypeCodes loop below
                    ' reads it as each code's FlowerTypeId.
                    ReturnValue.Id = newFlowerTypeID
                End With
            Else
                With command
                    .CommandText = " UPDATE [dbo].[tblFlowerTypes] SET "
                    .CommandText &= "  [Name] = " & FormatSQLString(FlowerType.Name) & ","
                    If FlowerType.OwnerId = -1 Then
                        .CommandText &= "  [OwnerCompanyId] = NULL,"
                    Else
                        .CommandText &= "  [OwnerCompanyId] = " & FormatSQLString(FlowerType.OwnerId) & ","
                    End If
                    If FlowerType.ForeignId = -1 Then
                        .CommandText &= "  [ForeignId] = NULL, "
                    Else
                        .CommandText &= "  [ForeignId] = " & FormatSQLString(FlowerType.ForeignId) & ","
                    End If
                    .CommandText &= "  [DateModIFied] = " & FormatSQLString(FlowerType.DateModified) & ","
                    .CommandText &= "  [DateTransferred] = " & FormatSQLString(FlowerType.DateTransferred) & ","
                    .CommandText &= "  [GlobalPermission] = " & FormatSQLString(FlowerType.GlobalPermission) & ","
                    .CommandText &= "  [CreationDate] = " & FormatSQLString(FlowerType.CreationDate) & ","
                    .CommandText &= "  [CreatedBy] = " & FormatSQLString(FlowerType.CreatedBy) & ","
                    .CommandText &= "  [ModificationDate] = " & FormatSQLString(FlowerType.DateModified) & ","
                    .CommandText &= "  [ModifiedBy] = " & FormatSQLString(FlowerType.ModifiedBy) & ","
                    .CommandText &= "  [Active] = " & FormatSQLString(FlowerType.Active) & ","
                    .CommandText &= "  [Discontinued] = " & FormatSQLString(FlowerType.Discontinued) & ","
                    If FlowerType.GramsPerBunch IsNot Nothing AndAlso FlowerType.GramsPerBunch <> 0 Then
                        .CommandText &= "  [GramsPerBunch] = " & FormatSQLString(FlowerType.GramsPerBunch) & ","
                    Else
                        .CommandText &= "  [GramsPerBunch] = " & " NULL,"
                    End If
                    ' This is the last SET item, so it has no trailing comma before the WHERE
                    ' clause.
                    If FlowerType.StemsPerBunch IsNot Nothing Then
                        .CommandText &= "  [StemsPerBunch] = " & FormatSQLString(FlowerType.StemsPerBunch)
                    Else
                        .CommandText &= "  [StemsPerBunch] = " & " NULL "
                    End If

                    ' When no row has this TypeId, the UPDATE changes zero rows and raises no
                    ' error, and the method carries on with the flower and code steps.
                    .CommandText &= " WHERE [TypeId] = " & FormatSQLString(FlowerType.Id)
                    ReturnValue.id = FlowerType.Id
                End With
            End If
            ' A single execution serves both branches, since each branch only builds CommandText.
            command.ExecuteNonQuery()

            ' The type's flag is copied onto every row in tblFLowers with this TypeId. Clearing it
            ' on the type sets Discontinued=0 on all of those flowers, including any that were
            ' marked discontinued individually.
            If FlowerType.Discontinued = True Then
                command.CommandText = "UPDATE tblFLowers SET Discontinued=1  WHERE TypeId=" & ReturnValue.id.ToString

            Else
                command.CommandText = "UPDATE tblFLowers SET Discontinued=0  WHERE TypeId=" & ReturnValue.id.ToString

            End If
            command.ExecuteNonQuery()

            ' Codes are saved after the type row, so FlowerTypeId always refers to a row already
            ' written in this transaction. A code with Id -1 is inserted and gets its new identity
            ' back; the others are updated in place.
            For Each tempFlowerTypeCode In ReturnValue.TypeCodes
                tempFlowerTypeCode.FlowerTypeId = ReturnValue.Id
                tempFlowerTypeCode.Id = SaveFlowerTypeCode(tempFlowerTypeCode, command).Id
            Next

            ' The commit happens only after every statement has succeeded. Any exception before
            ' this point skips it and goes to the rollback.
            objTrans.Commit()
        Catch ex As Exception
            ' The rollback undoes the type row, the flower Discontinued updates and every code
            ' saved so far. The exception is then rethrown to the caller.
            If command.Transaction IsNot Nothing Then
                command.Transaction.Rollback()
            End If
            Throw ex
        Finally
            ' The connection and command are released on both success and failure. Cleanup happens
            ' here because the caller never receives the command.
            command.Connection.Close()
            command.Connection.Dispose()
            command.Dispose()
        End Try
        Return ReturnValue
    End Function

    ''' <summary>
    ''' Uses the caller's command when one is given, so the save joins that command's connection and
    ''' any transaction on it. Otherwise it opens its own connection. It returns a clone whose Id is
    ''' filled in after an insert.
    ''' </summary>
    Private Function SaveFlowerTypeCode(ByVal FlowerTypeCode As FlowerTypeCode, Optional ByVal command As SqlCommand = Nothing) As FlowerTypeCode
        Dim sql As String

        ' This flag records who owns the connection. Only a connection opened here is closed here;
        ' a caller's command must stay open for the caller's remaining statements and commit.
        Dim shouldCloseConn As Boolean = False
        'Hago una copia para no cambiar el estado del objeto que me pasaron por parámetro
        FlowerTypeCode = FlowerTypeCode.DeepClone
        If command Is Nothing Then
            shouldCloseConn = True
            command = New SqlCommand
            command.Connection = New SqlClient.SqlConnection(ConnString)
            command.Connection.Open()
        End If
        Try
            If FlowerTypeCode.id = -1 Then
                sql = "  INSERT INTO [dbo].[tblFlowerTypesCodes]"
                sql += " ([FlowerTypeId], "
                sql += " [CodeTypeId], "

                sql += " [Code])"
                sql += " VALUES ("
                sql &= FormatSQLString(FlowerTypeCode.FlowerTypeId) & ","
                sql &= FormatSQLString(FlowerTypeCode.CodeTypeId) & ","
                sql &= FormatSQLString(FlowerTypeCode.Code) & ")"
                command.CommandText = sql
                command.ExecuteNonQuery()

                ' SELECT @@IDENTITY reads the last identity value created in this session. It runs
                ' on the same connection straight after the INSERT, so it returns the identity
                ' generated for this code row.
                sql = "SELECT @@IDENTITY"
                command.CommandText = sql
                ' ExecuteScalar returns an Object, and it is converted to the Id's type when
                ' assigned.
                FlowerTypeCode.Id = command.ExecuteScalar()
            Else
                sql = "  UPDATE [dbo].[tblFlowerTypesCodes]"


                ' Only Code is changed. FlowerTypeId and CodeTypeId are used to find the row, not
                ' to update it.
                sql &= " SET [Code] = " + FormatSQLString(FlowerTypeCode.Code)

                sql &= " WHERE "

                ' The row must match both its own Id and the CodeTypeId passed in. A code whose
                ' CodeTypeId differs from the stored one matches no row and changes nothing,
                ' without raising an error.
                sql &= " FlowerTypeCodeId = " & FlowerTypeCode.Id.ToString & " AND "
                sql &= " [CodeTypeId] = " & FlowerTypeCode.CodeTypeId.ToString
                command.CommandText = sql
                command.ExecuteNonQuery()
            End If
        Catch ex As Exception
            Throw ex
        Finally
            ' Cleanup happens only for a connection created in this method, which matches the
            ' shouldCloseConn rule above.
            If shouldCloseConn Then
                command.Connection.Close()
                command.Connection.Dispose()
                command.Dispose()
            End If
        End Try
        Return FlowerTypeCode
    End Function

#End Region

#End Region

End Class
