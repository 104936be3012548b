' Reads external-system settings and per-user credentials from SQL Server into ExternalSystem and
' ExternalSystemUser objects. Each public lookup opens its own SqlConnection from the inherited
' ConnString and builds a query with the enum converted to an integer id in the WHERE clause. It
' reads at most one row and hands it to the matching Load method, which maps the columns. When no
' row matches, the lookup returns Nothing instead of throwing. The Finally block releases the
' reader, connection and command, so nothing stays open between calls.
Imports System.Data.SqlClient
Imports JalriNo.BusinessEntities
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Common.DataAccess
Imports JalriNo.Enums

Public Class DBManagerExternalSystems
    Inherits DBManagerCommon

    Public Sub New(ConnectionString As String)
        MyBase.New(ConnectionString)
    End Sub

    ''' <summary>
    ''' Maps the reader's current row onto a new ExternalSystem. The caller must already have
    ''' advanced the reader with Read, and each column is converted through the inherited Cast
    ''' helper.
    ''' </summary>
    Protected Function LoadExternalSystem(ByVal DataReader As IDataReader) As ExternalSystem

        Dim ExternalSystem As New ExternalSystem

        ExternalSystem.Id = Cast(DataReader("ExternalSystemId"), TypeCode.Int32, False)

        ExternalSystem.Name = Cast(DataReader("Name"), TypeCode.String, False)

        ExternalSystem.FtpSite = Cast(DataReader("FtpSite"), TypeCode.String, False)

        ExternalSystem.DatabaseConnectionString = Cast(DataReader("DatabaseConnectionString"), TypeCode.String, False)

        Return ExternalSystem

    End Function

    ''' <summary>
    ''' Same mapping for a user row. Only the id, user name and password columns are read, so any
    ''' other columns in the row are ignored.
    ''' </summary>
    Protected Function LoadExternalSystemUser(ByVal DataReader As IDataReader) As ExternalSystemUser

        Dim ExternalSystemUser As New ExternalSystemUser

        ExternalSystemUser.Id = Cast(DataReader("ExternalSystemUserId"), TypeCode.Int32, False)

        ExternalSystemUser.UserName = Cast(DataReader("UserName"), TypeCode.String, False)

        ExternalSystemUser.Password = Cast(DataReader("Password"), TypeCode.String, False)

        Return ExternalSystemUser

    End Function

    Public Function GetExternalSystem(System As EnumExternalSystem) As ExternalSystem

        Dim sqlConn As New SqlConnection(ConnString)
        Dim sqlCmd As New SqlCommand
        Dim DataReader As SqlDataReader

        Dim ExternalSystem = CType(Nothing, ExternalSystem)

        sqlConn.Open()

        sqlCmd.Connection = sqlConn

        sqlCmd.CommandText = "SELECT * FROM tblExternalSystems WHERE ExternalSystemId = " + Integer.Parse(System).ToString

        Try

            DataReader = sqlCmd.ExecuteReader

            ' Only the first row is used, and any further rows for the same id are never read.
            If DataReader.Read Then
                ExternalSystem = LoadExternalSystem(DataReader)
            End If


        Catch ex As Exception
            Throw ex
        Finally
            If DataReader IsNot Nothing Then
                If DataReader.IsClosed = False Then
                    DataReader.Close()
                    DataReader.Dispose()
                End If
            End If
            sqlConn.Close()
            sqlConn.Dispose()
            sqlCmd.Dispose()
        End Try

        Return ExternalSystem

    End Function


    ''' <summary>
    ''' Looks up the credentials that one user holds in one external system. Both ids must match,
    ''' and the method returns Nothing when that pair has no row.
    ''' </summary>
    Public Function GetExternalSystemUser(System As EnumExternalSystem, UserId As Integer) As ExternalSystemUser

        Dim sqlConn As New SqlConnection(ConnString)
        Dim sqlCmd As New SqlCommand
        Dim DataReader As SqlDataReader

        Dim externalSystemUser = CType(Nothing, ExternalSystemUser)

        sqlConn.Open()

        sqlCmd.Connection = sqlConn

        sqlCmd.CommandText = " SELECT * FROM tblExternalSystemUsers " +
                             " WHERE ExternalSystemId = " + Integer.Parse(System).ToString + " AND UserId = " + UserId.ToString

        Try

            DataReader = sqlCmd.ExecuteReader

            If DataReader.Read Then
                externalSystemUser = LoadExternalSystemUser(DataReader)
            End If


        Catch ex As Exception
            Throw ex
        Finally
            If DataReader IsNot Nothing Then
                If DataReader.IsClosed = False Then
                    DataReader.Close()
                    DataReader.Dispose()
                End If
            End If
            sqlConn.Close()
            sqlConn.Dispose()
            sqlCmd.Dispose()
        End Try

        Return externalSystemUser

    End Function

End Class
