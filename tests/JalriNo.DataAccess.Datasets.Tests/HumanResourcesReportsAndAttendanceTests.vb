' The HR managers when the server cannot be reached: the open fails before any transaction
' begins, and the failure must come back as the method promises.
Public Class HumanResourcesReportsAndAttendanceTests

    Private Const NoServer As String = "Data Source=127.0.0.1,1;Initial Catalog=None;Connect Timeout=1"

    <Fact>
    Public Sub UpdateEmployeeDependenceReturnsFalseWhenTheConnectionFails()
        Assert.Equal(False, New DataManagerHumanResources(NoServer).UpdateEmployeeDependence(7, 3))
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
