Imports System.Data.SqlClient

''' <summary>
''' Data access for the sales area: quotes and quote lines, box and carrier changes on orders with a
''' change-log row for each, PO lookups, and invoice and order listings. Each method opens and
''' closes its own SqlConnection. GetOrderLine is the exception, because it can run on a command the
''' caller supplies. Write methods report success as True or False. Read methods return a DataTable,
''' a DataRow or a count.
''' </summary>
Public Class DataManagerSales
    Inherits DataManagerCommon

    ''' <summary>
    ''' Two pack unit labels, at indexes 0 and 1.
    ''' </summary>
    Public Shared PackUnits() As String = {"Bunches", "Stems"}


    ''' <summary>
    ''' SalesProgramCode and SalesProgram are parallel arrays matched by index: 0 is "PB"/"Prebook",
    ''' 1 is "SO"/"Standing", 2 is "OM"/"Open Market". Any entry added, removed or reordered in one
    ''' must be mirrored in the other at the same position.
    ''' </summary>
    Public Shared SalesProgramCode() As String = {"PB", "SO", "OM"}
    Public Shared SalesProgram() As String = {"Prebook", "Standing", "Open Market"}

    ''' <summary>
    ''' Passes the connection string to the base class, with an empty string as the second argument.
    ''' </summary>
    Public Sub New(ByVal ConnectionString As String)

        MyBase.New(ConnectionString, "")

    End Sub

    ''' <summary>
    ''' Runs a parameterized query on a new connection and returns the rows, or an empty table when
    ''' nothing matches. The Using blocks dispose the adapter, command and connection in reverse
    ''' order even when Fill throws. The exception is not caught, so it reaches the caller. Passing
    ''' no parameters adds nothing to the command.
    ''' </summary>
    Private Function GetDataTableWithParameters(ByVal query As String, ByVal ParamArray parameters() As SqlParameter) As DataTable
        Dim table As New DataTable
        Using cnn As New SqlConnection(MyBase.ConnectionString)
            Using cmd As New SqlCommand(query, cnn)
                ' A SqlParameter can belong to only one command's collection at a time, so callers
                ' must build new parameter objects for every call rather than reuse old ones.
                cmd.Parameters.AddRange(parameters)
                Using da As New SqlDataAdapter(cmd)
                    ' The connection is never opened explicitly: Fill opens a closed connection
                    ' itself and closes it again when it finishes.
                    da.Fill(table)
                End Using
            End Using
        End Using
        Return table
    End Function

    ''' <summary>
    ''' Rewrites the caller's variable in place, through ByRef, into a SQL literal ready to
    ''' concatenate. An empty string becomes the unquoted keyword NULL; VB's = treats Nothing as
    ''' equal to "", so Nothing also becomes NULL. Any other text is wrapped in single quotes. Call
    ''' it exactly once per value, because a second call would quote the already quoted text again.
    ''' </summary>
    Private Sub FormatToSQL(ByRef Value As String)
        If Value = "" Then
            Value = "NULL"
        Else
            ' Apostrophes are swapped for backticks rather than doubled, so the stored text
            ' differs from the input: O'Brien becomes 'O`Brien' and is saved as O`Brien.
            Value = "'" & Value.Replace("'", "`") & "'"
        End If

    End Sub

    ''' <summary>
    ''' Inserts a quote header and returns the new QuoteId and QuoteNumber through the ByRef
    ''' arguments. Both ids are fetched before the Try, so anything GetNextID raises reaches the
    ''' caller instead of turning into False. The ids stay in the caller's variables even when the
    ''' INSERT later fails and the method returns False.
    ''' </summary>
    Public Function InsertQuote(ByRef QuoteId As Integer, ByRef QuoteNumber As Integer, ByVal CompanyId As Integer, _
                              ByVal CustomerId As Integer, ByVal QuoteName As String, ByVal Comments As String, ByVal CreatedBy As String) As Boolean
        Dim qry As String
        Dim successful As Boolean = False
        Dim cnn As New SqlConnection(MyBase.ConnectionString)
        Dim cmd As New SqlCommand
        'Getting the next id
        QuoteId = GetNextID("tblQuotes", "QuoteId")
        ' QuoteNumber is requested with the CompanyId column and value as extra arguments, while
        ' QuoteId is requested across the whole table.
        QuoteNumber = GetNextID("tblQuotes", "QuoteNumber", "CompanyId", CompanyId.ToString)
        ' From here on, QuoteName, Comments and CreatedBy hold finished literals such as 'Spring
        ' mix' or NULL. They are appended below without further quoting.
        FormatToSQL(QuoteName)
        FormatToSQL(Comments)
        FormatToSQL(CreatedBy)
        Try

            'Open the connection
            cnn.Open()

            'Set the SqlCommand object properties
            cmd.Connection = cnn
            ' The values are appended in the same order as the column list. For example, ids 7, 3,
            ' 1 and 12 with name "Spring" and empty comments produce VALUES
            ' (7,3,1,12,'Spring',NULL,GETDATE(),'user').
            cmd.CommandType = CommandType.Text

            'Set the query
            qry = "INSERT INTO tblQuotes (QuoteId, QuoteNumber, CompanyId, CustomerId"
            qry &= ", Name, Comments, DateCreated, CreatedBy) VALUES ("
            qry &= QuoteId.ToString & ","
            qry &= QuoteNumber.ToString & ","
            qry &= CompanyId.ToString & ","
            qry &= CustomerId.ToString & ","
            qry &= QuoteName & ","
            qry &= Comments & ","
            ' DateCreated is taken from the database server's clock, not from the client machine.
            qry &= "GETDATE(),"
            qry &= CreatedBy
            qry &= ")"
            cmd.CommandText = qry
            cmd.ExecuteNonQuery()

            successful = True

        Catch ex As Exception

            ' Every exception, whether from Open or from the INSERT, collapses to False, and its
            ' details are discarded.
            successful = False

        Finally

            'Close the connection
            cnn.Close()
            ' Close does nothing when Open never succeeded, so this Finally block runs the same
            ' way after any failure.
            cmd.Dispose()
            cnn.Dispose()

        End Try

        Return successful

    End Function

    ''' <summary>
    ''' Changes only the customer, name and comments of an existing quote. QuoteNumber, CompanyId,
    ''' DateCreated and CreatedBy in the row are left as they were. If QuoteId matches no row,
    ''' ExecuteNonQuery affects zero rows and the method still returns True.
    ''' </summary>
    Public Function UpdateQuote(ByVal QuoteId As Integer, ByVal CustomerId As Integer, ByVal QuoteName As String, ByVal Comments As String, _
                                ByVal CreatedBy As String) As Boolean
        Dim qry As String
        Dim successful As Boolean = False
        Dim cnn As New SqlConnection(MyBase.ConnectionString)
        Dim cmd As New SqlCommand

        ' An empty name or comment is written as NULL, which clears the column rather than storing
        ' an empty string.
        FormatToSQL(QuoteName)
        FormatToSQL(Comments)

        Try

            'Open the connection
            cnn.Open()

            'Set the SqlCommand object properties
            cmd.Connection = cnn
            cmd.CommandType = CommandType.Text

            'Set the query
            qry = "UPDATE tblQuotes SET "
            qry &= "CustomerId = " & CustomerId.ToString & ","
            qry &= "Name = " & QuoteName & ","
            qry &= "Comments = " & Comments
            ' The WHERE clause filters on QuoteId alone, so at most the row with that key is
            ' changed.
            qry &= " WHERE QuoteId = " & QuoteId.ToString

            cmd.CommandText = qry
            cmd.ExecuteNonQuery()

            successful = True

        Catch ex As Exception

            successful = False

        Finally

            'Close the connection
            cnn.Close()
            cmd.Dispose()
            cnn.Dispose()

        End Try

        Return successful

    End Function

    ''' <summary>
    ''' Inserts one product line under a quote and returns the new LineId through ByRef. LineId is
    ''' fetched before the Try, so the caller's variable is set even when the INSERT fails.
    ''' ProductId is an enum and is stored as its underlying integer. The signature lists SeasonId
    ''' before QuoteTypeId and Approved, but the statement writes them in column-list order.
    ''' </summary>
    Public Function InsertProductQuote(ByRef LineId As Integer, ByVal QuoteId As Integer, ByRef ProductId As DataManagerProducts.ProductTypes, _
                                ByVal RecipeId As Integer, ByVal Name As String, ByVal BoxCode As String, ByVal Pack As Integer, ByVal Stems As Integer, _
                                ByVal IsCombo As Integer, ByVal FlowersCost As Single, ByVal FlowersTransferCost As Single, ByVal HardgoodsCost As Single, ByVal Shrinkage As Single, ByVal PackingCost As Single, _
                                ByVal DirectLabor As Single, ByVal NetMargin As Single, ByVal Overhead As Single, ByVal FOBPrice As Single, ByVal Freight As Single, _
                                ByVal SeasonId As Integer, ByVal QuoteTypeId As Integer, ByVal Approved As Integer) As Boolean
        Dim qry As String
        Dim successful As Boolean = False
        Dim cnn As New SqlConnection(MyBase.ConnectionString)
        Dim cmd As New SqlCommand

        FormatToSQL(Name)
        FormatToSQL(BoxCode)

        'Getting the next id
        LineId = GetNextID("tblQuoteLines", "LineId")

        Try

            'Open the connection
            cnn.Open()

            'Set the SqlCommand object properties
            cmd.Connection = cnn
            cmd.CommandType = CommandType.Text

            'Set the query
            qry = "INSERT INTO tblQuoteLines (LineId, QuoteId, ProductId, RecipeId, Name"
            ' The positions in this column list must match the append order below. SeasonId is
            ' last here, and the value appends end with SeasonId to match.
            qry &= ", BoxCode, Pack, Stems, IsCombo, FlowersCost, FlowersTransferCost, HardgoodsCost, Shrinkage, PackingCost, DirectLabor, NetMargin, Overhead, FOBPrice, Freight, QuoteTypeId, Approved, SeasonId) VALUES ("
            qry &= LineId.ToString & ","
            qry &= QuoteId.ToString & ","
            ' CInt on the enum yields its underlying numeric value, which is what the ProductId
            ' column stores.
            qry &= CInt(ProductId).ToString & ","
            qry &= RecipeId.ToString & ","
            qry &= Name & ","
            qry &= BoxCode & ","
            qry &= Pack.ToString & ","
            qry &= Stems.ToString & ","
            qry &= IsCombo.ToString & ","
            ' Single values are formatted with InvariantCulture so the decimal separator is always
            ' a period. Under a culture that uses commas, 1.25 would otherwise print as 1,25,
            ' which SQL would read as two separate values and the column count would no longer
            ' match.
            qry &= FlowersCost.ToString(System.Globalization.CultureInfo.InvariantCulture) & ","
            qry &= FlowersTransferCost.ToString(System.Globalization.CultureInfo.InvariantCulture) & ","
            qry &= HardgoodsCost.ToString(System.Globalization.CultureInfo.InvariantCulture) & ","
            qry &= Shrinkage.ToString(System.Globalization.CultureInfo.InvariantCulture) & ","
            qry &= PackingCost.ToString(System.Globalization.CultureInfo.InvariantCulture) & ","
            qry &= DirectLabor.ToString(System.Globalization.CultureInfo.InvariantCulture) & ","
            qry &= NetMargin.ToString(System.Globalization.CultureInfo.InvariantCulture) & ","
            qry &= Overhead.ToString(System.Globalization.CultureInfo.InvariantCulture) & ","
            qry &= FOBPrice.ToString(System.Globalization.CultureInfo.InvariantCulture) & ","
            qry &= Freight.ToString(System.Globalization.CultureInfo.InvariantCulture) & ","
            qry &= QuoteTypeId.ToString & ","
            qry &= Approved.ToString & ","
            qry &= SeasonId.ToString
            qry &= ")"

            cmd.CommandText = qry
            cmd.ExecuteNonQuery()

            successful = True

        Catch ex As Exception

            successful = False

        Finally

            'Close the connection
            cnn.Close()
            cmd.Dispose()
            cnn.Dispose()

        End Try

        Return successful

    End Function

    ''' <summary>
    ''' Overwrites every data column of an existing quote line in one statement. Callers must
    ''' therefore pass the current value of each field they do not mean to change. QuoteId is not in
    ''' the SET list, so a line cannot be moved to another quote here.
    ''' </summary>
    Public Function UpdateProductQuote(ByVal LineId As Integer, ByRef ProductId As DataManagerProducts.ProductTypes, _
                                ByVal RecipeId As Integer, ByVal Name As String, ByVal BoxCode As String, ByVal Pack As Integer, ByVal Stems As Integer, _
                                ByVal IsCombo As Integer, ByVal FlowersCost As Single, ByVal FlowersTransferCost As Single, ByVal HardgoodsCost As Single, ByVal Shrinkage As Single, ByVal PackingCost As Single, _
                                ByVal DirectLabor As Single, ByVal NetMargin As Single, ByVal Overhead As Single, ByVal FOBPrice As Single, ByVal Freight As Single, _
                                ByVal SeasonId As Integer, ByVal QuoteTypeId As Integer, ByVal Approved As Integer) As Boolean
        Dim qry As String
        Dim successful As Boolean = False
        Dim cnn As New SqlConnection(MyBase.ConnectionString)
        Dim cmd As New SqlCommand

        FormatToSQL(Name)
        FormatToSQL(BoxCode)

        Try

            'Open the connection
            cnn.Open()

            'Set the SqlCommand object properties
            cmd.Connection = cnn
            cmd.CommandType = CommandType.Text

            'Set the query
            qry = "UPDATE tblQuoteLines SET"
            ' The enum is cast to its integer value, exactly as InsertProductQuote stores it.
            qry &= " ProductId = " & CInt(ProductId).ToString & ","
            qry &= " RecipeId = " & RecipeId.ToString & ","
            qry &= " Name = " & Name & ","
            qry &= " BoxCode = " & BoxCode & ","
            qry &= " Pack = " & Pack.ToString & ","
            qry &= " Stems = " & Stems.ToString & ","
            qry &= " IsCombo = " & IsCombo.ToString & ","
            ' Invariant formatting keeps the period as the decimal separator, matching what
            ' InsertProductQuote writes.
            qry &= " FlowersCost = " & FlowersCost.ToString(System.Globalization.CultureInfo.InvariantCulture) & ","
            qry &= " FlowersTransferCost = " & FlowersTransferCost.ToString(System.Globalization.CultureInfo.InvariantCulture) & ","
            qry &= " HardgoodsCost = " & HardgoodsCost.ToString(System.Globalization.CultureInfo.InvariantCulture) & ","
            qry &= " Shrinkage = " & Shrinkage.ToString(System.Globalization.CultureInfo.InvariantCulture) & ","
            qry &= " PackingCost = " & PackingCost.ToString(System.Globalization.CultureInfo.InvariantCulture) & ","
            qry &= " DirectLabor = " & DirectLabor.ToString(System.Globalization.CultureInfo.InvariantCulture) & ","
            qry &= " NetMargin = " & NetMargin.ToString(System.Globalization.CultureInfo.InvariantCulture) & ","
            qry &= " Overhead = " & Overhead.ToString(System.Globalization.CultureInfo.InvariantCulture) & ","
            qry &= " FOBPrice = " & FOBPrice.ToString(System.Globalization.CultureInfo.InvariantCulture) & ","
            qry &= " Freight = " & Freight.ToString(System.Globalization.CultureInfo.InvariantCulture) & ","
            qry &= " QuoteTypeId = " & QuoteTypeId.ToString & ","
            qry &= " Approved = " & Approved.ToString & ","
            qry &= " SeasonId = " & SeasonId.ToString
            ' A LineId that matches nothing updates zero rows, and the method still returns True.
            qry &= " WHERE LineId = " & LineId.ToString
            cmd.CommandText = qry
            cmd.ExecuteNonQuery()

            successful = True

        Catch ex As Exception

            successful = False

        Finally

            'Close the connection
            cnn.Close()
            cmd.Dispose()
            cnn.Dispose()

        End Try

        Return successful

    End Function

    ''' <summary>
    ''' Returns every column of the quote row, or an empty table when the id is not found.
    ''' </summary>
    Public Function GetQuote(ByVal QuoteId As Integer) As DataTable

        Dim query As String

        ' QuoteId is an Integer, so its ToString output is a plain number.
        query = "SELECT * FROM tblQuotes WHERE QuoteId = " & QuoteId.ToString

        Return GetDataTable(query)

    End Function

    ''' <summary>
    ''' Lists a company's quotes with one row per quote and a count of its lines. CustomerId and
    ''' SalesPersonId use -1 to mean no filter. DateFrom is always applied and DateTo only when it
    ''' is not empty. Date text is sent as parameters, while the integer filters are concatenated
    ''' directly.
    ''' </summary>
    Public Function GetQuotes(ByVal CompanyId As Integer, ByVal CustomerId As Integer, ByVal SalesPersonId As Integer, _
                              ByVal DateFrom As String, ByVal DateTo As String, ByVal SortBy As String, ByVal SortMode As String) As DataTable

        Dim query As String
        Dim table As DataTable

        query = "SELECT tblQuotes.QuoteId, tblQuotes.QuoteNumber, tblQuotes.CompanyId, tblQuotes.CustomerId, tblQuotes.Name, "
        query &= "tblQuotes.DateCreated, tblQuotes.CreatedBy, qryCustomers.Name AS Customer, "
        ' COUNT(tblQuoteLines.LineId) ignores the NULLs produced by the LEFT OUTER JOIN, so a
        ' quote with no lines still appears, with TotalProducts 0.
        query &= "qryCustomers.SalespersonId, COUNT(tblQuoteLines.LineId) AS TotalProducts "
        query &= "FROM tblQuotes INNER JOIN "
        ' The INNER JOIN to qryCustomers drops any quote whose CustomerId has no row in
        ' qryCustomers.
        query &= "qryCustomers ON tblQuotes.CustomerId = qryCustomers.CustomerId LEFT OUTER JOIN "
        query &= "tblQuoteLines ON tblQuotes.QuoteId = tblQuoteLines.QuoteId "

        query &= " WHERE tblQuotes.CompanyId = " & CompanyId.ToString
        If CustomerId <> -1 Then
            query &= " AND tblQuotes.CustomerId = " & CustomerId.ToString
        End If
        If SalesPersonId <> -1 Then
            ' A salesperson filter keeps only quotes for customers linked to that user in
            ' tblCustomersAndUsers.
            query &= " AND tblQuotes.CustomerId IN (SELECT CustomerId FROM tblCustomersAndUsers WHERE UserId = " & SalesPersonId.ToString & ") "
        End If
        Dim parameters As New List(Of SqlParameter)
        query &= " AND tblQuotes.DateCreated >= @DateFrom "
        ' The time suffixes widen the date strings to whole days: a date D becomes "D 12:00 AM" as
        ' the start and "D 11:59 PM" as the end.
        parameters.Add(New SqlParameter("@DateFrom", DateFrom & " 12:00 AM"))
        If DateTo <> "" Then
            query &= " AND tblQuotes.DateCreated <= @DateTo "
            parameters.Add(New SqlParameter("@DateTo", DateTo & " 11:59 PM"))
        End If
        ' Every non-aggregated column in the SELECT must also appear in this GROUP BY. A column
        ' added to the select list has to be added here as well.
        query &= "GROUP BY tblQuotes.QuoteId, tblQuotes.QuoteNumber, tblQuotes.CompanyId, tblQuotes.CustomerId, tblQuotes.Name, "
        query &= "tblQuotes.DateCreated, tblQuotes.CreatedBy, qryCustomers.Name, qryCustomers.SalespersonId "
        ' The text built from SortBy and SortMode is appended last, after GROUP BY, because ORDER
        ' BY must come at the end of the statement.
        query &= OrderByClause(SortBy, SortMode)

        table = GetDataTableWithParameters(query, parameters.ToArray())

        Return table

    End Function

    ''' <summary>
    ''' Returns the lines of a quote, sorted by LineId, with the season name and a computed
    ''' DirectCost. DirectCost is FlowersCost + Shrinkage + HardgoodsCost + PackingCost +
    ''' DirectLabor. FlowersTransferCost, Overhead, NetMargin and Freight are not part of it. For
    ''' example, 2.00 + 0.10 + 0.50 + 0.30 + 0.40 gives 3.30. If any of the five is NULL, the SQL
    ''' sum is NULL.
    ''' </summary>
    Public Function GetQuoteLines(ByVal QuoteId As Integer) As DataTable

        Dim query As String

        query = "SELECT tblQuoteLines.*, tblSeasons.Name AS Season,"
        query &= " (tblQuoteLines.FlowersCost + tblQuoteLines.Shrinkage + tblQuoteLines.HardgoodsCost"
        query &= " + tblQuoteLines.PackingCost + tblQuoteLines.DirectLabor) AS DirectCost"
        ' The INNER JOIN to tblSeasons leaves out lines whose SeasonId has no matching season row.
        query &= " FROM tblQuoteLines INNER JOIN tblSeasons ON tblQuoteLines.SeasonId = tblSeasons.SeasonId"
        query &= " WHERE QuoteId = " & QuoteId.ToString
        query &= " ORDER BY LineId"
        Return GetDataTable(query)

    End Function

    ''' <summary>
    ''' Deletes a quote line after first clearing every order-line reference to it. Both statements
    ''' run in one transaction, so either both take effect or neither does. Returns False on any
    ''' failure.
    ''' </summary>
    Public Function DeleteQuoteLine(ByVal LineId As Integer) As Boolean

        Dim successful As Boolean
        Dim query As String = ""
        Dim cnn As New SqlConnection(MyBase.ConnectionString)
        Dim cmd As New SqlCommand
        ' The transaction variable starts as Nothing. If Open fails, BeginTransaction never runs,
        ' so the Catch and Finally blocks test it before calling Rollback or Dispose.
        Dim tran As SqlTransaction

        Try

            'Open the connection
            cnn.Open()

            'Set the SqlCommand object properties
            cmd.Connection = cnn

            'Begin the transaction
            tran = cnn.BeginTransaction()

            'Set the transaction to the command object
            cmd.Transaction = tran

            'Setting the update statements
            query = "UPDATE tblOrderLines SET QuoteLineId = NULL WHERE QuoteLineId = " & LineId.ToString
            ' The references are cleared before the DELETE so that no order line keeps pointing at
            ' the removed LineId.
            cmd.CommandText = query
            cmd.ExecuteNonQuery()

            query = "DELETE FROM tblQuoteLines WHERE LineId = " & LineId.ToString
            cmd.CommandText = query
            cmd.ExecuteNonQuery()

            'Commit the transaction
            tran.Commit()
            ' The flag is set only after Commit succeeds. A failure on Commit itself goes to Catch
            ' and returns False.
            successful = True

        Catch ex As Exception

            'Rollback the transaction
            If tran IsNot Nothing Then tran.Rollback()
            successful = False

        Finally

            'Close and dispose of command and connection
            cnn.Close()
            If tran IsNot Nothing Then tran.Dispose()
            cmd.Dispose()
            cnn.Dispose()

        End Try

        Return successful

    End Function

    ''' <summary>
    ''' LineId here is an order line in tblOrderLines, not a quote line. The method reads the line's
    ''' current box, order id and product, then updates BoxCode and writes a 'Box' change-log row in
    ''' one transaction. If no line matches, dt.Rows(0) throws, and the Catch turns that into False.
    ''' </summary>
    Public Function UpdateBox(ByVal LineId As Integer, ByVal BoxCode As String, ByVal ChangedBy As String) As Boolean
        Dim qry As String
        Dim dt As New DataTable
        Dim successful As Boolean = False
        Dim cnn As New SqlConnection(MyBase.ConnectionString)
        Dim cmd As New SqlCommand
        Dim tran As SqlTransaction
        Dim da As SqlDataAdapter
        Dim OrderId As String
        Dim OldBox As String
        Dim Product As String
        ' The timestamp uses the unseparated yyyyMMdd form, which SQL Server reads the same way
        ' under any language or date-format setting. Seconds are dropped. It comes from the
        ' application's clock at the start of the call, unlike GETDATE() in InsertQuote.
        Dim ChangeDate As String = Date.Now().ToString("yyyyMMdd HH:mm", System.Globalization.CultureInfo.InvariantCulture)

        Try

            'Open the connection
            cnn.Open()

            'Set the SqlCommand object properties
            qry = "SELECT OrderId, BoxCode, ProductId, RecipeId FROM tblOrderLines WHERE LineId = " & LineId.ToString()
            da = New SqlDataAdapter(qry, cnn)
            da.Fill(dt)
            ' CStr throws on a DBNull column value, so a line with a NULL BoxCode or OrderId ends
            ' in the Catch and returns False.
            OldBox = CStr(dt.Rows(0)("BoxCode")).Trim
            OrderId = CStr(dt.Rows(0)("OrderId")).Trim
            ' Builds the product label for the log from the product code, indexed by the ProductId
            ' value, a hyphen and the recipe padded to at least five digits. RecipeId 42 gives
            ' "00042", and 1234567 stays "1234567".
            Product = DataManagerProducts.ProductCodes(CInt(dt.Rows(0)("ProductId"))) & "-" & Format(dt.Rows(0)("RecipeId"), "#00000")

            'Begin the transaction
            tran = cnn.BeginTransaction()

            cmd.Connection = cnn
            cmd.CommandType = CommandType.Text
            'Set the transaction to the command object
            cmd.Transaction = tran

            'Set the query to update the tblOrderLines
            qry = "UPDATE tblOrderLines SET BoxCode = @BoxCode"
            qry &= " WHERE LineId = " & LineId.ToString
            ' If() turns a Nothing BoxCode into an empty string, so the parameter always carries a
            ' value.
            cmd.Parameters.AddWithValue("@BoxCode", If(BoxCode, ""))

            cmd.CommandText = qry
            cmd.ExecuteNonQuery()

            'Insert into tblOrdersAndChanges
            qry = "INSERT INTO tblOrdersAndChanges (OrderId, ChangedBy, "
            qry &= "FieldName, OldValue, NewValue, Product, LogDate) VALUES ("
            ' OrderId already holds text from CStr. It is placed in the statement unquoted, so it
            ' must be numeric.
            qry &= OrderId.ToString & ","
            ' The same command object runs both statements, so parameters accumulate on it.
            ' @BoxCode, added for the UPDATE, is reused here as NewValue, and every new parameter
            ' name must be distinct from those already added.
            qry &= "@ChangedBy,"
            qry &= "'Box',"
            qry &= "@OldBox,"
            qry &= "@BoxCode,"
            qry &= "@Product,"
            qry &= "'" & ChangeDate & "'"
            qry &= ")"
            cmd.Parameters.AddWithValue("@ChangedBy", ChangedBy.ToString)
            cmd.Parameters.AddWithValue("@OldBox", OldBox)
            cmd.Parameters.AddWithValue("@Product", Product)

            cmd.CommandText = qry
            cmd.ExecuteNonQuery()

            'Commit the transaction
            tran.Commit()
            successful = True

        Catch ex As Exception

            'Rollback the transaction
            If tran IsNot Nothing Then tran.Rollback()
            successful = False

        Finally

            'Close and dispose of command and connection
            If da IsNot Nothing Then da.Dispose()
            cnn.Close()
            If tran IsNot Nothing Then tran.Dispose()
            cmd.Dispose()
            cnn.Dispose()

        End Try

        Return successful

    End Function

    ''' <summary>
    ''' Sets the carrier of an order and logs the change in one transaction. The old carrier's name
    ''' comes from qryOrders and the new one from the Carrier argument, so the caller must pass the
    ''' name that belongs to CarrierId. Unlike UpdateBox, the log row here has no Product value.
    ''' </summary>
    Public Function UpdateCarrier(ByVal OrderId As Integer, ByVal CarrierId As Integer, ByVal Carrier As String, _
                                   ByVal ChangedBy As String) As Boolean
        Dim qry As String
        Dim dt As New DataTable
        Dim successful As Boolean = False
        Dim cnn As New SqlConnection(MyBase.ConnectionString)
        Dim cmd As New SqlCommand
        Dim tran As SqlTransaction
        Dim da As SqlDataAdapter
        Dim oldCarrierId As Integer
        Dim oldCarrier As String
        Dim ChangeDate As String = Date.Now().ToString("yyyyMMdd HH:mm", System.Globalization.CultureInfo.InvariantCulture)

        Try

            'Open the connection
            cnn.Open()

            'Set the SqlCommand object properties
            qry = "SELECT CarrierId, Carrier FROM qryOrders WHERE OrderId = " & OrderId.ToString
            da = New SqlDataAdapter(qry, cnn)
            da.Fill(dt)
            ' A NULL CarrierId makes CStr throw, and a non-numeric value makes CInt throw. Either
            ' way, no UPDATE runs and the result is False.
            oldCarrierId = CInt(CStr(dt.Rows(0)("CarrierId")).Trim)
            oldCarrier = CStr(dt.Rows(0)("Carrier")).Trim

            'Begin the transaction
            tran = cnn.BeginTransaction()

            cmd.Connection = cnn
            cmd.CommandType = CommandType.Text
            'Set the transaction to the command object
            cmd.Transaction = tran

            'Set the query to update the tblOrders
            qry = "UPDATE tblOrders SET CarrierId = " & CarrierId.ToString
            qry &= " WHERE OrderId = " & OrderId.ToString
            cmd.CommandText = qry
            cmd.ExecuteNonQuery()

            'Insert into tblOrdersAndChanges
            qry = "INSERT INTO tblOrdersAndChanges (OrderId, ChangedBy, "
            qry &= "FieldName, OldValue, NewValue, LogDate) VALUES ("
            qry &= OrderId.ToString & ","
            qry &= "@ChangedBy,"
            qry &= "'Carrier',"
            qry &= "@OldCarrier,"
            qry &= "@Carrier,"
            qry &= "'" & ChangeDate & "'"
            qry &= ")"
            cmd.Parameters.AddWithValue("@ChangedBy", ChangedBy.ToString)
            cmd.Parameters.AddWithValue("@OldCarrier", oldCarrier)
            ' A Nothing Carrier is logged as an empty string instead of leaving the parameter
            ' without a value.
            cmd.Parameters.AddWithValue("@Carrier", If(Carrier, ""))
            cmd.CommandText = qry
            cmd.ExecuteNonQuery()

            'Commit the transaction
            tran.Commit()
            successful = True

        Catch ex As Exception

            'Rollback the transaction
            If tran IsNot Nothing Then tran.Rollback()
            successful = False

        Finally

            'Close and dispose of command and connection
            If da IsNot Nothing Then da.Dispose()
            cnn.Close()
            If tran IsNot Nothing Then tran.Dispose()
            cmd.Dispose()
            cnn.Dispose()

        End Try

        Return successful

    End Function

    ''' <summary>
    ''' Returns True when at least one order of this company and customer already has the PO number
    ''' on the given due date. There is no Try, so query errors reach the caller. DueDate is sent as
    ''' a string parameter, with Nothing turned into "", and the server converts it for the
    ''' comparison.
    ''' </summary>
    Public Function FindPO(ByVal CompanyId As Integer, ByVal CustomerId As Integer, ByVal DueDate As String, ByVal PONumber As String) As Boolean

        Dim query As String
        Dim Table As New DataTable
        query = "SELECT PONumber FROM tblOrders"
        query &= " WHERE PONumber = " & FormatSQLString(PONumber)
        query &= " AND CustomerId = " & CustomerId.ToString
        query &= " AND DueDate = @DueDate"
        query &= " AND CompanyId = " & CompanyId.ToString
        Table = GetDataTableWithParameters(query, New SqlParameter("@DueDate", If(DueDate, "")))

        ' Only whether a row exists matters; the PO value that comes back is not read.
        If Table.Rows.Count = 0 Then
            Return False
        Else
            Return True
        End If

    End Function

    ''' <summary>
    ''' Lists orders from qryOrders that are released for local invoicing. CustomerId and
    ''' SalesPersonId use -1 for no filter. SaleTypeId is skipped for any negative value. The
    ''' due-date range is always bounded below and is bounded above only when DueDateTo is not
    ''' empty.
    ''' </summary>
    Public Function GetInvoices(ByVal CustomerId As Integer, ByVal SalesPersonId As Integer, _
                          ByVal DueDateFrom As String, ByVal DueDateTo As String, ByVal OrdersPendingOnly As Boolean, _
                          ByVal SaleTypeId As Integer, ByVal SortBy As String, ByVal SortMode As String) As DataTable

        Dim query As String
        Dim table As DataTable

        query = "SELECT * FROM qryOrders"
        ' A row qualifies if it has both boxes and an amount, or if it is already invoiced.
        ' TotalBoxes 0 with an invoice is included; boxes 3 with amount 0 and no invoice is
        ' excluded.
        query &= " WHERE ((TotalBoxes > 0 AND TotalAmount > 0) OR Invoice IS NOT NULL)"
        query &= " AND LocalInvoicing = 1 AND Released = 1"
        If OrdersPendingOnly = True Then
            ' Pending-only keeps just the orders that have no invoice yet.
            query &= " AND Invoice IS NULL"
        End If

        If CustomerId <> -1 Then
            query &= " AND CustomerId = " & CustomerId.ToString
        End If

        If SalesPersonId <> -1 Then
            ' Matches orders where the user is the salesperson directly, or where the customer is
            ' linked to that user in tblCustomersAndUsers.
            query &= " AND (SalesPersonId = " & SalesPersonId.ToString
            query &= " OR CustomerId IN (SELECT CustomerId FROM tblCustomersAndUsers WHERE UserId = " & SalesPersonId.ToString & "))"
        End If

        If SaleTypeId >= 0 Then
            query &= " AND SaleTypeId = " & SaleTypeId.ToString
        End If

        Dim parameters As New List(Of SqlParameter)
        query &= " AND DueDate >= @DueDateFrom"
        ' The suffixes " 00:00" and " 23:59" stretch the bounds to cover the first and last days.
        parameters.Add(New SqlParameter("@DueDateFrom", DueDateFrom & " 00:00"))
        If DueDateTo <> "" Then
            query &= " AND DueDate <= @DueDateTo"
            parameters.Add(New SqlParameter("@DueDateTo", DueDateTo & " 23:59"))
        End If

        query &= OrderByClause(SortBy, SortMode)

        table = GetDataTableWithParameters(query, parameters.ToArray())

        Return table

    End Function

    ''' <summary>
    ''' Gets the candidate orders from the stored procedure of the same name. When the accounting
    ''' settings forbid invoicing without shipping, the rows are filtered in memory and sorted
    ''' again. If no settings row is found, invoicing without shipping is treated as allowed and the
    ''' procedure's result is returned unchanged.
    ''' </summary>
    Public Function GetSingleAndStoreOrdersToInvoice(
                        ByVal CustomerId As Integer,
                        ByVal SalesPersonId As Integer,
                        ByVal DueDateFrom As Date,
                        ByVal DueDateTo As Date,
                        ByVal OrdersPendingOnly As Boolean,
                        ByVal SaleTypeId As Integer,
                        ByVal SortBy As String,
                        ByVal SortMode As String,
                        Optional ByVal CustomerGroupId As Integer = -1,
                        Optional ByVal InvoiceStatus As Integer = -1,
                        Optional ByVal SearchThirdPartyServices As Boolean = False,
                        Optional ByVal ShowOrdersInZero As Boolean = False,
                        Optional ByVal hideBoxesZero As Boolean = False,
                        Optional ByVal StoreType As Integer = -1) As DataTable


        Dim tableCorporate As DataTable
        Dim tableAllowCreateInvoicesWithoutShipping As Boolean = True
        Dim settingsManager As DataManagerSettings = New DataManagerSettings(MyBase.ConnectionString)
        Dim rowAccountingSettings As DataRow = DataManagerSettings.GetAccountingSettings()

        If rowAccountingSettings IsNot Nothing Then
            ' CBool throws if the column is DBNull, and nothing here catches it, so the exception
            ' reaches the caller.
            tableAllowCreateInvoicesWithoutShipping = CBool(rowAccountingSettings("AllowCreateInvoicesWithoutShipping"))
        End If

        ' ToShortDateString formats with the current thread culture, so the date text the
        ' procedure receives depends on the client's regional settings.
        tableCorporate = Me.GetDataTableInStoredProcedure("GetSingleAndStoreOrdersToInvoice", New SqlParameter() {New SqlParameter("@DateFrom", DueDateFrom.ToShortDateString),
                                                         New SqlParameter("@DateTo", DueDateTo.ToShortDateString),
                                                         New SqlParameter("@CustomerId", CustomerId),
                                                         New SqlParameter("@CustomerGroupId", CustomerGroupId),
                                                         New SqlParameter("@OrdersPendingOnly", OrdersPendingOnly),
                                                         New SqlParameter("@SaleTypeId", SaleTypeId),
                                                         New SqlParameter("@InvoiceStatus", InvoiceStatus),
                                                         New SqlParameter("@SearchThirdPartyServices", SearchThirdPartyServices),
                                                         New SqlParameter("@SortBy", SortBy),
                                                         New SqlParameter("@SortMode", SortMode),
                                                         New SqlParameter("@ShowOrdersOnZero", ShowOrdersInZero),
                                                         New SqlParameter("@HideBoxesZero", hideBoxesZero),
                                                         New SqlParameter("@StoreType", StoreType)})
        ' Keeps every row that is not LocalProduction. LocalProduction rows are kept only if they
        ' have produced boxes and either all produced boxes have shipped or the row's own
        ' AllowCreateInvoicesWithoutShipping flag is True. Produced 10 and shipped 10 is kept.
        ' Produced 10, shipped 6 and flag False is dropped. Produced 0 is always dropped.
        If tableAllowCreateInvoicesWithoutShipping = False Then
            Dim tableRows As DataTable = New DataTable()
            ' Clone copies only the schema, giving an empty table whose columns match, which
            ' ImportRow needs.
            tableRows = tableCorporate.Clone()
            ' Comparing ToString with "True" means a DBNull LocalProduction reads as "" and the
            ' row is kept with the non-production group.
            Dim soRows = (From rows In tableCorporate
                            Where rows("LocalProduction").ToString <> "True").Select(Function(rows) rows).ToList()

            For Each rowOrders As DataRow In soRows
                tableRows.ImportRow(rowOrders)
            Next

            ' CInt throws on a DBNull TotalBoxesproduced or TotalBoxesShipped in a LocalProduction
            ' row, so those columns must hold numbers for such rows.
            Dim soProductionRows = (From rows In tableCorporate
                            Where rows("LocalProduction").ToString = "True" AndAlso CInt(rows("TotalBoxesproduced")) > 0 AndAlso (CInt(rows("TotalBoxesproduced")) = CInt(rows("TotalBoxesShipped")) OrElse rows("AllowCreateInvoicesWithoutShipping").ToString = "True")).Select(Function(rows) rows).ToList()

            For Each rowOrders As DataRow In soProductionRows
                tableRows.ImportRow(rowOrders)
            Next

            Dim dataManager = New JalriNo.Tools.SystemData.Data()
            ' The rows were appended in two groups, so they are handed to SortDataTable with an
            ' expression built from the uppercased arguments. For example, "duedate" and "asc"
            ' give "DUEDATE ASC".
            Return JalriNo.Tools.SystemData.Data.SortDataTable(tableRows, $"{SortBy.ToUpper()} {SortMode.ToUpper()}")
        Else
            Return tableCorporate
        End If

    End Function

    ''' <summary>
    ''' Invoice numbers are looked up within an invoice type, so both values are needed to identify
    ''' one invoice.
    ''' </summary>
    Public Function GetInvoice(ByVal InvoiceTypeId As Integer, ByVal Invoice As Integer) As DataTable

        Dim query As String

        query = "SELECT * FROM qryInvoices WHERE InvoiceTypeId = " & InvoiceTypeId.ToString
        query = query & " AND Invoice = " & Invoice.ToString

        Return MyBase.GetDataTable(query)

    End Function

    ''' <summary>
    ''' Returns the sum of Boxes - BoxesChecked over an order's lines. Lines (5,3) and (2,2) give 2
    ''' + 0 = 2. Errors other than reading the sum are rethrown to the caller.
    ''' </summary>
    Public Function GetBoxesAddedToOrder(ByVal OrderId As Integer) As Integer

        Dim query As String
        Dim cnn As New SqlConnection(MyBase.ConnectionString)
        Dim cmd As SqlCommand
        Dim reader As SqlDataReader

        Dim BoxesAdded As Integer = 0

        Try

            'Open the connection
            cnn.Open()

            'Set the query
            query = "SELECT SUM(Boxes - BoxesChecked) AS BoxesAdded FROM tblOrderLines"
            query = query & " WHERE OrderId = " & OrderId.ToString

            'Set the SqlCommand object properties
            cmd = New SqlCommand(query, cnn)

            'Execute the query
            reader = cmd.ExecuteReader
            ' The inner Try exists because CInt on that NULL throws. The catch turns it into 0, so
            ' an order without lines reports 0.
            If reader.Read Then
                Try
                    BoxesAdded = CInt(reader("BoxesAdded"))
                Catch ex As Exception
                    BoxesAdded = 0
                End Try
            End If

        Catch ex As Exception

            Throw ex

        Finally

            'Close the DataReader and the connection
            If Not reader Is Nothing AndAlso Not reader.IsClosed Then reader.Close()
            cnn.Close()
            If cmd IsNot Nothing Then cmd.Dispose()
            cnn.Dispose()

        End Try

        Return BoxesAdded

    End Function

    ''' <summary>
    ''' Returns the order and invoice ids of a customer's orders due today or later, sorted by
    ''' InvoiceId. Today is written as a yyyyMMdd literal, which SQL Server reads the same way under
    ''' any date setting.
    ''' </summary>
    Public Function GetOrdersList(ByVal CompanyId As Integer, ByVal CustomerId As Integer) As DataTable

        Dim today As String = DateTime.Today.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture)
        Dim query As String

        query = "SELECT OrderId, InvoiceId FROM tblOrders"
        query &= " WHERE DueDate >= '" & today & "'"
        query &= " AND CustomerId = " & CustomerId.ToString
        query &= " AND CompanyId = " & CompanyId.ToString
        query &= " ORDER BY InvoiceId"

        Return GetDataTable(query)

    End Function

    ''' <summary>
    ''' Returns the single order line row, or Nothing when the id is not found. When a command is
    ''' given, its CommandText is overwritten and the query runs on that command's connection and
    ''' transaction, so the caller must have its Connection set. Without a command, a fresh
    ''' connection is used.
    ''' </summary>
    Public Function GetOrderLine(ByVal OrderLineId As Integer, Optional ByRef Command As SqlCommand = Nothing) As DataRow

        Dim table As New DataTable
        Dim query As String
        query = "SELECT * FROM qryOrderLines WHERE LineId = " & OrderLineId.ToString
        query = query & " ORDER BY LineId "

        If IsNothing(Command) Then
            table = GetDataTable(query)
        Else
            Command.CommandText = query
            ' If the caller's connection is already open, Fill leaves it open; if it is closed,
            ' Fill opens it and closes it again.
            Dim da As New SqlDataAdapter(Command)
            da.Fill(table)
            da.Dispose()
        End If

        ' Zero rows gives Nothing and one row gives that row. More than one row for a LineId
        ' throws instead of choosing one of them.
        If table.Rows.Count = 0 Then
            Return Nothing
        ElseIf table.Rows.Count = 1 Then
            Return table.Rows(0)
        Else
            'If there are more than one record with same LineId means that there is a big error
            Throw New Exception("Error: There are more than one order line.")
        End If

    End Function

End Class
