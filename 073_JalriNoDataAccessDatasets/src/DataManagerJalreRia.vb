' Looks up one text column (ColorCode, FlowerCode or Code) in tblJalreRiaFlowersDictionary for an
' exact combination of type, grade, color and variety ids. Each of the three lookups opens its own
' connection and shares no state with the others beyond the inherited connection string. Each one
' runs a parameterized scalar query and turns a stored NULL into an empty string. Other failures
' propagate to the caller, and the connection and command are closed and disposed either way.
Imports System.Data.SqlClient

Public Class DataManagerJalreRia
    Inherits DataManagerCommon

    ''' <summary>
    ''' Every lookup builds a fresh SqlConnection from the inherited _connectionString, so no
    ''' connection outlives a single call.
    ''' </summary>
    Public Sub New(ByVal ConnectionString As String)
        MyBase.New(ConnectionString)
    End Sub

#Region "JalreRia"

#Region "Get"

    ''' <summary>
    ''' Returns the ColorCode stored in tblJalreRiaFlowersDictionary for this exact combination of
    ''' all four ids.
    ''' </summary>
    Public Function GetJalreRiaFlowersColorCode(ByVal TypeId As Integer, ByVal GradeId As Integer, ByVal ColorId As Integer, ByVal VarietyId As Integer) As String

        Dim Connection As New SqlConnection(_connectionString)
        Dim Command As New SqlCommand
        Dim strColorCode As String
        
        Try
            Connection.Open()
            Command.Connection = Connection
            Command.CommandText = "  SELECT ColorCode FROM tblJalreRiaFlowersDictionary WHERE TypeId = @TypeId  AND GradeId = @GradeId AND ColorId = @ColorId AND VarietyId = @VarietyId"
            Command.Parameters.AddWithValue("@TypeId", TypeId)
            Command.Parameters.AddWithValue("@GradeId", GradeId)
            Command.Parameters.AddWithValue("@ColorId", ColorId)
            Command.Parameters.AddWithValue("@VarietyId", VarietyId)

            ' ExecuteScalar yields the first column of the first row. With no matching row it
            ' returns Nothing, which is returned as is rather than as an empty string. If several
            ' rows match, the query has no ORDER BY, so whichever row the server returns first
            ' wins.
            strColorCode = Command.ExecuteScalar()

        Catch ex As InvalidCastException
            ' Only a stored NULL code, which cannot become a String, ends here, so a caller gets
            ' the same empty string for it as for an empty stored code. Any other failure, from
            ' Open to the query, reaches the caller.
            strColorCode = ""

        Finally
            ' Runs after success and failure alike. Close on a connection whose Open failed does
            ' nothing, so both disposals still happen.
            Connection.Close()
            Command.Dispose()
            Connection.Dispose()

        End Try

        Return strColorCode
    End Function

    ''' <summary>
    ''' Same query shape and result rules as the ColorCode lookup, reading FlowerCode instead.
    ''' </summary>
    Public Function GetJalreRiaFlowersFlowerCode(ByVal TypeId As Integer, ByVal GradeId As Integer, ByVal ColorId As Integer, ByVal VarietyId As Integer) As String

        Dim Connection As New SqlConnection(_connectionString)
        Dim Command As New SqlCommand
        Dim strFlowerCode As String

        Try
            Connection.Open()
            Command.Connection = Connection
            Command.CommandText = "  SELECT FlowerCode FROM tblJalreRiaFlowersDictionary WHERE TypeId = @TypeId  AND GradeId = @GradeId AND ColorId = @ColorId AND VarietyId = @VarietyId"
            Command.Parameters.AddWithValue("@TypeId", TypeId)
            Command.Parameters.AddWithValue("@GradeId", GradeId)
            Command.Parameters.AddWithValue("@ColorId", ColorId)
            Command.Parameters.AddWithValue("@VarietyId", VarietyId)

            strFlowerCode = Command.ExecuteScalar()

        Catch ex As InvalidCastException
            ' A stored NULL FlowerCode lands here, so it matches an empty stored code; a missing
            ' row still gives Nothing.
            strFlowerCode = ""

        Finally
            Connection.Close()
            Command.Dispose()
            Connection.Dispose()

        End Try

        Return strFlowerCode
    End Function

    ''' <summary>
    ''' Reads the Code column under the same rules: NULL becomes "", no row gives Nothing.
    ''' </summary>
    Public Function GetJalreRiaFlowersCode(ByVal TypeId As Integer, ByVal GradeId As Integer, ByVal ColorId As Integer, ByVal VarietyId As Integer) As String

        Dim Connection As New SqlConnection(_connectionString)
        Dim Command As New SqlCommand
        Dim strCode As String

        Try
            Connection.Open()
            Command.Connection = Connection
            Command.CommandText = "  SELECT Code FROM tblJalreRiaFlowersDictionary WHERE TypeId = @TypeId  AND GradeId = @GradeId AND ColorId = @ColorId AND VarietyId = @VarietyId"
            Command.Parameters.AddWithValue("@TypeId", TypeId)
            Command.Parameters.AddWithValue("@GradeId", GradeId)
            Command.Parameters.AddWithValue("@ColorId", ColorId)
            Command.Parameters.AddWithValue("@VarietyId", VarietyId)

            ' Implicit Object-to-String conversion; DBNull fails it with InvalidCastException.
            strCode = Command.ExecuteScalar()

        Catch ex As InvalidCastException
            strCode = ""

        Finally
            Connection.Close()
            Command.Dispose()
            Connection.Dispose()

        End Try

        Return strCode
    End Function

#End Region

#End Region

End Class
