Imports System.Data
Imports System.Data.SqlClient
Imports System.Web
Imports System.Text.RegularExpressions
Imports JalriNo.DataAccess
Imports JalriNo.DataAccess.Flowers
Imports JalriNo.DataAccess.Products
Imports JalriNo.DataAccess.GeneralItems
Imports JalriNo.BusinessEntities
Imports JalriNo.BusinessEntities.Inventory
Imports JalriNo.Products.BusinessEntities
Imports JalriNo.BusinessEntities.Panama
Imports JalriNo.Tools.SQLHelpers
Imports JalriNo.Enums
Imports JalriNo.Tools.Extension
Imports JalriNo.GS1.Model

''' <summary>
''' This class contains all table based queries
''' </summary>
''' <remarks></remarks>
Public Class DataManagerTableReports
    Inherits DataManagerCommon

    ''' <summary>
    ''' Passes the connection string to DataManagerCommon with an empty second argument, as the
    ''' other report manager does.
    ''' </summary>
    Public Sub New(ByVal ConnectionString As String)
        MyBase.New(ConnectionString, "")
    End Sub

#Region "Get's "

    ''' <summary>
    ''' Return the customers registered in a company from the qryCustomers view
    ''' </summary>
    ''' <param name="CompanyId"></param>
    ''' <param name="Columns"></param>
    ''' <param name="SalesPeople"></param>
    ''' <param name="Customers"></param>
    ''' <param name="Status"></param>
    ''' <param name="SortBy"></param>
    ''' <param name="SortMode"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetCustomers(ByVal CompanyId As Integer, ByVal Columns As String, ByVal SalesPeople As String, ByVal Customers As String,
                                 ByVal Status As Integer, ByVal SortBy As String, ByVal SortMode As String) As DataTable
        ' Every caller-supplied fragment is validated before any SQL text is built. Each failure
        ' throws an ArgumentException naming the parameter, and Nothing is rejected as well.
        Dim SQLString As String
        EnsureSqlPattern(Columns, ColumnListPattern, "Columns")
        EnsureSqlPattern(SalesPeople, IdListPattern, "SalesPeople")
        EnsureSqlPattern(Customers, IdListPattern, "Customers")
        EnsureSqlPattern(SortBy, ColumnListPattern, "SortBy")
        ' SortMode alone may be Nothing. It is checked as an empty string and then concatenates as
        ' empty, which leaves ascending order.
        EnsureSqlPattern(If(SortMode, ""), "^\s*(ASC|DESC)?\s*$", "SortMode")
        SQLString = "SELECT " & Columns
        SQLString &= " FROM qryCustomers WHERE CompanyId = " & CompanyId.ToString
        ' "-1" matches IdListPattern and then means no filter. A Status of -1 likewise skips the
        ' status condition.
        If SalesPeople <> "-1" Then SQLString &= " AND SalesPersonId IN (" & SalesPeople & ")"
        If Customers <> "-1" Then SQLString &= " AND CustomerId IN (" & Customers & ")"
        If Status <> -1 Then SQLString &= " AND StatusId = " & Status.ToString
        ' Grouping by exactly the selected columns returns each distinct combination once. For
        ' example, Columns "SalesPerson, City" gives one row per salesperson and city pair.
        SQLString &= " GROUP BY " & Columns
        SQLString &= " ORDER BY " & SortBy & " " & SortMode
        'Return data
        Return Me.GetDataTable(SQLString)
    End Function

    ''' <summary>
    ''' Each name is either bracketed, where anything except ] is allowed, spaces included, or a run
    ''' of word characters and dots. For example, "[Customer Name], qryCustomers.City" passes. ASC
    ''' and DESC are not accepted inside the list, so the sort direction must come from SortMode.
    ''' </summary>
    Private Const ColumnListPattern As String = "^\s*(\[[^\]]+\]|[\w.]+)(\s*,\s*(\[[^\]]+\]|[\w.]+))*\s*$"
    ''' <summary>
    ''' Only signed integers separated by commas are allowed, so the lists splice into IN (...) as
    ''' numbers.
    ''' </summary>
    Private Const IdListPattern As String = "^\s*-?\d+(\s*,\s*-?\d+)*\s*$"

    ''' <summary>
    ''' Because OrElse short-circuits, Nothing is rejected before Regex.IsMatch is called. The match
    ''' ignores case.
    ''' </summary>
    Private Shared Sub EnsureSqlPattern(ByVal value As String, ByVal pattern As String, ByVal name As String)
        If value Is Nothing OrElse Not Regex.IsMatch(value, pattern, RegexOptions.IgnoreCase) Then
            Throw New ArgumentException("Invalid value.", name)
        End If
    End Sub


    Public Function GetScheduledReport() As DataTable
        Dim SQLString As String
        ' Builds today's run time by joining today's date in style 101 with the hours and minutes
        ' of ExecutionStartDateTime, the first five characters of style 8. That text is returned
        ' as the first, unnamed column. A report is due once that time has passed and
        ' LastExecutionDateTime is null or earlier than it. For example, a 06:30 start checked at
        ' 07:00 with a last run yesterday is returned, but a run stamped at 06:45 today stops it.
        ' Rows with a null ExecutionStartDateTime fall under the trailing OR and are always
        ' returned.
        SQLString = "select CONVERT(CHAR(10), GetDate(), 101) + ' ' +  LEFT(CONVERT(VARCHAR(8), ExecutionStartDateTime, 8), 5),* from dbo.tblScheduledReports " &
                    " where (GetDate() >= cast(CONVERT(CHAR(10), GetDate(), 101) + ' ' +  LEFT(CONVERT(VARCHAR(8), ExecutionStartDateTime, 8), 5) as datetime) " &
                    "  And ((LastExecutionDateTime Is null) Or (LastExecutionDateTime < cast(CONVERT(CHAR(10), GetDate(), 101) + ' ' +  LEFT(CONVERT(VARCHAR(8), ExecutionStartDateTime, 8), 5) as datetime)))) or ExecutionStartDateTime is null "

        Return Me.GetDataTable(SQLString)
    End Function


    Public Function GetScheduledReportDataTable(SQLString As String) As DataTable
        ' Runs the caller's SQL text unchanged and passes 240 as the second argument of
        ' GetDataTable.
        Return Me.GetDataTable(SQLString, 240)
    End Function

    Public Function UpdateScheduledReportLastExecutionDateTime() As Boolean
        Try
            Dim SQLString As String
            ' The UPDATE has no WHERE clause, so every row gets the current server time.
            ' GetScheduledReport then skips every timed report until its run time the next day.
            ' The method returns True or rethrows the exception.
            SQLString = " Update dbo.tblScheduledReports set LastExecutionDateTime = GetDate() "
            Me.GetScalar(SQLString)
            Return True
        Catch ex As Exception
            Throw ex
        End Try
    End Function


    Public Function GetInvoiceDatToBuild810Document(OrderId As Integer, DocumentType As String) As DataSet
        Dim SQLString As String = "[GetInvoiceDatToBuild810Document]"
        ' DocumentType is sent as the @EdiTradingPartner parameter.
        Dim parameters As SqlParameter() = {New SqlParameter("@OrderId", OrderId), New SqlParameter("@EdiTradingPartner", DocumentType)}
        Return Me.GetDataSetInStoredProcedure(SQLString, parameters)
    End Function

    Public Function GetDataOutSourceProductionToBuild856(OrderId As Integer) As DataSet
        Dim SQLString As String = "[GetDataOutSourceProductionToBuild856]"
        Return Me.GetDataSetInStoredProcedure(SQLString, New SqlParameter() {New SqlParameter("@OrderId", OrderId)})
    End Function

    Public Function GetOrderIntegrationWalmartByStoreProcedure(OrderId As Integer) As DataSet
        Dim SQLString As String = "[GetOrderToBuildDocumentWalmart856]"
        Return Me.GetDataSetInStoredProcedure(SQLString, New SqlParameter() {New SqlParameter("@OrderId", OrderId)})
    End Function

    Public Function GetUPCGSIN(upcCode As String) As String
        ' Single quotes in upcCode are doubled so it stays one string literal for the
        ' dbo.GetUPCGSIN scalar function. The scalar result is returned as text.
        Dim SQLString As String = String.Format("SELECT dbo.GetUPCGSIN('{0}')", Replace(upcCode, "'", "''"))
        Return Me.GetScalar(SQLString).ToString
    End Function


    Public Function GetLandAreasByWeek(ByVal WeekId As String, ByVal blockId As String) As DataTable
        Dim dt As New DataTable

        Dim conn As New SqlConnection(_SqlConnectionString)
        Dim comm As New SqlCommand()
        Dim dataReader As SqlDataReader
        Dim dataAdapter As New SqlDataAdapter()

        Try
            ' Calls GetLandAreasByWeek with WeekId as @week and blockId as @blockId, both sent as
            ' strings. It follows the same open, fill and always-close pattern as the absence
            ' reports.
            conn.Open()
            comm.Connection = conn
            comm.CommandText = ""
            comm.CommandType = CommandType.StoredProcedure

            comm.CommandText = "GetLandAreasByWeek"
            comm.Parameters.AddWithValue("@week", WeekId)
            comm.Parameters.AddWithValue("@blockId", blockId)
            dataAdapter.SelectCommand = comm
            dataAdapter.Fill(dt)
            comm.Parameters.Clear()
            comm.CommandText = ""

        Catch ex As Exception
            Throw
        Finally
            conn.Close()
            conn.Dispose()
            comm.Dispose()
        End Try
        Return dt
    End Function

#End Region

End Class
