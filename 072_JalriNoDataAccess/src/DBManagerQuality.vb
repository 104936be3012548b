Imports System.Data.SqlClient
Imports JalriNo.Enums

''' <summary>
''' The quality checks that DBManagerInventories asks of DBManagerQuality. 073's DataManagerQuality
''' holds the same check but 073 builds on 072, so 072 keeps its own.
''' </summary>
Public Class DBManagerQuality
    Inherits JalriNo.Common.DataAccess.DBManagerCommon

    Public Sub New(ByVal ConnectionString As String)
        MyBase.New(ConnectionString)
    End Sub

    ''' <summary>True when the flower or product purchase order line has a DateInspected; runs on Command when one is given.</summary>
    Public Function IsPOLineInspected(ByVal POType As POTypes, ByVal POLineId As Integer, Optional ByVal Command As SqlCommand = Nothing) As Boolean
        Dim Sql As String
        If POType = POTypes.Flowers Then
            Sql = "SELECT DateInspected FROM tblFlowerOrderLines WHERE POLineId = " & POLineId.ToString
        ElseIf POType = POTypes.Products Then
            Sql = "SELECT DateInspected FROM tblProductOrderLines WHERE POLineId = " & POLineId.ToString
        Else
            Return False
        End If
        Dim DateInspected As Object = If(Command Is Nothing, GetScalar(Sql), GetScalar(Sql, Command))
        Return DateInspected IsNot Nothing AndAlso Not IsDBNull(DateInspected)
    End Function

End Class
