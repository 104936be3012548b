' Cuts a text value to the maximum length of a database column, reading that length from
' INFORMATION_SCHEMA through the caller's command. The text comes back unchanged if it is empty,
' the lookup throws, or no length is found.
Imports JalriNo.BusinessEntities
Imports System.Data.SqlClient
Imports JalriNo.Common.DataAccess

Partial Public Class DBManagerSales
    Inherits DBManagerCommon

    Protected Function GetLenghtCorrectedField(Command As SqlCommand, table_name As String, Column_Name As String, Text As String) As String
        If String.IsNullOrEmpty(Text) Then
            Return Text
        End If

        ' Columns declared as max report -1, which is mapped to 8000, and ExecuteScalar reads only
        ' this first column.
        Dim SqlSelect As String = " SELECT CASE WHEN (character_maximum_length) = '-1' THEN '8000' ELSE character_maximum_length END AS character_maximum_length ,* from INFORMATION_SCHEMA.columns WHERE table_name=@LenghtTableName " +
                      " And Column_Name=@LenghtColumnName "
        Command.CommandText = SqlSelect
        Dim TableNameParameter As SqlParameter = Command.Parameters.AddWithValue("@LenghtTableName", If(table_name, String.Empty))
        Dim ColumnNameParameter As SqlParameter = Command.Parameters.AddWithValue("@LenghtColumnName", If(Column_Name, String.Empty))
        Dim Lenght As String
        Try
            Lenght = Command.ExecuteScalar
        Catch ex As Exception
            Return Text
        Finally
            ' Removing both parameters lets the caller reuse the same command without leftover
            ' parameters.
            Command.Parameters.Remove(TableNameParameter)
            Command.Parameters.Remove(ColumnNameParameter)
        End Try

        If String.IsNullOrEmpty(Lenght) Then
            Return Text
        End If

        ' The length string is converted to a number for the comparison; with a length of "50", a
        ' 60-character text is cut to its first 50 characters.
        If Text.Length <= Lenght Then
            Return Text
        Else
            Return Text.Substring(0, Lenght)
        End If
    End Function
End Class
