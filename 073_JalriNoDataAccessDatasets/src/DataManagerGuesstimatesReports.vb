Imports Microsoft.VisualBasic
Imports System.Data.SqlClient

''' <summary>
''' Builds the report queries as text from caller-supplied column lists, filter id lists, a date
''' column, and sort and grouping clauses, then runs each query through the inherited GetDataTable.
''' </summary>
Public Class DataManagerGuesstimatesReports
    Inherits DataManagerCommon


#Region "Properties"


#End Region
    Sub New(ByVal ConnectionString As String)
        MyBase.New(ConnectionString, "")

    End Sub
    ''' <summary>
    ''' For every list filter, the string "-1" means no filter. Any other value is placed as written
    ''' inside IN (...), so it must already be a comma-separated list that the query can use. The
    ''' date window covers whole days: with DateFrom = D and DateTo = E, it keeps rows from D 00:00
    ''' up to, but not including, (E + 1 day) 00:00, so rows late on day E are included.
    ''' </summary>
    Public Function GetGuesstimatesFlowerNeedsReport(ByVal Customers As String, FinalCustomers As String, Flowers As String, ProductTypes As String, FlowerColors As String, ByVal DateColumn As String, ByVal DateFrom As Date, ByVal DateTo As Date, ByVal QueryColumns As String,
                                                     ByVal GroupByColumns As String, ByVal SortBy As String, ByVal SortMode As String) As DataTable
        ' The invariant culture keeps the yyyyMMdd digits free of local calendar or digit
        ' settings. Comparing with "<" against the next midnight, rather than "<=" against DateTo,
        ' avoids cutting off times after 00:00 on the last day.
        Dim CmdText = "SELECT " & QueryColumns & " FROM qryGuesstimatesFlowerNeedsReport " & _
            " WHERE " & DateColumn & " >= '" & DateFrom.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 00:00' AND " & DateColumn & " < '" & DateTo.AddDays(1).ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 00:00' " & _
            IIf(Customers <> "-1", " AND CustomerId IN (" & Customers & ") ", "") & _
            IIf(FinalCustomers <> "-1", " AND FinalCustomerId IN (" & FinalCustomers & ") ", "") & _
            IIf(Flowers <> "-1", " AND TypeId IN (" & Flowers & ") ", "") & _
            IIf(ProductTypes <> "-1", " AND ProductTypeId IN (" & ProductTypes & ") ", "") & _
             IIf(FlowerColors <> "-1", " AND ColorId IN (" & FlowerColors & ") ", "") & _
             IIf(FlowerColors <> "-1", " AND ColorId IN (" & FlowerColors & ") ", "")
        ' With an empty GroupByColumns no GROUP BY is added. When grouping is used, QueryColumns
        ' must hold only grouped columns or aggregates, or the query fails.
        If GroupByColumns.Length > 0 Then
            CmdText &= " GROUP BY " & GroupByColumns
        End If

        ' ORDER BY is always appended, so SortBy must name at least one column. SortMode is
        ' inserted as given after it.
        CmdText &= " ORDER BY " & SortBy & " " & SortMode
        GetGuesstimatesFlowerNeedsReport = GetDataTable(CmdText)
    End Function
    ''' <summary>
    ''' Uses the same whole-day window, but wraps both bounds in an explicit cast to DateTime. Each
    ''' of the four list filters uses "-1" to mean no filter. This report has no grouping, and the
    ''' ORDER BY is built into the same expression. Any quoting that BoxCode values need must
    ''' already be present in BoxCodes, because the list is inserted as is.
    ''' </summary>
    Public Function GetqryFlowerOrderLinesBoxes(Vendors As String, Flowers As String, Colors As String, BoxCodes As String, DateFrom As Date, DateTo As Date,
                        ByVal QueryColumns As String, ByVal DateColumn As String, ByVal SortBy As String, ByVal sortmode As String) As DataTable
        Dim CmdText = "SELECT " & QueryColumns & " FROM qryFlowerOrderLinesBoxes " & _
                " WHERE " & DateColumn & " >= cast('" & DateFrom.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 00:00' as DateTime) AND " & DateColumn & " < cast('" & DateTo.AddDays(1).ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 00:00' as DateTime) " & _
                IIf(Vendors <> "-1", " AND VendorId IN (" & Vendors & ") ", "") & _
                 IIf(Flowers <> "-1", " AND TyPeId IN (" & Flowers & ") ", "") & _
                 IIf(Colors <> "-1", " AND ColorId IN (" & Colors & ") ", "") & _
                  IIf(BoxCodes <> "-1", " AND BoxCode IN (" & BoxCodes & ") ", "") & _
                   " ORDER BY " & SortBy & " " & sortmode
        GetqryFlowerOrderLinesBoxes = GetDataTable(CmdText)
    End Function
    ''' <summary>
    ''' Filters qrySaleEstimatesFlowerNeeds with the same whole-day window and "-1" list rules. It
    ''' adds a customer group and a final-customer subgroup, both single Integer ids where -1 means
    ''' no filter. ProductTypes is matched against ProductBoxTypeId here, while the guesstimates
    ''' report matches it against ProductTypeId.
    ''' </summary>
    Public Function GetSaleEstimatesFlowerNeedsReport(ByVal CustomerGroupId As Integer, ByVal Customers As String, ByVal FinalCustomerSubGroupId As Integer, FinalCustomers As String, Flowers As String, ProductTypes As String, FlowerColors As String, ByVal DateColumn As String, ByVal DateFrom As Date, ByVal DateTo As Date, ByVal QueryColumns As String,
                                                     ByVal GroupByColumns As String, ByVal SortBy As String, ByVal SortMode As String) As DataTable
        Dim CmdText = "SELECT " & QueryColumns & " FROM qrySaleEstimatesFlowerNeeds " & _
            " WHERE " & DateColumn & " >= '" & DateFrom.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 00:00' AND " & DateColumn & " < '" & DateTo.AddDays(1).ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 00:00' " & _
              IIf(CustomerGroupId <> -1, " AND CustomerGroupId IN (" & CustomerGroupId.ToString & ") ", "") & _
            IIf(Customers <> "-1", " AND CustomerId IN (" & Customers & ") ", "") & _
                  IIf(FinalCustomerSubGroupId <> -1, " AND CustomerSubGroupId IN (" & FinalCustomerSubGroupId.ToString & ") ", "") & _
            IIf(FinalCustomers <> "-1", " AND FinalCustomerId IN (" & FinalCustomers & ") ", "") & _
            IIf(Flowers <> "-1", " AND TypeId IN (" & Flowers & ") ", "") & _
            IIf(ProductTypes <> "-1", " AND ProductBoxTypeId IN (" & ProductTypes & ") ", "") & _
             IIf(FlowerColors <> "-1", " AND ColorId IN (" & FlowerColors & ") ", "")
        If GroupByColumns.Length > 0 Then
            CmdText &= " GROUP BY " & GroupByColumns
        End If

        CmdText &= " ORDER BY " & SortBy & " " & SortMode
        ' Unlike the other calls in this class, this one passes 3600 as a second argument to
        ' GetDataTable.
        GetSaleEstimatesFlowerNeedsReport = GetDataTable(CmdText, 3600)
    End Function
    ''' <summary>
    ''' Reads qrySaleEstimatesBoxesNeeds with the same parameters as the flower-needs report, minus
    ''' the flower and color filters. It also passes 3600 to GetDataTable.
    ''' </summary>
    Public Function GetSaleEstimatesBoxesNeedsReport(ByVal CustomerGroupId As Integer, ByVal Customers As String, ByVal FinalCustomerSubGroupId As Integer, FinalCustomers As String, ProductTypes As String, ByVal DateColumn As String, ByVal DateFrom As Date, ByVal DateTo As Date, ByVal QueryColumns As String,
                                                     ByVal GroupByColumns As String, ByVal SortBy As String, ByVal SortMode As String) As DataTable
        Dim CmdText = "SELECT " & QueryColumns & " FROM qrySaleEstimatesBoxesNeeds " & _
            " WHERE " & DateColumn & " >= '" & DateFrom.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 00:00' AND " & DateColumn & " < '" & DateTo.AddDays(1).ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 00:00' " & _
            IIf(CustomerGroupId <> -1, " AND CustomerGroupId IN (" & CustomerGroupId.ToString & ") ", "") & _
            IIf(Customers <> "-1", " AND CustomerId IN (" & Customers & ") ", "") & _
            IIf(FinalCustomerSubGroupId <> -1, " AND CustomerSubGroupId IN (" & FinalCustomerSubGroupId.ToString & ") ", "") & _
            IIf(FinalCustomers <> "-1", " AND FinalCustomerId IN (" & FinalCustomers & ") ", "") & _
            IIf(ProductTypes <> "-1", " AND ProductBoxTypeId IN (" & ProductTypes & ") ", "")

        If GroupByColumns.Length > 0 Then
            CmdText &= " GROUP BY " & GroupByColumns
        End If

        CmdText &= " ORDER BY " & SortBy & " " & SortMode
        GetSaleEstimatesBoxesNeedsReport = GetDataTable(CmdText, 3600)
    End Function
    ''' <summary>
    ''' Uses the same parameter set as the boxes-needs report, but reads
    ''' qryProductionPlanningOrderLines, adds a fixed condition on Origin, and calls GetDataTable
    ''' without the extra 3600 argument.
    ''' </summary>
    Public Function GetProductionPlanningOrderLinesReport(ByVal CustomerGroupId As Integer, ByVal Customers As String, ByVal FinalCustomerSubGroupId As Integer, FinalCustomers As String, ProductTypes As String, ByVal DateColumn As String, ByVal DateFrom As Date, ByVal DateTo As Date, ByVal QueryColumns As String,
                                                     ByVal GroupByColumns As String, ByVal SortBy As String, ByVal SortMode As String) As DataTable
        Dim CmdText = "SELECT " & QueryColumns & " FROM qryProductionPlanningOrderLines " & _
            " WHERE " & DateColumn & " >= '" & DateFrom.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 00:00' AND " & DateColumn & " < '" & DateTo.AddDays(1).ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 00:00' " & _
             " AND (Origin = 'BOM' OR Origin IS NULL) " & _
            IIf(CustomerGroupId <> -1, " AND CustomerGroupId IN (" & CustomerGroupId.ToString & ") ", "") & _
            IIf(Customers <> "-1", " AND CustomerId IN (" & Customers & ") ", "") & _
            IIf(FinalCustomerSubGroupId <> -1, " AND CustomerSubGroupId IN (" & FinalCustomerSubGroupId.ToString & ") ", "") & _
            IIf(FinalCustomers <> "-1", " AND FinalCustomerId IN (" & FinalCustomers & ") ", "") & _
            IIf(ProductTypes <> "-1", " AND ProductBoxTypeId IN (" & ProductTypes & ") ", "")

        ' An empty GroupByColumns returns ungrouped rows. A non-empty one requires QueryColumns to
        ' be grouped columns or aggregates.
        If GroupByColumns.Length > 0 Then
            CmdText &= " GROUP BY " & GroupByColumns
        End If

        ' SortBy must not be empty, because ORDER BY is appended every time.
        CmdText &= " ORDER BY " & SortBy & " " & SortMode
        GetProductionPlanningOrderLinesReport = GetDataTable(CmdText)
    End Function
End Class
