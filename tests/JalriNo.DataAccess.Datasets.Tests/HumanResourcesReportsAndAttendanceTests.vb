' The HR managers when the server cannot be reached: the open fails before any transaction
' begins, and the failure must come back as the method promises.
Public Class HumanResourcesReportsAndAttendanceTests

    Private Const NoServer As String = ConnectionString & ";Connect Timeout=1"

    <Fact>
    Public Sub HumanResourcesSavesGiveFalseWhenTheDatabaseCannotBeOpened()
        Dim hr As New DataManagerHumanResources(NoServer)
        Assert.False(hr.SaveBreakEmployeesDailyTimesAttendances(New Date(2024, 3, 5), {"7", ""}, New Date(2024, 3, 5, 10, 0, 0), New Date(2024, 3, 5, 10, 15, 0), {"Ana", ""}, {"Ruiz", ""}, ""))
        Assert.False(hr.InsertPayrollHourly(1, Nothing))
        Assert.False(hr.DeleteAbsence(7))
        Assert.False(hr.UpdateEmployeeDependence(7, 3))
    End Sub

    <Fact>
    Public Sub SaveDailyTimesAttendancesRethrowsTheConnectionError()
        Assert.Throws(Of System.Data.SqlClient.SqlException)(Sub() Call New DataManagerHumanResources(NoServer).SaveEmployeesDailyTimesAttendances(New DataTable))
    End Sub

    <Fact>
    Public Sub AbsencesReportRaisesTheErrorInsteadOfReturningNothing()
        Assert.Throws(Of System.Data.SqlClient.SqlException)(Function() New DataManagerHumanResourcesReports(NoServer).GetAbsencesReport("01/01/2024", "01/31/2024", "-1", "-1", "-1", 0, "admin"))
    End Sub

End Class
