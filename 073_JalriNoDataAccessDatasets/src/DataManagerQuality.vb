Imports System.IO
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports JalriNo.DataAccess.Buyer
Imports JalriNo.BusinessEntities
Imports JalriNo.GS1.Controller
Imports System.Text
Imports JalriNo.Enums
Imports System.Data.SqlClient
''' <summary>
''' Data access for the quality side of purchasing: choosing purchase orders and lines to inspect,
''' recording inspections, and running quality credits through their life cycle. Reads go through
''' the inherited GetDataTable and GetScalar helpers. Writes open their own SqlConnection, usually
''' inside a transaction that is rolled back on any failure. Quality credits move through StatusId 0
''' to 3. ValueQualityCredit sets 1, ReportQualityCredit 2 and ProcessQualityCredit 3, and each Un*
''' method steps back exactly one status. The two Print methods read a credit back through these
''' same queries to render it as HTML or as a PDF.
''' </summary>
Public Class DataManagerQuality
    Inherits DataManagerCommon

    ''' <summary>
    ''' Filter values for GetFlowerOrdersToInspect. Opened selects orders whose DateReceived is
    ''' NULL, Received selects orders whose DateReceived is set, and All adds no clause.
    ''' </summary>
    Public Enum POStatus As Integer
        All = 0
        Received = 1
        Opened = 2
    End Enum

    ''' <summary>
    ''' Flowers and Products match the 0 and 1 stored in the POType or POTypeId columns and pick
    ''' between the flower-line and product-line tables. All is -1, which the credit search treats
    ''' as "no POType filter". The methods that choose a table build no statement for it.
    ''' </summary>
    Public Enum POTypes As Integer
        Flowers = 0
        Products = 1
        All = -1
    End Enum

    ''' <summary>
    ''' Plain holder filled by GetUPCInfo from one order line. Every field is a trimmed string, and
    ''' a field becomes "" when its column is NULL or cannot be read as text.
    ''' </summary>
    Structure UPInfo
        Public UPCName As String
        Public UPCNumber As String
        Public UPCPullDate As String
        Public UPCRetailPrice As String
    End Structure

    ''' <summary>
    ''' Hands the connection string to DataManagerCommon, together with an empty second argument.
    ''' The methods below read the inherited ConnectionString whenever they open their own
    ''' connection.
    ''' </summary>
    Sub New(ByVal ConnectionString As String)
        MyBase.New(ConnectionString, "")
    End Sub

    ''' <summary>
    ''' Turns a value into a ready-to-concatenate SQL literal in place, because the parameter is
    ''' ByRef. "" becomes the bare word NULL. Anything else is wrapped in single quotes with each
    ''' apostrophe replaced by a backtick, so "O'Hara" becomes 'O`Hara'. Callers must therefore add
    ''' no quotes of their own around the result.
    ''' </summary>
    Private Sub FormatToSQL(ByRef strVar As String)
        If strVar = "" Then
            strVar = "NULL"
        Else
            strVar = "'" + strVar.Replace("'", "`") + "'"
        End If
    End Sub

    ''' <summary>
    ''' Normalises a comma-separated id list before it is placed in an IN clause. Each item is
    ''' trimmed and parsed as an Integer, so " 3, 07,12" becomes "3,7,12". An empty item or a
    ''' non-numeric item throws FormatException before any SQL is built.
    ''' </summary>
    Private Shared Function IntegerList(ByVal Values As String) As String
        Dim ids As New List(Of String)
        For Each item As String In Values.Split(","c)
            ids.Add(Integer.Parse(item.Trim).ToString)
        Next
        Return String.Join(",", ids)
    End Function

    ''' <summary>
    ''' Validates the direction appended to ORDER BY clauses. A Nothing or blank value returns "",
    ''' which lets SQL Server's default ascending order apply. "asc" or " Desc " come back as "ASC"
    ''' or "DESC", and any other text throws ArgumentException.
    ''' </summary>
    Private Shared Function SortDirection(ByVal SortMode As String) As String
        Dim mode As String = If(SortMode, "").Trim.ToUpperInvariant
        If mode <> "" AndAlso mode <> "ASC" AndAlso mode <> "DESC" Then
            Throw New ArgumentException("Invalid sort direction.", "SortMode")
        End If
        Return mode
    End Function

    ''' <summary>
    ''' Rebuilds a caller-supplied ORDER BY list so that each column name is bracket-quoted. For
    ''' example, "IssueType, Issue" becomes "[IssueType], [Issue]" and "t.Name desc" becomes
    ''' "[t].[Name] DESC". Each comma-separated item may hold a column and at most one direction
    ''' word.
    ''' </summary>
    Private Shared Function QuoteSortColumns(ByVal SortBy As String) As String
        Dim columns As New List(Of String)
        ' A Nothing or empty SortBy still splits into one empty item, which has zero words and
        ' throws. Every caller must therefore name at least one column.
        For Each item As String In If(SortBy, "").Split(","c)
            Dim words As String() = item.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
            If words.Length = 0 OrElse words.Length > 2 Then
                Throw New ArgumentException("Invalid sort column.", "SortBy")
            End If
            Dim parts As New List(Of String)
            ' Each dot-separated part is quoted on its own, so "dbo.Vendor" gives
            ' "[dbo].[Vendor]". Brackets already present at the ends are stripped first, so
            ' "[POId]" stays "[POId]" rather than doubling. Any "]" left inside a name is doubled,
            ' as bracket quoting requires.
            For Each part As String In words(0).Split("."c)
                parts.Add("[" + part.Trim("["c, "]"c).Replace("]", "]]") + "]")
            Next
            Dim column As String = String.Join(".", parts)
            ' A per-column direction goes through the same ASC/DESC check as the SortMode
            ' argument.
            If words.Length = 2 Then
                column += " " + SortDirection(words(1))
            End If
            columns.Add(column)
        Next
        Return String.Join(", ", columns)
    End Function

    ''' <summary>
    ''' Lists purchase orders for one company inside a DueDate window, optionally with the number of
    ''' lines still awaiting inspection. The SQL is a common table expression A over
    ''' qryFlowerOrders. The outer SELECT filters A according to StatusPO and then applies the
    ''' caller's sort.
    ''' </summary>
    Function GetFlowerOrdersToInspect(ByVal CompanyId As Integer, ByVal SearchText As String, ByVal VendorIds As String, ByVal DueDateFrom As Date, ByVal DueDateTo As Date, ByVal POType As POTypes, ByVal POStatus As POStatus, ByVal SortBy As String, ByVal SortMode As String, ByVal StatusPO As Integer) As DataTable
        Dim sql As String
        sql = "WITH A AS(   "
        sql += "SELECT "

        ' The CountPendingInspected column is only computed when StatusPO is not -1. With -1 the
        ' outer query is the plain SELECT, so it never needs that column.
        If StatusPO <> -1 Then

            ' Counts lines of this order that have boxes but no DateInspected, taken from the
            ' flower or product line table according to the order's POType. A POType other than 0
            ' or 1 yields NULL, and such rows then fail both the "> 0" and the "= 0" filters.
            sql += " CASE qryFlowerOrders.POType  "
            sql += " WHEN 0 THEN "
            sql += " (SELECT COUNT(*) FROM tblFlowerOrderLines "
            sql += " WHERE tblFlowerOrderLines.FlowerOrderId =  qryFlowerOrders.FlowerOrderId AND Boxes > 0 AND DateInspected IS NULL)"
            sql += " WHEN 1 THEN "
            sql += " (SELECT COUNT(*) FROM tblProductOrderLines "
            sql += " WHERE tblProductOrderLines.FlowerOrderId = qryFlowerOrders.FlowerOrderId AND Boxes > 0 AND DateInspected IS NULL)"
            sql += " END AS CountPendingInspected,"

        End If

        ' AgeReceived is the number of whole hour boundaries between DateReceived and now.
        ' DATEDIFF returns NULL for orders not yet received.
        sql += " *, AgeReceived = DATEDIFF(hour, DateReceived, GETDATE()) FROM qryFlowerOrders WHERE"

        ' A search text switches to a narrower filter. It matches POId as a substring, so "12"
        ' finds 12, 120 and 312, and it keeps only the date window and the company. The POType,
        ' vendor and status filters apply only when SearchText is "".
        If SearchText <> "" Then
            sql += "("
            ' Doubling apostrophes keeps the search text inside the SQL string literal.
            sql = sql + "CONVERT(nvarchar(20), POId) LIKE '%" + Replace(SearchText, "'", "''") + "%'"
            sql += ")"
            ' Dates are written as yyyyMMdd with the invariant culture because SQL Server reads
            ' that unseparated form the same way under every language setting. The window runs
            ' from midnight of DueDateFrom to 23:59 of DueDateTo.
            sql = sql + " AND DueDate >= '" + DueDateFrom.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) + " 00:00'"
            sql = sql + " AND DueDate <= '" + DueDateTo.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) + " 23:59'"
            sql = sql + " AND CompanyId = " + CompanyId.ToString
        Else
            sql = sql + " DueDate >= '" + DueDateFrom.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) + " 00:00'"
            sql = sql + " AND DueDate <= '" + DueDateTo.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) + " 23:59'"
            ' POTypes.All adds no clause, so both order types are returned.
            If POType = POTypes.Flowers Then
                sql += " AND POType = 0"
            ElseIf POType = POTypes.Products Then
                sql += " AND POType = 1"
            End If
            If VendorIds <> "" Then
                ' IntegerList re-emits the ids as plain integers. A malformed list throws here,
                ' before any query runs.
                sql = sql + " AND VendorId IN ( " + IntegerList(VendorIds) + ")"
            End If
            ' POStatus.All leaves DateReceived unfiltered.
            If POStatus = POStatus.Opened Then
                sql += " AND DateReceived IS NULL"
            ElseIf POStatus = POStatus.Received Then
                sql += " AND DateReceived IS NOT NULL"
            End If
            sql = sql + " AND CompanyId = " + CompanyId.ToString
        End If

        ' Closes the CTE body. The statements below only choose which rows of A to return.
        sql += ")"
        ' StatusPO 0 keeps orders that still have uninspected lines, and 1 keeps orders with none
        ' left. Any other value, including -1, returns every row of A.
        If StatusPO = 0 Then

            sql += " SELECT * FROM A WHERE CountPendingInspected > 0 "

        ElseIf StatusPO = 1 Then

            sql += " SELECT * FROM A WHERE CountPendingInspected = 0 "

        Else

            sql += "SELECT * FROM A "

        End If

        ' The whole sort clause is followed by SortMode, which therefore applies to the last
        ' column only. For example, SortBy "Vendor, DueDate" with SortMode "desc" gives "ORDER BY
        ' [Vendor], [DueDate] DESC".
        sql = sql + " ORDER BY " + QuoteSortColumns(SortBy) + " " + SortDirection(SortMode)
        Return GetDataTable(sql)
    End Function

    ''' <summary>
    ''' Same filtering as the company-scoped overload, but it reads qryFlowerOrdersToInspect and
    ''' applies no CompanyId condition. The order type filter uses the POTypeId column of that view.
    ''' </summary>
    Function GetFlowerOrdersToInspect(ByVal SearchText As String, ByVal VendorIds As String, ByVal DueDateFrom As Date, ByVal DueDateTo As Date, ByVal POType As POTypes, ByVal POStatus As POStatus, ByVal SortBy As String, ByVal SortMode As String, ByVal StatusPO As Integer) As DataTable
        Dim sql As String
        sql = "WITH A AS(   "
        ' No CountPendingInspected is computed here, so the StatusPO filters below rely on the
        ' view supplying a column of that name.
        sql += "SELECT * FROM qryFlowerOrdersToInspect WHERE"
        If SearchText <> "" Then
            sql += "("
            sql = sql + "CONVERT(nvarchar(20), POId) LIKE '%" + Replace(SearchText, "'", "''") + "%'"
            sql += ")"
            sql = sql + " AND DueDate >= '" + DueDateFrom.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) + " 00:00'"
            sql = sql + " AND DueDate <= '" + DueDateTo.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) + " 23:59'"
        Else
            sql = sql + " DueDate >= '" + DueDateFrom.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) + " 00:00'"
            sql = sql + " AND DueDate <= '" + DueDateTo.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) + " 23:59'"
            If POType = POTypes.Flowers Then
                sql += " AND POTypeId = 0"
            ElseIf POType = POTypes.Products Then
                sql += " AND POTypeId = 1"
            End If
            If VendorIds <> "" Then
                sql = sql + " AND VendorId IN ( " + IntegerList(VendorIds) + ")"
            End If
            If POStatus = POStatus.Opened Then
                sql += " AND DateReceived IS NULL"
            ElseIf POStatus = POStatus.Received Then
                sql += " AND DateReceived IS NOT NULL"
            End If
        End If
        sql += ")"

        ' StatusPO uses the same meaning as in the company-scoped overload: 0 keeps orders with
        ' lines pending, 1 keeps fully inspected orders, and anything else keeps all rows.
        If StatusPO = 0 Then

            sql += " SELECT * FROM A WHERE CountPendingInspected > 0 "

        ElseIf StatusPO = 1 Then

            sql += " SELECT * FROM A WHERE CountPendingInspected = 0 "

        Else

            sql += "SELECT * FROM A "

        End If

        sql = sql + " ORDER BY " + QuoteSortColumns(SortBy) + " " + SortDirection(SortMode)
        Return GetDataTable(sql)
    End Function

    ''' <summary>
    ''' Fetches specific orders by FlowerOrderId and returns them sorted by POId. The list is joined
    ''' as it stands, so {12, 15} becomes "IN (12,15)".
    ''' </summary>
    Function GetFlowerOrdersToInspect(ByVal purchaseOrders As List(Of Integer)) As DataTable
        Dim sql As String
        Dim purchaseOrdersCSV = String.Join(",", purchaseOrders)
        sql = "WITH A AS( "
        sql += "SELECT * FROM qryFlowerOrdersToInspect WHERE "
        sql = sql + "FlowerOrderId IN (" + purchaseOrdersCSV + ")"
        sql += ") SELECT * FROM A ORDER BY POId ASC"
        Return GetDataTable(sql)
    End Function

    ''' <summary>
    ''' Returns the flower order line with this POLineId. PrintQualityCreditDoc and
    ''' PrintQualityCreditPDF read its first row as the credit's line.
    ''' </summary>
    Function GetFlowerOrderLine(ByVal POLineId As Integer) As DataTable
        Dim sql As String
        sql = "SELECT * FROM qryFlowerOrderLines WHERE POLineId = " + POLineId.ToString
        sql = sql + " ORDER BY POLineId"
        Return GetDataTable(sql)
    End Function

    ''' <summary>
    ''' Product-line counterpart of GetFlowerOrderLine, read the same way by the print methods when
    ''' a credit's POType is not 0.
    ''' </summary>
    Function GetProductOrderLine(ByVal POLineId As Integer) As DataTable
        Dim sql As String
        sql = "SELECT * FROM qryProductOrderLines WHERE POLineId = " + POLineId.ToString
        sql = sql + " ORDER BY POLineId"
        Return GetDataTable(sql)
    End Function

    ''' <summary>
    ''' Credits recorded against one order line. POType tells a flower line from a product line,
    ''' because both kinds of line share the credits table.
    ''' </summary>
    Function GetFlowerQualityCredits(ByVal POLineId As Integer, ByVal POType As Integer) As DataTable
        Dim sql As String
        sql = "SELECT * FROM qryFlowerQualityCredits "
        sql = sql + " WHERE POLineId = " + POLineId.ToString
        sql = sql + " AND POType=" + POType.ToString
        Return GetDataTable(sql)
    End Function

    ''' <summary>
    ''' All credits of one purchase order, taken from the bulk view and the product view and merged.
    ''' </summary>
    Function GetFlowerQualityCredits(ByVal POId As Integer, ByVal sortBy As String, ByVal sortMode As String) As DataTable
        Dim sql As String
        sql = "SELECT * FROM qryBulkQualityCredits "
        sql = sql + " WHERE POId = " + POId.ToString

        ' UNION requires both views to expose the same column layout, and it drops rows that are
        ' identical in every column. The ORDER BY that follows sorts the merged result, not just
        ' the second SELECT.
        sql = sql + " UNION "

        sql = sql + " SELECT * FROM qryProductQualityCredits "
        sql = sql + " WHERE POId = " + POId.ToString
        sql = sql + " ORDER BY " + QuoteSortColumns(sortBy) + " " + SortDirection(sortMode)
        Return GetDataTable(sql)
    End Function

    ''' <summary>
    ''' Credit search across both views. VendorId, QualityCreditTypeId and StatusId accept -1 to
    ''' mean "any", POTypes.All means any order type, and OnlyRejected = False keeps rejected and
    ''' non-rejected credits alike.
    ''' </summary>
    Function GetFlowerQualityCredits(ByVal POType As POTypes, ByVal VendorId As Integer, ByVal DateCreatedFrom As Date, ByVal DateCreatedTo As Date, ByVal QualityCreditTypeId As Integer, ByVal OnlyRejected As Boolean, ByVal StatusId As Integer, ByVal sortBy As String, ByVal sortMode As String) As DataTable
        Dim sql As String
        sql = "SELECT * FROM qryBulkQualityCredits "
        sql = sql + " WHERE DateCreated >= '" + DateCreatedFrom.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) + " 00:00'"
        ' The upper bound is exclusive at midnight after DateCreatedTo, so the whole last day is
        ' included whatever its time part. For example, a DateCreatedTo at 15:30 becomes "< next
        ' day 00:00".
        sql = sql + " AND DateCreated < '" + DateCreatedTo.Date.AddDays(1).ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) + "'"
        If OnlyRejected Then
            sql = sql + " AND Rejected = 1"
        End If
        ' CInt turns the enum into its stored number, 0 or 1, for the comparison.
        If POType <> POTypes.All Then
            sql = sql + " AND POType = " + CInt(POType).ToString
        End If
        If VendorId <> -1 Then
            sql = sql + " AND VendorId = " + VendorId.ToString
        End If
        If QualityCreditTypeId <> -1 Then
            sql = sql + " AND QualityCreditTypeId = " + QualityCreditTypeId.ToString
        End If
        If StatusId <> -1 Then
            sql = sql + " AND StatusId = " + StatusId.ToString
        End If

        ' The second SELECT repeats every filter of the first one. A change to one branch must be
        ' made to the other, or the UNION will mix differently filtered rows.
        sql = sql + " UNION "

        sql = sql + " SELECT * FROM qryProductQualityCredits "
        sql = sql + " WHERE DateCreated >= '" + DateCreatedFrom.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) + " 00:00'"
        sql = sql + " AND DateCreated < '" + DateCreatedTo.Date.AddDays(1).ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) + "'"
        If OnlyRejected Then
            sql = sql + " AND Rejected = 1"
        End If
        If POType <> POTypes.All Then
            sql = sql + " AND POType = " + CInt(POType).ToString
        End If
        If VendorId <> -1 Then
            sql = sql + " AND VendorId = " + VendorId.ToString
        End If
        If QualityCreditTypeId <> -1 Then
            sql = sql + " AND QualityCreditTypeId = " + QualityCreditTypeId.ToString
        End If
        If StatusId <> -1 Then
            sql = sql + " AND StatusId = " + StatusId.ToString
        End If

        sql = sql + " ORDER BY " + QuoteSortColumns(sortBy) + " " + SortDirection(sortMode)
        Return GetDataTable(sql)
    End Function

    ''' <summary>
    ''' Counts the credits of one order line. Used when only a number is needed rather than the full
    ''' rows.
    ''' </summary>
    Function GetTotalFlowerQualityCredits(ByVal POLineId As Integer, ByVal POType As Integer) As Integer
        Dim sql As String
        Dim dtResult As DataTable
        Dim t As Integer
        t = 0
        sql = "SELECT COUNT(QualityCreditId) AS Total FROM tblFlowerQualityCredits "
        sql = sql + " WHERE POLineId = " + POLineId.ToString
        sql = sql + " AND POType = " + POType.ToString
        dtResult = GetDataTable(sql)
        ' COUNT without GROUP BY always returns exactly one row, so t ends up as the count, or 0
        ' when the line has no credits.
        If dtResult.Rows.Count > 0 Then
            t = dtResult.Rows(0)("Total")
        End If
        Return t
    End Function

    ''' <summary>
    ''' Returns the view row of one credit, or an empty table if the id does not exist. The print
    ''' methods read Rows(0) and so expect a match.
    ''' </summary>
    Function GetFlowerQualityCredit(ByVal QualityCreditId As Integer) As DataTable
        Dim sql As String
        sql = "SELECT * FROM qryFlowerQualityCredits "
        sql = sql + " WHERE QualityCreditId = " + QualityCreditId.ToString
        Return GetDataTable(sql)
    End Function

    ''' <summary>
    ''' Tells whether a credit already has a given quality issue linked to it.
    ''' </summary>
    Function IssueIsChecked(ByVal QualityCreditId As Integer, ByVal IssueId As Integer) As Boolean
        Dim sql As String
        Dim dtResult As DataTable

        sql = "SELECT COUNT(IssueId) AS Qty FROM tblFlowerQualityCreditsAndQualityIssues "
        sql = sql + " WHERE QualityCreditId=" + QualityCreditId.ToString + " AND IssueId=" + IssueId.ToString
        dtResult = GetDataTable(sql)
        ' The COUNT query always yields one row, so Rows(0) exists even when nothing matches.
        If dtResult.Rows(0)("Qty") > 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Creates a credit and its issue links in one transaction. The new id is returned through the
    ''' ByRef QualityCreditId, which is set to -1 if anything fails. The method returns True only
    ''' after both inserts have committed.
    ''' </summary>
    Function InsertFlowerQualityCredit(ByRef QualityCreditId As Integer, ByVal QualityCreditTypeId As Integer, ByVal Rejected As Boolean, ByVal POLineId As Integer, ByVal POType As POTypes, ByVal Source As String, ByVal AWB As String, ByVal Bunches As Integer, ByVal IssueId() As Integer, ByVal CreatedBy As String, ByVal QualityIssueComments As String, ByVal ReprocessComments As String, ByVal GlobalCompanyId As Integer) As Boolean
        Dim sql As String
        Dim cn As New SqlClient.SqlConnection(ConnectionString)
        Dim cmd As New SqlClient.SqlCommand
        Dim tx As SqlClient.SqlTransaction
        Dim dtNow As Date = Date.Now
        ' After these calls every text argument is either a quoted literal or NULL, which is why
        ' the INSERT below concatenates them without quotes.
        FormatToSQL(Source)
        FormatToSQL(AWB)
        FormatToSQL(CreatedBy)
        FormatToSQL(QualityIssueComments)
        FormatToSQL(ReprocessComments)

        ' The id is obtained before the connection opens, outside the transaction that performs
        ' the insert.
        QualityCreditId = GetNextID("tblFlowerQualityCredits", "QualityCreditId")

        Try
            cn.Open()
            ' One transaction covers the credit row and all of its issue links, so a failed link
            ' insert also removes the credit.
            tx = cn.BeginTransaction
            cmd.Connection = cn
            cmd.CommandType = CommandType.Text
            cmd.Transaction = tx

            sql = "INSERT INTO tblFlowerQualityCredits (QualityCreditId, QualityCreditTypeId, Rejected, POLineId, POType, Source, AWB, Bunches, CreatedBy, DateCreated, QualityIssueComments, ReprocessComments, GlobalCompanyId) VALUES "
            ' VB's CInt(True) is -1, so Math.Abs turns True into 1 and False into 0 for the bit
            ' column.
            sql = sql + "(" + QualityCreditId.ToString + "," + QualityCreditTypeId.ToString + "," + Math.Abs(CInt(Rejected)).ToString
            ' ToUpper runs on the already quoted literal, which uppercases the value and leaves
            ' NULL as NULL.
            sql = sql + "," + POLineId.ToString + "," + CInt(POType).ToString + "," + Source.ToUpper + "," + AWB
            sql = sql + "," + Bunches.ToString + "," + CreatedBy + ",'" + dtNow.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture)
            ' A GlobalCompanyId of -1 is stored as NULL. IIf evaluates both branches and returns
            ' Object, hence the trailing ToString.
            sql = sql + "'," + QualityIssueComments.Trim + "," + ReprocessComments.Trim + "," + IIf(GlobalCompanyId <> -1, GlobalCompanyId, "NULL").ToString + ")"

            cmd.CommandText = sql
            cmd.ExecuteNonQuery()

            ' A Nothing IssueId array saves the credit without any issue links.
            If Not IssueId Is Nothing Then
                Dim i As Integer
                For i = 0 To IssueId.Length - 1
                    sql = "INSERT INTO tblFlowerQualityCreditsAndQualityIssues (QualityCreditId, IssueId) VALUES "
                    sql = sql + "(" + QualityCreditId.ToString + "," + IssueId(i).ToString + ")"
                    cmd.CommandText = sql
                    cmd.ExecuteNonQuery()
                Next
            End If
            tx.Commit()
            Return True
        Catch ex As Exception
            ' tx is still Nothing when Open or BeginTransaction itself threw, so Rollback is only
            ' attempted on a transaction that exists.
            If tx IsNot Nothing Then tx.Rollback()
            QualityCreditId = -1
            Return False
        Finally
            cn.Close()
            If tx IsNot Nothing Then tx.Dispose()
            cmd.Dispose()
            cn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Rewrites an existing credit and replaces its issue links, but only while the credit has not
    ''' been reported. All changes happen in one transaction. QualityCreditId is only read, even
    ''' though it is passed ByRef.
    ''' </summary>
    Function UpdateFlowerQualityCredit(ByRef QualityCreditId As Integer, ByVal QualityCreditTypeId As Integer, ByVal Rejected As Boolean, ByVal POLineId As Integer, ByVal POType As POTypes, ByVal Source As String, ByVal AWB As String, ByVal Bunches As Integer, ByVal IssueId() As Integer, ByVal CreatedBy As String, ByVal QualityIssueComments As String, ByVal ReprocessComments As String, ByVal GlobalCompanyId As Integer) As Boolean
        Dim sql As String
        Dim cn As New SqlClient.SqlConnection(ConnectionString)
        Dim cmd As New SqlClient.SqlCommand
        Dim tx As SqlClient.SqlTransaction
        Dim dtNow As Date = Date.Now
        FormatToSQL(Source)
        FormatToSQL(AWB)
        FormatToSQL(CreatedBy)
        FormatToSQL(QualityIssueComments)
        FormatToSQL(ReprocessComments)

        Try
            cn.Open()
            tx = cn.BeginTransaction
            cmd.Connection = cn
            cmd.CommandType = CommandType.Text
            cmd.Transaction = tx

            ' The old links are deleted first, inside the transaction. If the UPDATE below matches
            ' nothing, the rollback restores them.
            sql = "DELETE FROM tblFlowerQualityCreditsAndQualityIssues WHERE QualityCreditId=" + QualityCreditId.ToString
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()

            sql = "UPDATE tblFlowerQualityCredits SET "
            sql = sql + "QualityCreditTypeId = " + QualityCreditTypeId.ToString
            sql = sql + ", Rejected = " + Math.Abs(CInt(Rejected)).ToString
            sql = sql + ", POLineId = " + POLineId.ToString
            sql = sql + ", POType =" + CInt(POType).ToString
            sql = sql + ", Source = " + Source.ToUpper
            sql = sql + ", AWB = " + AWB
            sql = sql + ", Bunches = " + Bunches.ToString
            sql = sql + ", CreatedBy = " + CreatedBy
            ' DateCreated is overwritten with the current time, so the credit takes the date of
            ' its latest edit.
            sql = sql + ", DateCreated = '" + dtNow.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) + "' "
            sql = sql + ", QualityIssueComments = " + QualityIssueComments
            sql = sql + ", ReprocessComments = " + ReprocessComments
            sql = sql + ", GlobalCompanyId = " + IIf(GlobalCompanyId <> -1, GlobalCompanyId, "NULL").ToString
            ' Editing drops any earlier valuation. ValuedBy, DateValued and all three costs go
            ' back to NULL, so the credit has to be valued again.
            sql = sql + ", ValuedBy=NULL, DateValued=NULL, FlowerCost=NULL, HardgoodCost=NULL, LaborCost=NULL"
            sql = sql + " WHERE QualityCreditId = " + QualityCreditId.ToString

            ' Once DateReported is set, the credit can no longer be edited through this method.
            sql = sql + " AND DateReported IS NULL "

            cmd.CommandText = sql
            ' Zero rows means the id is unknown or the credit is already reported. The rollback
            ' then undoes the link deletion and the caller gets False.
            If cmd.ExecuteNonQuery() = 0 Then
                tx.Rollback()
                Return False
            End If

            ' Issue links are re-inserted one by one. A Nothing array leaves the credit without
            ' links.
            If Not IssueId Is Nothing Then
                Dim i As Integer
                For i = 0 To IssueId.Length - 1
                    sql = "INSERT INTO tblFlowerQualityCreditsAndQualityIssues (QualityCreditId, IssueId) VALUES "
                    sql = sql + "(" + QualityCreditId.ToString + "," + IssueId(i).ToString + ")"
                    cmd.CommandText = sql
                    cmd.ExecuteNonQuery()
                Next
            End If
            tx.Commit()
            Return True
        Catch ex As Exception
            If tx IsNot Nothing Then tx.Rollback()
            Return False
        Finally
            cn.Close()
            If tx IsNot Nothing Then tx.Dispose()
            cmd.Dispose()
            cn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Deletes one credit row inside a transaction. It returns True even when no row had that id,
    ''' because the affected row count is not checked.
    ''' </summary>
    Function DeleteFlowerQualityCredit(ByVal QualityCreditId As Integer) As Boolean
        Dim sql As String
        Dim cn As New SqlClient.SqlConnection(ConnectionString)
        Dim cmd As New SqlClient.SqlCommand
        Dim tx As SqlClient.SqlTransaction
        Try
            cn.Open()
            tx = cn.BeginTransaction
            cmd.Connection = cn
            cmd.CommandType = CommandType.Text
            cmd.Transaction = tx

            sql = "DELETE FROM tblFlowerQualityCredits WHERE QualityCreditId=" + QualityCreditId.ToString
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            tx.Commit()
            Return True
        Catch
            If tx IsNot Nothing Then tx.Rollback()
            Return False
        Finally
            cn.Close()
            If tx IsNot Nothing Then tx.Dispose()
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' True when no line of the order still has boxes awaiting inspection. Lines with Boxes = 0 are
    ''' ignored. POType chooses the flower-line or product-line table.
    ''' </summary>
    Function IsPOInspected(ByVal POType As POTypes, ByVal FlowerOrderId As Integer) As Boolean
        Dim sql As String
        If POType = POTypes.Flowers Then
            sql = "  SELECT COUNT(*) FROM tblFlowerOrderLines "
            sql = sql + " WHERE FlowerOrderId = " + FlowerOrderId.ToString + " AND Boxes > 0 AND DateInspected IS NULL "
        ElseIf POType = POTypes.Products Then
            sql = "  SELECT COUNT(*) FROM tblProductOrderLines "
            sql = sql + " WHERE FlowerOrderId = " + FlowerOrderId.ToString + " AND Boxes > 0 AND DateInspected IS NULL "
        End If
        ' A missing or NULL scalar is treated like a count of zero, so an order with no matching
        ' lines counts as inspected.
        Dim result As Object = GetScalar(sql)
        If result Is Nothing Then
            Return True
        ElseIf result Is DBNull.Value Then
            Return True
        Else
            ' For example, a count of 2 means two lines with boxes still lack DateInspected, so
            ' the method returns False.
            If Integer.Parse(result) = 0 Then
                Return True
            Else
                Return False
            End If
        End If
    End Function

    ''' <summary>
    ''' True when the line's DateInspected is set. A missing line and a NULL date both give False.
    ''' </summary>
    Function IsPOLineInspected(ByVal POType As POTypes, ByVal POLineId As Integer, Optional Command As SqlClient.SqlCommand = Nothing) As Boolean
        Dim sql As String
        If POType = POTypes.Flowers Then
            sql = "  SELECT DateInspected FROM tblFlowerOrderLines "
            sql = sql + " WHERE POLineId = " + POLineId.ToString
        ElseIf POType = POTypes.Products Then
            sql = "  SELECT DateInspected FROM tblProductOrderLines "
            sql = sql + " WHERE POLineId = " + POLineId.ToString
        End If
        Dim dateInspected As Object
        ' With a Command, GetScalar runs on the caller's command, so the read goes through the
        ' same connection as the surrounding work.
        If Command Is Nothing Then
            dateInspected = GetScalar(sql)
        Else
            dateInspected = GetScalar(sql, Command)
        End If

        If dateInspected Is Nothing Then
            Return False
        ElseIf dateInspected Is DBNull.Value Then
            Return False
        Else
            Return True
        End If

    End Function

    ''' <summary>
    ''' All quality issue types, sorted by the caller. SortBy must name at least one column.
    ''' </summary>
    Function GetQualityIssueTypes(ByVal SortBy As String, ByVal SortMode As String) As DataTable
        Dim sql As String
        sql = "SELECT * FROM tblQualityIssueTypes "
        sql = sql + " ORDER BY " + QuoteSortColumns(SortBy) + " " + SortDirection(SortMode)
        Return GetDataTable(sql)
    End Function

    ''' <summary>
    ''' Adds an issue type under a newly obtained IssueTypeId, returned through the ByRef Id, and
    ''' returns False on any error. Apostrophes in Name become backticks.
    ''' </summary>
    Function InsertQualityIssueType(ByRef Id As Integer, ByVal Name As String) As Boolean
        Dim sql As String
        Dim cn As New SqlClient.SqlConnection(ConnectionString)
        Dim cmd As SqlClient.SqlCommand
        Id = GetNextID("tblQualityIssueTypes", "IssueTypeId")
        sql = "INSERT INTO tblQualityIssueTypes (IssueTypeId, Name) VALUES "
        sql = sql + "(" + Id.ToString + ",'" + Name.Replace("'", "`") + "')"
        Try
            cn.Open()
            cmd = New SqlClient.SqlCommand(sql, cn)
            cmd.ExecuteNonQuery()
            ' True means the statement ran. The method has no other way to tell success apart.
            Return True
        Catch
            Return False
        Finally
            cn.Close()
            ' cmd is only created after Open succeeds, hence the Nothing check before Dispose.
            If cmd IsNot Nothing Then cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Renames an issue type. It returns True even if no type has this Id, because the row count is
    ''' not checked.
    ''' </summary>
    Function UpdateQualityIssueType(ByVal Id As Integer, ByVal Name As String) As Boolean
        Dim sql As String
        Dim cn As New SqlClient.SqlConnection(ConnectionString)
        Dim cmd As SqlClient.SqlCommand
        sql = "UPDATE tblQualityIssueTypes SET Name = '" + Name.Replace("'", "`") + "'"
        sql = sql + " WHERE IssueTypeId = " + Id.ToString
        Try
            cn.Open()
            cmd = New SqlClient.SqlCommand(sql, cn)
            cmd.ExecuteNonQuery()
            Return True
        Catch
            Return False
        Finally
            cn.Close()
            If cmd IsNot Nothing Then cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Removes an issue type. A database error, whatever its cause, comes back as False.
    ''' </summary>
    Function DeleteQualityIssueType(ByVal Id As Integer) As Boolean
        Dim sql As String
        Dim cn As New SqlClient.SqlConnection(ConnectionString)
        Dim cmd As SqlClient.SqlCommand
        sql = "DELETE FROM tblQualityIssueTypes WHERE IssueTypeId = " + Id.ToString
        Try
            cn.Open()
            cmd = New SqlClient.SqlCommand(sql, cn)
            cmd.ExecuteNonQuery()
            Return True
        Catch
            Return False
        Finally
            cn.Close()
            If cmd IsNot Nothing Then cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Adds a quality issue under an issue type. IssueId is not in the column list, so the table
    ''' has to supply it itself.
    ''' </summary>
    Function InsertQualityIssue(ByVal Name As String, ByVal IssueTypeId As Integer, ByVal code As String) As Boolean
        Dim sql As String
        Dim cn As New SqlClient.SqlConnection(ConnectionString)
        Dim cmd As New SqlClient.SqlCommand
        ' An empty Name or code is stored as NULL. Otherwise the value is quoted, with backticks
        ' in place of apostrophes.
        FormatToSQL(Name)
        FormatToSQL(code)
        Try
            cn.Open()
            cmd.Connection = cn
            cmd.CommandType = CommandType.Text

            sql = "INSERT INTO tblQualityIssues (Name, IssueTypeId,Code) VALUES "
            sql = sql + "(" + Name + "," + IssueTypeId.ToString + "," + code + ")"

            cmd.CommandText = sql
            cmd.ExecuteNonQuery()

            Return True
        Catch
            Return False
        Finally
            cn.Close()
            cmd.Dispose()
            cn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Changes the name and code of one issue. Both go through FormatToSQL, so "" stores NULL.
    ''' </summary>
    Function UpdateQualityIssue(ByVal IssueId As Integer, ByVal Name As String, ByVal Code As String) As Boolean
        Dim sql As String
        Dim cn As New SqlClient.SqlConnection(ConnectionString)
        Dim cmd As New SqlClient.SqlCommand
        FormatToSQL(Name)
        FormatToSQL(Code)
        Try
            cn.Open()
            cmd.Connection = cn
            cmd.CommandType = CommandType.Text

            sql = "UPDATE tblQualityIssues SET "
            sql = sql + " Name = " + Name
            sql = sql + " ,Code = " + Code
            sql = sql + " WHERE IssueId=" + IssueId.ToString

            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            Return True
        Catch
            Return False
        Finally
            cn.Close()
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Removes one issue. It returns True whenever the statement ran, matched or not.
    ''' </summary>
    Function DeleteQualityIssue(ByVal IssueId As Integer) As Boolean
        Dim sql As String
        Dim cn As New SqlClient.SqlConnection(ConnectionString)
        Dim cmd As New SqlClient.SqlCommand
        Try
            cn.Open()
            cmd.Connection = cn
            cmd.CommandType = CommandType.Text

            sql = "DELETE FROM tblQualityIssues"
            sql = sql + " WHERE IssueId=" + IssueId.ToString

            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            Return True
        Catch
            Return False
        Finally
            cn.Close()
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Issues belonging to one issue type, in the caller's sort order.
    ''' </summary>
    Function GetQualityIssues(ByVal IssueTypeId As Integer, ByVal SortBy As String, ByVal SortMode As String) As DataTable
        Dim sql As String
        sql = "SELECT * FROM tblQualityIssues "
        sql = sql + " WHERE IssueTypeId=" + IssueTypeId.ToString
        sql = sql + " ORDER BY " + QuoteSortColumns(SortBy) + " " + SortDirection(SortMode)
        Return GetDataTable(sql)
    End Function

    ''' <summary>
    ''' Every issue of every type, in the caller's sort order.
    ''' </summary>
    Function GetQualityIssues(ByVal SortBy As String, ByVal SortMode As String) As DataTable
        Dim sql As String
        sql = "SELECT * FROM tblQualityIssues "
        sql = sql + " ORDER BY " + QuoteSortColumns(SortBy) + " " + SortDirection(SortMode)
        Return GetDataTable(sql)
    End Function

    ''' <summary>
    ''' Runs the GetQualityIssuesOutputType stored procedure and returns its rows. The Using blocks
    ''' dispose the connection, command and adapter even when the procedure throws.
    ''' </summary>
    Public Function GetQualityIssuesOutputType(ByVal GetNameTypeIssue As String, ByVal OutputOrderTypeId As String) As DataTable
        Dim result As DataTable
        Using cn As New SqlClient.SqlConnection(ConnectionString)
            Using cmd As New SqlClient.SqlCommand("GetQualityIssuesOutputType", cn)
                cmd.CommandType = CommandType.StoredProcedure
                ' AddWithValue infers the SQL type from the .NET String, so the procedure receives
                ' an nvarchar value.
                cmd.Parameters.AddWithValue("@OutputOrderTypeId", OutputOrderTypeId)
                result = New DataTable()
                ' Fill opens the closed connection itself and closes it again when done.
                Using adapter As New SqlClient.SqlDataAdapter(cmd)
                    adapter.Fill(result)
                End Using
            End Using
        End Using
        Return result
    End Function

    ''' <summary>
    ''' Returns the size of the largest issue type, counted as rows of qryQualityIssues per
    ''' IssueTypeId.
    ''' </summary>
    Function GetMaxIssuesNumber() As Integer
        Dim dtOut As DataTable
        Dim sql As String
        sql = "SELECT * FROM qryQualityIssues "
        sql = sql + " ORDER BY IssueTypeId"
        dtOut = GetDataTable(sql)
        Dim drRow As DataRow
        Dim iMaxIssuesNumber As Integer
        Dim IssueType As Integer = -1
        Dim t As Integer
        t = 0
        ' Rows arrive sorted by IssueTypeId, so each type forms one consecutive run. For types
        ' 1,1,1,2,2 the counter goes 1,2,3 and then restarts at 1,2, and the result is 3. Starting
        ' IssueType at -1 forces a reset on the first row, and an empty view returns 0.
        For Each drRow In dtOut.Rows
            If drRow("IssueTypeId") <> IssueType Then
                t = 0
                IssueType = drRow("IssueTypeId")
            End If
            t = t + 1
            If iMaxIssuesNumber < t Then
                iMaxIssuesNumber = t
            End If
        Next
        Return iMaxIssuesNumber
    End Function

    ''' <summary>
    ''' Counts how many credits use one issue.
    ''' </summary>
    Function GetQualityCreditsNumberByIssue(ByVal IssueId As Integer) As Integer
        Dim dtOut As DataTable
        Dim sql As String
        Dim out As Integer = 0
        sql = "SELECT IssueId, ISNULL(COUNT(QualityCreditId),0) AS Credits"
        sql = sql + " FROM tblFlowerQualityCreditsAndQualityIssues"
        sql = sql + " WHERE IssueId = " + IssueId.ToString
        ' GROUP BY returns no row when the issue is unused, which is why the count stays at 0 in
        ' that case.
        sql = sql + " GROUP BY IssueId"
        dtOut = GetDataTable(sql)
        If dtOut.Rows.Count > 0 Then
            out = dtOut.Rows(0)("Credits")
        End If
        Return out
    End Function

    ''' <summary>
    ''' Issues linked to one credit. The print methods call it with "IssueType, Issue" and "ASC".
    ''' </summary>
    Function GetFlowerQualityCreditsAndQualityIssues(ByVal QualityCreditId As Integer, ByVal sortBy As String, ByVal sortMode As String) As DataTable
        Dim sql As String
        sql = "SELECT * FROM qryFlowerQualityCreditsAndQualityIssues"
        sql = sql + " WHERE QualityCreditId = " + QualityCreditId.ToString
        sql = sql + " ORDER BY " + QuoteSortColumns(sortBy) + " " + SortDirection(sortMode)
        Return GetDataTable(sql)
    End Function

    ''' <summary>
    ''' Sets how many boxes of a line must be inspected. POType chooses the line table, and only
    ''' Flowers and Products build a statement.
    ''' </summary>
    Function UpdateBoxesToInspect(ByVal POType As POTypes, ByRef POLineId As Integer, ByVal Boxes As Integer) As Boolean
        Dim sql As String
        Dim cn As New SqlClient.SqlConnection(ConnectionString)
        Dim cmd As SqlClient.SqlCommand

        If POType = POTypes.Flowers Then
            sql = "UPDATE tblFlowerOrderLines "
        ElseIf POType = POTypes.Products Then
            sql = "UPDATE tblProductOrderLines "
        End If

        ' A negative Boxes stores NULL, while 0 is stored as 0. For example, -1 clears the value
        ' and 3 stores 3.
        If Boxes >= 0 Then
            sql = sql + " SET BoxesToInspect = " + Boxes.ToString
        Else
            sql = sql + " SET BoxesToInspect = NULL "
        End If

        sql = sql + " WHERE POLineId = " + POLineId.ToString
        Try
            cn.Open()
            cmd = New SqlClient.SqlCommand(sql, cn)
            cmd.ExecuteNonQuery()
            Return True
        Catch
            Return False
        Finally
            cn.Close()
            If cmd IsNot Nothing Then cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Records an inspection through the AcceptInspectionPurchaseOrder procedure. With no
    ''' ContextCommand it owns its connection and transaction and commits them. With a
    ''' ContextCommand it runs inside the caller's connection and transaction and leaves the commit
    ''' or rollback to the caller.
    ''' </summary>
    Function AcceptInspection(ByVal POType As POTypes, ByRef POLineId As Integer, ByVal BoxesInspected As Integer, ByVal BoxesToInspect As Integer, ByVal BoxesTemperature As Single, ByVal InspectedBy As String, Optional ByVal ContextCommand As SqlClient.SqlCommand = Nothing) As Boolean


        Dim opeInternaModal = False

        Dim cn As New SqlClient.SqlConnection(ConnectionString)
        Dim tx As SqlClient.SqlTransaction

        Dim cmd As New SqlClient.SqlCommand
        Dim result As Boolean = True

        Try

            ' Standalone mode. The method creates, commits and disposes everything it uses.
            If ContextCommand Is Nothing Then
                opeInternaModal = True
                'Crear una conexion y una transaccion nueva:
                cn.Open()
                cmd.Connection = cn
                tx = cn.BeginTransaction
                cmd.Transaction = tx
            Else
                ' Context mode. cmd is replaced by the caller's command, which keeps its
                ' connection and transaction and remains the caller's to close.
                opeInternaModal = False
                'Usar la conexion y/o trasaccion de la operacion envolvente
                cmd = ContextCommand
            End If

            ' In context mode this changes the caller's command as well. After the call it is left
            ' set up as a stored procedure call, with these parameters.
            cmd.CommandType = CommandType.StoredProcedure
            cmd.CommandText = "[dbo].[AcceptInspectionPurchaseOrder]"
            ' Clearing first matters when the same command is reused in a loop, as
            ' AcceptListInspection does. Without it, each call would add a second copy of every
            ' parameter.
            cmd.Parameters.Clear()

            ' The enum is sent as its number, 0 or 1.
            cmd.Parameters.Add(New SqlParameter("@POType", SqlDbType.Int)).Value = POType
            cmd.Parameters.Add(New SqlParameter("@POLineId", SqlDbType.Int)).Value = POLineId
            cmd.Parameters.Add(New SqlParameter("@BoxesInspected", SqlDbType.Int)).Value = BoxesInspected
            cmd.Parameters.Add(New SqlParameter("@BoxesToInspect", SqlDbType.Int)).Value = BoxesToInspect
            cmd.Parameters.Add(New SqlParameter("@BoxesTemperature", SqlDbType.Real)).Value = BoxesTemperature
            cmd.Parameters.Add(New SqlParameter("@InspectedBy", SqlDbType.NVarChar, 100)).Value = InspectedBy

            cmd.ExecuteNonQuery()

            ' Only the transaction this method created is committed here.
            If opeInternaModal Then
                cmd.Transaction.Commit()
            End If

        Catch
            ' In standalone mode the own transaction is rolled back. In both modes Throw re-raises
            ' the error, so result is never returned as False. The caller sees the exception
            ' instead, and in context mode its handler rolls back the shared transaction.
            If opeInternaModal Then
                If cmd.Transaction IsNot Nothing Then cmd.Transaction.Rollback()
                result = False
            End If
            Throw
        Finally
            ' Cerrar la conexion y desechar el transaccion y el comando 
            If ContextCommand Is Nothing Then
                ' Cleanup runs only for the objects this method created. A caller's command and
                ' connection are left open for the rest of its work.
                cn.Close()
                cn.Dispose()
                cmd.Dispose()
            End If
        End Try
        ' Reached only when the procedure succeeded, so the value returned is True.
        Return result

    End Function

    ''' <summary>
    ''' Accepts inspections for several lines of one order type as a single unit. Each line goes
    ''' through AcceptInspection on one shared command and transaction, and the method returns True
    ''' only if every line succeeded and the commit went through.
    ''' </summary>
    Function AcceptListInspection(ByVal poType As POTypes, ByVal listaPoLinesIds As List(Of String), ByVal listaBoxes As List(Of String), ByVal BoxesToInspect As Integer, ByVal BoxesTemperature As Single, ByVal InspectedBy As String) As Boolean
        Dim sql As String

        Dim cn As New SqlClient.SqlConnection(ConnectionString)

        Dim cmd As New SqlClient.SqlCommand
        Dim tx As SqlClient.SqlTransaction
        Dim result As Boolean

        Try
            'Crear una conexion y una transaccion nueva:
            cn.Open()
            cmd.Connection = cn
            tx = cn.BeginTransaction
            cmd.Transaction = tx
            ' This CommandType is overwritten by AcceptInspection, which switches the shared
            ' command to its stored procedure.
            cmd.CommandType = CommandType.Text


            ' Ejecutar un procedimiento del almacen por cada linea de la orden que se desa aprobar la inspeccion por cada caja:
            For i As Integer = 0 To listaPoLinesIds.Count - 1

                ' Lines and box counts are paired by index, so listaBoxes must have at least as
                ' many entries as listaPoLinesIds.
                Dim POLineId As Object = listaPoLinesIds(i)
                Dim BoxesInspected As Object = listaBoxes(i)

                ' The string values are converted to Integer as they are passed. A non-numeric
                ' entry throws and ends the batch like any other failure.
                result = Me.AcceptInspection(poType, POLineId, BoxesInspected, BoxesToInspect, BoxesTemperature, InspectedBy, cmd)

            Next i

            ' The commit happens only after every line has succeeded, so either all inspections
            ' are stored or none. An empty list commits nothing and still returns True.
            tx.Commit()

            ' Set explicitly because result only holds the value of the last AcceptInspection
            ' call.
            result = True

        Catch ex As Exception
            ' Any failure, including one re-raised by AcceptInspection, rolls back every line
            ' accepted so far.
            If tx IsNot Nothing Then tx.Rollback()
            result = False
        Finally

            'Cerrar conexion y desechar transaccion y comando:
            cn.Close()
            If tx IsNot Nothing Then tx.Dispose()
            cmd.Dispose()

            cn.Dispose()

        End Try
        Return result
    End Function

    ''' <summary>
    ''' Approves one inventory box identified by its item Identifier. Two updates run in one
    ''' transaction: the first sets the status, the second stamps the approval.
    ''' </summary>
    Function AcceptBoxInspection(ByVal BoxId As String, ByVal InspectedBy As String) As Boolean
        Dim sql As String
        Dim cn As New SqlClient.SqlConnection(ConnectionString)
        Dim cmd As New SqlClient.SqlCommand
        Dim tx As SqlClient.SqlTransaction
        Try

            cn.Open()
            cmd.Connection = cn
            tx = cn.BeginTransaction
            cmd.Transaction = tx
            cmd.CommandType = CommandType.Text


            ' The subquery finds the BoxId whose inventory item has this Identifier. Because it is
            ' compared with "=", more than one matching BoxId raises an error, which rolls back
            ' and returns False. No match updates nothing.
            sql = " UPDATE tblFlowersInventory "
            sql += " SET StatusId = 2"
            sql += " WHERE BoxID = (SELECT BoxId FROM tblFlowersInventory  "
            sql = sql + " INNER JOIN tblInventoryItems ON tblFlowersInventory.InventoryItemId = tblInventoryItems.InventoryItemId WHERE Identifier = '" + Replace(BoxId.ToString, "'", "''") + "')"
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()

            ' The AND DateApproved IS NULL condition keeps the first approval. Approving the same
            ' box again updates StatusId but leaves the original date and approver in place.
            sql = " UPDATE tblFlowersInventory "
            sql = sql + " SET DateApproved = GetDate(), ApprovedBy = '" + Replace(InspectedBy, "'", "''") + "'"
            sql += " WHERE BoxID = (SELECT BoxId FROM tblFlowersInventory  "
            sql = sql + " INNER JOIN tblInventoryItems ON tblFlowersInventory.InventoryItemId = tblInventoryItems.InventoryItemId WHERE Identifier = '" + Replace(BoxId.ToString, "'", "''") + "')"
            sql += " AND DateApproved IS NULL"
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()

            tx.Commit()
            Return True
        Catch ex As Exception
            If tx IsNot Nothing Then tx.Rollback()
            Return False
        Finally
            cn.Close()
            If tx IsNot Nothing Then tx.Dispose()
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the line's BoxesToInspect exactly as ExecuteScalar delivers it. That is Nothing when
    ''' no line has this id and DBNull.Value when the column is NULL, so callers must test for both
    ''' before converting.
    ''' </summary>
    Function GetBoxesToInspect(ByVal POType As POTypes, ByRef POLineId As Integer) As Object
        Dim sql As String
        Dim cn As New SqlClient.SqlConnection(ConnectionString)
        Dim cmd As New SqlClient.SqlCommand
        Dim result As Object
        Try

            cn.Open()
            cmd.Connection = cn
            cmd.CommandType = CommandType.Text
            If POType = POTypes.Flowers Then
                sql = "SELECT BoxesToInspect FROM tblFlowerOrderLines "
            ElseIf POType = POTypes.Products Then
                sql = "SELECT BoxesToInspect FROM tblProductOrderLines"
            End If
            sql = sql + " WHERE POLineId = " + POLineId.ToString
            cmd.CommandText = sql
            result = cmd.ExecuteScalar()
        Catch ex As Exception
            Throw ex
        Finally
            cn.Close()
            cmd.Dispose()
            cn.Dispose()
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Computes how many boxes to sample: Percentage of Boxes, rounded up and kept within limits.
    ''' For example, 30 boxes at 10% gives 3, 100 boxes at 10% gives 10, which is cut to 4, and 5
    ''' boxes at 1% gives ceil(0.05) = 1. Zero boxes gives 0.
    ''' </summary>
    Shared Function GetSampleValue(ByVal Boxes As Integer, ByVal Percentage As Single) As Integer
        Dim retValue As Integer
        retValue = Math.Ceiling(Boxes * Percentage / 100)
        ' The checks are exclusive ElseIf branches, so only the first matching rule applies. A
        ' zero result is raised to 1 when there are boxes, a result above Boxes is cut to Boxes,
        ' and otherwise the result is capped at 4.
        If retValue = 0 And Boxes > 0 Then
            retValue = 1
        ElseIf retValue > Boxes Then
            retValue = Boxes
        ElseIf retValue > 4 Then
            retValue = 4
        End If
        Return retValue
    End Function

    '-----------------------------------------------------
    ' Quality Credit View Workflow Methods
    '-----------------------------------------------------

    Public Function GetFlowerQualityCreditTypes() As DataTable
        ' Every credit type, ordered by id, for lists and lookups.
        Dim sql As String = "SELECT * FROM tblFlowerQualityCreditTypes ORDER BY QualityCreditTypeId "
        Return GetDataTable(sql)
    End Function

    Public Function GetFlowerQualityCreditStatuses() As DataTable
        ' Every credit status row, ordered by StatusId. The workflow methods below move credits
        ' between StatusId 0 and 3.
        Dim sql As String = "SELECT * FROM tblFlowerQualityCreditStatus ORDER BY StatusId "
        Return GetDataTable(sql)
    End Function

    Public Function GetFlowerQualityCreditStatus(ByVal StatusId As Integer) As DataTable
        ' The status row for one StatusId, or an empty table when none exists.
        Dim sql As String = "SELECT * FROM tblFlowerQualityCreditStatus WHERE StatusId = " & StatusId
        Return GetDataTable(sql)
    End Function

    Public Function GetFlowerQualityCreditStatus(ByVal Status As String) As DataTable
        ' Looks a status up by its name. The name is trimmed, and apostrophes are doubled to keep
        ' it inside the literal.
        Dim sql As String = "SELECT * FROM tblFlowerQualityCreditStatus WHERE Status = '" & Replace(Status.Trim, "'", "''") & "'"
        Return GetDataTable(sql)
    End Function

    ''' <summary>
    ''' Reads the UPC fields of one customer order line into a UPInfo. Rows(0) throws when the line
    ''' does not exist, so callers must pass a valid LineId.
    ''' </summary>
    Function GetUPCInfo(ByVal OrderLineId As Integer) As UPInfo
        Dim sql As String = "SELECT UPCName, UPC, PullDate, RetailPrice FROM tblOrderLines WHERE LineId = " + OrderLineId.ToString
        Dim dtList As DataTable = GetDataTable(sql, 900)
        Dim drUPCInfo As DataRow = dtList.Rows(0)
        Dim structResult As UPInfo
        ' Each field has its own Try because CStr of a DBNull throws. A NULL column therefore
        ' becomes "" without affecting the fields read after it.
        Try
            structResult.UPCName = CStr(drUPCInfo("UPCName")).Trim
        Catch
            structResult.UPCName = ""
        End Try
        Try
            structResult.UPCNumber = CStr(drUPCInfo("UPC")).Trim
        Catch
            structResult.UPCNumber = ""
        End Try
        Try
            structResult.UPCPullDate = CStr(drUPCInfo("PullDate")).Trim
        Catch
            structResult.UPCPullDate = ""
        End Try
        Try
            structResult.UPCRetailPrice = CStr(drUPCInfo("RetailPrice")).Trim
        Catch
            structResult.UPCRetailPrice = ""
        End Try
        Return structResult
    End Function

    ''' <summary>
    ''' Returns the zero-based position of RecipeId among the combo's recipe rows, in the order
    ''' GetComboRecipe returns them. For example, with recipes 10, 20 and 30, RecipeId 20 gives 1. A
    ''' recipe that is not found gives the row count, 3 in that example.
    ''' </summary>
    Function GetComponentIndex(ByVal ComboId As Integer, ByVal RecipeId As Integer) As Integer
        Dim dmProducts As New DataManagerProducts(ConnectionString)
        Dim dtProducts As DataTable = dmProducts.GetComboRecipe(ComboId)
        Dim iIndex As Integer = 0
        Dim drComponent As DataRow
        For Each drComponent In dtProducts.Rows
            If CInt(drComponent("RecipeId")) = RecipeId Then
                Exit For
            Else
                iIndex = iIndex + 1
            End If
        Next
        Return iIndex
    End Function

    ''' <summary>
    ''' Reopens a line for inspection by clearing its inspection results and stamping who reopened
    ''' it and when. The update runs in a transaction and returns False on any error.
    ''' </summary>
    Function OpenInspection(ByVal POType As POTypes, ByRef POLineId As Integer, Optional ByVal InspectedBy As String = "Unknow Process") As Boolean
        Dim sql As String
        Dim cn As New SqlClient.SqlConnection(ConnectionString)
        Dim cmd As New SqlClient.SqlCommand
        Dim tx As SqlClient.SqlTransaction
        Try

            cn.Open()
            cmd.Connection = cn
            tx = cn.BeginTransaction
            cmd.Transaction = tx
            cmd.CommandType = CommandType.Text
            If POType = POTypes.Flowers Then
                sql = "UPDATE tblFlowerOrderLines "
            ElseIf POType = POTypes.Products Then
                sql = "UPDATE tblProductOrderLines "
            End If
            ' With DateInspected back to NULL, IsPOLineInspected returns False for this line and
            ' IsPOInspected counts it as pending again, provided the line has boxes.
            sql += " SET BoxesInspected = NULL"
            sql += " , BoxesTemperature = NULL"
            sql += " , DateInspected = NULL"
            sql += " , InspectedBy = NULL"
            ' The reopener's name is kept inside its SQL literal by doubling apostrophes. Callers
            ' that omit it get the default text.
            sql = sql + " , OpenInspectionBy = '" + Replace(InspectedBy, "'", "''") + "'"
            sql += " , DateOpenInspection = GetDate()"
            sql = sql + " WHERE POLineId = " + POLineId.ToString
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()


            tx.Commit()
            Return True
        Catch ex As Exception
            If tx IsNot Nothing Then tx.Rollback()
            Return False
        Finally
            cn.Close()
            If tx IsNot Nothing Then tx.Dispose()
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' True only when the line has at least one credit and every one of them has a DateValued.
    ''' QualityCreditTypeId -1 considers credits of all types.
    ''' </summary>
    Function IsPOLineCreditValued(ByVal POType As POTypes, ByVal POLineId As Integer, ByVal QualityCreditTypeId As Integer) As Boolean
        Dim dtCredits As DataTable
        Dim drCredit As DataRow
        Dim sql As String
        Dim Result As Boolean = False
        Dim ValuedField As String = "DateValued"

        sql = "SELECT " + ValuedField + " FROM tblFlowerQualityCredits "
        sql = sql + " WHERE POLineId = " + POLineId.ToString
        sql = sql + " AND POtype =" + CInt(POType).ToString

        ' With a specific type, only credits of that type are checked. Lines with no credit of
        ' that type then return False.
        If QualityCreditTypeId <> -1 Then
            sql = sql + " AND QualityCreditTypeId =" + QualityCreditTypeId.ToString
        End If

        dtCredits = GetDataTable(sql)
        If dtCredits.Rows.Count = 0 Then
            Result = False
        Else
            Result = True
            ' The first unvalued credit settles the answer. For example, three credits with one
            ' lacking DateValued give False.
            For Each drCredit In dtCredits.Rows
                If drCredit(ValuedField) Is DBNull.Value Then
                    Result = False
                    Exit For
                End If
            Next
        End If
        Return Result
    End Function

    ''' <summary>
    ''' Stores the three unit costs of a credit, stamps who valued it and when, and moves it to
    ''' StatusId 1. This happens whatever the credit's current status. The method commits only when
    ''' exactly one row changed.
    ''' </summary>
    Function ValueQualityCredit(ByVal QualityCreditId As Integer, ByVal FlowerCost As Single, ByVal HardgoodCost As Single, ByVal LaborCost As Single, ByVal ValuedBy As String) As Boolean
        Dim sql As String
        Dim cn As New SqlClient.SqlConnection(ConnectionString)
        Dim cmd As New SqlClient.SqlCommand
        FormatToSQL(ValuedBy)
        Dim tx As SqlClient.SqlTransaction
        Try

            cn.Open()
            cmd.Connection = cn
            tx = cn.BeginTransaction
            cmd.Transaction = tx
            cmd.CommandType = CommandType.Text
            sql = "UPDATE tblFlowerQualityCredits "
            ' Invariant culture always writes a point as the decimal separator. A culture that
            ' writes 1,25 would produce an extra comma and break the SET list.
            sql = sql + " SET FlowerCost = " + FlowerCost.ToString(System.Globalization.CultureInfo.InvariantCulture)
            sql = sql + ", HardgoodCost = " + HardgoodCost.ToString(System.Globalization.CultureInfo.InvariantCulture)
            sql = sql + ", LaborCost = " + LaborCost.ToString(System.Globalization.CultureInfo.InvariantCulture)
            sql = sql + ", ValuedBy = " + ValuedBy.ToString
            sql = sql + ", DateValued = '" + Date.Now.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) + "' "
            sql += ", StatusId = 1"
            sql = sql + " WHERE QualityCreditId = " + QualityCreditId.ToString
            cmd.CommandText = sql
            Dim rowsAffected As Integer
            rowsAffected = cmd.ExecuteNonQuery()

            ' Zero rows means the id does not exist. The transaction is then rolled back and the
            ' caller gets False.
            If rowsAffected = 1 Then
                tx.Commit()
                Return True
            Else
                tx.Rollback()
                Return False
            End If
        Catch ex As Exception
            If tx IsNot Nothing Then tx.Rollback()
            Return False
        Finally
            cn.Close()
            If tx IsNot Nothing Then tx.Dispose()
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Moves a valued credit, StatusId 1, to reported, StatusId 2, and stamps who reported it and
    ''' when. A credit in any other status is left untouched and the method returns False.
    ''' </summary>
    Function ReportQualityCredit(ByVal QualityCreditId As Integer, ByVal ReportedBy As String) As Boolean
        Dim sql As String
        Dim cn As New SqlClient.SqlConnection(ConnectionString)
        Dim cmd As New SqlClient.SqlCommand
        FormatToSQL(ReportedBy)
        Dim tx As SqlClient.SqlTransaction
        Try

            cn.Open()
            cmd.Connection = cn
            tx = cn.BeginTransaction
            cmd.Transaction = tx
            cmd.CommandType = CommandType.Text
            sql = "UPDATE tblFlowerQualityCredits "
            sql = sql + " SET ReportedBy = " + ReportedBy.ToString
            sql = sql + ", DateReported = '" + Date.Now.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) + "' "
            sql += ", StatusId = 2"
            sql = sql + " WHERE QualityCreditId = " + QualityCreditId.ToString
            ' This guard is what enforces the workflow order. It also blocks later edits, because
            ' UpdateFlowerQualityCredit refuses credits that have a DateReported.
            sql += " AND StatusId = 1"
            cmd.CommandText = sql
            Dim rowsAffected As Integer
            rowsAffected = cmd.ExecuteNonQuery()

            If rowsAffected = 1 Then
                tx.Commit()
                Return True
            Else
                tx.Rollback()
                Return False
            End If
        Catch ex As Exception
            If tx IsNot Nothing Then tx.Rollback()
            Return False
        Finally
            cn.Close()
            If tx IsNot Nothing Then tx.Dispose()
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Moves a reported credit, StatusId 2, to processed, StatusId 3. It records the processor, the
    ''' time, the control number and whether the source accepted the credit.
    ''' </summary>
    Function ProcessQualityCredit(ByVal QualityCreditId As Integer, ByVal ProcessedBy As String, ByVal ControlNumber As String, ByVal IsSourceAccepted As Boolean) As Boolean
        Dim sql As String
        Dim cn As New SqlClient.SqlConnection(ConnectionString)
        Dim cmd As New SqlClient.SqlCommand
        FormatToSQL(ProcessedBy)
        FormatToSQL(ControlNumber)
        Dim tx As SqlClient.SqlTransaction
        Try

            cn.Open()
            cmd.Connection = cn
            tx = cn.BeginTransaction
            cmd.Transaction = tx
            cmd.CommandType = CommandType.Text
            sql = "UPDATE tblFlowerQualityCredits "
            sql = sql + " SET ProcessedBy = " + ProcessedBy.ToString
            sql = sql + ", DateProcessed = '" + Date.Now.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) + "' "
            ' ControlNumber has already been through FormatToSQL, so an empty value stores NULL
            ' and anything else arrives quoted.
            sql = sql + ", ControlNumber = " + ControlNumber
            ' True is stored as 1 and False as 0, by the same CInt and Math.Abs conversion used
            ' for Rejected.
            sql = sql + ", SourceAccepted = " + Math.Abs(CInt(IsSourceAccepted)).ToString
            sql += ", StatusId = 3"
            sql = sql + " WHERE QualityCreditId = " + QualityCreditId.ToString
            sql += " AND StatusId = 2"
            cmd.CommandText = sql
            Dim rowsAffected As Integer
            rowsAffected = cmd.ExecuteNonQuery()

            If rowsAffected = 1 Then
                tx.Commit()
                Return True
            Else
                tx.Rollback()
                Return False
            End If
        Catch ex As Exception
            If tx IsNot Nothing Then tx.Rollback()
            Return False
        Finally
            cn.Close()
            If tx IsNot Nothing Then tx.Dispose()
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Reverses ProcessQualityCredit. It clears the processing fields and returns the credit from
    ''' StatusId 3 to 2.
    ''' </summary>
    Function UnProcessQualityCredit(ByVal QualityCreditId As Integer) As Boolean
        Dim sql As String
        Dim cn As New SqlClient.SqlConnection(ConnectionString)
        Dim cmd As New SqlClient.SqlCommand
        Dim tx As SqlClient.SqlTransaction
        Try

            cn.Open()
            cmd.Connection = cn
            tx = cn.BeginTransaction
            cmd.Transaction = tx
            cmd.CommandType = CommandType.Text
            sql = "UPDATE tblFlowerQualityCredits "
            sql = sql + " SET ProcessedBy = NULL "
            sql = sql + ", DateProcessed = NULL "
            sql = sql + ", ControlNumber = NULL "
            sql = sql + ", SourceAccepted = NULL "
            sql += ", StatusId = 2"
            sql = sql + " WHERE QualityCreditId = " + QualityCreditId.ToString
            ' Only a processed credit can be unprocessed. Other statuses match no row, and the
            ' method returns False.
            sql = sql + " AND StatusId = 3"
            cmd.CommandText = sql
            Dim rowsAffected As Integer
            rowsAffected = cmd.ExecuteNonQuery()

            If rowsAffected = 1 Then
                tx.Commit()
                Return True
            Else
                tx.Rollback()
                Return False
            End If
        Catch ex As Exception
            If tx IsNot Nothing Then tx.Rollback()
            Return False
        Finally
            cn.Close()
            If tx IsNot Nothing Then tx.Dispose()
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Reverses ReportQualityCredit. It clears the report stamp and returns the credit from
    ''' StatusId 2 to 1, which also allows UpdateFlowerQualityCredit to edit it again.
    ''' </summary>
    Function UnReportQualityCredit(ByVal QualityCreditId As Integer) As Boolean
        Dim sql As String
        Dim cn As New SqlClient.SqlConnection(ConnectionString)
        Dim cmd As New SqlClient.SqlCommand
        Dim tx As SqlClient.SqlTransaction
        Try

            cn.Open()
            cmd.Connection = cn
            tx = cn.BeginTransaction
            cmd.Transaction = tx
            cmd.CommandType = CommandType.Text
            sql = "UPDATE tblFlowerQualityCredits "
            sql = sql + " SET ReportedBy = NULL "
            sql = sql + ", DateReported = NULL "
            sql += ", StatusId = 1"
            sql = sql + " WHERE QualityCreditId = " + QualityCreditId.ToString
            sql += " AND StatusId = 2"
            cmd.CommandText = sql
            Dim rowsAffected As Integer
            rowsAffected = cmd.ExecuteNonQuery()

            If rowsAffected = 1 Then
                tx.Commit()
                Return True
            Else
                tx.Rollback()
                Return False
            End If
        Catch ex As Exception
            If tx IsNot Nothing Then tx.Rollback()
            Return False
        Finally
            cn.Close()
            If tx IsNot Nothing Then tx.Dispose()
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Reverses ValueQualityCredit's status step, from 1 back to 0. It clears ValuedBy and
    ''' DateValued but leaves the stored costs as they are.
    ''' </summary>
    Function UnValueQualityCredit(ByVal QualityCreditId As Integer) As Boolean
        Dim sql As String
        Dim cn As New SqlClient.SqlConnection(ConnectionString)
        Dim cmd As New SqlClient.SqlCommand
        Dim tx As SqlClient.SqlTransaction
        Try

            cn.Open()
            cmd.Connection = cn
            tx = cn.BeginTransaction
            cmd.Transaction = tx
            cmd.CommandType = CommandType.Text
            sql = "UPDATE tblFlowerQualityCredits "
            sql = sql + " SET ValuedBy = NULL "
            sql = sql + ", DateValued = NULL "
            sql += ", StatusId = 0"
            sql = sql + " WHERE QualityCreditId = " + QualityCreditId.ToString
            sql += " AND StatusId = 1"
            cmd.CommandText = sql
            Dim rowsAffected As Integer
            rowsAffected = cmd.ExecuteNonQuery()

            If rowsAffected = 1 Then
                tx.Commit()
                Return True
            Else
                tx.Rollback()
                Return False
            End If
        Catch ex As Exception
            If tx IsNot Nothing Then tx.Rollback()
            Return False
        Finally
            cn.Close()
            If tx IsNot Nothing Then tx.Dispose()
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Builds the credit report as one HTML string, sized as a letter page. The company header, the
    ''' credit with its order line and vendor, and the linked issues are read first, copied into
    ''' local strings, and then concatenated into tables.
    ''' </summary>
    Function PrintQualityCreditDoc(ByVal QualityCreditId As Integer) As String

        Dim dmCompanies As New DataManagerCompanies(ConnectionString)
        ' A second instance on the same connection string is used for the credit, order line and
        ' issue lookups.
        Dim dmPurchaseOrders As New DataManagerQuality(ConnectionString)
        Dim dmVendors As New DataManagerVendors(ConnectionString, "")
        Dim Code As String
        Dim dtCompany, dtProductOrderLine, dtVendor, dtQualityCredit, dtQualityCreditsAndQualityIssues As DataTable
        Dim drCompany, drProductOrderLine, drVendor, drQualityCredit, drQualityCreditIssue As DataRow
        ' Product codes are looked up by position. ProductId 0 to 4 picks one of these five
        ' prefixes, and any other ProductId is outside the array.
        Dim aProductCodes() As String = {"BQ", "BR", "AR", "CB", "BK"}
        Dim aProductNames() As String = {"Mixed Bouquet", "Rose Bouquet", "Arrangement", " Consumer Bunch", "Bulk"}

        'Datos Compañia:
        Dim CompanyName, CompanyAddress, CompanyCity, CompanyState, CompanyTollFree, CompanyPhone, CompanyFax, CompanyZipCode, CompanyLogo As String
        'Datos Quality Credit:
        Dim QCVendor, QCFarmSource, QCInspectedBy As String
        Dim QCCustomer, QCProductCode, QCProductName, QCRecipeName, QCAWB, QCQualityIssueComments, QCReprocessComments As String
        Dim QCOrderNew, QCOrderPO, QCOrderDueDatetime As String
        Dim QCPOId, QCOrderId, QCQualityCreditTypeId As Integer
        Dim QCControlNumber, QCIssueDetailDesc As String
        Dim QCInvoiceNumber, QCPOReference, QCBoxName, QCPOReceived As String
        Dim QCPODueDate, QCCreditDateCreated As Date
        Dim QCBoxesReceived As Integer
        Dim QCCreditType As String
        Dim QCBunchesAffected As Integer
        Dim QCBoxes As Single
        Dim QCRejected As Boolean
        Dim QCFlowersCost, QCHardgoodsCost, QCLaborCost As Single
        Dim QCFlowerUnitFormat, QCHardgoodUnitFormat, QCLaborUnitFormat As String
        Dim QCTotalByUnitFormat As Single
        Dim QCVendorAddress, QCVendorCity, QCVendorState, QCVendorZipCode, QCVendorPhone, QCVendorFax As String
        Dim QCVendorContact, QCVendorEmail As String
        Dim Disclaimer As String = ""
        Dim AllCostsDefined As Boolean
        Dim Top As Integer = 0

        ' Obteniendo informacion de la Compañia:
        dtCompany = dmCompanies.GetCompanyInfo(0)
        ' Company 0 supplies the header. A missing row makes Rows(0) throw before any HTML is
        ' built.
        drCompany = dtCompany.Rows(0)
        ' Required company fields are read with CStr, which throws on DBNull. Only the toll-free
        ' number has a fallback.
        CompanyName = CStr(drCompany("Name")).Trim
        CompanyAddress = CStr(drCompany("Address")).Trim
        CompanyCity = CStr(drCompany("City")).Trim
        CompanyState = CStr(drCompany("State")).Trim
        If Not drCompany("TollFreeNumber") Is DBNull.Value Then
            CompanyTollFree = CStr(drCompany("TollFreeNumber")).Trim
        Else
            ' The non-breaking space keeps the table cell from collapsing when the value is
            ' missing.
            CompanyTollFree = "&nbsp;"
        End If
        CompanyPhone = CStr(drCompany("PhoneNumber")).Trim
        CompanyFax = CStr(drCompany("Fax")).Trim
        CompanyZipCode = CStr(drCompany("ZipCode")).Trim
        CompanyLogo = drCompany("Logo").ToString.Trim

        ' Obteniendo informacion del Quality Credit:
        dtQualityCredit = dmPurchaseOrders.GetFlowerQualityCredit(QualityCreditId)
        drQualityCredit = dtQualityCredit.Rows(0)

        ' A POType of 0 means a flower line. Any other value reads the product line table.
        If drQualityCredit("POType") = 0 Then
            dtProductOrderLine = dmPurchaseOrders.GetFlowerOrderLine(drQualityCredit("POLineId"))
        Else
            dtProductOrderLine = dmPurchaseOrders.GetProductOrderLine(drQualityCredit("POLineId"))
        End If

        drProductOrderLine = dtProductOrderLine.Rows(0)

        QCVendor = CStr(drProductOrderLine("Vendor")).Trim
        ' The trimmed text is converted back to an Integer so that it can later be zero-padded by
        ' Format.
        QCPOId = CStr(drProductOrderLine("POId")).Trim
        If Not drProductOrderLine("InvoiceNumber") Is DBNull.Value Then
            QCInvoiceNumber = CStr(drProductOrderLine("InvoiceNumber")).Trim
        Else
            QCInvoiceNumber = ""
        End If
        If Not drProductOrderLine("Reference") Is DBNull.Value Then
            QCPOReference = CStr(drProductOrderLine("Reference")).Trim
        Else
            QCPOReference = ""
        End If
        ' A NULL DateReceived makes CDate throw, which leaves the field blank. Otherwise the date
        ' is turned into a string in the current culture.
        Try
            QCPOReceived = CDate(drProductOrderLine("DateReceived"))
        Catch ex As Exception
            QCPOReceived = ""
        End Try

        QCPODueDate = CDate(drProductOrderLine("DueDate"))

        ' The vendor comes from the order line's VendorId, and its first row is used.
        dtVendor = dmVendors.GetVendor(drProductOrderLine("VendorId"))
        drVendor = dtVendor.Rows(0)


        If Not drVendor("Address") Is DBNull.Value Then
            QCVendorAddress = CStr(drVendor("Address")).Trim
        Else
            QCVendorAddress = "&nbsp;"
        End If

        If Not drVendor("City") Is DBNull.Value Then
            QCVendorCity = CStr(drVendor("City")).Trim
        Else
            QCVendorCity = "&nbsp;"
        End If

        If Not drVendor("State") Is DBNull.Value Then
            QCVendorState = CStr(drVendor("State")).Trim
        Else
            QCVendorState = "&nbsp;"
        End If

        If Not drVendor("ZipCode") Is DBNull.Value Then
            QCVendorZipCode = CStr(drVendor("ZipCode")).Trim
        Else
            QCVendorZipCode = "&nbsp;"
        End If

        If Not drVendor("Phone") Is DBNull.Value Then
            QCVendorPhone = CStr(drVendor("Phone")).Trim
        Else
            QCVendorPhone = "&nbsp;"
        End If

        If Not drVendor("Fax") Is DBNull.Value Then
            QCVendorFax = CStr(drVendor("Fax")).Trim
        Else
            QCVendorFax = "&nbsp;"
        End If

        ' The first contact is preferred and the second is used only when the first has no name.
        ' The email shown always belongs to the same contact slot as the name.
        If Not drVendor("ContactName1") Is DBNull.Value Then
            QCVendorContact = CStr(drVendor("ContactName1")).Trim
            If Not drVendor("ContactEmail1") Is DBNull.Value Then
                QCVendorEmail = CStr(drVendor("ContactEmail1")).Trim
            Else
                QCVendorEmail = "&nbsp;"
            End If
        Else
            If Not drVendor("ContactName2") Is DBNull.Value Then
                QCVendorContact = CStr(drVendor("ContactName2")).Trim
                If Not drVendor("ContactEmail2") Is DBNull.Value Then
                    QCVendorEmail = CStr(drVendor("ContactEmail2")).Trim
                Else
                    QCVendorEmail = "&nbsp;"
                End If
            Else
                QCVendorContact = "&nbsp;"
                QCVendorEmail = "&nbsp;"
            End If
        End If

        If drQualityCredit("POType") = POTypes.Flowers Then
            QCProductCode = ""
        ElseIf drQualityCredit("POType") = POTypes.Products Then

            ' For example, ProductId 1 and RecipeId 42 give "BR-00042", because the "00000" format
            ' pads the recipe to five digits.
            QCProductCode = aProductCodes(drProductOrderLine("ProductId")) + "-" + Format(CInt(drProductOrderLine("RecipeId")), "00000")

            If Not drProductOrderLine("ProductCode") Is DBNull.Value Then
                ' The vendor's own product code is appended as gray HTML markup. This is why
                ' QCProductCode is later inserted without encoding.
                QCProductCode = QCProductCode + "&nbsp;&nbsp;<font style='color:gray;font-weight:normal;'>(" + CStr(drProductOrderLine("ProductCode")).Trim + ")</font>"
            End If

        End If

        QCProductName = CStr(drProductOrderLine("Name")).Trim
        QCRecipeName = CStr(drProductOrderLine("BoxCode")).Trim + "x" + CStr(drProductOrderLine("Pack")).Trim
        QCBoxName = CStr(drProductOrderLine("BoxCode")).Trim
        QCBoxesReceived = drProductOrderLine("BoxesReceived")

        ' Informacion del cliente:
        If Not drProductOrderLine("OrderId") Is DBNull.Value Then
            ' For a line tied to a customer order, the order id is kept both as a number and as a
            ' six-digit string, for example 1234 becomes "001234".
            QCOrderId = drProductOrderLine("OrderId")
            QCOrderNew = Format(CInt(drProductOrderLine("OrderId")), "#000000")
            If Not drProductOrderLine("OrderPONumber") Is DBNull.Value Then
                QCOrderPO = CStr(drProductOrderLine("OrderPONumber")).Trim
            Else
                QCOrderPO = ""
            End If
            If Not drProductOrderLine("OrderDueDatetime") Is DBNull.Value Then
                QCOrderDueDatetime = drProductOrderLine("OrderDueDatetime")
                QCCustomer = CStr(drProductOrderLine("Customer")).Trim
            Else
                QCOrderDueDatetime = ""
                QCCustomer = ""
            End If
        Else
            QCOrderId = -1
            QCOrderNew = ""
            QCOrderPO = ""
            QCOrderDueDatetime = ""
            If Not drProductOrderLine("Customer") Is DBNull.Value Then
                QCCustomer = CStr(drProductOrderLine("Customer")).Trim
            Else
                ' A line without an order and without a customer is shown as open inventory, in
                ' gray.
                QCCustomer = "<font color='gray'>(Open Inventory)</font>"
            End If
        End If

        'Creando la informacion del Quality Credit:
        QCCreditType = CStr(drQualityCredit("QualityCreditType")).Trim
        QCQualityCreditTypeId = drQualityCredit("QualityCreditTypeId")
        QCCreditDateCreated = drQualityCredit("DateCreated")
        QCInspectedBy = CStr(drQualityCredit("CreatedBy")).Trim
        QCFarmSource = CStr(drQualityCredit("Source")).Trim
        If Not drQualityCredit("AWB") Is DBNull.Value Then
            QCAWB = CStr(drQualityCredit("AWB")).Trim
        Else
            QCAWB = ""
        End If
        ' Bunches is the unit count multiplied by the per-unit costs below. It is read through
        ' CStr and then CInt.
        QCBunchesAffected = CInt(CStr(drQualityCredit("Bunches")))
        QCBoxes = drQualityCredit("Bunches") / drQualityCredit("Pack")
        QCRejected = drQualityCredit("Rejected")  ' true or false
        If Not drQualityCredit("ControlNumber") Is DBNull.Value Then
            QCControlNumber = CStr(drQualityCredit("ControlNumber")).Trim
        Else
            ' A missing control number shows a visible placeholder rather than a blank cell.
            QCControlNumber = "[Not Defined]"
        End If
        If Not drQualityCredit("QualityIssueComments") Is DBNull.Value Then
            QCQualityIssueComments = CStr(drQualityCredit("QualityIssueComments")).Trim
        Else
            QCQualityIssueComments = ""
        End If
        If Not drQualityCredit("ReprocessComments") Is DBNull.Value Then
            QCReprocessComments = CStr(drQualityCredit("ReprocessComments")).Trim
        Else
            QCReprocessComments = ""
        End If

        ' AllCostsDefined becomes False as soon as any of the three costs is NULL. The totals are
        ' then shown as "(Not Defined)" instead of a partial sum.
        AllCostsDefined = True
        QCTotalByUnitFormat = 0
        If Not drQualityCredit("FlowerCost") Is DBNull.Value Then
            ' For example, a FlowerCost of 0.5 is shown as "$0.500/Unit".
            QCFlowerUnitFormat = "$" + Format(CSng(drQualityCredit("FlowerCost")), "#0.000") + "/Unit"
            QCFlowersCost = drQualityCredit("FlowerCost")
        Else
            QCFlowerUnitFormat = "(Not Defined)"
            QCFlowersCost = 0
            AllCostsDefined = False
        End If

        If Not drQualityCredit("HardgoodCost") Is DBNull.Value Then
            QCHardgoodUnitFormat = "$" + Format(CSng(drQualityCredit("HardgoodCost")), "#0.000") + "/Unit"
            QCHardgoodsCost = drQualityCredit("HardgoodCost")
        Else
            QCHardgoodUnitFormat = "(Not Defined)"
            QCHardgoodsCost = 0
            AllCostsDefined = False
        End If

        If Not drQualityCredit("LaborCost") Is DBNull.Value Then
            QCLaborUnitFormat = "$" + Format(CSng(drQualityCredit("LaborCost")), "#0.000") + "/Unit"
            QCLaborCost = drQualityCredit("LaborCost")
        Else
            QCLaborUnitFormat = "(Not Defined)"
            QCLaborCost = 0
            AllCostsDefined = False
        End If

        ' For example, costs of 0.5, 0.25 and 0.1 with 20 bunches give 0.85 × 20 = 17.
        QCTotalByUnitFormat = (QCFlowersCost + QCHardgoodsCost + QCLaborCost) * QCBunchesAffected

        ' The sort string goes through QuoteSortColumns and becomes "[IssueType], [Issue] ASC".
        dtQualityCreditsAndQualityIssues = dmPurchaseOrders.GetFlowerQualityCreditsAndQualityIssues(QualityCreditId, "IssueType, Issue", "ASC")

        ' Armando cadena con la descripción de los issues del Quality Credit: 
        QCIssueDetailDesc = ""
        ' Each issue name is trimmed and followed by ", ". The tail is cleaned up below.
        For Each drQualityCreditIssue In dtQualityCreditsAndQualityIssues.Rows
            QCIssueDetailDesc = QCIssueDetailDesc + CStr(drQualityCreditIssue("Issue")).Trim + ", "
        Next
        If QCIssueDetailDesc.Trim <> "" Then
            ' For example, "Bent, Wilted, " trims to "Bent, Wilted,". Substring then uses the
            ' untrimmed length minus 2, which drops the trailing comma, and the period is added,
            ' giving "Bent, Wilted.".
            QCIssueDetailDesc = QCIssueDetailDesc.Trim.Substring(0, QCIssueDetailDesc.Length - 2) + "."
        End If

        ' The tables can be released here because every needed value has already been copied into
        ' a local variable.
        dtCompany.Dispose()
        dtProductOrderLine.Dispose()
        dtQualityCredit.Dispose()
        dtVendor.Dispose()
        dtQualityCreditsAndQualityIssues.Dispose()

        '
        ' Generando código HTML que será retornado:
        '
        Disclaimer = "Adjustements will be made based on the findings of this report.<br>"
        Disclaimer += "Please sign off on the bottom of this form and the deduction will be taken from you invoice.<br>"
        Disclaimer += "If product is returned, please indicate below and fax to " + CompanyName + " within 24 hours.<br>"
        ' Rejected credits add a bold pick-up notice to the disclaimer.
        If QCRejected Then
            Disclaimer += vbCrLf + "<b>Please pick your product up. We will hold it for a maximun of 2 days, after this period we are not responsible of what happened to it.</b>"
        End If

        Code = ""
        ' Absolute positioning with a letter-sized box, 8 by 10.5 inches, places the report at the
        ' top of one printed page, since Top is 0.
        Code = Code + "<div style='border:gray 0px solid;position:absolute;width:8in;height:10.5in;top:" + Top.ToString + "in'>"
        Code = Code + "<br>"
        Code = Code + "<br>"
        Code = Code + "<table border='0' cellspacing='0' width='100%'>"

        Code = Code + "<tr align='center' style='font-size:11pt;'><td colspan='6'><b>CREDIT REPORT</b></td></tr>"
        Code = Code + "<tr><td colspan='6'>&nbsp;</td></tr>"
        Code = Code + "<tr><td colspan='6'>&nbsp;</td></tr>"
        Code = Code + "<tr>"
        Code = Code + "<td rowspan='6' width='30'>&nbsp;</td>"
        ' The logo path is relative to the page that shows this HTML, which must sit one folder
        ' below Images.
        Code = Code + "<td rowspan='6' width='110'><img src='../Images/Logos/" + CompanyLogo + "' style='width:88px;height:110px;'></td>"
        Code = Code + "<td align='center'>" + CompanyAddress + "</td>"
        Code = Code + "<td rowspan='6' width='100'>&nbsp;</td>"
        ' The credit number is padded to six digits, so 57 shows as "000057".
        Code = Code + "<td width='100' style='font-weight:bold;'>CREDIT No.</td><td width='200' style='font-weight:bold;'>" + Format(QualityCreditId, "#000000") + "</td>"
        Code = Code + "</tr>"
        Code = Code + "<tr>"
        Code = Code + "<td align='center'>" + CompanyCity + ", " + CompanyState + " " + CompanyZipCode + "</td>"
        ' The PO number is padded to five digits, so 123 shows as "00123".
        Code = Code + "<td><b>P.O #:</b></td><td>" + Format(QCPOId, "#00000") + "</td>"
        Code = Code + "</tr>"
        Code = Code + "<tr>"
        Code = Code + "<td>&nbsp;</td>"
        Code = Code + "<td><b>Invoice #:</b></td><td>" + QCInvoiceNumber + "</td>"
        Code = Code + "</tr>"
        Code = Code + "<tr>"
        Code = Code + "<td align='center'>Phone " + CompanyPhone + "</td>"
        Code = Code + "<td><b>P.O Date:</b></td><td>" + Format(QCPODueDate, "MM/dd/yyyy") + "</td>"
        Code = Code + "</tr>"
        Code = Code + "<tr>"
        Code = Code + "<td align='center'>Fax " + CompanyFax + "</td>"
        Code = Code + "<td><b>P.O Received:</b></td><td>" + QCPOReceived + "</td>"
        Code = Code + "</tr>"
        Code = Code + "<tr>"
        ' An empty toll-free cell still keeps the row's column count.
        If CompanyTollFree <> "" Then
            Code = Code + "<td align='center'>Toll Free " + CompanyTollFree + "</td>"
        Else
            Code = Code + "<td></td>"
        End If
        ' A control number of "" leaves both cells blank. A NULL control number was already turned
        ' into "[Not Defined]".
        If QCControlNumber = "" Then
            Code = Code + "<td><b>&nbsp;</b></td><td>&nbsp;</td>"
        Else
            Code = Code + "<td><b>Control No.</b></td><td>" + QCControlNumber + "</td>"
        End If

        Code = Code + "</tr>"
        Code = Code + "</table>"

        Code = Code + "<br>"
        Code = Code + "<br>"
        Code = Code + "<br>"
        ' A two-column layout: "Applied To" shows the vendor's address, and "Report To" shows its
        ' contact.
        Code = Code + "<table border='0' cellspacing='0' width='100%' bordercolor='red'>"
        Code = Code + "<tr>"
        Code = Code + "<td width='50%' align='center'>"
        Code = Code + "<table border='0' cellspacing='1' width='300' height='90'>"
        Code = Code + "<tr>"
        Code = Code + "<td><b>Applied To:</b></td>"
        Code = Code + "</tr>"
        Code = Code + "<tr>"
        Code = Code + "<td>" + QCVendor + "</td>"
        Code = Code + "</tr>"
        Code = Code + "<tr>"
        Code = Code + "<td>" + QCVendorAddress + "</td>"
        Code = Code + "</tr>"
        Code = Code + "<tr>"
        Code = Code + "<td>" + QCVendorCity + ", " + QCVendorState + " " + QCVendorZipCode + "</td>"
        Code = Code + "</tr>"
        Code = Code + "</table>"
        Code = Code + "</td>"
        Code = Code + "<td width='50%' align='center'>"
        Code = Code + "<table border='0' cellspacing='1' width='300' height='90'>"
        Code = Code + "<tr>"
        Code = Code + "<td><b>Report To:</b></td>"
        Code = Code + "</tr>"
        Code = Code + "<tr>"
        Code = Code + "<td>" + QCVendorContact + "</td>"
        Code = Code + "</tr>"
        Code = Code + "<tr>"
        Code = Code + "<td>email: " + QCVendorEmail + "</td>"
        Code = Code + "</tr>"
        Code = Code + "<tr>"
        Code = Code + "<td>Phone: " + QCVendorPhone + ", " + "Fax: " + QCVendorFax + "</td>"
        Code = Code + "</tr>"
        Code = Code + "</table>"
        Code = Code + "</td>"
        Code = Code + "</tr>"
        Code = Code + "</table>"

        Code = Code + "<br>"
        Code = Code + "<br>"
        Code = Code + "<span style='position:relative;left:42px;font-size:10pt;font-weight:bold;font-family:verdana;'>Credit Details:</span>"
        Code = Code + "<table align='center' bgcolor='gray' cellspacing='1' width='690px' style='font-size:8pt;'>"
        Code = Code + "<tr align='left'>"
        Code = Code + "<td style='background-color:lightgrey;' width='100'>Customer:</td>"
        Code = Code + "<td width='150'>" + QCCustomer + "</td>"
        Code = Code + "<td style='background-color:lightgrey;' width='100'>Credit Type:</td>"
        Code = Code + "<td>" + QCCreditType + "</td>"
        Code = Code + "</tr>"
        Code = Code + "<tr align='left'>"
        Code = Code + "<td style='background-color:lightgrey;'>Product Code:</td>"
        ' QCProductCode and QCCustomer may carry markup built above, so they are inserted as they
        ' are.
        Code = Code + "<td>" + QCProductCode + "</td>"
        Code = Code + "<td style='background-color:lightgrey;'>Product Name:</td>"
        Code = Code + "<td>" + QCProductName + " [" + QCRecipeName + "]</td>"
        Code = Code + "</tr>"
        Code = Code + "<tr>"
        Code = Code + "<td style='background-color:lightgrey;'>Farm/Source:</td>"
        ' Free-text fields typed by users are HTML-encoded so that their characters display
        ' literally.
        Code = Code + "<td>" + System.Net.WebUtility.HtmlEncode(QCFarmSource) + "</td>"
        Code = Code + "<td style='background-color:lightgrey;'>AWB:</td>"
        Code = Code + "<td>" + System.Net.WebUtility.HtmlEncode(QCAWB) + "</td>"
        Code = Code + "</tr>"
        Code = Code + "<tr>"
        Code = Code + "<td style='background-color:lightgrey;'>Inspector:</td>"
        Code = Code + "<td>" + System.Net.WebUtility.HtmlEncode(QCInspectedBy) + "</td>"
        Code = Code + "<td style='background-color:lightgrey;'>Date Inspected:</td>"
        Code = Code + "<td>" + Format(QCCreditDateCreated, "MM/dd/yyyy HH:mm") + "</td>"
        Code = Code + "</tr>"
        Code = Code + "<tr>"
        Code = Code + "<td style='background-color:lightgrey;'>Issue Details:</td>"
        Code = Code + "<td colspan='3'>" + QCIssueDetailDesc.Trim + "</td>"
        Code = Code + "</tr>"
        Code = Code + "</table>"

        ' Comentarios sobre la credencial
        Code = Code + "<br>"
        Code = Code + "<table align='center' cellspacing='1' style='font-size:8pt;width:690px;'>"
        Code = Code + "<tr align='left'><td style='background-color:lightgrey;'>Quality Issue Comments:</td></tr>"
        Code = Code + "<tr valign='top'>"
        ' The Try falls back to an empty cell if building the comments cell throws.
        Try
            Code = Code + "<td style='height:1.2in;'>" + System.Net.WebUtility.HtmlEncode(QCQualityIssueComments.Trim) + "</td>"
        Catch
            Code = Code + "<td style='height:1.2in;'>&nbsp;</td>"
        End Try
        Code = Code + "</tr>"
        Code = Code + "</table>"

        ' Comentarios sobre reprocesamiento
        Code = Code + "<br>"
        Code = Code + "<table align='center' cellspacing='1' style='font-size:8pt;width:690px;'>"
        Code = Code + "<tr align='left'><td style='background-color:lightgrey;'>Reprocess Comments:</td></tr>"
        Code = Code + "<tr valign='top'>"
        Try
            Code = Code + "<td style='height:1.2in;'>" + System.Net.WebUtility.HtmlEncode(QCReprocessComments.Trim) + "</td>"
        Catch
            Code = Code + "<td style='height:1.2in;'>&nbsp;</td>"
        End Try
        Code = Code + "</tr>"
        Code = Code + "</table>"


        Code = Code + "<br>"
        Code = Code + "<span style='position:relative;left:42px;font-size:10pt;font-weight:bold;font-family:verdana;'>Credit Valuing:</span>"
        Code = Code + "<table align='center' bgcolor='gray' cellspacing='1' width='690px' style='font-size:8pt;'>"
        Code = Code + "<tr align='center'>"
        Code = Code + "<td style='background-color:lightgrey;' width='100'>Flowers Cost</td>"
        Code = Code + "<td style='background-color:lightgrey;' width='100'>Hardgoods Cost</td>"
        Code = Code + "<td style='background-color:lightgrey;' width='100'>Labor Cost</td>"
        Code = Code + "<td style='background-color:lightgrey;' width='100'>Total Cost</td>"
        Code = Code + "<td style='background-color:lightgrey;' width='70'><b>Units</b></td>"
        Code = Code + "<td style='background-color:lightgrey;'><b>Grand Total</b></td>"
        Code = Code + "</tr>"
        Code = Code + "<tr align='center'>"
        Code = Code + "<td>" + QCFlowerUnitFormat + "</td>"
        Code = Code + "<td>" + QCHardgoodUnitFormat + "</td>"
        Code = Code + "<td>" + QCLaborUnitFormat + "</td>"
        ' Totals are printed only when all three unit costs are present. The unit count is shown
        ' in both cases.
        If AllCostsDefined Then
            Code = Code + "<td>$" + Format(QCFlowersCost + QCHardgoodsCost + QCLaborCost, "#0.000") + "/Unit" + "</td>"
            Code = Code + "<td><b>" + CStr(QCBunchesAffected) + "</b></td>"
            ' The grand total uses the same sum times bunches as QCTotalByUnitFormat, formatted
            ' with thousands separators and two decimals, for example "17.00".
            Code = Code + "<td><b>$" + Format((QCFlowersCost + QCHardgoodsCost + QCLaborCost) * QCBunchesAffected, "#,###,##0.00") + "</b></td>"
        Else
            Code = Code + "<td>(Not Defined)</td>"
            Code = Code + "<td><b>" & CStr(QCBunchesAffected) & "</b></td>"
            Code = Code + "<td>(Not Defined)</td>"
        End If
        Code = Code + "</tr>"
        Code = Code + "</table>"

        Code = Code + "<br>"
        Code = Code + "<br>"


        ' Signature lines for approval and receipt, left blank for handwriting on the printout.
        Code = Code + "<span style='position:relative;left:42px;font-size:11px;font-family:verdana;'>Approved By:________________________&nbsp;&nbsp;&nbsp;&nbsp;Print Name:________________________&nbsp;&nbsp;&nbsp;&nbsp;Date:[____/____/_________]</span>"
        Code = Code + "<br>"
        Code = Code + "<br>"
        Code = Code + "<span style='position:relative;left:42px;font-size:11px;font-family:verdana;'>Received:___________________________&nbsp;&nbsp;&nbsp;&nbsp;Print Name:________________________&nbsp;&nbsp;&nbsp;&nbsp;Date:[____/____/_________]</span>"
        Code = Code + "<br>"
        Code = Code + "<br>"

        ' The disclaimer box is fixed at 0.7 inch high in small type.
        Code = Code + "<table align='center' cellspacing='1' style='width:690px;border:silver 1px solid;font-size:6pt;height:0.7in;'>"
        Code = Code + "<tr valign='top'>"
        Try
            Code = Code + "<td>" + Disclaimer.Trim + "</td>"
        Catch
            Code = Code + "<td></td>"
        End Try
        Code = Code + "</tr>"
        Code = Code + "</table>"

        Code = Code + "</div>"

        ' The caller receives markup only, and decides where it is placed in a page.
        Return Code

    End Function

    ''' <summary>
    ''' Builds the same credit report as PrintQualityCreditDoc, but writes it as a letter-size PDF
    ''' into OutputStream with iTextSharp. It returns the Document, which is already closed by then.
    ''' Missing values become "" here, because the PDF shows plain text and no HTML entities.
    ''' </summary>
    Function PrintQualityCreditPDF(ByVal QualityCreditId As Integer, ByRef OutputStream As IO.Stream) As Document


        Dim dmCompanies As New DataManagerCompanies(ConnectionString)
        Dim dmPurchaseOrders As New DataManagerQuality(ConnectionString)
        Dim dmVendors As New DataManagerVendors(ConnectionString, "")
        Dim dtCompany, dtProductOrderLine, dtVendor, dtQualityCredit, dtQualityCreditsAndQualityIssues As DataTable
        Dim drCompany, drProductOrderLine, drVendor, drQualityCredit, drQualityCreditIssue As DataRow
        Dim aProductCodes() As String = {"BQ", "BR", "AR", "CB", "BK"}
        Dim aProductNames() As String = {"Mixed Bouquet", "Rose Bouquet", "Arrangement", " Consumer Bunch", "Bulk"}


        'Datos Compañia:
        Dim CompanyName, CompanyAddress, CompanyCity, CompanyState, CompanyTollFree, CompanyPhone, CompanyFax, CompanyZipCode, CompanyLogo As String
        'Datos Quality Credit:
        Dim QCVendor, QCFarmSource, QCInspectedBy As String
        Dim QCCustomer, QCProductCode, QCProductName, QCRecipeName, QCAWB, QCQualityIssueComments, QCReprocessComments As String
        Dim QCOrderNew, QCOrderPO, QCOrderDueDatetime As String
        Dim QCPOId, QCOrderId, QCQualityCreditTypeId As Integer
        Dim QCControlNumber, QCIssueDetailDesc As String
        Dim QCInvoiceNumber, QCPOReference, QCBoxName, QCPOReceived As String
        Dim QCPODueDate, QCCreditDateCreated As Date
        Dim QCBoxesReceived As Integer
        Dim QCCreditType As String
        Dim QCBunchesAffected As Integer
        Dim QCBoxes As Single
        Dim QCRejected As Boolean
        Dim QCFlowersCost, QCHardgoodsCost, QCLaborCost As Single
        Dim QCFlowerUnitFormat, QCHardgoodUnitFormat, QCLaborUnitFormat As String
        Dim QCTotalByUnitFormat As Single
        Dim Disclaimer As String = ""
        Dim AllCostsDefined As Boolean
        Dim Top As Integer = 0
        Dim QCVendorAddress, QCVendorCity, QCVendorState, QCVendorZipCode, QCVendorPhone, QCVendorFax As String
        Dim QCVendorContact, QCVendorEmail As String

        ' Obteniendo informacion de la Compañia:
        dtCompany = dmCompanies.GetCompanyInfo(0)
        drCompany = dtCompany.Rows(0)
        CompanyName = CStr(drCompany("Name")).Trim
        CompanyAddress = CStr(drCompany("Address")).Trim
        CompanyCity = CStr(drCompany("City")).Trim
        CompanyState = CStr(drCompany("State")).Trim
        If Not drCompany("TollFreeNumber") Is DBNull.Value Then
            CompanyTollFree = CStr(drCompany("TollFreeNumber")).Trim
        Else
            ' An empty toll-free number is later printed as an empty cell through the IIf in the
            ' header table.
            CompanyTollFree = ""
        End If
        CompanyPhone = CStr(drCompany("PhoneNumber")).Trim
        CompanyFax = CStr(drCompany("Fax")).Trim
        CompanyZipCode = CStr(drCompany("ZipCode")).Trim
        ' Unlike the HTML version, a NULL Logo throws here, because CStr of DBNull fails.
        CompanyLogo = CStr(drCompany("Logo")).Trim

        ' Obteniendo informacion del Quality Credit:
        dtQualityCredit = dmPurchaseOrders.GetFlowerQualityCredit(QualityCreditId)
        drQualityCredit = dtQualityCredit.Rows(0)

        If drQualityCredit("POType") = 0 Then
            dtProductOrderLine = dmPurchaseOrders.GetFlowerOrderLine(drQualityCredit("POLineId"))
        Else
            dtProductOrderLine = dmPurchaseOrders.GetProductOrderLine(drQualityCredit("POLineId"))
        End If

        drProductOrderLine = dtProductOrderLine.Rows(0)

        QCVendor = CStr(drProductOrderLine("Vendor")).Trim
        QCPOId = CStr(drProductOrderLine("POId")).Trim
        If Not drProductOrderLine("InvoiceNumber") Is DBNull.Value Then
            QCInvoiceNumber = CStr(drProductOrderLine("InvoiceNumber")).Trim
        Else
            QCInvoiceNumber = ""
        End If
        If Not drProductOrderLine("Reference") Is DBNull.Value Then
            QCPOReference = CStr(drProductOrderLine("Reference")).Trim
        Else
            QCPOReference = ""
        End If
        Try
            QCPOReceived = CDate(drProductOrderLine("DateReceived"))
        Catch ex As Exception
            QCPOReceived = ""
        End Try
        QCPODueDate = CDate(drProductOrderLine("DueDate"))

        dtVendor = dmVendors.GetVendor(drProductOrderLine("VendorId"))
        drVendor = dtVendor.Rows(0)


        If Not drVendor("Address") Is DBNull.Value Then
            QCVendorAddress = CStr(drVendor("Address")).Trim
        Else
            QCVendorAddress = ""
        End If

        If Not drVendor("City") Is DBNull.Value Then
            QCVendorCity = CStr(drVendor("City")).Trim
        Else
            QCVendorCity = ""
        End If

        If Not drVendor("State") Is DBNull.Value Then
            QCVendorState = CStr(drVendor("State")).Trim
        Else
            QCVendorState = ""
        End If

        If Not drVendor("ZipCode") Is DBNull.Value Then
            QCVendorZipCode = CStr(drVendor("ZipCode")).Trim
        Else
            QCVendorZipCode = ""
        End If

        If Not drVendor("Phone") Is DBNull.Value Then
            QCVendorPhone = CStr(drVendor("Phone")).Trim
        Else
            QCVendorPhone = ""
        End If

        If Not drVendor("Fax") Is DBNull.Value Then
            QCVendorFax = CStr(drVendor("Fax")).Trim
        Else
            QCVendorFax = ""
        End If

        If Not drVendor("ContactName1") Is DBNull.Value Then
            QCVendorContact = CStr(drVendor("ContactName1")).Trim
            If Not drVendor("ContactEmail1") Is DBNull.Value Then
                QCVendorEmail = CStr(drVendor("ContactEmail1")).Trim
            Else
                QCVendorEmail = ""
            End If
        Else
            If Not drVendor("ContactName2") Is DBNull.Value Then
                QCVendorContact = CStr(drVendor("ContactName2")).Trim
                If Not drVendor("ContactEmail2") Is DBNull.Value Then
                    QCVendorEmail = CStr(drVendor("ContactEmail2")).Trim
                Else
                    QCVendorEmail = ""
                End If
            Else
                QCVendorContact = ""
                QCVendorEmail = ""
            End If
        End If

        If drQualityCredit("POType") = POTypes.Flowers Then
            QCProductCode = ""
        ElseIf drQualityCredit("POType") = POTypes.Products Then
            ' The vendor's own ProductCode is not appended here. It is added in gray when the
            ' Product Code cell is built.
            QCProductCode = aProductCodes(drProductOrderLine("ProductId")) + "-" + Format(CInt(drProductOrderLine("RecipeId")), "00000")
        End If

        QCProductName = CStr(drProductOrderLine("Name")).Trim
        QCRecipeName = CStr(drProductOrderLine("BoxCode")).Trim + "x" + CStr(drProductOrderLine("Pack")).Trim
        QCBoxName = CStr(drProductOrderLine("BoxCode")).Trim
        QCBoxesReceived = drProductOrderLine("BoxesReceived")

        ' Informacion del cliente:
        If Not drProductOrderLine("OrderId") Is DBNull.Value Then
            QCOrderId = drProductOrderLine("OrderId")
            QCOrderNew = Format(CInt(drProductOrderLine("OrderId")), "#000000")
            If Not drProductOrderLine("OrderPONumber") Is DBNull.Value Then
                QCOrderPO = CStr(drProductOrderLine("OrderPONumber")).Trim
            Else
                QCOrderPO = ""
            End If
            If Not drProductOrderLine("OrderDueDatetime") Is DBNull.Value Then
                QCOrderDueDatetime = drProductOrderLine("OrderDueDatetime")
                QCCustomer = CStr(drProductOrderLine("Customer")).Trim
            Else
                QCOrderDueDatetime = ""
                QCCustomer = ""
            End If
        Else
            QCOrderId = -1
            QCOrderNew = ""
            QCOrderPO = ""
            QCOrderDueDatetime = ""
            If Not drProductOrderLine("Customer") Is DBNull.Value Then
                QCCustomer = CStr(drProductOrderLine("Customer")).Trim
            Else
                ' Plain text, because the PDF renders no HTML.
                QCCustomer = "(Open Inventory)"
            End If
        End If

        'Creando la informacion del Quality Credit:
        QCCreditType = CStr(drQualityCredit("QualityCreditType")).Trim
        QCQualityCreditTypeId = drQualityCredit("QualityCreditTypeId")
        QCCreditDateCreated = drQualityCredit("DateCreated")
        QCInspectedBy = CStr(drQualityCredit("CreatedBy")).Trim
        QCFarmSource = CStr(drQualityCredit("Source")).Trim
        If Not drQualityCredit("AWB") Is DBNull.Value Then
            QCAWB = CStr(drQualityCredit("AWB")).Trim
        Else
            QCAWB = ""
        End If
        QCBunchesAffected = CInt(CStr(drQualityCredit("Bunches")))
        QCBoxes = drQualityCredit("Bunches") / drQualityCredit("Pack")
        QCRejected = drQualityCredit("Rejected")  ' true or false
        If Not drQualityCredit("ControlNumber") Is DBNull.Value Then
            QCControlNumber = CStr(drQualityCredit("ControlNumber")).Trim
        Else
            QCControlNumber = "[Not Defined]"
        End If
        If Not drQualityCredit("QualityIssueComments") Is DBNull.Value Then
            QCQualityIssueComments = CStr(drQualityCredit("QualityIssueComments")).Trim
        Else
            QCQualityIssueComments = ""
        End If
        If Not drQualityCredit("ReprocessComments") Is DBNull.Value Then
            QCReprocessComments = CStr(drQualityCredit("ReprocessComments")).Trim
        Else
            QCReprocessComments = ""
        End If

        AllCostsDefined = True
        QCTotalByUnitFormat = 0
        If Not drQualityCredit("FlowerCost") Is DBNull.Value Then
            QCFlowerUnitFormat = "$" + Format(CSng(drQualityCredit("FlowerCost")), "#0.000") + "/Unit"
            QCFlowersCost = drQualityCredit("FlowerCost")
        Else
            QCFlowerUnitFormat = "(Not Defined)"
            QCFlowersCost = 0
            AllCostsDefined = False
        End If

        If Not drQualityCredit("HardgoodCost") Is DBNull.Value Then
            QCHardgoodUnitFormat = "$" + Format(CSng(drQualityCredit("HardgoodCost")), "#0.000") + "/Unit"
            QCHardgoodsCost = drQualityCredit("HardgoodCost")
        Else
            QCHardgoodUnitFormat = "(Not Defined)"
            QCHardgoodsCost = 0
            AllCostsDefined = False
        End If

        If Not drQualityCredit("LaborCost") Is DBNull.Value Then
            QCLaborUnitFormat = "$" + Format(CSng(drQualityCredit("LaborCost")), "#0.000") + "/Unit"
            QCLaborCost = drQualityCredit("LaborCost")
        Else
            QCLaborUnitFormat = "(Not Defined)"
            QCLaborCost = 0
            AllCostsDefined = False
        End If


        QCTotalByUnitFormat = (QCFlowersCost + QCHardgoodsCost + QCLaborCost) * QCBunchesAffected

        dtQualityCreditsAndQualityIssues = dmPurchaseOrders.GetFlowerQualityCreditsAndQualityIssues(QualityCreditId, "IssueType, Issue", "ASC")

        ' Armando cadena con la descripción de los issues del Quality Credit: 
        QCIssueDetailDesc = ""
        For Each drQualityCreditIssue In dtQualityCreditsAndQualityIssues.Rows
            QCIssueDetailDesc = QCIssueDetailDesc + CStr(drQualityCreditIssue("Issue")).Trim + ", "
        Next
        If QCIssueDetailDesc.Trim <> "" Then
            QCIssueDetailDesc = QCIssueDetailDesc.Trim.Substring(0, QCIssueDetailDesc.Length - 2) + "."
        End If

        dtCompany.Dispose()
        dtProductOrderLine.Dispose()
        dtQualityCredit.Dispose()
        dtVendor.Dispose()
        dtQualityCreditsAndQualityIssues.Dispose()

        '
        ' Generando el documento PDF:
        '
        Dim objDocument As New Document(PageSize.LETTER)
        Dim objWriter As PdfWriter
        Dim objParragraph As Paragraph
        Dim objCell As PdfPCell
        Dim objImage As Image
        Dim objTable As PdfPTable

        ' Margins of 10 points on every side leave almost the whole letter page for content.
        objDocument.SetMargins(10, 10, 10, 10)
        ' The writer must be bound to the document before Open. From then on every Add is written
        ' to OutputStream.
        objWriter = PdfWriter.GetInstance(objDocument, OutputStream)
        objDocument.Open()

        ' The Tahoma file is loaded from the application's Fonts folder with the Cp1257 code page
        ' and embedded in the PDF. A missing file throws here.
        Dim basefontTahoma As BaseFont = BaseFont.CreateFont(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Fonts\tahoma.ttf"), "Cp1257", BaseFont.EMBEDDED)
        ' A style value of 1 is iTextSharp's bold flag, so this font and the next three are bold.
        Dim fntTitle As Font = New Font(basefontTahoma, 11, 1)
        Dim fntData As Font = New Font(basefontTahoma, 8, 1)
        Dim fntFooter As Font = New Font(basefontTahoma, 8, 1)
        Dim fntMiniFooter As Font = New Font(basefontTahoma, 7, 1)
        Dim fntSubTitle As Font = New Font(basefontTahoma, 11)
        Dim fntNoSource As Font = New Font(basefontTahoma, 8)
        Dim fntValueSmall As Font = New Font(basefontTahoma, 8)
        Dim fntNumber As Font = New Font(basefontTahoma, 8)
        ' Gray is used for the vendor product code shown next to the product code.
        fntNumber.SetColor(128, 128, 128)
        Dim fntGrayLabelSmall As Font = New Font(basefontTahoma, 7)

        Dim basefontTahoma9 As BaseFont = BaseFont.CreateFont(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Fonts\tahoma.ttf"), "Cp1257", BaseFont.EMBEDDED)
        Dim fntValue As Font = New Font(basefontTahoma9, 8)

        ' Titulo del documento:
        objParragraph = New Paragraph("CREDIT REPORT", fntTitle)
        ' An Alignment of 1 is iTextSharp's centered alignment.
        objParragraph.Alignment = 1
        objDocument.Add(objParragraph)


        'Informacion de la Compañia y Quality Credit:
        objTable = New PdfPTable(5)
        ' Widths are relative. The table divides its width in the proportions 110 : 179 : 110 :
        ' 110 : 210.
        objTable.SetWidths({110, 179, 110, 110, 210})
        objTable.SpacingBefore = 36
        objTable.HorizontalAlignment = Element.ALIGN_CENTER
        objTable.DefaultCell.Border = iTextSharp.text.Rectangle.NO_BORDER
        objTable.DefaultCell.Padding = 1
        objTable.DefaultCell.HorizontalAlignment = Element.ALIGN_LEFT

        ' The logo is loaded from Images\Logos under the application folder. A missing file makes
        ' Image.GetInstance throw.
        objImage = Image.GetInstance(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Images\Logos\" + CompanyLogo))
        objCell = New PdfPCell(objImage)
        ' The logo fills the first column of all six header rows. Each AddCell group below
        ' therefore supplies the remaining four cells: the address line, a spacer, a label and a
        ' value.
        objCell.Rowspan = 6
        objCell.Padding = 10
        objCell.PaddingTop = 2
        objCell.HorizontalAlignment = Element.ALIGN_CENTER
        objCell.Border = iTextSharp.text.Rectangle.NO_BORDER
        objTable.AddCell(objCell)
        objCell = New PdfPCell(New Paragraph(CompanyAddress, fntNoSource))
        objCell.HorizontalAlignment = Element.ALIGN_CENTER
        objCell.Border = iTextSharp.text.Rectangle.NO_BORDER
        objTable.AddCell(objCell)
        ' This empty cell is the spacer column between the company lines and the credit fields.
        objTable.AddCell("")
        objTable.AddCell(New Paragraph("CREDIT No.", fntData))
        objTable.AddCell(New Paragraph(Format(QualityCreditId, "#000000"), fntNoSource))

        objCell = New PdfPCell(New Paragraph(CompanyCity + ", " + CompanyState + " " + CompanyZipCode, fntNoSource))
        objCell.HorizontalAlignment = Element.ALIGN_CENTER
        objCell.Border = iTextSharp.text.Rectangle.NO_BORDER
        objTable.AddCell(objCell)
        objTable.AddCell("")
        objTable.AddCell(New Paragraph("P.O #:", fntData))
        objTable.AddCell(New Paragraph(Format(QCPOId, "#00000"), fntNoSource))

        objCell = New PdfPCell(New Paragraph("  ", fntNoSource))
        objCell.HorizontalAlignment = Element.ALIGN_CENTER
        objCell.Border = iTextSharp.text.Rectangle.NO_BORDER
        objTable.AddCell(objCell)
        objTable.AddCell("")
        objTable.AddCell(New Paragraph("Invoice #:", fntData))
        objTable.AddCell(New Paragraph(QCInvoiceNumber, fntNoSource))

        objCell = New PdfPCell(New Paragraph("Phone " + CompanyPhone, fntNoSource))
        objCell.HorizontalAlignment = Element.ALIGN_CENTER
        objCell.Border = iTextSharp.text.Rectangle.NO_BORDER
        objTable.AddCell(objCell)
        objTable.AddCell("")
        objTable.AddCell(New Paragraph("P.O Date:", fntData))
        objTable.AddCell(New Paragraph(Format(QCPODueDate, "MM/dd/yyyy"), fntNoSource))


        objCell = New PdfPCell(New Paragraph("Fax " + CompanyFax, fntNoSource))
        objCell.HorizontalAlignment = Element.ALIGN_CENTER
        objCell.Border = iTextSharp.text.Rectangle.NO_BORDER
        objTable.AddCell(objCell)
        objTable.AddCell("")
        objTable.AddCell(New Paragraph("P.O Received:", fntData))
        objTable.AddCell(New Paragraph(QCPOReceived, fntNoSource))

        ' The IIf calls produce blank cells when the value is empty, so the row still has its four
        ' cells.
        objCell = New PdfPCell(New Paragraph(IIf(CompanyTollFree <> "", "Toll Free " + CompanyTollFree, ""), fntNoSource))
        objCell.HorizontalAlignment = Element.ALIGN_CENTER
        objCell.Border = iTextSharp.text.Rectangle.NO_BORDER
        objTable.AddCell(objCell)
        objTable.AddCell("")
        objTable.AddCell(New Paragraph(IIf(QCControlNumber <> "", "Control No.", ""), fntData))
        objTable.AddCell(New Paragraph(IIf(QCControlNumber <> "", QCControlNumber, ""), fntNoSource))
        objDocument.Add(objTable)

        objTable = New PdfPTable(3)
        ' Vendor block: the left and right columns match, and the borderless middle column
        ' separates them.
        objTable.SetWidths({298, 92, 298})
        objTable.SpacingBefore = 20
        objTable.HorizontalAlignment = Element.ALIGN_CENTER
        objTable.DefaultCell.Padding = 1
        objTable.DefaultCell.HorizontalAlignment = Element.ALIGN_LEFT
        objTable.DefaultCell.PaddingTop = 1
        objTable.DefaultCell.PaddingBottom = 3
        objTable.DefaultCell.PaddingLeft = 3
        objTable.AddCell(New Paragraph("Applied To:", fntMiniFooter))
        ' A borderless empty cell keeps the gap between "Applied To" and "Report To" on each row.
        objTable.AddCell(New PdfPCell() With {.Border = iTextSharp.text.Rectangle.NO_BORDER})
        objTable.AddCell(New Paragraph("Report To:", fntMiniFooter))
        objTable.AddCell(New Paragraph(QCVendor, fntGrayLabelSmall))
        objTable.AddCell(New PdfPCell() With {.Border = iTextSharp.text.Rectangle.NO_BORDER})
        objTable.AddCell(New Paragraph(QCVendorContact, fntGrayLabelSmall))
        objTable.AddCell(New Paragraph(QCVendorAddress, fntGrayLabelSmall))
        objTable.AddCell(New PdfPCell() With {.Border = iTextSharp.text.Rectangle.NO_BORDER})
        objTable.AddCell(New Paragraph(QCVendorEmail, fntGrayLabelSmall))
        objTable.AddCell(New Paragraph(QCVendorCity + ", " + QCVendorState + " " + QCVendorZipCode, fntGrayLabelSmall))
        objTable.AddCell(New PdfPCell() With {.Border = iTextSharp.text.Rectangle.NO_BORDER})
        objTable.AddCell(New Paragraph("Phone: " + QCVendorPhone + ", " + "Fax: " + QCVendorFax, fntGrayLabelSmall))
        objDocument.Add(objTable)



        ' A four-column grid of alternating label and value cells. Rows fill left to right, two
        ' pairs per row.
        objTable = New PdfPTable(4)
        objTable.SetWidths({110, 160, 110, 308})
        objTable.SpacingBefore = 25
        objTable.HorizontalAlignment = Element.ALIGN_CENTER
        objTable.DefaultCell.Padding = 1
        objTable.DefaultCell.HorizontalAlignment = Element.ALIGN_LEFT
        objTable.DefaultCell.PaddingTop = 1
        objTable.DefaultCell.PaddingBottom = 3
        objTable.DefaultCell.PaddingLeft = 3

        ' The title spans all four columns, so the label and value pairs start on the next row.
        objCell = New PdfPCell(New Paragraph("Credit Details:", fntData))
        objCell.Border = iTextSharp.text.Rectangle.NO_BORDER
        objCell.Colspan = 4
        objCell.PaddingTop = 1
        objCell.PaddingBottom = 3
        objTable.AddCell(objCell)

        objCell = New PdfPCell(New Paragraph("Customer:", fntGrayLabelSmall))
        ' RGB 211, 211, 211 is the light gray used for every label cell, matching the HTML
        ' version.
        objCell.BackgroundColor = New BaseColor(211, 211, 211)
        objCell.HorizontalAlignment = Element.ALIGN_LEFT
        objCell.PaddingTop = 1
        objCell.PaddingBottom = 3
        objCell.PaddingLeft = 3
        objTable.AddCell(objCell)

        objTable.AddCell(New Paragraph(QCCustomer, fntGrayLabelSmall))

        objCell = New PdfPCell(New Paragraph("Credit Type:", fntGrayLabelSmall))
        objCell.BackgroundColor = New BaseColor(211, 211, 211)
        objCell.HorizontalAlignment = Element.ALIGN_LEFT
        objCell.PaddingTop = 1
        objCell.PaddingBottom = 3
        objCell.PaddingLeft = 3
        objTable.AddCell(objCell)
        objTable.AddCell(New Paragraph(QCCreditType, fntGrayLabelSmall))

        objCell = New PdfPCell(New Paragraph("Product Code:", fntGrayLabelSmall))
        objCell.BackgroundColor = New BaseColor(211, 211, 211)
        objCell.HorizontalAlignment = Element.ALIGN_LEFT
        objCell.PaddingTop = 1
        objCell.PaddingBottom = 3
        objCell.PaddingLeft = 3
        objTable.AddCell(objCell)

        ' The product code and the vendor's code are built as separate phrases so that they can
        ' use different fonts inside one cell.
        Dim P1 As New Paragraph()
        P1.Add(New Phrase(QCProductCode, fntGrayLabelSmall))
        If drQualityCredit("POType") = POTypes.Products Then
            ' The column check means that a line table without a ProductCode column simply shows
            ' no vendor code.
            If drProductOrderLine.Table.Columns.Contains("ProductCode") Then
                If Not drProductOrderLine("ProductCode") Is DBNull.Value Then
                    P1.Add(New Phrase("  (" + CStr(drProductOrderLine("ProductCode")).Trim + ")", fntNumber))
                End If
            End If
        End If

        objTable.AddCell(New PdfPCell(P1))

        objCell = New PdfPCell(New Paragraph("Product Name:", fntGrayLabelSmall))
        objCell.BackgroundColor = New BaseColor(211, 211, 211)
        objCell.HorizontalAlignment = Element.ALIGN_LEFT
        objCell.PaddingTop = 1
        objCell.PaddingBottom = 3
        objCell.PaddingLeft = 3
        objTable.AddCell(objCell)


        objTable.AddCell(New Paragraph(QCProductName + " [" + QCRecipeName + "]", fntGrayLabelSmall))

        objCell = New PdfPCell(New Paragraph("Farm/Source:", fntGrayLabelSmall))
        objCell.BackgroundColor = New BaseColor(211, 211, 211)
        objCell.HorizontalAlignment = Element.ALIGN_LEFT
        objCell.PaddingTop = 1
        objCell.PaddingBottom = 3
        objCell.PaddingLeft = 3
        objTable.AddCell(objCell)
        objTable.AddCell(New Paragraph(QCFarmSource, fntGrayLabelSmall))

        objCell = New PdfPCell(New Paragraph("AWB:", fntGrayLabelSmall))
        objCell.BackgroundColor = New BaseColor(211, 211, 211)
        objCell.HorizontalAlignment = Element.ALIGN_LEFT
        objCell.PaddingTop = 1
        objCell.PaddingBottom = 3
        objCell.PaddingLeft = 3
        objTable.AddCell(objCell)
        objTable.AddCell(New Paragraph(QCAWB, fntGrayLabelSmall))

        objCell = New PdfPCell(New Paragraph("Inspector:", fntGrayLabelSmall))
        objCell.BackgroundColor = New BaseColor(211, 211, 211)
        objCell.HorizontalAlignment = Element.ALIGN_LEFT
        objCell.PaddingTop = 1
        objCell.PaddingBottom = 3
        objCell.PaddingLeft = 3
        objTable.AddCell(objCell)
        objTable.AddCell(New Paragraph(QCInspectedBy, fntGrayLabelSmall))

        objCell = New PdfPCell(New Paragraph("Date Inspected:", fntGrayLabelSmall))
        objCell.BackgroundColor = New BaseColor(211, 211, 211)
        objCell.HorizontalAlignment = Element.ALIGN_LEFT
        objCell.PaddingTop = 1
        objCell.PaddingBottom = 3
        objCell.PaddingLeft = 3
        objTable.AddCell(objCell)
        objTable.AddCell(New Paragraph(Format(QCCreditDateCreated, "MM/dd/yyyy HH:mm"), fntGrayLabelSmall))

        objCell = New PdfPCell(New Paragraph("Issue Details:", fntGrayLabelSmall))
        objCell.BackgroundColor = New BaseColor(211, 211, 211)
        objCell.HorizontalAlignment = Element.ALIGN_LEFT
        objCell.PaddingTop = 1
        objCell.PaddingBottom = 3
        objCell.PaddingLeft = 3
        objTable.AddCell(objCell)
        ' The issue list spans the three remaining columns so that a long list can wrap across the
        ' row.
        objTable.AddCell(New PdfPCell(New Paragraph(QCIssueDetailDesc.Trim, fntGrayLabelSmall)) With {.HorizontalAlignment = Element.ALIGN_LEFT, .Colspan = 3, .PaddingTop = 1, .PaddingBottom = 3, .PaddingLeft = 3})

        objDocument.Add(objTable)


        ' Agrega los comentarios sobre el Quality Credit:
        objTable = New PdfPTable(1)
        ' Comment box: a label row, then a fixed-height value row.
        objTable.SpacingBefore = 15
        objTable.SetWidths({688})
        objTable.HorizontalAlignment = Element.ALIGN_CENTER
        objCell = New PdfPCell(New Paragraph("Quality Issue Comments:", fntGrayLabelSmall))
        objCell.BackgroundColor = New BaseColor(211, 211, 211)
        objCell.PaddingTop = 1
        objCell.PaddingBottom = 3
        objCell.PaddingLeft = 6
        objTable.AddCell(objCell)
        ' The Try leaves the cell empty if reading the comments throws.
        Dim QCQualityIssueCommentsHTML = ""
        Try
            QCQualityIssueCommentsHTML = QCQualityIssueComments.Trim
        Catch ex As Exception

        End Try

        objCell = New PdfPCell(New Paragraph(QCQualityIssueCommentsHTML, fntValueSmall))
        ' FixedHeight of 90 points keeps the box the same size whatever the length of the comment.
        objCell.FixedHeight = 90
        objTable.AddCell(objCell)
        objDocument.Add(objTable)

        ' Agrega los comentarios sobre el Re-Process:
        objTable = New PdfPTable(1)
        objTable.SpacingBefore = 15
        objTable.SetWidths({688})
        objTable.HorizontalAlignment = Element.ALIGN_CENTER
        objCell = New PdfPCell(New Paragraph("Reprocess Comments:", fntGrayLabelSmall))
        objCell.BackgroundColor = New BaseColor(211, 211, 211)
        objCell.PaddingTop = 1
        objCell.PaddingBottom = 3
        objCell.PaddingLeft = 6
        objTable.AddCell(objCell)
        Dim QCReprocessCommentsHTML = ""
        Try
            QCReprocessCommentsHTML = QCReprocessComments.Trim
        Catch ex As Exception

        End Try

        objCell = New PdfPCell(New Paragraph(QCReprocessCommentsHTML, fntValueSmall))
        objCell.FixedHeight = 90
        objTable.AddCell(objCell)
        objDocument.Add(objTable)

        ' Agrega la información de Valuación:

        objTable = New PdfPTable(6)
        ' Six valuation columns: the three unit costs, their sum, the units and the grand total.
        objTable.SetWidths({110, 110, 110, 110, 85, 163})
        objTable.SpacingBefore = 15
        objTable.HorizontalAlignment = Element.ALIGN_CENTER
        objTable.DefaultCell.Padding = 1
        objTable.DefaultCell.HorizontalAlignment = Element.ALIGN_CENTER
        objTable.DefaultCell.PaddingTop = 1
        objTable.DefaultCell.PaddingBottom = 3


        ' The title spans all six columns, so the header labels begin on the next row.
        objCell = New PdfPCell(New Paragraph("Credit Valuing:", fntData))
        objCell.Border = iTextSharp.text.Rectangle.NO_BORDER
        objCell.Colspan = 6
        objCell.PaddingTop = 1
        objCell.PaddingBottom = 3
        objTable.AddCell(objCell)

        objCell = New PdfPCell(New Paragraph("Flowers Cost", fntGrayLabelSmall))
        objCell.BackgroundColor = New BaseColor(211, 211, 211)
        objCell.HorizontalAlignment = Element.ALIGN_CENTER
        objCell.PaddingTop = 1
        objCell.PaddingBottom = 3
        objTable.AddCell(objCell)

        objCell = New PdfPCell(New Paragraph("Hardgoods Cost", fntGrayLabelSmall))
        objCell.BackgroundColor = New BaseColor(211, 211, 211)
        objCell.HorizontalAlignment = Element.ALIGN_CENTER
        objCell.PaddingTop = 1
        objCell.PaddingBottom = 3
        objTable.AddCell(objCell)

        objCell = New PdfPCell(New Paragraph("Labor Cost", fntGrayLabelSmall))
        objCell.BackgroundColor = New BaseColor(211, 211, 211)
        objCell.HorizontalAlignment = Element.ALIGN_CENTER
        objCell.PaddingTop = 1
        objCell.PaddingBottom = 3
        objTable.AddCell(objCell)

        objCell = New PdfPCell(New Paragraph("Total Cost", fntGrayLabelSmall))
        objCell.BackgroundColor = New BaseColor(211, 211, 211)
        objCell.HorizontalAlignment = Element.ALIGN_CENTER
        objCell.PaddingTop = 1
        objCell.PaddingBottom = 3
        objTable.AddCell(objCell)

        objCell = New PdfPCell(New Paragraph("Units", fntMiniFooter))
        objCell.BackgroundColor = New BaseColor(211, 211, 211)
        objCell.HorizontalAlignment = Element.ALIGN_CENTER
        objCell.PaddingTop = 1
        objCell.PaddingBottom = 3
        objTable.AddCell(objCell)

        objCell = New PdfPCell(New Paragraph("Grand Total", fntMiniFooter))
        objCell.BackgroundColor = New BaseColor(211, 211, 211)
        objCell.HorizontalAlignment = Element.ALIGN_CENTER
        objCell.PaddingTop = 1
        objCell.PaddingBottom = 3
        objTable.AddCell(objCell)

        objTable.AddCell(New Paragraph(QCFlowerUnitFormat, fntGrayLabelSmall))
        objTable.AddCell(New Paragraph(QCHardgoodUnitFormat, fntGrayLabelSmall))
        objTable.AddCell(New Paragraph(QCLaborUnitFormat, fntGrayLabelSmall))
        ' Shows the per-unit sum only when every cost is defined, matching the HTML version, but
        ' without the "$" and "/Unit" decoration.
        objTable.AddCell(New Paragraph(IIf(AllCostsDefined, Format(QCFlowersCost + QCHardgoodsCost + QCLaborCost, "#0.000"), "(Not Defined)"), fntGrayLabelSmall))
        objTable.AddCell(New Paragraph(CStr(QCBunchesAffected), fntMiniFooter))
        ' For example, 0.85 × 20 bunches is shown as "17.00". With a missing cost it shows "(Not
        ' Defined)".
        objTable.AddCell(New Paragraph(IIf(AllCostsDefined, Format((QCFlowersCost + QCHardgoodsCost + QCLaborCost) * QCBunchesAffected, "#,###,##0.00"), "(Not Defined)"), fntMiniFooter))
        objDocument.Add(objTable)

        ' Aprobacion:
        objParragraph = New Paragraph("Approved By:______________________________    Print Name:_____________________________    Date:[____/____/_________]", fntValue)
        ' Spacing before the paragraph separates the signature lines from the valuation table.
        ' Alignment 1 centers them.
        objParragraph.SpacingBefore = 20
        objParragraph.Alignment = 1
        objDocument.Add(objParragraph)

        ' Recibido:
        objParragraph = New Paragraph("Received:_________________________________    Print Name:_____________________________    Date:[____/____/_________]", fntValue)
        objParragraph.SpacingBefore = 10
        objParragraph.Alignment = 1
        objDocument.Add(objParragraph)

        ' Disclaimer:
        objTable = New PdfPTable(1)
        objTable.SpacingBefore = 15
        objTable.SetWidths({688})
        objTable.HorizontalAlignment = Element.ALIGN_CENTER

        Dim CreditDoc2 = ""
        ' Line breaks come from vbCrLf here, since <br> has no meaning in a PDF paragraph.
        Disclaimer = "Adjustements will be made based on the findings of this report." + vbCrLf + "Please sign off on the bottom of this form and the deduction will be taken from you invoice."
        Disclaimer += vbCrLf + "If product is returned, please indicate below and fax to " + CompanyName + " within 24 hours."

        Try
            CreditDoc2 = Disclaimer.Trim
        Catch ex As Exception
        End Try

        objCell = New PdfPCell
        objCell.AddElement(New Paragraph(CreditDoc2, fntValueSmall))
        ' For rejected credits, a second paragraph with the pick-up notice is added to the same
        ' disclaimer cell.
        If QCRejected Then
            objParragraph = New Paragraph("Please pick your product up. We will hold it for a maximun of 2 days, after this period we are not responsible of what happened to it.", fntFooter)
            objCell.AddElement(objParragraph)
        End If
        ' A fixed 70-point height keeps the disclaimer box at one size.
        objCell.FixedHeight = 70
        objTable.AddCell(objCell)
        objDocument.Add(objTable)

        ' Close finishes the PDF and writes its remaining content to OutputStream. The returned
        ' document cannot take further content.
        objDocument.Close()

        Return objDocument

    End Function

    ''' <summary>
    ''' Total bunches on rejected credits for one line. It is 0 when there are none, because SUM
    ''' over no rows returns NULL.
    ''' </summary>
    Public Function GetReturnedBunches(ByVal POType As POTypes, ByVal POLineId As Integer) As Integer
        Dim sql As String
        Dim result As Object
        sql = "  SELECT SUM(Bunches) FROM tblFlowerQualityCredits "
        sql = sql + " WHERE POType = " + FormatSQLString(POType)
        sql = sql + " AND POLineId = " + FormatSQLString(POLineId)
        sql = sql + " AND Rejected = 1 "
        result = GetScalar(sql)
        ' Nothing and DBNull both mean "no rejected credits" and therefore 0.
        If result Is Nothing Then
            Return 0
        ElseIf result Is DBNull.Value Then
            Return 0
        Else
            Return Integer.Parse(result)
        End If
    End Function

    ''' <summary>
    ''' Tells whether another issue already uses this code, ignoring the issue whose IssueId equals
    ''' id. Pass the issue being edited so that its own code does not count as a clash.
    ''' </summary>
    Public Function ExistsQualityIssuesCode(ByVal id As Integer, ByVal code As String) As Boolean

        Dim number As Object = Nothing
        Dim result As Boolean = False
        Dim cmd As New SqlCommand
        cmd.Connection = New SqlConnection(ConnectionString)
        cmd.Connection.Open()
        Try
            cmd.CommandText = "SELECT IssueId,Code FROM tblQualityIssues  WHERE Code ='" + Replace(code.Trim(), "'", "''") + "' "
            cmd.CommandText += " AND tblQualityIssues.IssueId <> " + id.ToString()
            ' ExecuteScalar returns the IssueId of the first matching row, or Nothing when no
            ' other issue has the code.
            number = cmd.ExecuteScalar()
            If number = Nothing OrElse number = 0 Then
                result = False
            Else
                result = True
            End If
        Catch ex As Exception
            Throw ex
        Finally
            cmd.Connection.Close()
            cmd.Connection.Dispose()
            cmd.Dispose()
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Every issue joined with its type, sorted by type name and then by issue name.
    ''' </summary>
    Public Function GetQualityTypesAndIssues() As DataTable
        Dim sql As String
        sql = "  SELECT *  FROM qryQualityIssues  ORDER BY IssueType,Name"
        Return GetDataTable(sql)
    End Function

    ''' <summary>
    ''' Delegates to GetPurchaseOrdersHeaderToInspect, which returns one header row per requested
    ''' POId.
    ''' </summary>
    Function GetPurchaseOrdersToInspect(ByVal POIds As List(Of Integer)) As DataTable
        Dim result As New StringBuilder("")
        Return GetPurchaseOrdersHeaderToInspect(POIds)
    End Function

    ''' <summary>
    ''' Returns the lines of one order that have boxes, for the inspection sheet. POTypeId 0 reads
    ''' flower lines, and any other value reads product lines.
    ''' </summary>
    Function GetPurchaseOrdersLinesToInspect(ByVal POId As Integer, ByVal POTypeId As Integer) As DataTable
        Dim SQL As String
        If POTypeId = POTypes.Flowers Then
            ' Flower lines have no retail price, pull date or combo flag. NULL and 0 constants
            ' fill those columns so that both shapes share column names. Only the product query
            ' adds recipeId.
            SQL = " SELECT OrderId, customer, Name,  BoxCode, Pack, boxes, Stems, OrderDueDatetime, NULL AS RetailPrice, null as PullDate, BoxesToInspect, 0 as IsCombo, 0  AS POTypeId, DateReceived, DATEDIFF(hour, DateReceived, GETDATE()) AS AgeReceived FROM qryFlowerOrderLines WHERE poid = " + FormatSQLString(POId) + " AND Boxes > 0"
        Else
            ' Product lines supply their own RetailPrice, PullDate and IsCombo, and are tagged
            ' POTypeId 1.
            SQL = " SELECT OrderId, Customer, Name, BoxCode, Pack, Boxes, stems , OrderDueDatetime, recipeId,"
            SQL = SQL + " RetailPrice, PullDate, BoxesToInspect, IsCombo, 1 AS POTypeId, DateReceived, DATEDIFF(hour, DateReceived, GETDATE()) AS AgeReceived FROM qryProductOrderLines WHERE POId = " + FormatSQLString(POId) + " AND Boxes > 0"
        End If
        Return GetDataTable(SQL)
    End Function

    ''' <summary>
    ''' One header row per requested order: POId, numeric and text order type, vendor, reference,
    ''' due date, time required and age in hours, sorted by POId.
    ''' </summary>
    Function GetPurchaseOrdersHeaderToInspect(ByVal POIds As List(Of Integer)) As DataTable

        Dim sqlHead, StrPOIds As String
        For Each POIdValue In POIds
            ' Builds a comma-terminated list and drops the final comma, so {5, 9} becomes "5,9".
            StrPOIds = StrPOIds + POIdValue.ToString + ","
        Next
        StrPOIds = StrPOIds.TrimEnd(New Char() {","c})
        ' POType 0 is labelled Flowers and every other value Products. The numeric value is
        ' returned as POTypeId.
        sqlHead = " SELECT POId, POType AS POTypeId , CASE WHEN PoType = 0 THEN 'Flowers' ELSE 'Products' END  AS POType,"
        sqlHead += " Vendor, Reference, DueDate, TimeRequired, AgeReceived = DateDiff(Hour, DateReceived, GETDATE()) "
        sqlHead += "  FROM qryFlowerOrders "
        sqlHead = sqlHead + " WHERE POId IN (" + StrPOIds + ")"
        sqlHead += " ORDER BY POID ASC "
        Return GetDataTable(sqlHead)
    End Function

    ''' <summary>
    ''' Appends a page-break div and then, for each row of the passed table, a header row of column
    ''' titles to a local StringBuilder. The parameter is untyped, so Rows is resolved late.
    ''' </summary>
    Function HeadInsertNewPage(ByVal dtPurchaseOrderInspectionLines) As DataTable

        Dim dtLines As DataTable
        Dim sqlLines As String
        Dim result As New StringBuilder("")

        ' Insertar nueva página para agregar la información del proveedor:
        result.Append("<div style='page-break-after:always'>&nbsp;</div>")
        ' One header row is written per input row, so each block of lines on the printed sheet
        ' starts under its own set of titles.
        For Each dtLines In dtPurchaseOrderInspectionLines.Rows
            result.Append("<tr align='left'>")
            result.Append("<td class='recipeHeader'>Order</td>")
            result.Append("<td class='recipeHeader'>Customer</td>")
            result.Append("<td class='recipeHeader'>Name (Bulk)</td>")
            result.Append("<td class='recipeHeader'>Box</td>")
            result.Append("<td class='recipeHeader'>Boxes Total</td>")
            result.Append("<td class='recipeHeader'>Stems/Unit</td>")
            result.Append("<td class='recipeHeader'>Stems/Box</td>")
            result.Append("<td class='recipeHeader'>Hours to Go</td>")
            result.Append("<td class='recipeHeader'>Retail Price</td>")
            result.Append("<td class='recipeHeader'>Pull Date</td>")
            result.Append("<td class='recipeHeader'>Boxes To Inspect</td>")
            result.Append("</tr>")
        Next

    End Function

    ''' <summary>
    ''' Runs the paged GetFlowerQualityInspections stored procedure and returns one page of
    ''' inspections. Errors are re-raised after the connection is closed.
    ''' </summary>
    Function GetFlowerQualityInspections(ByVal DateFrom As String, ByVal DateTo As String, ByVal ItemsPerPage As Integer, ByVal PageNumber As Integer) As DataTable
        Dim result As New DataTable
        Dim cmd As New SqlClient.SqlCommand
        cmd.Connection = New SqlClient.SqlConnection(ConnectionString)
        Try
            cmd.Connection.Open()
            cmd.CommandType = CommandType.StoredProcedure
            cmd.CommandText = "GetFlowerQualityInspections"
            ' The date parameters are typed as Date while the values arrive as strings. SqlClient
            ' converts them when the command runs, so the strings must be parseable dates.
            cmd.Parameters.Add("@DateFrom", SqlDbType.Date)
            cmd.Parameters("@DateFrom").Value = DateFrom
            cmd.Parameters.Add("@DateTo", SqlDbType.Date)
            cmd.Parameters("@DateTo").Value = DateTo
            cmd.Parameters.Add("@ItemsPerPage", SqlDbType.Int)
            cmd.Parameters("@ItemsPerPage").Value = ItemsPerPage
            cmd.Parameters.Add("@PageNumber", SqlDbType.Int)
            cmd.Parameters("@PageNumber").Value = PageNumber

            ' Fill runs on the already open connection and leaves it open, which is why Finally
            ' closes it.
            Dim SqlDataAdapter As New SqlClient.SqlDataAdapter(cmd)
            SqlDataAdapter.Fill(result)
        Catch ex As Exception
            Throw
        Finally
            ' The state check avoids closing a connection that never opened, for example when Open
            ' itself failed.
            If cmd.Connection.State = ConnectionState.Open Then
                cmd.Connection.Close()
            End If
        End Try

        Return result
    End Function

End Class
