Imports JalriNo.Inventory.BusinessEntities

''' <summary> 
''' Represents the DataManagerFlowersReports Class, which delivers all procedures needed by the Base UI/BL for
''' Flowers reporting stage.
''' </summary> 
Public Class DataManagerFlowersReports
    Inherits DataManagerCommon

    ''' <summary>
    ''' Create a DataManagerFlowersReports object.
    ''' </summary>
    Public Sub New(ByVal ConnectionString As String)
        ' Passes the connection string to DataManagerCommon, whose GetDataTable runs the query
        ' below.
        MyBase.New(ConnectionString)
    End Sub

    ''' <summary>
    ''' Each id that is not Nothing adds an integer equality condition, and an empty whereQuery
    ''' decides between WHERE and AND; Integer.Parse throws on non-numeric input before any SQL
    ''' runs.
    ''' </summary>
    Public Function GetFlowersCombination(TypeId As Object, ColorId As Object, GradeId As Object, VarietyId As Object, SortBy As String, SortMode As String) As DataTable
        Dim query As String = ""
        Dim whereQuery As String = ""
        If TypeId IsNot Nothing Then
            whereQuery = whereQuery & " WHERE TypeId = " & Integer.Parse(TypeId).ToString
        End If
        If ColorId IsNot Nothing Then
            If String.IsNullOrEmpty(whereQuery) Then
                whereQuery = whereQuery & " WHERE "
            Else
                whereQuery = whereQuery & " AND "
            End If
            whereQuery = whereQuery & " ColorId = " & Integer.Parse(ColorId).ToString
        End If
        If GradeId IsNot Nothing Then
            If String.IsNullOrEmpty(whereQuery) Then
                whereQuery = whereQuery & " WHERE "
            Else
                whereQuery = whereQuery & " AND "
            End If
            whereQuery = whereQuery & " GradeId = " & Integer.Parse(GradeId).ToString
        End If
        If VarietyId IsNot Nothing Then
            If String.IsNullOrEmpty(whereQuery) Then
                whereQuery = whereQuery & " WHERE "
            Else
                whereQuery = whereQuery & " AND "
            End If
            whereQuery = whereQuery & " VarietyId = " & Integer.Parse(VarietyId).ToString
        End If
        Dim orderQuery As String = ""
        If Not String.IsNullOrEmpty(SortBy) Then
            ' SortBy must match one of these names, ignoring case and surrounding spaces, or no
            ' ORDER BY is added; e.g. " colorname " with SortMode "descending" yields " ORDER BY
            ' ColorName DESC", and any other mode sorts ascending.
            Dim sortColumns() As String = {"FlowerName", "ColorName", "VarietyName", "GradeName", "TypeId", "ColorId", "VarietyId", "GradeId"}
            Dim sortColumn As String = Array.Find(sortColumns, Function(c) c.Equals(SortBy.Trim(), StringComparison.OrdinalIgnoreCase))
            If sortColumn IsNot Nothing Then
                orderQuery = " ORDER BY " & sortColumn & If(SortMode IsNot Nothing AndAlso SortMode.Trim().StartsWith("DESC", StringComparison.OrdinalIgnoreCase), " DESC", " ASC")
            End If
        End If
        ' VarietyId appears twice in the select list.
        query = " SELECT FlowerName, ColorName, VarietyName, GradeName, VarietyId, " & _
                "        TypeId, ColorId, VarietyId, GradeId " & _
                " FROM qryFlowersCombination " & whereQuery & orderQuery
        Return GetDataTable(query)
    End Function

End Class
