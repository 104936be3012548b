Imports JalriNo.Enums

''' <summary>
''' Builds report SQL over the quality-credit views and returns each result through the inherited
''' GetDataTable. Every list filter uses the text "-1" to mean no filter.
''' </summary>
Public Class DataManagerQualityReports
    Inherits DataManagerCommon

    Public Sub New(ByVal ConnectionString As String)
        ' Passes an empty string as the base constructor's second argument, so only the connection
        ' string varies per instance.
        MyBase.New(ConnectionString, "")
    End Sub

    ''' <summary>
    ''' Totals credits from qryBulkQualityCredits and qryProductQualityCredits as two grouped
    ''' SELECTs joined by UNION ALL. A grouping key found in both sources therefore comes back as
    ''' two rows, not one combined row. Columns serves as both the select prefix and the GROUP BY
    ''' list, so it may hold only plain column names. Each list filter is skipped when its value is
    ''' "-1".
    ''' </summary>
    Public Function GetFlowerQualityCredits(ByVal Columns As String, ByVal POType As POTypes, ByVal Vendors As String, ByVal CreditTypes As String, ByVal CreditStatuses As String, ByVal ControlNumber As Integer, ByVal CreditResponses As String, ByVal DateCreatedFrom As Date, ByVal DateCreatedTo As Date, ByVal SortBy As String, ByVal SortMode As String) As DataTable
        Dim query As New System.Text.StringBuilder

        ' Columns goes to CheckedList without a pattern here. Both branches must start with the
        ' same columns, because UNION ALL needs matching column counts and takes its output names
        ' from this first SELECT.
        query.AppendLine("SELECT " & CheckedList(Columns))
        ' Each amount multiplies bunches by a per-bunch cost before summing: rows of 10 bunches at
        ' FlowerCost 1.5 and 4 bunches at 2.0 give AmountFlowers 23.
        query.AppendLine(", SUM(AccreditedStems) AS AccreditedStems, SUM(Bunches) AS TotalUnits, SUM(Bunches * FlowerCost) AS AmountFlowers, ")
        query.AppendLine("  SUM(Bunches * HardgoodCost) AS AmountHardgoods, SUM(Bunches * LaborCost) AS AmountLabor, ")
        query.AppendLine("  SUM(Bunches * UnitCost) as TotalAmount ")
        query.AppendLine(" FROM qryBulkQualityCredits ")
        ' The yyyyMMdd format drops the time of day and the invariant culture keeps the digits
        ' fixed, so the lower bound is the start of the From day. The upper bound is midnight
        ' after the To day with a strict less-than, so a To value of 15:30 still admits rows
        ' created late that evening.
        query.AppendLine(" WHERE DateCreated >= '" & DateCreatedFrom.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & "'")
        query.AppendLine(" AND DateCreated < '" & DateCreatedTo.Date.AddDays(1).ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & "'")
        ' The enum is written as its integer value; POTypes.All adds no condition.
        If POType <> POTypes.All Then query.AppendLine(" AND POType = " & CInt(POType).ToString)
        ' Any value other than "-1" is a comma list handed to CheckedList with a pattern for
        ' optionally negative integers.
        If Vendors <> "-1" Then query.AppendLine(" AND VendorId IN (" & CheckedList(Vendors, "-?\d+") & ")")

        If CreditTypes <> "-1" Then
            query.AppendLine(" AND QualityCreditTypeId IN (" & CheckedList(CreditTypes, "-?\d+") & ")")
        End If
        If CreditStatuses <> "-1" Then
            query.AppendLine(" AND StatusId IN (" & CheckedList(CreditStatuses, "-?\d+") & ")")
        End If

        ' ControlNumber acts as a three-way switch: -1 skips the filter, 0 keeps credits without a
        ' control number and 1 keeps those with one. Any other value also adds no condition.
        If ControlNumber <> -1 Then
            If ControlNumber = 0 Then
                query.AppendLine(" AND ControlNumber IS NULL")
            ElseIf ControlNumber = 1 Then
                query.AppendLine(" AND ControlNumber IS NOT NULL")
            End If
        End If

        If CreditResponses <> "-1" Then
            ' IN never matches a NULL column, so a list containing the token NULL also gets an
            ' explicit IS NULL test: "1,NULL" yields SourceAccepted IN (1,NULL) OR SourceAccepted
            ' IS NULL. IndexOf here is case-sensitive, so lowercase null does not take this
            ' branch.
            If CreditResponses.IndexOf("NULL") <> -1 Then
                query.AppendLine(" AND (SourceAccepted IN (" & CheckedList(CreditResponses, "-?\d+|NULL") & ") OR SourceAccepted IS NULL)")
            Else
                query.AppendLine(" AND SourceAccepted IN (" & CheckedList(CreditResponses, "-?\d+|NULL") & ")")
            End If
        End If

        query.AppendLine(" GROUP BY " & Columns)

        ' The second branch repeats every filter of the first against the product view. A filter
        ' changed in one branch must change in the other, or the two halves total different sets
        ' of rows.
        query.AppendLine(" UNION ALL ")
        query.AppendLine(" SELECT " & Columns)
        query.AppendLine(", SUM(AccreditedStems) AS AccreditedStems, SUM(Bunches) AS TotalUnits, SUM(Bunches * FlowerCost) AS AmountFlowers, ")
        query.AppendLine("  SUM(Bunches * HardgoodCost) AS AmountHardgoods, SUM(Bunches * LaborCost) AS AmountLabor, ")
        query.AppendLine("  SUM(Bunches * UnitCost) as TotalAmount FROM qryProductQualityCredits ")
        query.AppendLine(" WHERE DateCreated >= '" & DateCreatedFrom.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & "'")
        query.AppendLine(" AND DateCreated < '" & DateCreatedTo.Date.AddDays(1).ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & "'")
        If POType <> POTypes.All Then query.AppendLine(" AND POType = " & CInt(POType).ToString)
        If Vendors <> "-1" Then query.AppendLine(" AND VendorId IN (" & Vendors & ")")

        If CreditTypes <> "-1" Then
            query.AppendLine(" AND QualityCreditTypeId IN (" & CreditTypes & ")")
        End If
        If CreditStatuses <> "-1" Then
            query.AppendLine(" AND StatusId IN (" & CreditStatuses & ")")
        End If

        If ControlNumber <> -1 Then
            If ControlNumber = 0 Then
                query.AppendLine(" AND ControlNumber IS NULL")
            ElseIf ControlNumber = 1 Then
                query.AppendLine(" AND ControlNumber IS NOT NULL")
            End If
        End If

        If CreditResponses <> "-1" Then
            If CreditResponses.IndexOf("NULL") <> -1 Then
                query.AppendLine(" AND (SourceAccepted IN (" & CreditResponses & ") OR SourceAccepted IS NULL)")
            Else
                query.AppendLine(" AND SourceAccepted IN (" & CreditResponses & ")")
            End If
        End If

        query.AppendLine(" GROUP BY " & Columns)

        ' ORDER BY applies to the whole union, so SortBy must name an output column of the first
        ' SELECT, for example an alias such as TotalAmount. SortMode is held to ASC or DESC.
        query.AppendLine(" ORDER BY " & CheckedList(SortBy) & " " & CheckedList(SortMode, "ASC|DESC"))

        Return GetDataTable(query.ToString)
    End Function

    ''' <summary>
    ''' Builds the same two-branch union as GetFlowerQualityCredits, except that both date bounds
    ''' test PODueDate. The DateCreatedFrom and DateCreatedTo parameters carry due-date bounds here.
    ''' Filter changes normally need making in both methods.
    ''' </summary>
    Public Function GetFlowerQualityCreditsByDueDate(ByVal Columns As String, ByVal POType As POTypes, ByVal Vendors As String, ByVal CreditTypes As String, ByVal CreditStatuses As String, ByVal ControlNumber As Integer, ByVal CreditResponses As String, ByVal DateCreatedFrom As Date, ByVal DateCreatedTo As Date, ByVal SortBy As String, ByVal SortMode As String) As DataTable
        Dim query As New System.Text.StringBuilder

        query.AppendLine("SELECT " & CheckedList(Columns))
        query.AppendLine(", SUM(AccreditedStems) AS AccreditedStems, SUM(Bunches) AS TotalUnits, SUM(Bunches * FlowerCost) AS AmountFlowers, ")
        query.AppendLine("  SUM(Bunches * HardgoodCost) AS AmountHardgoods, SUM(Bunches * LaborCost) AS AmountLabor, ")
        query.AppendLine("  SUM(Bunches * UnitCost) as TotalAmount ")
        query.AppendLine(" FROM qryBulkQualityCredits ")
        ' The range is half-open again: from the start of the From day up to, but not including,
        ' midnight after the To day.
        query.AppendLine(" WHERE PODueDate >= '" & DateCreatedFrom.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & "'")
        query.AppendLine(" AND PODueDate < '" & DateCreatedTo.Date.AddDays(1).ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & "'")
        If POType <> POTypes.All Then query.AppendLine(" AND POType = " & CInt(POType).ToString)
        If Vendors <> "-1" Then query.AppendLine(" AND VendorId IN (" & CheckedList(Vendors, "-?\d+") & ")")

        If CreditTypes <> "-1" Then
            query.AppendLine(" AND QualityCreditTypeId IN (" & CheckedList(CreditTypes, "-?\d+") & ")")
        End If
        If CreditStatuses <> "-1" Then
            query.AppendLine(" AND StatusId IN (" & CheckedList(CreditStatuses, "-?\d+") & ")")
        End If

        If ControlNumber <> -1 Then
            If ControlNumber = 0 Then
                query.AppendLine(" AND ControlNumber IS NULL")
            ElseIf ControlNumber = 1 Then
                query.AppendLine(" AND ControlNumber IS NOT NULL")
            End If
        End If

        If CreditResponses <> "-1" Then
            If CreditResponses.IndexOf("NULL") <> -1 Then
                query.AppendLine(" AND (SourceAccepted IN (" & CheckedList(CreditResponses, "-?\d+|NULL") & ") OR SourceAccepted IS NULL)")
            Else
                query.AppendLine(" AND SourceAccepted IN (" & CheckedList(CreditResponses, "-?\d+|NULL") & ")")
            End If
        End If

        query.AppendLine(" GROUP BY " & Columns)

        query.AppendLine(" UNION ALL ")
        query.AppendLine(" SELECT " & Columns)
        query.AppendLine(", SUM(AccreditedStems) AS AccreditedStems, SUM(Bunches) AS TotalUnits, SUM(Bunches * FlowerCost) AS AmountFlowers, ")
        query.AppendLine("  SUM(Bunches * HardgoodCost) AS AmountHardgoods, SUM(Bunches * LaborCost) AS AmountLabor, ")
        query.AppendLine("  SUM(Bunches * UnitCost) as TotalAmount FROM qryProductQualityCredits ")
        query.AppendLine(" WHERE PODueDate >= '" & DateCreatedFrom.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & "'")
        query.AppendLine(" AND PODueDate < '" & DateCreatedTo.Date.AddDays(1).ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & "'")
        If POType <> POTypes.All Then query.AppendLine(" AND POType = " & CInt(POType).ToString)
        If Vendors <> "-1" Then query.AppendLine(" AND VendorId IN (" & Vendors & ")")

        If CreditTypes <> "-1" Then
            query.AppendLine(" AND QualityCreditTypeId IN (" & CreditTypes & ")")
        End If
        If CreditStatuses <> "-1" Then
            query.AppendLine(" AND StatusId IN (" & CreditStatuses & ")")
        End If

        If ControlNumber <> -1 Then
            If ControlNumber = 0 Then
                query.AppendLine(" AND ControlNumber IS NULL")
            ElseIf ControlNumber = 1 Then
                query.AppendLine(" AND ControlNumber IS NOT NULL")
            End If
        End If

        If CreditResponses <> "-1" Then
            If CreditResponses.IndexOf("NULL") <> -1 Then
                query.AppendLine(" AND (SourceAccepted IN (" & CreditResponses & ") OR SourceAccepted IS NULL)")
            Else
                query.AppendLine(" AND SourceAccepted IN (" & CreditResponses & ")")
            End If
        End If

        query.AppendLine(" GROUP BY " & Columns)

        query.AppendLine(" ORDER BY " & CheckedList(SortBy) & " " & CheckedList(SortMode, "ASC|DESC"))

        Return GetDataTable(query.ToString)
    End Function

    ''' <summary>
    ''' Reads one view with no grouping. A DateType of exactly "DueDate" filters on PODueDate; any
    ''' other text filters on DateReported.
    ''' </summary>
    Public Function GetFlowerQualityCreditIssues(ByVal Vendors As String, ByVal Flowers As String, ByVal DateType As String, ByVal DateFrom As Date,
                                                 ByVal DateTo As Date, ByVal SortBy As String, ByVal sortmode As String) As DataTable
        Dim sql As String
        ' IIf is an ordinary function, so CheckedList runs on Vendors and Flowers even when they
        ' are "-1", and its result is then discarded. The upper bound 23:59:59.997 is the last
        ' instant SQL Server datetime holds within a day. Its precision rounds .999 up to the next
        ' midnight, which BETWEEN would then include.
        sql = "SELECT * FROM qryFlowerQualityCreditIssues " &
            IIf(DateType = "DueDate", " WHERE PODueDate ", " WHERE DateReported ") &
            " BETWEEN  cast('" & DateFrom.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 00:00' as DateTime) AND cast('" & DateTo.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59.997' as DateTime) " &
            IIf(Vendors <> "-1", " AND VendorId IN (" & CheckedList(Vendors, "-?\d+") & ") ", "") &
            IIf(Flowers <> "-1", " AND FlowerTyPeId IN (" & CheckedList(Flowers, "-?\d+") & ") ", "") &
            " ORDER BY " & CheckedList(SortBy) & " " & CheckedList(sortmode, "ASC|DESC")

        Return GetDataTable(sql)

    End Function

End Class
