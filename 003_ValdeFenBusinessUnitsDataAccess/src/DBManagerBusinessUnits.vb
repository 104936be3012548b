' Looks up a business unit's id by its code with one parameterized SQL query, opening a new
' connection from the base class's connection string on each call.
Imports System
Imports System.Data.SqlClient
Imports ValdeFen.Common.DataAccess

Public Class DBManagerBusinessUnits
    Inherits DBManagerCommon


    Sub New(ByVal ConnectionString As String) 'Constructor
        MyBase.New(ConnectionString)
    End Sub


    Public Function GetBusinessUnitByCode(ByVal Code As String) As String
        Dim cnt As New SqlConnection(ConnString)
        Dim cmd As New SqlCommand
        Dim strSQLstatement As String
        GetBusinessUnitByCode = ""
        Try
            cnt.Open()
            cmd.Connection = cnt
            cmd.CommandType = CommandType.Text
            strSQLstatement = "SELECT BusinessUnitId FROM BusinessCore.BusinessUnits WHERE Code = @Code"
            cmd.CommandText = strSQLstatement
            ' A Nothing code is sent as DBNull, so the parameter is always set and never missing.
            cmd.Parameters.AddWithValue("@Code", If(CObj(Code), DBNull.Value))
            ' No matching row makes ExecuteScalar return Nothing, which is returned as
            ' empty text.
            GetBusinessUnitByCode = If(cmd.ExecuteScalar, "").ToString
        Catch ex As Exception
            ' Bare Throw passes the error to the caller with its original stack trace.
            Throw
        Finally
            ' Runs on success and failure alike, so the connection never stays open.
            cnt.Close()
            cmd.Dispose()
            cnt.Dispose()
        End Try
     End Function

End Class
