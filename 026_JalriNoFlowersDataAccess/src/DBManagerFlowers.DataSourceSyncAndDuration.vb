' Writes flower master data to the database in two ways: a bulk sync that hands fifteen DataSet
' tables and a company code to one stored procedure inside a transaction, and a one-column update
' of a flower type's plant life-cycle duration. Each method opens, closes and disposes its own
' connection and command, so the two share no state and can be called in any order. Errors are
' rethrown to the caller rather than reported through the Boolean result.
Imports System.Data.SqlClient
Imports JalriNo.Flowers.BusinessEntities
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.BusinessEntities
Imports JalriNo.Companies.BusinessEntities
Imports JalriNo.General.BusinessEntities
Imports JalriNo.Enums
Partial Public Class DBManagerFlowers
    Inherits JalriNo.Common.DataAccess.DBManagerCommon

#Region "Integration"
    ''' <summary>
    ''' Returns True only after the commit succeeds; any failure rolls back and rethrows, so a
    ''' caller gets either True or an exception.
    ''' </summary>
    Public Function SaveDataSourceSyncFlowers(ByVal dsDataSourceSyncFlowers As DataSet, ByVal CompanyCode As String) As Boolean
        Dim result As Boolean = False
        Dim conSave As SqlConnection = New SqlConnection(connectionString)
        Dim cmdSave As New SqlCommand
        Dim adapter As New SqlDataAdapter
        conSave.Open()
        cmdSave.Connection = conSave
        Dim trancmdSave As SqlTransaction = conSave.BeginTransaction
        ' The command must be enlisted in the transaction; otherwise SqlClient refuses to run a
        ' command on a connection with a pending transaction.
        cmdSave.Transaction = trancmdSave
        ' Lets the single call run up to 300 seconds, because all sync tables travel in one round
        ' trip.
        cmdSave.CommandTimeout = 300
        Try
            cmdSave.CommandType = CommandType.StoredProcedure
            cmdSave.CommandText = "syncFlowersFromCylaFen"
            ' Each DataTable is passed as a table-valued parameter, named after its DataSet table
            ' without the "dt" prefix. Its columns must match the table type the procedure
            ' declares.
            cmdSave.Parameters.AddWithValue("@FlowerFamilies", dsDataSourceSyncFlowers.Tables("dtFlowerFamilies"))
            cmdSave.Parameters.AddWithValue("@FlowerColorCategories", dsDataSourceSyncFlowers.Tables("dtFlowerColorCategories"))
            cmdSave.Parameters.AddWithValue("@FlowerGradeCategories", dsDataSourceSyncFlowers.Tables("dtFlowerGradeCategories"))
            cmdSave.Parameters.AddWithValue("@Standards", dsDataSourceSyncFlowers.Tables("dtStandards"))
            cmdSave.Parameters.AddWithValue("@StandardCodeTypes", dsDataSourceSyncFlowers.Tables("dtStandardCodeTypes"))
            cmdSave.Parameters.AddWithValue("@FlowerTypes", dsDataSourceSyncFlowers.Tables("dtFlowerTypes"))
            cmdSave.Parameters.AddWithValue("@FlowerColors", dsDataSourceSyncFlowers.Tables("dtFlowerColors"))
            cmdSave.Parameters.AddWithValue("@FlowerGrades", dsDataSourceSyncFlowers.Tables("dtFlowerGrades"))
            cmdSave.Parameters.AddWithValue("@FlowerTypesAndGrades", dsDataSourceSyncFlowers.Tables("dtFlowerTypesAndGrades"))
            cmdSave.Parameters.AddWithValue("@Flowers", dsDataSourceSyncFlowers.Tables("dtFlowers"))
            cmdSave.Parameters.AddWithValue("@FlowerCodes", dsDataSourceSyncFlowers.Tables("dtFlowerCodes"))
            cmdSave.Parameters.AddWithValue("@FlowerTypesAndColors", dsDataSourceSyncFlowers.Tables("dtFlowerTypesAndColors"))
            cmdSave.Parameters.AddWithValue("@EntityCodes", dsDataSourceSyncFlowers.Tables("dtEntityCodes"))
            cmdSave.Parameters.AddWithValue("@FlowersBusinessUnits", dsDataSourceSyncFlowers.Tables("dtFlowersBusinessUnits"))
            cmdSave.Parameters.AddWithValue("@FlowerTypeGradesBusinessUnits", dsDataSourceSyncFlowers.Tables("dtFlowerTypeGradesBusinessUnits"))
            cmdSave.Parameters.AddWithValue("@CompanyCode", CompanyCode)
            cmdSave.ExecuteNonQuery()
            trancmdSave.Commit()
            result = True
        Catch ex As Exception
            ' Rolling back discards everything the procedure wrote, so a failed sync leaves no
            ' partial data.
            trancmdSave.Rollback()
            Throw ex
        Finally
            conSave.Close()
            cmdSave.Dispose()
            conSave.Dispose()
            trancmdSave.Dispose()
        End Try
        Return result
    End Function
#End Region

#Region "Duration"
    ''' <summary>
    ''' Returns True whenever the statement runs, even if no row has that TypeId, because the
    ''' affected-row count is not checked. For example, TypeId 9999 with no matching row still
    ''' yields True.
    ''' </summary>
    Public Overloads Function UpdatePlantLifeCycleDuration(ByVal FlowerTypeId As Integer, ByVal PlantLifeCycleDuration As Integer) As Boolean
        Dim strQuery As String = ""
        Dim con As New SqlConnection(ConnString)
        Dim cmd As New SqlCommand
        con.Open()
        Try
            strQuery = strQuery & "UPDATE tblFlowerTypes SET PlantLyfeCicleDuration = @PlantLifeCycleDuration WHERE TypeId = @FlowerTypeId"
            cmd.CommandText = strQuery
            cmd.Parameters.AddWithValue("@PlantLifeCycleDuration", PlantLifeCycleDuration)
            cmd.Parameters.AddWithValue("@FlowerTypeId", FlowerTypeId)
            cmd.Connection = con
            cmd.ExecuteNonQuery()
            UpdatePlantLifeCycleDuration = True
        Catch ex As Exception
            ' The False assignment is immediately followed by a rethrow, so callers never observe
            ' it.
            UpdatePlantLifeCycleDuration = False
            Throw ex
        Finally
            ' This method connects through ConnString, a different member from the
            ' connectionString used by the sync.
            con.Close()
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function
#End Region

End Class
