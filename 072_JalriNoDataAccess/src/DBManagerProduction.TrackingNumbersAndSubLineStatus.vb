' Writes production status onto order sublines and records shipment tracking numbers against them,
' using ADO.NET SqlClient with the connection string inherited from the common data-access base.
' Each public method opens and closes its own connection. Where a method writes through a series
' of statements, it runs them all in one transaction, rolls back on any failure and rethrows.
' SaveTrackingNumbersSublines is the central flow: for each incoming row it picks a matching
' subline that still has boxes without a number, checks the number with ExistTrackingNumber, and
' inserts it with InsertTrackingNumbersSublines, all on one shared command and transaction. Other
' methods pass whole DataTables to stored procedures, or compute box counts and rates for
' production work orders.
Imports GalviNor.Core
Imports GalviNor.Core.Win.DataAccess
Imports JalriNo.BusinessEntities
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Common.DataAccess
Imports JalriNo.Companies.DataAccess
Imports JalriNo.Enums
Imports JalriNo.Flowers.BusinessEntities
Imports JalriNo.Flowers.DataAccess
Imports JalriNo.Hardgoods.DataAccess
Imports JalriNo.Integration.Core
Imports JalriNo.Products.BusinessEntities
Imports JalriNo.Products.DataAccess
Imports JalriNo.SupplyChain.BusinessEntities
Imports System.IO
Imports System.Text

Partial Public Class DBManagerProduction
    Inherits Common.DataAccess.DBManagerCommon

    ''' <summary>
    ''' Adds one to PackingSlipPrinted on every subline of the order whose PO number is in the list,
    ''' treating a NULL counter as 0. For example, a subline at NULL becomes 1 and one at 2 becomes
    ''' 3. All increments commit together or not at all.
    ''' </summary>
    Public Sub UpdatePackingSlipPrinted(ByVal PONumbers As List(Of String), ByVal OrderId As Integer)

        Dim Con As New SqlClient.SqlConnection(Me.ConnString)
        Dim Command As New SqlClient.SqlCommand
        Dim SQLStmt As String
        Dim Transaction As SqlClient.SqlTransaction
        Dim arrSearchParameters As String()
        Dim PoNumber As String
        Dim c As Integer = 0
        Dim dtPacking As DataTable
        Dim dr As DataRow
        Dim OrderSubLineIdByPoNumber As Integer
        Dim PackingSlipPrinted As Integer

        Try
            Con.Open()
            Transaction = Con.BeginTransaction()

            Command.Connection = Con
            Command.CommandType = CommandType.Text
            Command.Transaction = Transaction


            For Each PONumber In PONumbers
                dtPacking = New DataTable()
                ' COLLATE forces a case-sensitive match, so PO numbers that differ only in letter
                ' case count as different. A PO number with no subline in this order is skipped.
                SQLStmt = " SELECT * FROM tblOrderSubLines WHERE PONumber COLLATE SQL_Latin1_General_CP1_CS_AS = " + DBManagerCommon.FormatSQLString(PONumber) + " AND OrderId = " + OrderId.ToString()
                ' The lookup runs through the command that already carries the open transaction,
                ' so it sees the increments made earlier in this call.
                dtPacking = Me.GetDataTable(SQLStmt, Command)
                If dtPacking.Rows.Count > 0 Then
                    For Each dr In dtPacking.Rows
                        OrderSubLineIdByPoNumber = CInt(dr.Item("OrderSublineId"))
                        ' The counter is re-read for each subline rather than taken from
                        ' dtPacking. ISNULL makes an unset counter read as 0, so the first print
                        ' stores 1.
                        SQLStmt = " SELECT ISNULL(PackingSlipPrinted, 0) AS PackingSlipPrinted FROM tblOrderSubLines WHERE OrderSubLineId = " + OrderSubLineIdByPoNumber.ToString()
                        Command.CommandText = SQLStmt
                        PackingSlipPrinted = Command.ExecuteScalar()
                        PackingSlipPrinted = PackingSlipPrinted + 1
                        SQLStmt = " UPDATE tblOrderSubLines SET PackingSlipPrinted = " + PackingSlipPrinted.ToString() + " WHERE OrderSubLineId =  " + OrderSubLineIdByPoNumber.ToString()
                        Command.CommandText = SQLStmt
                        Command.ExecuteNonQuery()
                    Next
                End If
            Next

            ' The commit comes only after every listed PO number has been processed, so a partial
            ' run is never kept.
            Transaction.Commit()

        Catch ex As Exception
            ' Rollback undoes every increment already made in this call before the exception is
            ' rethrown to the caller.
            If Transaction IsNot Nothing Then Transaction.Rollback()
            Throw ex
        Finally
            Con.Close()
            Con.Dispose()
            Command.Dispose()
            If Transaction IsNot Nothing Then Transaction.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Sends the whole status table to the PlanningAndRejectOrderLines stored procedure in one
    ''' call, without a transaction of its own, and returns True once the call completes. On failure
    ''' the exception propagates instead of a False result.
    ''' </summary>
    Public Function PlanningAndRejectOrderLines(ByVal dtOrderLineStatus As DataTable) As Boolean

        Dim Con As New SqlClient.SqlConnection(connectionString)
        Dim Command As New SqlClient.SqlCommand
        Dim result As Boolean = False

        ' The connection opens before the Try, so a failure to open propagates directly without
        ' reaching the Finally block.
        Con.Open()
        Command.Connection = Con

        Try
            'setting column mappings as attributes
            For Each dc As System.Data.DataColumn In dtOrderLineStatus.Columns
                ' This changes the caller's table. Its columns stay mapped as XML attributes after
                ' the call, so each row is written as one element with one attribute per column.
                dc.ColumnMapping = System.Data.MappingType.Attribute
            Next
            Dim xmlOrderLineStatus As New StringBuilder("")
            Dim stringWriterProductionConfiguration As New StringWriter(xmlOrderLineStatus)

            ' WriteSchema puts the table schema ahead of the rows, so the XML carries column names
            ' and types along with the data.
            dtOrderLineStatus.WriteXml(stringWriterProductionConfiguration, XmlWriteMode.WriteSchema)

            Command.CommandType = CommandType.StoredProcedure
            Command.CommandText = "PlanningAndRejectOrderLines"
            ' The table is sent as XML text to every build of server version 09. Every other
            ' server receives it as a table-valued parameter. The XML is built on every call
            ' either way.
            If (Command.Connection.ServerVersion.StartsWith("09.")) Then
                Command.Parameters.AddWithValue("@dataset", xmlOrderLineStatus.ToString())
            Else
                ' AddWithValue with a DataTable produces a structured (table-valued) parameter, so
                ' the table's columns must line up with the table type the procedure declares.
                Command.Parameters.AddWithValue("@OrderLineStatus", dtOrderLineStatus)
            End If

            Command.ExecuteNonQuery()
            result = True

        Catch ex As Exception
            result = False
            Throw ex
        Finally
            Con.Close()
            Command.Dispose()
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Sets FileSend to 1 for each id in a comma-separated list, with one UPDATE per id, all in one
    ''' transaction. For example, "12,15" runs two updates. An entry that does not convert to an
    ''' integer throws and rolls back every update already made; this includes the empty entry left
    ''' by a trailing comma.
    ''' </summary>
    Public Sub UpdateOrderSubLinesFileSend(ByVal orderSubLineIds As String)

        Dim Con As New SqlClient.SqlConnection(Me.ConnString)
        Dim Command As New SqlClient.SqlCommand
        Dim SQLStmt As String
        Dim Transaction As SqlClient.SqlTransaction
        Dim arrSearchParameters As String()
        Dim count As Integer
        Dim OrderSubLineId As Integer
        Dim c As Integer = 0
        Dim LineIndex As Integer
        Dim iterations As Integer

        Try
            Con.Open()
            Transaction = Con.BeginTransaction()

            Command.Connection = Con
            Command.CommandType = CommandType.Text
            Command.Transaction = Transaction

            arrSearchParameters = orderSubLineIds.Split(New [Char]() {","c})
            ' count is the last index of the array, so looping from 0 to count covers each entry
            ' once. For example, three ids give count 2 and indexes 0, 1 and 2.
            count = arrSearchParameters.Length() - 1

            iterations = count

            For LineIndex = 0 To iterations
                OrderSubLineId = CInt(arrSearchParameters(LineIndex))
                SQLStmt = " UPDATE tblOrderSubLines SET FileSend = 1  WHERE OrderSubLineId = " + OrderSubLineId.ToString()
                Command.CommandText = SQLStmt
                Command.ExecuteNonQuery()
            Next

            Transaction.Commit()

        Catch ex As Exception
            If Transaction IsNot Nothing Then Transaction.Rollback()
            Throw ex
        Finally
            Con.Close()
            Con.Dispose()
            Command.Dispose()
            If Transaction IsNot Nothing Then Transaction.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Clears FileSend back to 0 for each listed subline. Parsing, the per-id updates and the
    ''' all-or-nothing transaction match UpdateOrderSubLinesFileSend, so any entry that fails to
    ''' convert rolls back the whole list.
    ''' </summary>
    Public Sub UpdateOrderSubLinesFileNotSend(ByVal orderSubLineIds As String)

        Dim Con As New SqlClient.SqlConnection(Me.ConnString)
        Dim Command As New SqlClient.SqlCommand
        Dim SQLStmt As String
        Dim Transaction As SqlClient.SqlTransaction
        Dim arrSearchParameters As String()
        Dim count As Integer
        Dim OrderSubLineId As Integer
        Dim c As Integer = 0
        Dim LineIndex As Integer
        Dim iterations As Integer

        Try
            Con.Open()
            Transaction = Con.BeginTransaction()

            Command.Connection = Con
            Command.CommandType = CommandType.Text
            Command.Transaction = Transaction

            arrSearchParameters = orderSubLineIds.Split(New [Char]() {","c})
            count = arrSearchParameters.Length() - 1

            iterations = count

            For LineIndex = 0 To iterations
                OrderSubLineId = CInt(arrSearchParameters(LineIndex))
                SQLStmt = " UPDATE tblOrderSubLines SET FileSend = 0  WHERE OrderSubLineId = " + OrderSubLineId.ToString()
                Command.CommandText = SQLStmt
                Command.ExecuteNonQuery()
            Next

            Transaction.Commit()

        Catch ex As Exception
            If Transaction IsNot Nothing Then Transaction.Rollback()
            Throw ex
        Finally
            Con.Close()
            Con.Dispose()
            Command.Dispose()
            If Transaction IsNot Nothing Then Transaction.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Stores at most one tracking number per incoming row, against the first matching subline that
    ''' still has boxes without one. It returns the numbers skipped because they were already
    ''' stored. Rows are matched to sublines by exact PO number bytes and by weight. Every insert
    ''' shares one transaction, so a failure on any row discards them all and rethrows.
    ''' </summary>
    Public Function SaveTrackingNumbersSublines(ByVal dtTrackingNumbers As DataTable, UserName As String) As List(Of String)

        Dim Con As New SqlClient.SqlConnection(ConnString)
        Dim Command As New SqlClient.SqlCommand
        Dim Transaction As SqlClient.SqlTransaction
        Dim DBManagerProducts As New DBManagerProducts(connectionString)
        Dim SQLStmt As String
        Dim count As Integer = 0
        Dim listTrackingNumbersExists As New List(Of String)
        ' The active product model is read before the connection opens. It chooses which recipe
        ' column the join below uses.
        Dim ActiveModel As ActiveProductModel = DBManagerProducts.GetActiveProductModel()
        Try
            Con.Open()
            Transaction = Con.BeginTransaction()

            Command.Connection = Con
            Command.CommandType = CommandType.Text
            Command.Transaction = Transaction

            For Each dr As DataRow In dtTrackingNumbers.Rows
                Dim dt As New DataTable()
                Dim OrderSubLineId As Integer? = Nothing
                Dim PONumber As String = dr.Item("PONumber").ToString()
                ' Each incoming row must supply PONumber, Weigth and TrackingNumber. A Weigth
                ' value that cannot convert to Decimal fails the whole batch.
                Dim Weigth As Decimal = CDec(dr("Weigth"))

                ' BoxesSaved counts the tracking numbers already stored for the subline, so Boxes
                ' minus BoxesSaved is the number of boxes still without one.
                SQLStmt = " SELECT  CAST(ponumber as varbinary(1000)) AS VarBinaryPONumber, qryOrderSubLines.OrderSubLineId, qryOrderSubLines.Boxes, BoxesSaved = (Select COUNT(*) FROM tblTrackingNumbersSublines WHERE OrderSubLineId IN  (qryOrderSubLines.OrderSubLineId))"
                SQLStmt += "FROM qryOrderSubLines INNER JOIN "
                ' Under the Recipes model the subline is joined through its parent recipe;
                ' otherwise it is joined through its own recipe. Either way, the inner join drops
                ' sublines whose recipe has no customer recipe identifier.
                If (ActiveModel = ActiveProductModel.Recipes) Then
                    SQLStmt += " tblCustomerRecipeIdentifiers ON qryOrderSubLines.ParentRecipeId = tblCustomerRecipeIdentifiers.RecipeId"
                Else
                    SQLStmt += " tblCustomerRecipeIdentifiers ON qryOrderSubLines.RecipeId = tblCustomerRecipeIdentifiers.RecipeId"
                End If
                ' Comparing as VARBINARY makes the PO match byte for byte, so a difference in case
                ' or trailing spaces prevents a match. The weight is formatted with the invariant
                ' culture, so a local decimal comma cannot enter the SQL text.
                SQLStmt += " WHERE CAST(PONumber AS VARBINARY(1000))  = CAST(" + DBManagerCommon.FormatSQLString(PONumber) + " AS VARBINARY(1000)) AND Weight = " + Weigth.ToString(Globalization.CultureInfo.InvariantCulture)
                ' Grouping by subline collapses the duplicate rows the join can produce when a
                ' recipe has several customer identifiers.
                SQLStmt += " GROUP BY CAST(ponumber as varbinary(1000)), qryOrderSubLines.OrderSubLineId, qryOrderSubLines.Boxes "
                dt = Me.GetDataTable(SQLStmt, Command)
                For Each drSub As DataRow In dt.Rows
                    OrderSubLineId = Nothing
                    OrderSubLineId = CInt(drSub.Item("OrderSubLineId"))
                    Dim Boxes As Integer = CInt(drSub.Item("Boxes"))
                    Dim BoxesSaved As Integer = CInt(drSub.Item("BoxesSaved"))
                    Dim BoxesNotSaved As Integer = Boxes - BoxesSaved
                    ' Only the first subline with spare boxes is used, and Exit For ends the
                    ' search whether or not a number was inserted. For example, with sublines
                    ' Boxes 2/Saved 2 and Boxes 3/Saved 1, the first is passed over (0 left) and
                    ' the second takes the number (2 left).
                    If (BoxesNotSaved > 0) Then
                        If Not dr("TrackingNumber") Is DBNull.Value Then
                            If (dr("TrackingNumber").ToString().Trim() <> "") Then
                                ' Blank values and the placeholders "-0", "-1" and "0" are never
                                ' stored, but they still use up this row's matched subline.
                                If ((dr("TrackingNumber").ToString().Trim() <> "-0") And (dr("TrackingNumber").ToString().Trim() <> "-1") And (dr("TrackingNumber").ToString().Trim() <> "0")) Then
                                    ' validando si existe el tracking number
                                    If (Me.ExistTrackingNumber(dr("TrackingNumber").ToString().Trim(), Command)) Then
                                        ' A number already present in tblTrackingNumbersSublines
                                        ' for any subline is reported back instead of inserted, so
                                        ' the caller learns which ones were skipped.
                                        listTrackingNumbersExists.Add(dr("TrackingNumber").ToString().Trim())
                                    Else
                                        ' The insert uses the value as received, untrimmed, while
                                        ' the checks above used the trimmed text.
                                        Me.InsertTrackingNumbersSublines(OrderSubLineId, dr("TrackingNumber").ToString(), UserName, Command)
                                    End If
                                End If
                            End If
                        End If
                        Exit For
                    End If
                Next
            Next
            Transaction.Commit()
            ' Returning from inside the Try still runs the Finally block, so the connection and
            ' transaction are released after the commit.
            Return listTrackingNumbersExists

        Catch ex As Exception
            If Transaction IsNot Nothing Then Transaction.Rollback()
            Throw ex
        Finally
            Con.Close()
            Con.Dispose()
            Command.Dispose()
            If Transaction IsNot Nothing Then Transaction.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Adds one tracking number row for a subline and stamps DateCreated with the database server's
    ''' clock through GETDATE(). It runs on the caller's command, so it joins whatever transaction
    ''' that command carries, and it neither commits nor closes anything.
    ''' </summary>
    Protected Sub InsertTrackingNumbersSublines(ByVal OrderSubLineId As Integer, ByVal TrackingNumber As String, ByVal CreatedBy As String, ByRef Command As SqlClient.SqlCommand)

        Dim SQLStmt As String = " INSERT INTO tblTrackingNumbersSublines(OrderSubLineId, TrackingNumber, DateCreated, CreatedBy) VALUES("

        SQLStmt += DBManagerCommon.FormatSQLString(OrderSubLineId) + ","
        SQLStmt += DBManagerCommon.FormatSQLString(TrackingNumber) + ","
        SQLStmt += " GETDATE(),"
        SQLStmt += DBManagerCommon.FormatSQLString(CreatedBy) + ")"
        Try
            Command.CommandText = SQLStmt
            Command.ExecuteNonQuery()
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Saves the UPC comment of an order line if it changed and logs the modification
    ''' </summary>
    ''' <returns>True if the comment was added to the UPC comments table, false otherwise</returns>
    ''' <remarks></remarks>
    Public Function SaveUPCCommentOrderLine(ByVal Comment As String, ByVal LineId As Integer, ByVal OrderId As Integer, ByVal User As String) As Boolean
        Dim SQLStatement As String
        Dim cmd As New SqlClient.SqlCommand
        Dim Con As New SqlClient.SqlConnection
        Dim DBSale As New DBManagerSales(connectionString)
        Dim OrderLine As New ThinSaleOrderLine
        Dim UPCComment As String = String.Empty
        Dim ModificationReportItems As New List(Of ModificationReportItem)
        Dim LogsCurrentOrderLines As New List(Of JalriNo.BusinessEntities.SaleOrderLine)
        Dim newComment As Boolean = False
        Con.ConnectionString = connectionString

        Try
            ' The current order line and its stored UPC comment are read before anything is
            ' written. They supply the old values for the log and the comparison that decides
            ' whether to save.
            OrderLine = DBSale.GetThinSaleOrderLine(LineId, Nothing)
            UPCComment = DBSale.GetUPCComments(LineId)
            Con.Open()
            cmd.Connection = Con

            ' When the new comment equals the stored one, nothing is written or logged and the
            ' function returns False.
            If (Comment <> UPCComment) Then

                cmd.Transaction = Con.BeginTransaction()

                ' An empty comment still updates the order line and is logged, but it is never
                ' added to tblUPCComments.
                If (Comment <> "") Then
                    'verify if UPC Comment already exists on UPCComments table
                    SQLStatement = "SELECT COUNT (*) FROM tblUPCComments WHERE UPCComment = @Comment"
                    cmd.Parameters.Add("@Comment", Comment)
                    cmd.CommandText = SQLStatement
                    'execute commands.
                    Dim exists = cmd.ExecuteScalar()
                    cmd.Parameters.Clear()

                    ' Only when no equal comment is already stored is it inserted and the return
                    ' value set to True, so re-using a known comment returns False even though the
                    ' line is updated.
                    If (exists = 0) Then
                        'insert on UPC COmments table
                        SQLStatement = "INSERT INTO tblUPCComments (UPCComment) VALUES(@Comment) "
                        cmd.Parameters.Add("@Comment", Comment)
                        cmd.CommandText = SQLStatement
                        'execute commands.
                        cmd.ExecuteNonQuery()
                        cmd.Parameters.Clear()
                        newComment = True
                    End If

                End If

                'update tblOrderLines
                SQLStatement = " UPDATE tblOrderLines SET UPCComments = @UPCComment, Comments = @Comment WHERE LineId = @LineId"
                cmd.Parameters.Add("@UPCComment", Comment)
                cmd.Parameters.Add("@Comment", Comment)
                cmd.Parameters.Add("@LineId", LineId)
                cmd.CommandText = SQLStatement
                ' Each log entry's Product label is the product type code, a dash and the id
                ' zero-padded to five digits. For example, id 42 gives code-00042.
                cmd.ExecuteNonQuery()

                'Filling log's UPC comments modification change only if values have changed   
                ModificationReportItems.Add(New ModificationReportItem() With {.FieldName = "UPCComments", _
                                                                           .Product = OrderLine.Product.ProductType.Code & "-" & OrderLine.Product.Id.ToString("#00000"), _
                                                                           .CreatedBy = User, _
                                                                           .OldValue = UPCComment, _
                                                                           .NewValue = Comment, _
                                                                           .LineId = LineId, _
                                                                           .Id = OrderId})

                'Filling log's Comment modification change only if values have changed   
                ModificationReportItems.Add(New ModificationReportItem() With {.FieldName = "Comments", _
                                                                           .Product = OrderLine.Product.ProductType.Code & "-" & OrderLine.Product.Id.ToString("#00000"), _
                                                                           .CreatedBy = User, _
                                                                           .OldValue = OrderLine.Comments, _
                                                                           .NewValue = Comment, _
                                                                           .LineId = LineId, _
                                                                           .Id = OrderId})
                ' The UPDATE's parameters are cleared before the log save reuses cmd, so its
                ' statements start with no leftover parameters.
                cmd.Parameters.Clear()
                ' The log is written through the same command and transaction, so the comment
                ' change and its log entries commit or roll back together.
                DBSale.SaveModificationReportItems(ModificationReportItems, cmd)
                cmd.Transaction.Commit()
            End If

        Catch ex As Exception
            ' cmd.Transaction is set only once the comment differs, so a failure during the
            ' initial reads has nothing to roll back.
            If cmd.Transaction IsNot Nothing Then cmd.Transaction.Rollback()
            Throw ex
        Finally
            Con.Close()
            Con.Dispose()
            cmd.Dispose()
        End Try

        Return newComment

    End Function

    ''' <summary>
    ''' Returns True when the subline in row SubIndex has more boxes than stored tracking numbers.
    ''' For example, Boxes 3 with 2 saved gives True, and 3 with 3 gives False. The count runs on
    ''' the caller's command.
    ''' </summary>
    Protected Function ValidateTrackingNumberSubLines(ByVal dtOrderSubLines As DataTable, ByVal SubIndex As Integer, ByRef Command As SqlClient.SqlCommand) As Boolean
        Dim CountTrackingNumbersSublines As Integer
        Dim Result As Boolean = False

        Dim ToSave As Integer = CInt(dtOrderSubLines.Rows(SubIndex)("Boxes"))
        Dim OrderSubLineId As Integer = CInt(dtOrderSubLines.Rows(SubIndex)("OrderSubLineId"))

        CountTrackingNumbersSublines = Me.CountTrackingNumbersSublinesRecords(OrderSubLineId, Command)

        If (ToSave > CountTrackingNumbersSublines) Then
            Result = True
        Else
            Result = False
        End If

        Return Result
    End Function

    ''' <summary>
    ''' Counts the stored tracking numbers for one subline on the caller's command. The scalar is
    ''' parsed as Int32, and any failure is rethrown rather than returning the 0 set in the Catch.
    ''' </summary>
    Function CountTrackingNumbersSublinesRecords(ByVal OrderSubLineId As Integer, ByRef Command As SqlClient.SqlCommand) As Integer
        Dim SQLStmt As String
        Dim intResult As Integer
        Try
            SQLStmt = "SELECT COUNT(*) AS Count FROM tblTrackingNumbersSublines WHERE OrderSubLineId = " + OrderSubLineId.ToString()
            Command.CommandText = SQLStmt
            intResult = CInt(Int32.Parse(Command.ExecuteScalar()))

        Catch ex As Exception
            intResult = 0
            Throw ex
        Finally

        End Try
        Return intResult
    End Function

    ''' <summary>
    ''' Returns every stored tracking number row for one subline, passing 900 to the base
    ''' GetDataTable together with the query.
    ''' </summary>
    Public Function GetTrackingNumbersSublines(ByVal OrderSubLineId As Integer) As DataTable
        Dim SQLStmt As String

        SQLStmt = "SELECT * FROM [tblTrackingNumbersSublines] Where OrderSubLineId = " + OrderSubLineId.ToString()
        Return MyBase.GetDataTable(SQLStmt, 900)

    End Function

    ''' <summary>
    ''' Each id is trimmed, parsed as an integer and re-emitted with the invariant culture before
    ''' joining, so only integer text reaches the IN list. For example, " 7, 9" becomes IN (7,9). An
    ''' empty or non-numeric entry throws FormatException before any query runs.
    ''' </summary>
    Public Function GetTrackingNumbersSublinesByIds(ByVal OrderSubLineIds As String) As DataTable
        Dim SQLStmt As String

        Dim Ids As New List(Of String)
        For Each Id As String In OrderSubLineIds.Split(New [Char]() {","c})
            Ids.Add(Integer.Parse(Id.Trim(), Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture).ToString(Globalization.CultureInfo.InvariantCulture))
        Next

        SQLStmt = "SELECT * FROM [tblTrackingNumbersSublines] Where OrderSubLineId IN (" + String.Join(",", Ids) + ")"
        Return MyBase.GetDataTable(SQLStmt, 900)

    End Function

    ''' <summary>
    ''' Passes the table to the SaveTrackingNumberSubLines stored procedure as a structured
    ''' parameter in one call. This method does no subline matching or duplicate check and opens no
    ''' transaction of its own.
    ''' </summary>
    Public Function SaveTrackingNumberSubLines(ByVal dtTrackingNumberSubLines As DataTable) As Boolean
        Dim Con As New SqlClient.SqlConnection(ConnString)
        Dim Command As New SqlClient.SqlCommand
        Dim Result As Boolean = False
        Con.Open()
        Command.Connection = Con

        Try
            Command.CommandType = CommandType.StoredProcedure
            Command.CommandText = "SaveTrackingNumberSubLines"
            Command.Parameters.AddWithValue("@TrackingNumberSubLine", dtTrackingNumberSubLines)
            Command.ExecuteNonQuery()
            Result = True

        Catch ex As Exception
            Result = False
            Throw ex
        Finally
            Con.Close()
            Command.Dispose()
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Sends the selected order line ids, the assortment flower rows and the original assortment
    ''' text to ApplyAssortmentOrderLinesProducts in one call. Both DataTables go as structured
    ''' parameters and must match the procedure's table types.
    ''' </summary>
    Public Function ApplyAssortmentOrderLinesProducts(ByVal dtProductionPlanningOrderLineIds As DataTable, ByVal dtAssortmentProductionPlanningOrderLinesFlowers As DataTable, ByVal originalAssortment As String) As Boolean

        Dim Con As New SqlClient.SqlConnection(ConnString)
        Dim Command As New SqlClient.SqlCommand
        Dim Result As Boolean = False
        Con.Open()
        Command.Connection = Con

        Try
            Command.CommandType = CommandType.StoredProcedure
            Command.CommandText = "ApplyAssortmentOrderLinesProducts"
            Command.Parameters.AddWithValue("@ProductionPlanningOrderLineIds", dtProductionPlanningOrderLineIds)
            Command.Parameters.AddWithValue("@AssortmentProductionPlanningOrderLinesFlowers", dtAssortmentProductionPlanningOrderLinesFlowers)
            Command.Parameters.AddWithValue("@OriginalAssorment", originalAssortment)
            Command.ExecuteNonQuery()
            Result = True

        Catch ex As Exception
            Result = False
            Throw ex
        Finally
            Con.Close()
            Command.Dispose()
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Function to update EDIStatus
    ''' </summary>
    ''' 
    ''' <param name="PONumber">The PO Number</param>
    ''' <param name="OrderId">The OrderId</param>
    ''' <remarks></remarks>
    Public Sub UpdateOrderSubLinesEDIStatus(ByVal PONumber As String, ByVal OrderId As Integer)

        Dim Con As New SqlClient.SqlConnection(Me.ConnString)
        Dim Command As New SqlClient.SqlCommand
        Dim SQLStmt As String
        Dim Transaction As SqlClient.SqlTransaction
        Dim arrSearchParameters As String()
        Dim c As Integer = 0

        Try
            Con.Open()
            Transaction = Con.BeginTransaction()

            Command.Connection = Con
            Command.CommandType = CommandType.Text
            Command.Transaction = Transaction

            ' One UPDATE marks every subline of the order that has this PO number. Unlike
            ' UpdatePackingSlipPrinted, the PO comparison uses the column's own collation rather
            ' than a forced case-sensitive one.
            SQLStmt = " UPDATE tblOrderSubLines SET EDIStatus = 1 " + " WHERE OrderId = " + OrderId.ToString() + " AND PONumber = " + DBManagerCommon.FormatSQLString(PONumber)
            Command.CommandText = SQLStmt
            Command.ExecuteNonQuery()


            Transaction.Commit()

        Catch ex As Exception
            If Transaction IsNot Nothing Then Transaction.Rollback()
            Throw ex
        Finally
            Con.Close()
            Con.Dispose()
            Command.Dispose()
            If Transaction IsNot Nothing Then Transaction.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Passes the generic flower rows as a structured table, and the order line ids and status as
    ''' plain strings, to ApplyGenericOrderLinesProducts. The id string is not parsed or checked
    ''' here.
    ''' </summary>
    Public Function ApplyGenericOrderLinesProducts(ByVal dtGenericProductionPlanningOrderLinesFlowers As DataTable, ByVal OrderLineIds As String, GenericStatus As String) As Boolean

        Dim Con As New SqlClient.SqlConnection(ConnString)
        Dim Command As New SqlClient.SqlCommand
        Dim Result As Boolean = False
        Con.Open()
        Command.Connection = Con

        Try
            Command.CommandType = CommandType.StoredProcedure
            Command.CommandText = "ApplyGenericOrderLinesProducts"
            Command.Parameters.AddWithValue("@GenericProductionPlanningOrderLinesFlowers", dtGenericProductionPlanningOrderLinesFlowers)
            Command.Parameters.AddWithValue("@OrderLineIds", OrderLineIds)
            Command.Parameters.AddWithValue("@GenericStatus", GenericStatus)
            Command.ExecuteNonQuery()
            Result = True

        Catch ex As Exception
            Result = False
            Throw ex
        Finally
            Con.Close()
            Command.Dispose()
        End Try
        Return Result
    End Function

    ''' <summary>
    ''' A work order is complete once its inventory boxes with Status above -1 reach BoxesToProduce.
    ''' For example, a target of 10 with 10 or 12 boxes gives True, and with 9 gives False. A
    ''' database error, a missing work order, a NULL target or a zero target all yield False instead
    ''' of an exception.
    ''' </summary>
    Public Function IsCompleteCurrentProductionWorkOrder(ByVal ProductionWorkOrderId As Integer) As Boolean
        Dim SQLStmt As String
        Dim Command As New SqlClient.SqlCommand
        Dim Result As Boolean = False
        Command.Connection = New SqlClient.SqlConnection(Me.ConnString)
        Command.Connection.Open()
        Dim CurrentBoxInventoryPerWorkOrder As Integer
        Dim OrginalBoxesProductionPerWorkOrder As Integer
        Try
            ' Inventory rows link to the work order through its lines:
            ' tblFinalProductInventory.WorkOrderId is matched against a work order line id, not
            ' the work order id.
            SQLStmt = "SELECT COUNT(BoxId) FROM tblFinalProductInventory" + _
                       " INNER JOIN tblProductionWorkOrderLines ON tblFinalProductInventory.WorkOrderId = tblProductionWorkOrderLines.ProductionWorkOrderLineId" + _
                       " INNER JOIN tblProductionWorkOrders ON tblProductionWorkOrderLines.ProductionWorkOrderId = tblProductionWorkOrders.ProductionWorkOrderId" + _
                       " WHERE Status > -1 AND tblProductionWorkOrders.ProductionWorkOrderId = " + ProductionWorkOrderId.ToString()
            Command.CommandText = SQLStmt
            CurrentBoxInventoryPerWorkOrder = CInt(Command.ExecuteScalar())

            SQLStmt = "SELECT BoxesToProduce FROM tblProductionWorkOrders WHERE ProductionWorkOrderId = " + ProductionWorkOrderId.ToString()
            Command.CommandText = SQLStmt
            OrginalBoxesProductionPerWorkOrder = CInt(Command.ExecuteScalar())
        Catch ex As Exception
            ' Resetting both counts to 0 sends every failure into the zero-target branch below,
            ' which returns False.
            OrginalBoxesProductionPerWorkOrder = 0
            CurrentBoxInventoryPerWorkOrder = 0
        Finally
            Command.Connection.Close()
            Command.Connection.Dispose()
            Command.Dispose()
        End Try

        If (OrginalBoxesProductionPerWorkOrder = 0) Then
            Result = False
        Else
            ' A positive remainder means boxes are still missing. Zero or a negative value, from
            ' overproduction, counts as complete.
            If ((CInt(OrginalBoxesProductionPerWorkOrder - CurrentBoxInventoryPerWorkOrder)) > 0) Then
                Result = False
            Else
                Result = True
            End If
        End If
        Return Result
    End Function

    ''' <summary>
    ''' Returns True when this exact tracking number is already stored for any subline. Single
    ''' quotes are doubled so the value stays inside the SQL string literal, and the query runs on
    ''' the caller's command.
    ''' </summary>
    Private Function ExistTrackingNumber(ByVal TrackingNumber As String, ByVal Command As SqlClient.SqlCommand) As Boolean
        Dim Sqlstmt As String
        Dim Result As New [Nullable](Of Integer)
        Dim bolResult As Boolean = False

        Sqlstmt = "SELECT COUNT(TrackingNumber) AS CountTrackingNumber FROM tblTrackingNumbersSublines WHERE TrackingNumber = '" + TrackingNumber.Replace("'", "''") + "'"
        Result = GetScalar(Sqlstmt, Command)
        If (Result > 0) Then
            bolResult = True
        End If
        Return bolResult
    End Function

    ''' <summary>
    ''' Divides the stems planned across the work order's lines (boxes times stems per bunch times
    ''' bunches, summed) by TotalHoursWorked. For example, 10 boxes of 5 bunches of 10 stems over 25
    ''' hours gives 20. NULLIF turns zero hours into NULL, and ISNULL then yields 0.
    ''' </summary>
    Public Function GetStemsPerHourPerEmployeeByProductionWorkOrderId(ByVal ProductionWorkOrderId As Integer) As Decimal
        Dim _result As Decimal = New Decimal
        Dim SQLStatement As String = " SELECT isnull((SUM(tblProductionWorkOrderLines.BoxesToProduce * StemsPerBunch * Bunches) / NULLIF(tblProductionWorkOrders.TotalHoursWorked, 0)),0) AS StemsPerHourPerEmployee "
        SQLStatement &= " FROM tblProductionWorkOrders"
        SQLStatement &= " INNER JOIN tblProductionWorkOrderLines ON tblProductionWorkOrders.productionWorkOrderId = tblProductionWorkOrderLines.productionWorkOrderId"
        SQLStatement &= " INNER JOIN tblOrderLines ON tblProductionWorkOrderLines.OrderLineId = tblOrderLines.LineId"
        SQLStatement &= " WHERE tblProductionWorkOrders.productionWorkOrderId = " + ProductionWorkOrderId.ToString()
        SQLStatement &= " GROUP BY tblProductionWorkOrders.TotalHoursWorked;"
        _result = GetScalar(SQLStatement)
        Return _result

    End Function

    Public Function SaveRecipeTemplate(ByVal RecipeName As String, ByVal OpstionsSelected As String, ByVal ProductionPlanningOrderLinesFlowers As DataTable, ByVal ProductName As String, ByVal TemplateBoxType As String) As Boolean

        Dim Con As New SqlClient.SqlConnection(ConnString)
        Dim Command As New SqlClient.SqlCommand
        Dim Result As Boolean = False
        Con.Open()
        Command.Connection = Con

        Try
            Command.CommandType = CommandType.StoredProcedure
            Command.CommandText = "SaveRecipeTemplate"
            Command.Parameters.AddWithValue("@RecipeName", RecipeName)
            Command.Parameters.AddWithValue("@OptionId", OpstionsSelected)
            Command.Parameters.AddWithValue("@ProductionPlanningOrderLinesFlowers", ProductionPlanningOrderLinesFlowers)
            Command.Parameters.AddWithValue("@ProductName", ProductName)
            Command.Parameters.AddWithValue("@TemplateBoxType", TemplateBoxType)
            Command.ExecuteNonQuery()
            Result = True

        Catch ex As Exception
            Result = False
            Throw ex
        Finally
            Con.Close()
            Command.Dispose()
        End Try

        Return Result
    End Function

End Class
