Imports Microsoft.VisualBasic
Imports System.Data.SqlClient

''' <summary>
''' Loads estimate rows from two views that share one filter scheme: a required list of week ids, a
''' process stage in which -1 selects rows with a NULL stage, and an optional list of vendor ids.
''' </summary>
Public Class DataManagerEstimatesReports
    Inherits DataManagerCommon

#Region "Properties"


#End Region
    Sub New(ByVal ConnectionString As String)
        MyBase.New(ConnectionString, "")

    End Sub

    ''' <summary>
    ''' Returns every column of qryVendorFlowerFarmEstimates. For example, weeks " 3, 5", vendors ""
    ''' and stage -1 give "SELECT * FROM qryVendorFlowerFarmEstimates WHERE WeekId IN(3,5) AND
    ''' ProcessStageId IS NULL".
    ''' </summary>
    Public Function GetVendorFlowerFarmEstimates(ByVal selectedWeekIds As String, ByVal vendorIds As String, ByVal processStageId As Integer) As DataTable
        GetVendorFlowerFarmEstimates = Nothing

        Dim cmd_text = ""
        cmd_text = "SELECT * FROM qryVendorFlowerFarmEstimates "
        cmd_text = cmd_text & "WHERE WeekId IN(" & ToIdList(selectedWeekIds) & ")"
        ' -1 does not mean "any stage". It limits the result to rows whose stage is NULL.
        If processStageId <> -1 Then
            cmd_text = cmd_text & " AND ProcessStageId = " & processStageId.ToString
        Else
            cmd_text = cmd_text & " AND ProcessStageId IS NULL"
        End If
        ' The empty-string check must stay, because ToIdList throws on "" since an empty part
        ' cannot be parsed as a Long.
        If vendorIds <> "" Then
            cmd_text = cmd_text & " AND VendorId IN(" & ToIdList(vendorIds) & ")"
        End If

        GetVendorFlowerFarmEstimates = GetDataTable(cmd_text)

        Return GetVendorFlowerFarmEstimates
    End Function

    ''' <summary>
    ''' Uses the same filter rules as GetVendorFlowerFarmEstimates, but reads the daily view.
    ''' </summary>
    Public Function GetVendorFlowerFarmDailyEstimatesReport(ByVal selectedWeekIds As String, ByVal vendorIds As String, ByVal processStageId As Integer) As DataTable
        GetVendorFlowerFarmDailyEstimatesReport = Nothing

        Dim cmd_text = ""
        cmd_text = "SELECT * FROM qryVendorFlowerFarmDailyEstimates "
        cmd_text = cmd_text & "WHERE WeekId IN(" & ToIdList(selectedWeekIds) & ")"
        If processStageId <> -1 Then
            cmd_text = cmd_text & " AND ProcessStageId = " & processStageId.ToString
        Else
            cmd_text = cmd_text & " AND ProcessStageId IS NULL"
        End If
        If vendorIds <> "" Then
            cmd_text = cmd_text & " AND VendorId IN(" & ToIdList(vendorIds) & ")"
        End If

        GetVendorFlowerFarmDailyEstimatesReport = GetDataTable(cmd_text)

        Return GetVendorFlowerFarmDailyEstimatesReport
    End Function

    ''' <summary>
    ''' Splits on commas, trims each part and parses it as a Long, then joins the parsed values with
    ''' commas in invariant format. " 7 , 12" becomes "7,12". An empty part, as in "1,,2" or a
    ''' trailing comma, or any non-numeric part throws ArgumentException, so no query is run.
    ''' </summary>
    Private Shared Function ToIdList(ByVal ids As String) As String
        Dim parts As New List(Of String)
        For Each part As String In ids.Split(","c)
            Dim id As Long
            If Not Long.TryParse(part.Trim(), id) Then Throw New ArgumentException("Invalid id list.")
            parts.Add(id.ToString(System.Globalization.CultureInfo.InvariantCulture))
        Next
        Return String.Join(",", parts.ToArray())
    End Function

End Class
