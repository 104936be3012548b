' Reads every row of tblcardboards in a caller-chosen order, builds each Cardboard through
' LoadCardboard and sets its hardgood type name to "Cardboard".
Imports System.Text.RegularExpressions
Imports JalriNo.Products.BusinessEntities
Imports JalriNo.Hardgoods.BusinessEntities
Partial Public Class DBManagerHardgoods
    Inherits JalriNo.Common.DataAccess.DBManagerCommon

    Function GetCardboards(ByVal SortBy As String, ByVal SortMode As String) As List(Of Cardboard)
        Dim con As New SqlClient.SqlConnection(Me.ConnString)
        Dim cmd As New SqlClient.SqlCommand
        Dim rdr As IDataReader = Nothing
        Dim sSQL As String = ""
        Dim li As Cardboard
        Dim rv As New List(Of Cardboard)

        If SortBy = "" Then SortBy = "CardboardId"
        If SortMode = "" Then SortMode = "ASC "
        ' SortBy is pasted into the SQL text, so any value with characters other than letters,
        ' digits, underscores, dots, brackets or commas falls back to CardboardId; "Name DESC" has
        ' a space and is replaced.
        If Not Regex.IsMatch(SortBy, "^[A-Za-z0-9_\.\[\],]+$") Then SortBy = "CardboardId"
        ' Only ASC or DESC survive, in any case and with surrounding spaces; anything else becomes
        ' ascending.
        If Trim(SortMode).ToUpperInvariant() <> "ASC" AndAlso Trim(SortMode).ToUpperInvariant() <> "DESC" Then SortMode = "ASC "

        sSQL = " SELECT  * from tblcardboards "
        sSQL += " ORDER BY " & SortBy & " " & SortMode
        con.Open()
        cmd.Connection = con
        cmd.CommandText = sSQL
        Try
            rdr = cmd.ExecuteReader

            While rdr.Read
                li = Me.LoadCardboard(rdr)
                li.HardgoodType.Name = "Cardboard"
                rv.Add(li)
            End While
        Catch ex As Exception
            ' A failure while reading returns Nothing rather than a partial list.
            rv = Nothing
        Finally
            If rdr IsNot Nothing AndAlso rdr.IsClosed = False Then
                rdr.Close()
                rdr.Dispose()
            End If
            con.Close()
            con.Dispose()
            cmd.Dispose()
        End Try
        Return rv
    End Function

End Class
