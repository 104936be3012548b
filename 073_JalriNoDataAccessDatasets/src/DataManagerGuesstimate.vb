' Reads and writes guesstimates, each a header row in tblGuesstimates with product lines in
' tblGuesstimateLines, and keeps an audit trail of their changes in tblGuesstimatesAndChanges.
' Every statement is built as SQL text, and the private Format helpers shape caller values into
' literals, integer id lists, bracket-quoted identifiers and sort keywords before they are
' concatenated. Insert and update run all of their statements in one transaction on a connection
' they open themselves. After a commit, both reload the lines through GetGuesstimateLines, so the
' caller's table gains the stored line ids. UpdateGuesstimate first calls FillGuesstimateChanges
' to diff the stored state against the new values, and that diff has to happen before any write.
Imports System.Data.SqlClient

''' <summary>
''' Reads go through the inherited GetDataTable. The two write methods open their own SqlConnection
''' from the inherited ConnectionString, so that several statements can share one SqlTransaction.
''' </summary>
Public Class DataManagerGuesstimate
    Inherits DataManagerCommon

    ' Structures
    Public Structure GuesstimateChanges
        ''' <summary>
        ''' One field-level difference, found by FillGuesstimateChanges and written as one
        ''' tblGuesstimatesAndChanges row. Product is empty for header fields, and UpdateGuesstimate
        ''' stores that as NULL.
        ''' </summary>
        Public FieldName As String
        Public OldValue As String
        Public NewValue As String
        Public Product As String
    End Structure

    ''' <summary>
    ''' Label prefixes indexed by ProductTypeId, so type 0 gives "BQ" and type 3 gives "CB". A
    ''' ProductTypeId outside 0 to 4 raises IndexOutOfRangeException. In FillGuesstimateChanges that
    ''' exception reaches the caller; in the insert branch of UpdateGuesstimate it causes a
    ''' rollback.
    ''' </summary>
    Private ProductCodes() As String = {"BQ", "BR", "AR", "CB", "BK"}

    Sub New(ByVal ConnectionString As String)
        MyBase.New(ConnectionString, "")
    End Sub

    ''' <summary>
    ''' Turns a caller value into a complete SQL literal in place. An empty string or Nothing
    ''' becomes the bare keyword NULL. Anything else is wrapped in single quotes with each
    ''' apostrophe swapped for a backtick, so O'Neil becomes 'O`Neil'. Callers must therefore
    ''' concatenate the result without adding quotes, and must not pass the same variable through
    ''' twice.
    ''' </summary>
    Private Sub FormatToSQL(ByRef Value As String)
        If Value = "" Then
            Value = "NULL"
        Else
            Value = "'" + Value.Replace("'", "`") + "'"
        End If
    End Sub

    ''' <summary>
    ''' Normalises a field for comparison. DBNull becomes "" and any other value is cast to String
    ''' and trimmed, so a stored "ROSE  " equals an edited "ROSE".
    ''' </summary>
    Private Function FormatValue(ByVal Value As Object) As String
        If Not Value Is DBNull.Value Then
            Return CType(Value, String).Trim
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Rebuilds a comma-separated id list by parsing each piece as an Integer and writing it back
    ''' in invariant form, so " 7, 012,3" becomes "7,12,3". An empty piece (including one left by a
    ''' trailing comma), a non-numeric piece or an empty input throws FormatException before any SQL
    ''' is sent. An out-of-range number throws OverflowException.
    ''' </summary>
    Private Function FormatIdList(ByVal Ids As String) As String
        Dim parts() As String = Ids.Split(","c)
        For i As Integer = 0 To parts.Length - 1
            parts(i) = Integer.Parse(parts(i).Trim(), System.Globalization.CultureInfo.InvariantCulture).ToString(System.Globalization.CultureInfo.InvariantCulture)
        Next
        Return String.Join(",", parts)
    End Function

    ''' <summary>
    ''' Turns a comma-separated list of column names, optionally dotted, into bracket-quoted
    ''' identifiers for SELECT, GROUP BY and ORDER BY. For example, "dbo.Name, [Due Date]" becomes
    ''' "[dbo].[Name], [Due Date]". Everything inside one part becomes a single identifier, so "Name
    ''' DESC" turns into the column name [Name DESC]; the sort direction has to travel in SortMode
    ''' instead.
    ''' </summary>
    Private Function FormatIdentifierList(ByVal Names As String) As String
        Dim items() As String = Names.Split(","c)
        Using builder As New SqlCommandBuilder()
            For i As Integer = 0 To items.Length - 1
                Dim parts() As String = items(i).Trim().Split("."c)
                For j As Integer = 0 To parts.Length - 1
                    Dim name As String = parts(j).Trim()
                    ' The length check keeps a lone "[" from counting as bracketed.
                    ' UnquoteIdentifier undoes doubled closing brackets, so QuoteIdentifier does
                    ' not double them a second time.
                    If name.Length >= 2 AndAlso name.StartsWith("[") AndAlso name.EndsWith("]") Then
                        name = builder.UnquoteIdentifier(name)
                    End If
                    parts(j) = builder.QuoteIdentifier(name)
                Next
                items(i) = String.Join(".", parts)
            Next
        End Using
        Return String.Join(", ", items)
    End Function

    ''' <summary>
    ''' Reduces any caller text to one of two keywords. Only "DESC", in any letter case and with
    ''' surrounding spaces allowed, gives DESC. Nothing, "", "descending" and every other value fall
    ''' back to ASC.
    ''' </summary>
    Private Function FormatSortMode(ByVal SortMode As String) As String
        If SortMode IsNot Nothing AndAlso SortMode.Trim().Equals("DESC", StringComparison.OrdinalIgnoreCase) Then
            Return "DESC"
        End If
        Return "ASC"
    End Function

    ''' <summary>
    ''' Appends one entry to a ByRef array that may start as Nothing. The new index is the current
    ''' length (0 for Nothing). ReDim Preserve to that upper bound grows the array by exactly one
    ''' and keeps earlier entries, so three calls starting from Nothing fill indexes 0, 1 and 2.
    ''' </summary>
    Private Sub AddGuesstimateChange(ByVal FieldName As String,
                           ByVal OldValue As String,
                           ByVal NewValue As String,
                           ByVal Product As String,
                           ByRef arrGuesstimateChanges() As GuesstimateChanges)

        Dim intPos As Integer = 0
        If Not arrGuesstimateChanges Is Nothing Then
            intPos = arrGuesstimateChanges.Length
        End If
        ReDim Preserve arrGuesstimateChanges(intPos)
        arrGuesstimateChanges(intPos).FieldName = FieldName
        arrGuesstimateChanges(intPos).OldValue = OldValue
        arrGuesstimateChanges(intPos).NewValue = NewValue
        arrGuesstimateChanges(intPos).Product = Product
    End Sub

    ''' <summary>
    ''' Returns every line of one guesstimate with header fields attached and two computed columns.
    ''' PackUnitName maps PackUnit 0 to Bunches and 1 to Stems; any other value gives NULL.
    ''' TotalAmount is Boxes*Pack*Price, so 10 boxes of 25 at 0.300 gives 75. Lines are the right
    ''' side of the outer join, so a line still appears when its header, group or customer lookup
    ''' finds no match, with those columns NULL.
    ''' </summary>
    Public Function GetGuesstimateLines(ByVal GuesstimateId As Integer) As DataTable
        Dim Sql As String

        Sql = "SELECT tblGuesstimateLines.*, tblGuesstimates.DueDate AS DueDate,"
        Sql = Sql + " tblGuesstimates.CustomerId AS CustomerId, "
        Sql = Sql + " tblGuesstimates.CustomerGroupId AS CustomerGroupId, "
        Sql = Sql + " tblCustomerGroups.Name AS CustomerGroup, qryCustomers.Name AS Customer, "
        Sql = Sql + " PackUnitName = CASE tblGuesstimateLines.PackUnit WHEN 0 THEN 'Bunches' WHEN 1 THEN 'Stems' END, "
        Sql = Sql + " TotalAmount = Boxes*Pack*Price"
        Sql = Sql + " FROM   tblCustomerGroups INNER JOIN "
        Sql = Sql + "  tblGuesstimates ON tblCustomerGroups.GroupId = tblGuesstimates.CustomerGroupId INNER JOIN"
        Sql = Sql + "  qryCustomers ON tblGuesstimates.CustomerId = qryCustomers.CustomerId RIGHT OUTER JOIN"
        Sql = Sql + "  tblGuesstimateLines ON tblGuesstimates.GuesstimateId = tblGuesstimateLines.GuesstimateId"
        ' The id is an Integer, so only digits reach the SQL text.
        Sql = Sql + " WHERE tblGuesstimateLines.GuesstimateId = " + GuesstimateId.ToString()
        Sql = Sql + " ORDER BY tblGuesstimateLines.GuesstimateId"

        Return GetDataTable(Sql)
    End Function

    ''' <summary>
    ''' Diffs the stored guesstimate against the values about to be saved and appends one
    ''' GuesstimateChanges entry per differing field. Stored line i is compared with dtProducts row
    ''' i, so existing lines must come first in dtProducts, in the order GetGuesstimateLines returns
    ''' them, and dtProducts must have at least as many rows as are stored. Extra rows are not
    ''' compared here; UpdateGuesstimate logs them as additions. The old values are read from the
    ''' database, so this must run before the UPDATE.
    ''' </summary>
    Private Sub FillGuesstimateChanges(ByVal GuesstimateId As Integer,
                                       ByVal CustomerGroupId As Integer,
                                       ByVal CustomerId As Integer,
                                       ByVal DueDate As String,
                                       ByVal Customer As String,
                                       ByVal Reference As String,
                                       ByVal dtProducts As DataTable,
                                       ByRef arrGuesstimateChanges() As GuesstimateChanges)
        Dim dtCustomerGuesstimate As DataTable
        Dim sql As String
        Dim intOldCustomerGroupId As Integer
        Dim intOldCustomerId As Integer
        Dim strOldReference As String
        Dim strOldCustomer As String
        Dim dtOldDueDate As Date
        Dim dtNewDueDate As Date
        Dim intLoop As Integer
        Dim dtOldGuesstimateLines As DataTable
        Dim strOldValue As String
        Dim strNewValue As String
        Dim strProduct As String

        ' The left joins return at least one row for an existing guesstimate even when it has no
        ' lines. A guesstimate with several lines returns one row per line, all carrying the same
        ' header values, so only the first row is read.
        sql = "SELECT qryCustomers.Name AS Customer, tblCustomerGroups.Name AS CustomerGroup,"
        sql = sql + " tblGuesstimates.GuesstimateId, tblGuesstimates.Reference,"
        sql = sql + "  tblGuesstimates.DueDate, tblGuesstimates.CustomerGroupId, tblGuesstimates.CustomerId"
        sql = sql + " FROM tblGuesstimates LEFT OUTER JOIN"
        sql = sql + "  tblCustomerGroups ON tblGuesstimates.CustomerGroupId = tblCustomerGroups.GroupId LEFT OUTER JOIN"
        sql = sql + "  qryCustomers ON tblGuesstimates.CustomerId = qryCustomers.CustomerId LEFT OUTER JOIN"
        sql = sql + "  tblGuesstimateLines ON tblGuesstimates.GuesstimateId = tblGuesstimateLines.GuesstimateId"
        sql = sql + " WHERE tblGuesstimates.GuesstimateId = " + GuesstimateId.ToString
        dtCustomerGuesstimate = GetDataTable(sql)

        ' Rows(0) requires the guesstimate to exist. An empty result throws, and the exception
        ' reaches the caller of UpdateGuesstimate because the diff runs outside its Try.
        intOldCustomerGroupId = dtCustomerGuesstimate.Rows(0)("CustomerGroupId")
        ' A NULL customer is held as -1 with a fixed display name, matching the -1 that callers
        ' pass for no customer. Going from no customer to no customer logs nothing, while going
        ' from none to customer 5 logs "[Not specified]" against the new name.
        If dtCustomerGuesstimate.Rows(0)("CustomerId") Is DBNull.Value Then
            intOldCustomerId = "-1"
            strOldCustomer = "[Not specified]"
        Else
            intOldCustomerId = dtCustomerGuesstimate.Rows(0)("CustomerId")
            strOldCustomer = CType(dtCustomerGuesstimate.Rows(0)("Customer"), String).Trim
        End If
        strOldReference = FormatValue(dtCustomerGuesstimate.Rows(0)("Reference"))
        ' The stored reference is trimmed by FormatValue but the incoming Reference is compared as
        ' given, so trailing spaces in the new value count as a change.
        If strOldReference <> Reference Then
            AddGuesstimateChange("Reference", strOldReference, Reference, "", arrGuesstimateChanges)
        End If
        ' Assigning ToShortDateString text to a Date re-parses it under the current culture and
        ' drops the time of day. A stored 10:30 and a new midnight on the same day therefore
        ' compare equal.
        dtOldDueDate = CDate(dtCustomerGuesstimate.Rows(0)("DueDate")).ToShortDateString
        dtNewDueDate = CDate(DueDate).ToShortDateString
        ' A group change is logged with the raw ids converted to text. A customer change is
        ' detected by id but logged with the two names.
        If intOldCustomerGroupId <> CustomerGroupId Then
            AddGuesstimateChange("CustomerGroupId", intOldCustomerGroupId, CustomerGroupId, "", arrGuesstimateChanges)
        End If
        If intOldCustomerId <> CustomerId Then
            AddGuesstimateChange("Customer", strOldCustomer, Customer, "", arrGuesstimateChanges)
        End If
        If dtOldDueDate <> dtNewDueDate Then
            AddGuesstimateChange("Due Date", dtOldDueDate.ToShortDateString, dtNewDueDate.ToShortDateString, "", arrGuesstimateChanges)
        End If

        dtCustomerGuesstimate.Clear()

        dtOldGuesstimateLines = GetGuesstimateLines(GuesstimateId)
        For intLoop = 0 To dtOldGuesstimateLines.Rows.Count - 1
            ' Product label for audit rows. "#00000" pads the recipe to at least five digits, so
            ' ProductTypeId 2 with RecipeId 7 gives "AR-00007".
            strProduct = ProductCodes(dtOldGuesstimateLines.Rows(intLoop)("ProductTypeId")) + "-" + Format(dtOldGuesstimateLines.Rows(intLoop)("RecipeId"), "#00000")
            strOldValue = FormatValue(dtOldGuesstimateLines.Rows(intLoop)("Name"))
            strNewValue = FormatValue(dtProducts.Rows(intLoop)("Name"))
            If strOldValue <> strNewValue Then
                AddGuesstimateChange("Name", strOldValue, strNewValue, strProduct, arrGuesstimateChanges)
            End If

            strOldValue = FormatValue(dtOldGuesstimateLines.Rows(intLoop)("BoxCode"))
            strNewValue = FormatValue(dtProducts.Rows(intLoop)("BoxCode"))
            If strOldValue <> strNewValue Then
                AddGuesstimateChange("Box", strOldValue, strNewValue, strProduct, arrGuesstimateChanges)
            End If

            ' Boxes and Pack are converted to strings by assignment and compared as text.
            strOldValue = dtOldGuesstimateLines.Rows(intLoop)("Boxes")
            strNewValue = dtProducts.Rows(intLoop)("Boxes")
            If strOldValue <> strNewValue Then
                AddGuesstimateChange("Boxes", strOldValue, strNewValue, strProduct, arrGuesstimateChanges)
            End If

            strOldValue = dtOldGuesstimateLines.Rows(intLoop)("Pack")
            strNewValue = dtProducts.Rows(intLoop)("Pack")
            If strOldValue <> strNewValue Then
                AddGuesstimateChange("Pack", strOldValue, strNewValue, strProduct, arrGuesstimateChanges)
            End If

            ' Pack unit is compared by display name, with 0 reading as Bunches and every other
            ' value as Stems, so a move from 1 to 2 registers no change.
            strOldValue = IIf(dtOldGuesstimateLines.Rows(intLoop)("PackUnit") = 0, "Bunches", "Stems")
            strNewValue = IIf(dtProducts.Rows(intLoop)("PackUnit") = 0, "Bunches", "Stems")
            If strOldValue <> strNewValue Then
                AddGuesstimateChange("Pack Unit", strOldValue, strNewValue, strProduct, arrGuesstimateChanges)
            End If

            ' Prices are compared after formatting to three decimals. 1.2 and 1.2000 match, and
            ' 1.2341 against 1.2344 (both 1.234) logs nothing, while 1.234 against 1.235 is logged
            ' with those texts.
            strOldValue = Format(dtOldGuesstimateLines.Rows(intLoop)("Price"), "0.000")
            strNewValue = Format(dtProducts.Rows(intLoop)("Price"), "0.000")
            If strOldValue <> strNewValue Then
                AddGuesstimateChange("Price", strOldValue, strNewValue, strProduct, arrGuesstimateChanges)
            End If
        Next

        dtOldGuesstimateLines.Dispose()
    End Sub

    ''' <summary>
    ''' Insert a guesstimate
    ''' </summary>
    ''' <param name="GuesstimateId">Variable to return the new id of the inserted guesstimate</param>
    ''' <param name="CustomerGroupId">Customer group id</param>
    ''' <param name="CustomerId">Customer id</param>
    ''' <param name="DueDate">Due date of the guesstimate</param>
    ''' <param name="Reference">Reference of the guesstimate</param>
    ''' <param name="Comments">Comments on the guesstimate</param>
    ''' <param name="CreatedBy">User who created the guesstimate</param>
    ''' <param name="dtProducts">Products that comprise the guesstimate</param>
    ''' <returns>True if the operation was successful, otherwise false</returns>
    Public Function InsertGuesstimate(ByRef GuesstimateId As Integer,
                                ByVal CompanyId As Integer,
                                ByVal CustomerGroupId As Integer,
                                ByVal CustomerId As Integer,
                                ByVal DueDate As String,
                                ByVal Reference As String,
                                ByVal Comments As String,
                                ByVal FinalCustomerId As Integer,
                                ByVal ShippingDate As Nullable(Of Date),
                                ByVal CreatedBy As String,
                                ByRef dtProducts As DataTable) As Boolean
        Dim blnSuccess As Boolean = False
        Dim SqlConnection As SqlConnection = New SqlConnection(Me.ConnectionString)
        Dim SqlCommand As SqlCommand = New SqlCommand
        Dim SqlTransaction As SqlTransaction
        Dim Sql As String
        Dim Row As DataRow
        Dim strProductName As String
        Dim strBoxCode As String

        ' The id comes from GetNextID before the connection opens and outside the transaction. It
        ' is handed back through the ByRef parameter even when the insert later fails.
        GuesstimateId = GetNextID("tblGuesstimates", "GuesstimateId")

        ' From here on these four values are finished SQL literals, either quoted or NULL, and are
        ' concatenated without extra quotes. CreatedBy is reused in that form in the audit insert.
        FormatToSQL(DueDate)
        FormatToSQL(Reference)
        FormatToSQL(Comments)
        FormatToSQL(CreatedBy)

        ' One command bound to one transaction runs the header insert, its creation audit row and
        ' every line insert, so all of them commit together or none do.
        Try
            SqlConnection.Open()

            SqlTransaction = SqlConnection.BeginTransaction
            SqlCommand.Connection = SqlConnection
            SqlCommand.CommandType = CommandType.Text
            SqlCommand.Transaction = SqlTransaction

            Sql = "INSERT INTO tblGuesstimates (GuesstimateId, CustomerGroupId, CustomerId"
            Sql = Sql + ", DueDate, Reference, Comments, DateCreated, CreatedBy, FinalCustomerId, ShippingDate) VALUES ("
            Sql = Sql + GuesstimateId.ToString + ","
            Sql = Sql + CustomerGroupId.ToString + ","

            ' -1 means no customer and is written as NULL. The Integer is compared with the string
            ' "-1" through VB's implicit conversion.
            If Not CustomerId = "-1" Then
                Sql = Sql + CustomerId.ToString + ","
            Else
                Sql = Sql + "NULL,"
            End If

            Sql = Sql + DueDate + ","
            Sql = Sql + Reference + ","
            Sql = Sql + Comments + ","
            Sql = Sql + "GETDATE(),"
            Sql = Sql + CreatedBy + ","
            ' IIf evaluates both branches and returns an Object, which is then turned into text.
            ' -1 writes NULL, and 12 writes 12.
            Sql = Sql + IIf(FinalCustomerId <> -1, FinalCustomerId, "NULL").ToString() + ","
            If ShippingDate.HasValue Then
                ' The shipping date is rendered as yyyyMMdd in the invariant culture before
                ' FormatSQLString. SQL Server reads that unseparated form the same way under any
                ' session language.
                Sql = Sql + FormatSQLString(ShippingDate.Value.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture))
            Else
                Sql = Sql + "NULL"
            End If
            Sql = Sql + ")"
            SqlCommand.CommandText = Sql

            SqlCommand.ExecuteNonQuery()

            ' The creation entry uses '-' for both old and new value and NULL for product, so the
            ' history starts with one row per guesstimate before any field changes.
            Sql = "INSERT INTO tblGuesstimatesAndChanges (GuesstimateId, ChangedBy, "
            Sql = Sql + "FieldName, OldValue, NewValue, Product, LogDate) VALUES ("
            Sql = Sql + GuesstimateId.ToString + ","
            Sql = Sql + CreatedBy + ","
            Sql = Sql + "'Guesstimate Created',"
            Sql = Sql + "'-',"
            Sql = Sql + "'-',"
            Sql = Sql + "NULL,"
            Sql = Sql + "GETDATE()"
            Sql = Sql + ")"
            SqlCommand.CommandText = Sql

            SqlCommand.ExecuteNonQuery()

            ' Each dtProducts row must carry the Name, BoxCode, ProductTypeId, RecipeId, Boxes,
            ' Pack, PackUnit, Price, IsCombo, Stems, Roses and IntegrationCode columns. The
            ' numeric columns are appended with & and so use VB's default string conversion.
            For Each Row In dtProducts.Rows
                strProductName = Row("Name")
                FormatToSQL(strProductName)
                strBoxCode = Row("BoxCode")
                FormatToSQL(strBoxCode)

                Sql = "INSERT INTO tblGuesstimateLines "
                Sql = Sql + "(GuesstimateId, ProductTypeId, RecipeId, Name, BoxCode"
                Sql = Sql + ", Boxes, Pack, PackUnit, Price, IsCombo, Stems, Roses, IntegrationCode) VALUES "
                Sql = Sql + "(" + GuesstimateId.ToString
                Sql = Sql + "," & Row("ProductTypeId")
                Sql = Sql + "," & Row("RecipeId")
                ' ToUpper runs on the already-quoted literal. Quotes and the keyword NULL pass
                ' through unchanged, so 'rose mix' is stored as 'ROSE MIX'.
                Sql = Sql + "," + strProductName.ToUpper
                Sql = Sql + "," + strBoxCode.ToUpper
                Sql = Sql + "," & Row("Boxes")
                Sql = Sql + "," & Row("Pack")
                Sql = Sql + "," & Row("PackUnit")
                ' Price is written with the invariant culture, so the decimal separator is a dot
                ' even when the current culture would produce 0,35 for 0.35.
                Sql = Sql + "," & Convert.ToString(Row("Price"), System.Globalization.CultureInfo.InvariantCulture)
                Sql = Sql + "," & Row("IsCombo")
                Sql = Sql + "," & Row("Stems")
                Sql = Sql + "," & Row("Roses")
                Sql = Sql + "," + FormatSQLString(Row("IntegrationCode"))
                Sql = Sql + ")"
                SqlCommand.CommandText = Sql

                SqlCommand.ExecuteNonQuery()
            Next

            SqlTransaction.Commit()
            blnSuccess = True
        Catch ex As Exception
            ' SqlTransaction is still Nothing if Open or BeginTransaction failed, hence the check.
            ' The exception itself is swallowed and reported only as a False return.
            If SqlTransaction IsNot Nothing Then SqlTransaction.Rollback()
            blnSuccess = False
        Finally
            SqlConnection.Close()
            If SqlTransaction IsNot Nothing Then SqlTransaction.Dispose()
            SqlCommand.Dispose()
            SqlConnection.Dispose()
        End Try

        ' The caller's table is replaced by a fresh read only after a commit, so the returned rows
        ' carry stored GuesstimateLineId values and the computed columns. On failure, dtProducts
        ' keeps the caller's rows.
        If blnSuccess Then
            dtProducts = GetGuesstimateLines(GuesstimateId)
        End If

        Return blnSuccess
    End Function

    ''' <summary>
    ''' Update Guesstimate with the lines(or products) that make it up
    ''' </summary>
    ''' <param name="GuesstimateId">id of the guesstimate to update</param>
    ''' <param name="CustomerGroupId">Customer group id</param>
    ''' <param name="CustomerId">Customer id</param>
    ''' <param name="DueDate">Due date of the guesstimate</param>
    ''' <param name="Comments">Comments on the guesstimate</param>
    ''' <param name="Customer">Customer name for audit trail info</param>
    ''' <param name="CreatedBy">User who created the guesstimate</param>
    ''' <param name="Reference">Reference of the guesstimate</param>
    ''' <param name="dtProducts">Products that comprise the guesstimate</param>
    ''' <returns>True if updated successfully, otherwise false</returns>
    Public Function UpdateGuesstimate(ByVal GuesstimateId As Integer,
                                      ByVal CustomerGroupId As Integer,
                                      ByVal CustomerId As Integer,
                                      ByVal DueDate As String,
                                      ByVal Comments As String,
                                      ByVal Customer As String,
                                      ByVal CreatedBy As String,
                                      ByVal Reference As String,
                                      ByVal FinalCustomerId As Integer,
                                      ByVal ShippingDate As Nullable(Of Date),
                                      ByRef dtProducts As DataTable) As Boolean
        Dim blnSuccess As Boolean = False
        Dim SqlConnection As SqlConnection = New SqlConnection(Me.ConnectionString)
        Dim SqlCommand As SqlCommand = New SqlCommand
        Dim SqlTransaction As SqlTransaction
        Dim Sql As String
        Dim Row As DataRow
        ' One timestamp, truncated to the minute, is stamped on every audit row this call writes,
        ' so all changes from one save share a LogDate in GetGuesstimateHistory.
        Dim strModifiedDate As String = DateTime.Now.ToString("yyyy-MM-ddTHH:mm:00", System.Globalization.CultureInfo.InvariantCulture)
        Dim strProductName As String
        Dim strBoxCode As String
        Dim arrGuesstimateChanges() As GuesstimateChanges
        Dim Change As GuesstimateChanges

        ' The diff uses the raw parameter values, before FormatToSQL adds quotes and before any
        ' write, so it compares user input with the committed state. It runs outside the Try, so
        ' its exceptions reach the caller instead of producing False.
        FillGuesstimateChanges(GuesstimateId,
                               CustomerGroupId,
                               CustomerId,
                               DueDate,
                               Customer,
                               Reference,
                               dtProducts,
                               arrGuesstimateChanges)

        ' CreatedBy is left unformatted here because the audit inserts below quote it themselves
        ' and double its apostrophes.
        FormatToSQL(DueDate)
        FormatToSQL(Comments)
        FormatToSQL(Reference)

        Try
            SqlConnection.Open()

            SqlTransaction = SqlConnection.BeginTransaction
            SqlCommand.Connection = SqlConnection
            SqlCommand.CommandType = CommandType.Text
            SqlCommand.Transaction = SqlTransaction

            ' The header update overwrites customer, group, due date, reference, comments, final
            ' customer and shipping date, with -1 mapped to NULL for both customer ids.
            Sql = "UPDATE tblGuesstimates SET "
            If CustomerId = "-1" Then
                Sql = Sql + "CustomerId = NULL,"
            Else
                Sql = Sql + "CustomerId = " + CustomerId.ToString + ","
            End If
            Sql = Sql + "CustomerGroupId = " + CustomerGroupId.ToString + ","
            Sql = Sql + "DueDate = " + DueDate + ","
            Sql = Sql + "Reference = " + Reference + ","
            Sql = Sql + "Comments = " + Comments + ","
            Sql = Sql + "FinalCustomerId = " + IIf(FinalCustomerId <> -1, FinalCustomerId, "NULL").ToString() + ","
            If ShippingDate.HasValue Then
                Sql = Sql + "ShippingDate = " + FormatSQLString(ShippingDate.Value.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture))
            Else
                Sql = Sql + "ShippingDate = NULL"
            End If
            Sql = Sql + " WHERE GuesstimateId = " + GuesstimateId.ToString
            SqlCommand.CommandText = Sql

            SqlCommand.ExecuteNonQuery()

            ' Rows with a GuesstimateLineId are stored lines and are updated in place; rows
            ' without one are new and are inserted. The method issues no DELETE, so a stored line
            ' missing from dtProducts stays in the table.
            For Each Row In dtProducts.Rows
                strProductName = Row("Name")
                FormatToSQL(strProductName)

                strBoxCode = Row("BoxCode")
                FormatToSQL(strBoxCode)

                ' The update rewrites name, box, quantities, price and integration code but not
                ' ProductTypeId, RecipeId or IsCombo. It matches on both the guesstimate id and
                ' the line id, so a line id belonging to another guesstimate changes nothing.
                If Not Row("GuesstimateLineId") Is DBNull.Value Then
                    Sql = "UPDATE tblGuesstimateLines SET "
                    Sql = Sql + "Name = " + strProductName.ToUpper + ","
                    Sql = Sql + "BoxCode = " + strBoxCode.ToUpper + ","
                    Sql = Sql + "Boxes = " & Row("Boxes") & ","
                    Sql = Sql + "Pack = " & Row("Pack") & ","
                    Sql = Sql + "PackUnit = " & Row("PackUnit") & ","
                    Sql = Sql + "Price = " & Convert.ToString(Row("Price"), System.Globalization.CultureInfo.InvariantCulture) & ","
                    Sql = Sql + "Stems = " & Row("Stems") & ","
                    Sql = Sql + "Roses = " & Row("Roses") & ","
                    Sql = Sql + "IntegrationCode = " + FormatSQLString(Row("IntegrationCode"))
                    Sql = Sql + " WHERE GuesstimateId = " + GuesstimateId.ToString
                    Sql = Sql + " AND GuesstimateLineId = " & Row("GuesstimateLineId")
                    SqlCommand.CommandText = Sql

                    SqlCommand.ExecuteNonQuery()
                Else
                    Sql = "INSERT INTO tblGuesstimateLines "
                    Sql = Sql + "(GuesstimateId, ProductTypeId, RecipeId, Name, BoxCode"
                    Sql = Sql + ", Boxes, Pack, PackUnit, Price, IsCombo, Stems, Roses, IntegrationCode) VALUES "
                    Sql = Sql + "(" + GuesstimateId.ToString
                    Sql = Sql + "," & Row("ProductTypeId")
                    Sql = Sql + "," & Row("RecipeId")
                    Sql = Sql + "," + strProductName.ToUpper
                    Sql = Sql + "," + strBoxCode.ToUpper
                    Sql = Sql + "," & Row("Boxes")
                    Sql = Sql + "," & Row("Pack")
                    Sql = Sql + "," & Row("PackUnit")
                    Sql = Sql + "," & Convert.ToString(Row("Price"), System.Globalization.CultureInfo.InvariantCulture)
                    Sql = Sql + "," & Row("IsCombo")
                    Sql = Sql + "," & Row("Stems")
                    Sql = Sql + "," & Row("Roses")
                    Sql = Sql + "," + FormatSQLString(Row("IntegrationCode"))
                    Sql = Sql + ")"
                    SqlCommand.CommandText = Sql

                    SqlCommand.ExecuteNonQuery()

                    ' Each new line logs an 'Addition' with old value 0, the box count as new
                    ' value and its product label. These rows are separate from the
                    ' FillGuesstimateChanges entries, which only cover lines already stored.
                    Sql = "INSERT INTO tblGuesstimatesAndChanges (GuesstimateId, ChangedBy, "
                    Sql = Sql + "FieldName, OldValue, NewValue, Product, LogDate) VALUES ("
                    Sql = Sql + GuesstimateId.ToString + ","
                    Sql = Sql + "'" + Replace(CreatedBy.ToString, "'", "''") + "',"
                    Sql = Sql + "'Addition',"
                    Sql = Sql + "'0',"
                    Sql = Sql + "'" & Row("Boxes") & "',"
                    Sql = Sql + "'" + ProductCodes(Row("ProductTypeId")) + "-" + Format(Row("RecipeId"), "#00000") + "',"
                    Sql = Sql + "'" + strModifiedDate + "'"
                    Sql = Sql + ")"
                    SqlCommand.CommandText = Sql

                    SqlCommand.ExecuteNonQuery()
                End If
            Next

            ' The array stays Nothing when the diff found no change. Old and new values have their
            ' apostrophes doubled. FieldName and Product come from fixed text and ProductCodes,
            ' and an empty Product, as on header fields, is stored as NULL.
            If Not arrGuesstimateChanges Is Nothing Then
                For Each Change In arrGuesstimateChanges
                    Sql = "INSERT INTO tblGuesstimatesAndChanges (GuesstimateId, ChangedBy, "
                    Sql = Sql + "FieldName, OldValue, NewValue, Product, LogDate) VALUES ("
                    Sql = Sql + GuesstimateId.ToString + ","
                    Sql = Sql + "'" + Replace(CreatedBy.ToString, "'", "''") + "',"
                    Sql = Sql + "'" + Change.FieldName + "',"
                    Sql = Sql + "'" + Replace(Change.OldValue, "'", "''") + "',"
                    Sql = Sql + "'" + Replace(Change.NewValue, "'", "''") + "',"
                    If Change.Product <> "" Then
                        Sql = Sql + "'" + Change.Product + "',"
                    Else
                        Sql = Sql + "NULL,"
                    End If
                    Sql = Sql + "'" + strModifiedDate + "'"
                    Sql = Sql + ")"
                    SqlCommand.CommandText = Sql

                    SqlCommand.ExecuteNonQuery()
                Next
            End If

            ' The reload runs after Commit inside the Try, so the caller's table is replaced only
            ' when the save went through.
            SqlTransaction.Commit()
            dtProducts = GetGuesstimateLines(GuesstimateId)
            blnSuccess = True
        Catch ex As Exception
            If SqlTransaction IsNot Nothing Then SqlTransaction.Rollback()
            blnSuccess = False
        Finally
            SqlConnection.Close()
            If SqlTransaction IsNot Nothing Then SqlTransaction.Dispose()
            SqlCommand.Dispose()
            SqlConnection.Dispose()
        End Try

        Return blnSuccess
    End Function

    ''' <summary>
    ''' Get a guesstimate
    ''' </summary>
    ''' <param name="GuesstimateId">Id of the guesstimate to get</param>
    Public Function GetGuesstimate(ByVal GuesstimateId As Integer) As DataTable
        ' Sql starts as Nothing, which VB string concatenation treats as empty. The line join
        ' multiplies header rows, and grouping by the header columns collapses them back to one
        ' row per guesstimate. Because tblGuesstimates.* is selected under GROUP BY, SQL Server
        ' needs every header column in that list, so a new column in tblGuesstimates must be added
        ' to it too.
        Dim Sql As String
        Sql = Sql + " SELECT tblGuesstimates.*, tblCustomers.Name AS FinalCustomer  FROM tblGuesstimates LEFT OUTER JOIN " _
                  + " tblCustomers ON tblGuesstimates.FinalCustomerId = tblCustomers.CustomerId LEFT OUTER JOIN " _
                  + " qryCustomers ON tblGuesstimates.CustomerId = qryCustomers.CustomerId LEFT OUTER JOIN " _
                  + " tblCustomerGroups ON tblGuesstimates.CustomerGroupId = tblCustomerGroups.GroupId LEFT OUTER JOIN " _
                  + " tblGuesstimateLines ON tblGuesstimates.GuesstimateId = tblGuesstimateLines.GuesstimateId " _
                  + " WHERE tblGuesstimates.GuesstimateId = " + GuesstimateId.ToString() _
                  + " GROUP BY tblGuesstimates.GuesstimateId, qryCustomers.Name, tblGuesstimates.ModifiedBy,tblGuesstimates.Reference,tblGuesstimates.Week," _
                  + " tblGuesstimates.CreatedBy,tblGuesstimates.DateModified, tblGuesstimates.CustomerGroupId, tblGuesstimates.DateCreated," _
                  + "tblGuesstimates.Comments, tblGuesstimates.DueDate, tblGuesstimates.CustomerId, tblGuesstimates.FinalCustomerId, tblGuesstimates.ShippingDate, tblCustomers.Name "

        Return GetDataTable(Sql)
    End Function

    ''' <summary>
    '''     Gets the guesstimates between the due date range
    ''' </summary>
    ''' <param name="CustomerGroupId">Customer group id, -1 for all customers</param>
    ''' <param name="CustomerId">Customer id, -1 for all customers</param>
    ''' <param name="DueDateFrom">Due date desde</param>
    ''' <param name="DueDateTo">Due date hasta</param>
    ''' <param name="SortBy">Field used to sort</param>
    ''' <param name="SortMode">Sort mode</param>
    ''' <returns>Guesstimates</returns>
    Public Function GetGuesstimates(ByVal CustomerGroupId As Integer,
                                    ByVal CustomerId As Integer,
                                    ByVal FinalCustomerId As Integer,
                                    ByVal DueDateFrom As String,
                                    ByVal DueDateTo As String,
                                    ByVal SortBy As String,
                                    ByVal SortMode As String) As DataTable
        Dim dtResults As DataTable
        Dim Sql As String

        ' Returns one row per guesstimate with line totals. TotalBoxes sums Boxes and TotalAmount
        ' sums Boxes*Pack*Price, and ISNULL turns the NULL sums of a guesstimate without lines
        ' into 0. qryCustomers is joined twice: plain for FinalCustomerId, giving FinalCustomer,
        ' and as qryCustomers_1 for CustomerId, giving Customer. DueDateFrom is always applied and
        ' must be text SQL Server can convert to a date.
        Sql = " SELECT     tblGuesstimates.FinalCustomerId, tblGuesstimates.GuesstimateId, tblGuesstimates.ModifiedBy, tblGuesstimates.Reference, tblGuesstimates.Week, " _
                   + "     tblGuesstimates.CreatedBy, tblGuesstimates.DateModified, tblGuesstimates.CustomerGroupId, tblCustomerGroups.Name,  " _
                   + "    tblGuesstimates.DateCreated, tblGuesstimates.Comments, tblGuesstimates.DueDate, tblGuesstimates.CustomerId,  " _
                   + "                     qryCustomers_1.Name AS Customer, ISNULL(SUM(tblGuesstimateLines.Boxes), 0) AS TotalBoxes,  " _
                   + "                  ISNULL(SUM(tblGuesstimateLines.Boxes * tblGuesstimateLines.Pack * tblGuesstimateLines.Price), 0) AS TotalAmount, " _
                   + "                 tblGuesstimates.FinalCustomerId, qryCustomers.Name AS FinalCustomer FROM         tblGuesstimates LEFT OUTER JOIN  " _
                   + "                    qryCustomers ON tblGuesstimates.FinalCustomerId = qryCustomers.CustomerId LEFT OUTER JOIN  " _
                   + "                  qryCustomers AS qryCustomers_1 ON tblGuesstimates.CustomerId = qryCustomers_1.CustomerId LEFT OUTER JOIN " _
                   + "                tblCustomerGroups ON tblGuesstimates.CustomerGroupId = tblCustomerGroups.GroupId LEFT OUTER JOIN  " _
                   + "              tblGuesstimateLines ON tblGuesstimates.GuesstimateId = tblGuesstimateLines.GuesstimateId " _
                   + " WHERE  tblGuesstimates.DueDate >= '" + Replace(DueDateFrom, "'", "''") + "'"
        ' A -1 id or an empty DueDateTo drops that filter. Passing -1, -1, -1 with an empty
        ' DueDateTo returns every guesstimate due on or after DueDateFrom.
        If CustomerId <> -1 Then
            Sql = Sql + " AND tblGuesstimates.CustomerId = " + CustomerId.ToString
        End If

        If FinalCustomerId <> -1 Then
            Sql = Sql + " AND tblGuesstimates.FinalCustomerId = " + FinalCustomerId.ToString
        End If

        If CustomerGroupId <> -1 Then
            Sql = Sql + " AND tblGuesstimates.CustomerGroupId = " + CustomerGroupId.ToString
        End If
        If DueDateTo <> "" Then
            Sql = Sql + " AND tblGuesstimates.DueDate <= '" + Replace(DueDateTo, "'", "''") + "'"
        End If
        ' Every non-aggregated selected column has to appear in this list, so a column added to
        ' the SELECT must be added here as well.
        Sql = Sql + " GROUP BY tblGuesstimates.GuesstimateId, qryCustomers_1.Name, tblGuesstimates.ModifiedBy, tblGuesstimates.Reference, tblGuesstimates.Week, " _
                 + " tblGuesstimates.CreatedBy, tblGuesstimates.DateModified, tblGuesstimates.CustomerGroupId, tblGuesstimates.DateCreated, " _
                 + " tblGuesstimates.Comments, tblGuesstimates.DueDate, tblGuesstimates.CustomerId, tblCustomerGroups.Name, tblGuesstimates.FinalCustomerId, " _
                 + " qryCustomers.Name "

        ' SortBy becomes quoted identifiers and SortMode becomes ASC or DESC. SortBy must
        ' therefore hold plain names of result or grouped columns, such as TotalAmount.
        Sql = Sql + " ORDER BY " + FormatIdentifierList(SortBy) + " " + FormatSortMode(SortMode)
        dtResults = GetDataTable(Sql)

        Return dtResults
    End Function

    ''' <summary>
    ''' Get historical changes of a guesstimate
    ''' </summary>
    ''' <param name="GuesstimateId">Id of the guesstimate</param>
    ''' <returns>Datatable with the changes</returns>
    Public Function GetGuesstimateHistory(ByVal GuesstimateId As Integer) As DataTable
        Dim Sql As String

        ' Ordered by LogDate only. Entries from one UpdateGuesstimate call share a
        ' minute-precision LogDate, so the server decides their order among themselves.
        Sql = "SELECT * FROM tblGuesstimatesAndChanges WHERE GuesstimateId = " + GuesstimateId.ToString
        Sql = Sql + " ORDER BY LogDate"
        Return GetDataTable(Sql)
    End Function

    ''' <summary>
    ''' Get the guesstimate list for a given period of time
    ''' </summary>
    ''' <param name="CustomerGroupId">CustomerGroupId</param>
    ''' <param name="CustomerIds">String with the customer ids</param>
    ''' <param name="DueDateFrom">Due Date from</param>
    ''' <param name="DueDateTo">Due Date to</param>
    ''' <returns>DataTable with the guesstimates</returns>
    Public Function GetGuesstimateList(ByVal CustomerGroupId As Integer,
                                       ByVal CustomerIds As String,
                                       ByVal DueDateFrom As String,
                                       ByVal DueDateTo As String,
                                       ByVal SortBy As String,
                                       ByVal SortMode As String) As DataTable
        Dim dtResults As DataTable
        Dim Sql As String

        ' Same filtering idea as GetGuesstimates, but adds the customer's address, city, state and
        ' zip code, each NULL turned into '', and keeps TotalBoxes as the only total.
        Sql = "SELECT     tblGuesstimates.GuesstimateId as GuesstimateId, tblGuesstimates.CustomerGroupId, tblGuesstimates.CustomerId, tblGuesstimates.DueDate, "
        Sql = Sql + "  tblGuesstimates.Comments, qryCustomers.Name AS Customer, ISNULL(qryCustomers.Address, '') AS Address, ISNULL(qryCustomers.City, '') AS City, "
        Sql = Sql + "   ISNULL(qryCustomers.State, '') AS State, ISNULL(qryCustomers.ZipCode, '') AS ZipCode, tblCustomerGroups.Name AS CustomerGroup, "
        Sql = Sql + "  ISNULL(SUM(tblGuesstimateLines.Boxes), 0) AS TotalBoxes,  tblGuesstimates.Reference, tblGuesstimates.CreatedBy AS CreatedBy"
        Sql = Sql + " FROM tblGuesstimates LEFT OUTER JOIN"
        Sql = Sql + "  tblCustomerGroups ON tblGuesstimates.CustomerGroupId = tblCustomerGroups.GroupId LEFT OUTER JOIN"
        Sql = Sql + "  tblGuesstimateLines ON tblGuesstimates.GuesstimateId = tblGuesstimateLines.GuesstimateId LEFT OUTER JOIN"
        Sql = Sql + " qryCustomers ON tblGuesstimates.CustomerId = qryCustomers.CustomerId"
        Sql = Sql + " WHERE  tblGuesstimates.DueDate >= '" + Replace(DueDateFrom, "'", "''") + "'"
        If DueDateTo <> "" Then Sql = Sql + " AND DueDate <= '" + Replace(DueDateTo.ToString, "'", "''") + "' "
        ' The string "-1" means every customer. Any other value must be a comma-separated list of
        ' integers, normalised by FormatIdList, so "4, 9" becomes IN (4,9).
        If CustomerIds <> "-1" Then
            Sql = Sql + " AND tblGuesstimates.CustomerId IN (" + FormatIdList(CustomerIds.ToString) + ")"
        End If
        If CustomerGroupId <> -1 Then
            Sql = Sql + " AND tblGuesstimates.CustomerGroupId = " + CustomerGroupId.ToString
        End If
        If DueDateTo <> "" Then
            Sql = Sql + " AND tblGuesstimates.DueDate <= '" + Replace(DueDateTo, "'", "''") + "'"
        End If
        Sql = Sql + "  GROUP BY tblGuesstimates.GuesstimateId, tblGuesstimates.CustomerGroupId, tblGuesstimates.CustomerId, tblGuesstimates.DueDate, "
        Sql = Sql + " tblGuesstimates.Comments, qryCustomers.Name, qryCustomers.Address, qryCustomers.City, qryCustomers.State, qryCustomers.ZipCode,"
        Sql = Sql + " tblCustomerGroups.Name,  tblGuesstimates.Reference, tblGuesstimates.CreatedBy"
        Sql = Sql + " ORDER BY " + FormatIdentifierList(SortBy) + " " + FormatSortMode(SortMode)
        dtResults = GetDataTable(Sql)

        Return dtResults
    End Function

    ''' <summary>
    ''' Get the Guesstimate List by Line id
    ''' </summary>
    ''' <param name="GuesstimateLineIds">Guesstimate Line id</param>
    ''' <returns>Datatable with the guesstimates lines flower needs</returns>
    Public Function GetGuesstimateList(ByVal GuesstimateLineIds As String) As DataTable
        Dim Sql As String

        ' Returns one row per selected line together with its guesstimate header. Because
        ' GuesstimateLineId is among the grouped columns, TotalBoxes is that single line's Boxes
        ' rather than a guesstimate total. The WHERE on a line column keeps only guesstimates that
        ' have one of the given lines.
        Sql = "SELECT     tblGuesstimates.GuesstimateId as GuesstimateId, tblGuesstimates.CustomerGroupId, tblGuesstimates.CustomerId, tblGuesstimates.DueDate, "
        Sql = Sql + "  tblGuesstimates.Comments, qryCustomers.Name AS Customer, ISNULL(qryCustomers.Address, '') AS Address, ISNULL(qryCustomers.City, '') AS City, "
        Sql = Sql + "   ISNULL(qryCustomers.State, '') AS State, ISNULL(qryCustomers.ZipCode, '') AS ZipCode, tblCustomerGroups.Name AS CustomerGroup, "
        Sql = Sql + "  ISNULL(SUM(tblGuesstimateLines.Boxes), 0) AS TotalBoxes,  tblGuesstimates.Reference, tblGuesstimates.CreatedBy, " _
                  + " tblGuesstimateLines.Name, tblGuesstimateLines.BoxCode as BoxCode, " _
                  + " tblGuesstimateLines.Boxes AS Boxes, tblGuesstimateLines.GuesstimateLineId AS GuesstimateLineId " _
                  + "  ,tblGuesstimateLines.Pack, tblGuesstimateLines.Stems" _
                  + " FROM tblGuesstimates LEFT OUTER JOIN"
        Sql = Sql + "  tblCustomerGroups ON tblGuesstimates.CustomerGroupId = tblCustomerGroups.GroupId LEFT OUTER JOIN"
        Sql = Sql + "  tblGuesstimateLines ON tblGuesstimates.GuesstimateId = tblGuesstimateLines.GuesstimateId LEFT OUTER JOIN"
        Sql = Sql + " qryCustomers ON tblGuesstimates.CustomerId = qryCustomers.CustomerId"
        Sql = Sql + " WHERE  tblGuesstimateLines.GuesstimateLineId IN (" + FormatIdList(GuesstimateLineIds) + ")"

        Sql = Sql + "  GROUP BY tblGuesstimates.GuesstimateId, tblGuesstimates.CustomerGroupId, tblGuesstimates.CustomerId, tblGuesstimates.DueDate, "
        Sql = Sql + " tblGuesstimates.Comments, qryCustomers.Name, qryCustomers.Address, qryCustomers.City, qryCustomers.State, qryCustomers.ZipCode,"
        Sql = Sql + " tblCustomerGroups.Name,  tblGuesstimates.Reference, tblGuesstimates.CreatedBy,  " _
                  + " tblGuesstimateLines.Name, tblGuesstimateLines.BoxCode, tblGuesstimateLines.Boxes, " _
                  + " tblGuesstimateLines.GuesstimateLineId, tblGuesstimateLines.Pack, tblGuesstimateLines.Stems"
        ' Ordered by product name first, so lines for the same product from different guesstimates
        ' sit together.
        Sql = Sql + " ORDER BY tblGuesstimateLines.Name, GuesstimateId"
        Return GetDataTable(Sql)
    End Function

    ''' <summary>
    ''' Get flower needs
    ''' </summary>
    ''' <param name="Columns">Columns to show</param>
    ''' <param name="GuesstimateLineIds">string with lineids separate by commas</param>
    ''' <param name="SortBy">Field to sort by</param>
    ''' <param name="SortMode">Sort mode</param>
    ''' <returns>Flower needs</returns>
    Public Function GetGuesstimateFlowerNeeds(ByVal Columns As String, ByVal GuesstimateLineIds As String, ByVal SortBy As String, ByVal SortMode As String) As DataTable
        Dim sql As String
        ' The same quoted column list is used for SELECT and GROUP BY, so every chosen column is a
        ' grouping key and TotalStems is summed per combination. For example, Columns "Flower,
        ' Color" gives one row per flower and colour across the given lines. SortBy should be
        ' drawn from those columns.
        Dim ColumnsTotal As String = FormatIdentifierList(Columns)
        Dim GroupBy As String = ColumnsTotal

        sql = "SELECT " + ColumnsTotal
        sql = sql + ", SUM(TotalStems) AS TotalStems"
        sql = sql + " FROM qryFlowerNeedsGuesstimate WHERE "
        sql = sql + "  GuesstimateLineId IN (" + FormatIdList(GuesstimateLineIds) + ")"
        sql = sql + " GROUP BY " + GroupBy
        sql = sql + " ORDER BY " + FormatIdentifierList(SortBy) + " " + FormatSortMode(SortMode)
        Return GetDataTable(sql)
    End Function

    ''' <summary>
    ''' Get Hardgood needs
    ''' </summary>
    ''' <param name="Columns">Columns to show</param>
    ''' <param name="GuesstimateLineIds">String with the selected guesstimate line ids separated by commas</param>
    ''' <param name="SortBy">Field to sort by</param>
    ''' <param name="SortMode">Sort mode</param>
    ''' <returns>Datatable with the hardgood need report</returns>
    Public Function GetGuesstimateHardgoodNeeds(ByVal Columns As String, ByVal GuesstimateLineIds As String, ByVal SortBy As String, ByVal SortMode As String) As DataTable
        Dim sql As String
        ' Same shape as the flower-needs query but over qryHardgoodNeedsGuesstimate, summing
        ' TotalQuantity per combination of the chosen columns for the given lines.
        Dim ColumnsTotal As String = FormatIdentifierList(Columns)
        Dim GroupBy As String = ColumnsTotal

        sql = "SELECT " + ColumnsTotal
        sql = sql + ", SUM(TotalQuantity) AS TotalQuantity"
        sql = sql + " FROM qryHardgoodNeedsGuesstimate WHERE "
        sql = sql + " GuesstimateLineId IN (" + FormatIdList(GuesstimateLineIds) + ")"
        sql = sql + " GROUP BY " + GroupBy
        sql = sql + " ORDER BY " + FormatIdentifierList(SortBy) + " " + FormatSortMode(SortMode)
        Return GetDataTable(sql)
    End Function

    ''' <summary>
    '''     Get in which guesstimates a product is already used
    ''' </summary>
    ''' <param name="GuesstimateLine">Comma separated guesstimateline ids</param>
    ''' <returns>Datatable with the guesstimates</returns>
    Public Function GetProductInGuesstimate(ByVal GuesstimateLine As String) As DataTable
        Dim Sql As String

        ' Returns the stored line rows for the given comma-separated ids, the same rows as the
        ' string overload of GetGuesstimateLines. An empty or non-numeric list throws in
        ' FormatIdList before any query runs.
        Sql = " SELECT * from tblGuesstimateLines"
        Sql = Sql + " WHERE GuesstimateLineId In (" + FormatIdList(GuesstimateLine) + ")"
        Return GetDataTable(Sql)
    End Function

    ''' <summary>
    ''' Overload that takes a comma-separated list of line ids instead of a guesstimate id. It
    ''' returns only the tblGuesstimateLines columns, without the header fields and computed columns
    ''' of the other overload.
    ''' </summary>
    Public Function GetGuesstimateLines(ByVal GuesstimateLineIds As String) As DataTable
        Dim Sql As String

        Sql = " SELECT * from tblGuesstimateLines"
        Sql = Sql + " WHERE GuesstimateLineId IN (" + FormatIdList(GuesstimateLineIds) + ")"
        Return GetDataTable(Sql)
    End Function

    ''' <summary>
    ''' Sums for one line against the order lines linked to it through
    ''' tblGuesstimateLinesAndOrderLines. Each linked order line repeats the guesstimate line row,
    ''' so dividing its sums by count(*) recovers the line's own values.
    ''' </summary>
    Public Function GetGuesstimateBunchesAndBoxes(ByVal GuesstimateLineId As Integer) As DataTable
        Dim Sql As String

        Sql = "SELECT ISNULL(SUM(tblOrderLines.Boxes),0) as BoxesInOrders, "
        ' For a line with Boxes 10 and Bunches 12 linked to order lines of 3 and 4 boxes, count(*)
        ' is 2 and 20/2 gives back 10. That yields BoxesInOrders 7, AvailableBoxes 3, Bunches 12
        ' and BunchesInGuestimate 120. With no links, the right outer join still yields one row
        ' with NULL order boxes, so BoxesInOrders is 0 and AvailableBoxes is 10.
        Sql = Sql + " ISNULL(((SUM(tblGuesstimateLines.Boxes)/count(*)) - ISNULL(SUM(tblOrderLines.Boxes),0)),0) as AvailableBoxes,"
        Sql = Sql + "  ISNULL(SUM(tblGuesstimateLines.Boxes)/count(*),0) as BoxesInGuestimate,"
        Sql = Sql + "  ISNULL(SUM(tblGuesstimateLines.Bunches)/count(*),0) as Bunches,"
        Sql = Sql + "  ISNULL(((SUM(tblGuesstimateLines.Bunches)/count(*)) * (SUM(tblGuesstimateLines.Boxes)/count(*))),0) as BunchesInGuestimate"
        Sql = Sql + " FROM  tblOrders INNER JOIN"
        Sql = Sql + " tblOrderLines ON tblOrders.OrderId = tblOrderLines.OrderId INNER JOIN"
        Sql = Sql + " tblGuesstimateLinesAndOrderLines ON tblOrderLines.LineId = tblGuesstimateLinesAndOrderLines.OrderLineId RIGHT OUTER JOIN"
        Sql = Sql + " tblGuesstimateLines ON tblGuesstimateLinesAndOrderLines.GuesstimateLineId = tblGuesstimateLines.GuesstimateLineId"
        Sql = Sql + " WHERE(tblGuesstimateLines.GuesstimateLineId = " + GuesstimateLineId.ToString + ")"
        Return GetDataTable(Sql)
    End Function

End Class
