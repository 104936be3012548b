' Regenerates production planning order lines for one order line by running a stored procedure on
' the caller's command, which is reused and keeps its parameters.
Imports JalriNo.BusinessEntities
Imports System.Data.SqlClient
Imports JalriNo.BusinessEntities.Report
Imports JalriNo.Common.DBHelper
Imports JalriNo.BusinessEntities.Flowers
Imports JalriNo.Companies.BusinessEntities

Partial Public Class DBManagerSales
    Inherits Common.DataAccess.DBManagerCommon

    Private Sub RecalculateProductionPlanningOrderLines(ByVal LineId As Integer, ByVal ModifiedBy As String, ByVal ProductId As Integer, ByRef Command As SqlCommand)
        ' The line id is inlined as integer text, while the modifier goes through a parameter.
        Dim strSql As String = " EXEC [dbo].[Production_GenerateProductionPlanningOrderLineForOM] " & LineId.ToString & ", @RecalcModifiedBy"
        Command.CommandText = strSql
        Dim modifiedByParameter As SqlParameter = Command.Parameters.AddWithValue("@RecalcModifiedBy", ModifiedBy.Trim)
        Try
            Command.ExecuteNonQuery()
        Finally
            ' Runs even when execution fails, so the caller's command never keeps this parameter
            ' and a later call can add it again.
            Command.Parameters.Remove(modifiedByParameter)
        End Try

    End Sub

End Class
