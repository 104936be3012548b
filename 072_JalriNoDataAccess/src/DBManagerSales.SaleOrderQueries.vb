' Reads and writes sale order data in SQL Server: orders by id or reference, their lines in full,
' thin, per-store and guesstimate forms, a duplicate purchase-order check, and field-level change
' logging. Most public readers open their own connection from ConnString, map each row through a
' Load helper and close everything in a Finally block. Several thin-line readers can instead take
' a caller's SqlCommand and run on its connection and transaction. SaveSaleOrder sends an order
' with Id -1 through FindPO and then InsertSaleOrder, and any other order to UpdateSaleOrder. The
' GetNextID overloads compute a new key as the table's maximum plus one.
Imports System.Data.SqlClient
Imports System.Configuration
Imports JalriNo.Common.DataAccess
Imports JalriNo.BusinessEntities
Imports JalriNo.Enums
Imports JalriNo.Tools
Imports Newtonsoft.Json

Partial Public Class DBManagerSales
    Inherits DBManagerCommon

#Region " Commom Methods "

    ''' <summary>
    ''' Writes one tblOrdersAndChanges row per item on the caller's connection and transaction, so
    ''' the change log commits or rolls back together with the order change. The method returns True
    ''' whenever the loop finishes; a failed insert surfaces as an exception from ExecuteNonQuery,
    ''' never as False. An empty list inserts nothing.
    ''' </summary>
    Private Function SaveModificationReportItems(ByVal OrderId As Int32, ByVal ModificationReportItems As List(Of ModificationReportItem), ByRef Connection As SqlClient.SqlConnection, ByRef Transaction As SqlClient.SqlTransaction) As Boolean
        Dim Command As SqlClient.SqlCommand
        Dim Sql As String

        '' Creating command
        Command = New SqlClient.SqlCommand()
        ' One command is reused for every item, and only CommandText and the parameter set change
        ' between inserts.
        Command.Connection = Connection
        Command.Transaction = Transaction

        '' Create all modification report items
        For Each MRI As ModificationReportItem In ModificationReportItems
            ' OrderId, LineId and StoreId are placed into the text as numbers, while the string
            ' fields travel as parameters.
            Sql = "INSERT INTO tblOrdersAndChanges (OrderId, ChangedBy, "
            Sql &= "FieldName, OldValue, NewValue, Product, LogDate, LineId, StoreId) VALUES ("
            Sql &= OrderId.ToString() & ","
            Sql &= "@ChangedBy,"
            Sql &= "@FieldName,"
            Sql &= "@OldValue,"
            Sql &= "@NewValue,"
            ' An empty Product writes a NULL literal and adds no @Product parameter; the test at
            ' the parameter step must match this one so placeholders and parameters stay in step.
            ' With VB string comparison a Nothing Product also counts as empty here.
            If MRI.Product <> "" Then
                Sql &= "@Product,"
            Else
                Sql &= "NULL,"
            End If
            ' The log date comes from the database server's clock, not from the calling machine.
            Sql &= "GETDATE(),"
            ' -1 marks "no line": LineId 57 appends "57," and LineId -1 appends "NULL,". IIf
            ' evaluates both branches and returns an Object, whose ToString gives either the
            ' number or the literal.
            Sql &= IIf(MRI.LineId <> -1, MRI.LineId, "NULL").ToString() & ","
            Sql &= IIf(MRI.StoreId <> -1, MRI.StoreId, "NULL").ToString
            Sql &= ")"

            '' Executing command
            Command.CommandText = Sql
            ' Clearing is needed because @Product is added only for some items; without it the
            ' previous item's parameters would still be attached to the command.
            Command.Parameters.Clear()
            ' Casting to Object lets If fall back to DBNull.Value, so a Nothing property is sent
            ' to SQL as NULL.
            Command.Parameters.AddWithValue("@ChangedBy", If(CType(MRI.CreatedBy, Object), DBNull.Value))
            Command.Parameters.AddWithValue("@FieldName", If(CType(MRI.FieldName, Object), DBNull.Value))
            Command.Parameters.AddWithValue("@OldValue", If(CType(MRI.OldValue, Object), DBNull.Value))
            Command.Parameters.AddWithValue("@NewValue", If(CType(MRI.NewValue, Object), DBNull.Value))
            If MRI.Product <> "" Then
                Command.Parameters.AddWithValue("@Product", MRI.Product)
            End If
            Command.ExecuteNonQuery()
        Next

        Command.Dispose()

        Return True

    End Function

    ''' <summary>
    ''' Returns MAX(IdName) + 1 on a connection of its own, e.g. a highest id of 41 gives 42. On an
    ''' empty table MAX is NULL, the DBNull result cannot convert to Int32, and the catch returns 0;
    ''' any other failure also gives 0.
    ''' </summary>
    Private Function GetNextID(ByVal tableName As String, ByVal IdName As String) As Int32
        ' accept a table name and field name. This function get the next ID

        Dim Connection As New SqlConnection(ConnString)
        Dim Command As New SqlCommand
        Dim Sql As String
        Dim NextId As Int32

        '' Setting Sql
        Sql = "SELECT MAX(" + IdName + ") + 1 AS MaxId FROM " + tableName
        ' The connection is opened before the Try, so a failure to open propagates to the caller
        ' instead of yielding 0.
        Connection.Open()

        '' Setting command
        Command.Connection = Connection
        Command.CommandText = Sql

        Try

            '' Getting the NextId
            NextId = Command.ExecuteScalar()

        Catch ex As Exception

            NextId = 0

        End Try

        Connection.Close()
        Connection.Dispose()
        Command.Dispose()

        Return NextId

    End Function

    ''' <summary>
    ''' Same calculation as the overload above, but it runs inside the caller's transaction, so rows
    ''' the transaction has inserted but not yet committed count toward the maximum. It neither
    ''' opens nor closes the connection.
    ''' </summary>
    Private Function GetNextID(ByVal tableName As String, ByVal IdName As String, ByVal Connection As SqlConnection, ByVal Transaction As SqlTransaction) As Int32
        ' accept a table name and field name. This function get the next ID

        Dim Command As New SqlCommand
        Dim Sql As String
        Dim NextId As Int32

        '' Setting Sql
        Sql = "SELECT MAX(" + IdName + ") + 1 AS MaxId FROM " + tableName

        '' Setting command
        Command.Connection = Connection
        Command.Transaction = Transaction
        Command.CommandText = Sql

        Try

            '' Getting the NextId
            NextId = Command.ExecuteScalar()

        Catch ex As Exception

            NextId = 0

        End Try

        Command.Dispose()

        Return NextId

    End Function

    ''' <summary>
    ''' ISNULL makes an empty table give 1 rather than 0; 0 comes back only on an error. The
    ''' caller's command keeps this CommandText afterwards, along with its own connection,
    ''' transaction and any parameters it already had.
    ''' </summary>
    Private Function GetNextID(ByVal tableName As String, ByVal IdName As String, ByVal Command As SqlClient.SqlCommand) As Int32
        ' accept a table name and field name. This function get the next ID

        Dim Sql As String
        Dim NextId As Int32

        '' Setting Sql
        Sql = "SELECT ISNULL(MAX(" + IdName + "), 0) + 1 AS MaxId FROM " + tableName

        '' Setting command
        Command.CommandText = Sql

        Try

            '' Getting the NextId
            NextId = Command.ExecuteScalar()

        Catch ex As Exception

            NextId = 0

        End Try

        Return NextId

    End Function

    ''' <summary>
    ''' Walks day by day from 1 January and counts a new week at each day that falls on
    ''' FirstDayOfWeek. For example, if 1 January is a Wednesday and FirstDayOfWeek is Sunday, 1–4
    ''' January are week 1 and the following Sunday starts week 2. Because the walk covers the
    ''' date's own year, the date is always reached.
    ''' </summary>
    Protected Function GetWeekOfYear(ByVal FirstDayOfWeek As System.DayOfWeek, ByVal objDate As DateTime) As Integer
        Dim intYear As Integer
        Dim dtStartDate, dtEndDate As DateTime, intDays As Integer

        intYear = objDate.Year
        ' Dropping the time of day lets the equality test below match; a value holding 14:30 would
        ' never equal any of the midnight dates in the loop.
        objDate = New DateTime(objDate.Year, objDate.Month, objDate.Day)

        ' Initialize the dates.
        dtStartDate = New DateTime(intYear, 1, 1)
        dtEndDate = New DateTime(intYear, 12, 31)
        Dim intWeek As Integer = 1
        Dim i As Integer = 1

        ' Loop from the start to the end of the year.
        Do While dtStartDate <= dtEndDate
            ' If the current day is the start of the week then...
            If FirstDayOfWeek = dtStartDate.DayOfWeek Then
                ' Increment the week variable.
                If i <> 1 Then intWeek += 1
            End If

            ' If the current Day equals the objDate then...
            If dtStartDate = objDate Then
                ' Return the current week.
                Return intWeek
            End If

            ' Increment start date by 1.
            dtStartDate = dtStartDate.AddDays(1)
            i += 1
        Loop
    End Function
#End Region

#Region " Sale Orders "

    ''' <summary>
    ''' Returns True when an order already exists with this customer, PO number and exact DueDate,
    ''' including any time part. ExecuteScalar gives the first column of the first row, or Nothing
    ''' when there is no row. With SQL's usual NULL handling a Nothing PO number never matches, so
    ''' it is never reported as a duplicate.
    ''' </summary>
    Public Function FindPO(ByVal CustomerId As Int32, ByVal DueDate As Date, ByVal PONumber As String) As Boolean

        Dim SQL As String
        Dim Value As Object

        SQL = "  SELECT * FROM tblOrders "

        SQL += " WHERE PONumber = @PONumber"

        SQL += " AND CustomerId = @CustomerId"

        SQL += " AND DueDate = @DueDate"

        Using Connection As New SqlConnection(ConnString)
            Using Command As New SqlCommand(SQL, Connection)
                Command.Parameters.AddWithValue("@PONumber", If(CType(PONumber, Object), DBNull.Value))
                Command.Parameters.AddWithValue("@CustomerId", CustomerId)
                Command.Parameters.AddWithValue("@DueDate", DueDate)
                Connection.Open()
                Value = Command.ExecuteScalar()
            End Using
        End Using

        If Value Is Nothing OrElse Value Is DBNull.Value Then
            Return False
        Else
            Return True
        End If

    End Function

    ''' <summary>
    ''' Loads the order with the given numeric id, passing ReturnedId on to LoadSaleOrder. It
    ''' returns Nothing both when no row exists and when any exception occurs, so callers cannot
    ''' tell a missing order from a failed query.
    ''' </summary>
    Public Function GetSaleOrder(ByVal OrderId As Int32, Optional ByVal ReturnedId As String = "") As SaleOrder

        Dim Connection As New SqlConnection(ConnString)
        Dim Command As New SqlCommand
        Dim Reader As SqlDataReader
        Dim SaleOrder As SaleOrder
        Dim SQL As String

        '' Setting Sql
        SQL = "SELECT * FROM tblOrders "
        SQL &= " WHERE OrderId = " & OrderId.ToString()

        '' Opening connection
        Connection.Open()

        '' Setting command
        Command.Connection = Connection
        Command.CommandText = SQL

        Try

            '' Executing reader
            Reader = Command.ExecuteReader()

            If Reader.Read() Then
                SaleOrder = LoadSaleOrder(Reader, ReturnedId)
            Else
                SaleOrder = Nothing
            End If

        Catch ex As Exception

            SaleOrder = Nothing

        Finally

            ' The reader is closed before the connection it depends on.
            If Reader IsNot Nothing AndAlso Not Reader.IsClosed Then
                Reader.Close()
                Reader.Dispose()
            End If

            Connection.Close()
            Connection.Dispose()
            Command.Dispose()

        End Try

        Return SaleOrder

    End Function


    ''' <summary>
    ''' Looks up the order by OrderReference using a parameter. If several rows share the reference,
    ''' the first returned is used, and with no ORDER BY which one that is is not fixed. Like the id
    ''' overload, it returns Nothing on a missing row or any error.
    ''' </summary>
    Public Function GetSaleOrder(ByVal OrderReference As String) As SaleOrder

        Dim Connection As New SqlConnection(ConnString)
        Dim Command As New SqlCommand
        Dim Reader As SqlDataReader
        Dim SaleOrder As SaleOrder
        Dim SQL As String

        '' Setting Sql
        SQL = "SELECT * FROM tblOrders "
        SQL &= " WHERE OrderReference = @OrderReference"

        '' Opening connection
        Connection.Open()

        '' Setting command
        Command.Connection = Connection
        Command.CommandText = SQL
        Command.Parameters.AddWithValue("@OrderReference", OrderReference)

        Try

            '' Executing reader
            Reader = Command.ExecuteReader()

            If Reader.Read() Then
                SaleOrder = LoadSaleOrder(Reader)
            Else
                SaleOrder = Nothing
            End If

        Catch ex As Exception

            SaleOrder = Nothing

        Finally

            If Reader IsNot Nothing AndAlso Not Reader.IsClosed Then
                Reader.Close()
                Reader.Dispose()
            End If

            Connection.Close()
            Connection.Dispose()
            Command.Dispose()

        End Try

        Return SaleOrder

    End Function

    ''' <summary>
    ''' Loads the order by id; when GroupId is 2, the order's customer must also appear in the list
    ''' returned by GetSalePersonCustomersBasicInfo for this company and user, or the method throws
    ''' with the customer's account number. Any other GroupId, or a missing order, skips the check.
    ''' </summary>
    Public Function GetSaleOrderWithUserValidation(ByVal OrderId As Int32, ByVal CompanyId As Integer, ByVal UserId As Integer, ByVal GroupId As Integer) As SaleOrder

        Dim SaleOrder As SaleOrder
        Dim CustomersDt As DataTable
        Dim CustomerDRs() As DataRow

        SaleOrder = Me.GetSaleOrder(OrderId)

        If Not SaleOrder Is Nothing AndAlso GroupId = 2 Then

            CustomersDt = Me.GetSalePersonCustomersBasicInfo(CompanyId, UserId)
            ' DataTable.Select filters rows already in memory, e.g. the expression "CustomerId =
            ' 15"; an empty result means the customer is not in the list.
            CustomerDRs = CustomersDt.Select("CustomerId = " & SaleOrder.Customer.Id.ToString & "")
            If CustomerDRs.Length = 0 Then
                Throw New Exception("You don't have access to Customer " & SaleOrder.Customer.AccountNumber.ToString & "")
            End If
        End If

        Return SaleOrder

    End Function

    ''' <summary>
    ''' Same access rule as the id overload, applied to the order found by its reference.
    ''' </summary>
    Public Function GetSaleOrderWithUserValidation(ByVal OrderReference As String, ByVal CompanyId As Integer, ByVal UserId As Integer, ByVal GroupId As Integer) As SaleOrder

        Dim SaleOrder As SaleOrder
        Dim CustomersDt As DataTable
        Dim CustomerDRs() As DataRow

        SaleOrder = Me.GetSaleOrder(OrderReference)

        If Not SaleOrder Is Nothing AndAlso GroupId = 2 Then

            CustomersDt = Me.GetSalePersonCustomersBasicInfo(CompanyId, UserId)
            CustomerDRs = CustomersDt.Select("CustomerId = " & SaleOrder.Customer.Id.ToString & "")
            If CustomerDRs.Length = 0 Then
                Throw New Exception("You don't have access to Customer " & SaleOrder.Customer.AccountNumber.ToString & "")
            End If
        End If

        Return SaleOrder

    End Function

    ''' <summary>
    ''' Runs one query per id on a single connection and adds each line that is found, in the input
    ''' order. Ids with no row are skipped silently, so the result can be shorter than the input. An
    ''' empty list returns an empty list without querying, and any failure is rethrown.
    ''' </summary>
    Public Function GetSaleOrderLines(ByVal LineIds As List(Of Int32)) As List(Of SaleOrderLine)

        Dim Connection As New SqlConnection(ConnString)
        Dim Command As New SqlCommand
        Dim Reader As SqlDataReader
        Dim SQL As String
        Dim SOLine As SaleOrderLine
        Dim colLines As New List(Of SaleOrderLine)

        Connection.Open()

        Command.Connection = Connection

        SQL = " SELECT * "
        SQL &= " FROM tblOrderLines "
        SQL &= " WHERE LineId = <LineId>"

        Try

            For Each LineId As Int32 In LineIds

                Command.CommandText = SQL.Replace("<LineId>", LineId.ToString)

                ''Execute reader
                Reader = Command.ExecuteReader()

                If Reader.Read() Then
                    SOLine = LoadSaleOrderLine(Reader)
                    colLines.Add(SOLine)
                End If

                ' Each reader is closed before the next ExecuteReader, because the connection can
                ' have only one open reader at a time.
                Reader.Close()

            Next

        Catch ex As Exception
            Throw ex
        Finally
            Connection.Close()
            Connection.Dispose()
            Command.Dispose()
        End Try

        Return colLines

    End Function

    ''' <summary>
    ''' Without ReturnedId, returns every line of the order along with its combo's
    ''' WithAssortmentFlex. With ReturnedId, returns only lines that have a return row for that
    ''' OutputId, adding StemsReturned and the return comments. Both branches sort by LineId, and
    ''' errors are rethrown.
    ''' </summary>
    Public Function GetSaleOrderLines(ByVal OrderId As Int32, Optional ByVal ReturnedId As String = "") As List(Of SaleOrderLine)

        Dim Connection As New SqlConnection(ConnString)
        Dim Command As New SqlCommand
        Dim Reader As SqlDataReader
        Dim SQL As String
        Dim SOLine As SaleOrderLine
        Dim colLines As New List(Of SaleOrderLine)

        If String.IsNullOrEmpty(ReturnedId) Then

            ' The LEFT JOIN keeps lines whose RecipeId has no combo, and their WithAssortmentFlex
            ' is NULL. DISTINCT collapses repeated rows if the join matches more than once.
            SQL = "SELECT DISTINCT orderLines.*, combos.WithAssortmentFlex
                    FROM tblOrderLines AS orderLines
	                    LEFT JOIN tblCombos AS combos ON combos.ComboId=orderLines.RecipeId "
            SQL &= " WHERE orderLines.OrderId = " & OrderId.ToString
            SQL &= " ORDER BY orderLines.LineId ASC "
        Else

            ' The explicit column list names Lines.LineId for the join key and takes only
            ' StemsReturned and Comments from the returns table.
            SQL = " SELECT "
            SQL &= "    Lines.LineId, OrderId, ProductId, RecipeId,	IsCombo, Name,BoxCode,Slot,	UPC,PullDate,RetailPrice,Boxes,	Pack,PackUnit,Stems,Roses,Price,"
            SQL &= "    UPCType,UPCName,BoxesAssigned,BoxesChecked,Freight,QuoteLineId,	HMNeedsUnits,HMNeedsDateCreated,UPCBox,	PullDateBox,RetailPriceBox,	RelatedLineId,"
            SQL &= "    RelatedOrderId,	ExternalBoxesProduced,ParentOrderId,DateCreated,ParentKitId,VendorCode,	SleeveCode,	CustomerPackUnit,CustomerPack,CustomerPrice,"
            SQL &= "    CustPrice,Amount,BoxesPending,BoxesProjected,Bunches, StemsPerBunch,RosesPerBunch,BoxesProduced,BoxesInInventory,BoxesShipped,"
            SQL &= "    InitialBoxesProjected,ExternalSequenceNumber,UPCLabelType,MiscCode,	UPCText1,FoodCode,LastDateModified,	ProductKitComponentId,"
            SQL &= "    IsRecipeCompleted,OriginalRecipeId,OriginalRecipeIsCombo,CustomerUnitOfMeasure,	UPCComments,GoalUnits,SpecialRequest,UPCBase,BoxesToProduced,FullBoxes,"
            SQL &= "    BoxesPlanned,UnitsPlanned,UnitsInProcess,UnitsProduced,	UnitsInInventory,UnitsShipped,TotalBunches,	BoxPrice,DateApproved,ApprovedBy,RejectedBy,"
            SQL &= "    DateRejected,IntegrationCode,BoxesInvoiced,	InvoiceLines,CustomerReference,	BunchPrice,	CustomerComments,RejectComments,CostUnit,CurrencyCode,"
            SQL &= "    ExchangeRate,TotalStems,DateReturned,AlternativeUPCName,UnreadChangesCount,	CustomerUnitPrice,CustomerQuantity,BoxesRejected,ProductCategoryId,"
            SQL &= "    UnitOfMeasure,GenericType,CustomerProductSpecification,	CreationUTCDate,Offset,	ModificationUTCDate,IsMultiStoreOrder,DateModified,ProductCode,	DateAssigned,"
            SQL &= "    LastExternalModificationDate,DueUP,	BoxesInProcess,	InApprovalProccess,	DefaultVendorId,JulianDate,	PullDateTitle,CommentReturned,ProductIdentifier,"
            SQL &= "    HypotheticalServiceAmount,ReturnLineId,	OutputId,OutputType,CreatedDate, Returns.StemsReturned,	Returns.Comments "
            SQL &= " FROM tblOrderLines AS Lines "
            SQL &= "    INNER JOIN tblFarmHarvestOutputsReturns AS Returns ON Lines.LineId = Returns.LineId "
            SQL &= " WHERE Lines.OrderId = " & OrderId.ToString()
            SQL &= " AND Returns.OutputId = @ReturnedId"
            SQL &= " ORDER BY Lines.LineId ASC"
            ' The parameter is attached to the command before its connection is set; that is
            ' allowed because the command is the same object used later.
            Command.Parameters.AddWithValue("@ReturnedId", ReturnedId)

        End If

        Connection.Open()

        Command.Connection = Connection
        Command.CommandText = SQL

        Try

            ' Executing reader
            Reader = Command.ExecuteReader()
            While Reader.Read()

                SOLine = New SaleOrderLine()
                SOLine = LoadSaleOrderLine(Reader)

                colLines.Add(SOLine)

            End While

        Catch ex As Exception

            colLines = Nothing
            Throw ex

        Finally

            If Reader IsNot Nothing AndAlso Not Reader.IsClosed Then
                Reader.Close()
                Reader.Dispose()
            End If
            Connection.Close()
            Connection.Dispose()
            Command.Dispose()

        End Try


        Return colLines

    End Function

    ''' <summary>
    ''' Reads thin lines for an order, either on a new connection or on the caller's command. The
    ''' caller's connection is opened if needed, and a transaction is begun if the command has none.
    ''' A transaction begun here on a caller's command stays attached to it, and finishing it is
    ''' left to the caller. Errors return Nothing instead of throwing.
    ''' </summary>
    Public Function GetThinSaleOrderLines(ByVal OrderId As System.Int32, Optional ByVal ContextCommand As SqlClient.SqlCommand = Nothing) As List(Of ThinSaleOrderLine)
        Dim SQL As String
        Dim Line As ThinSaleOrderLine
        Dim Reader As SqlClient.SqlDataReader
        Dim colLines As New List(Of ThinSaleOrderLine)
        Dim WithoutContext As Boolean

        If ContextCommand Is Nothing Then
            ContextCommand = New SqlClient.SqlCommand()
            ContextCommand.Connection = New SqlClient.SqlConnection(Me.ConnString)
            WithoutContext = True
        Else
            WithoutContext = False
        End If

        If ContextCommand.Connection.State <> ConnectionState.Open Then
            ContextCommand.Connection.Open()
        End If

        If ContextCommand.Transaction Is Nothing Then
            ContextCommand.Transaction = ContextCommand.Connection.BeginTransaction()
        End If

        SQL = "SELECT * FROM tblOrderLines "
        SQL &= " WHERE OrderId = " & OrderId.ToString()
        SQL &= " ORDER BY LineId ASC "
        ' The caller's command keeps this CommandText after the call.
        ContextCommand.CommandText = SQL

        Try
            ' Executing reader
            Reader = ContextCommand.ExecuteReader()
            While Reader.Read()

                Line = New ThinSaleOrderLine()
                Line = LoadThinSaleOrderLine(Reader)

                colLines.Add(Line)

            End While
        Catch ex As Exception

            colLines = Nothing

        Finally

            If Reader IsNot Nothing AndAlso Not Reader.IsClosed Then
                Reader.Close()
                Reader.Dispose()
            End If

            ' Resources are released only when this method created them. Disposing the uncommitted
            ' transaction rolls it back, and since this method only reads, no work is lost.
            If WithoutContext Then
                ContextCommand.Connection.Close()
                If ContextCommand.Transaction IsNot Nothing Then
                    ContextCommand.Transaction.Dispose()
                End If
                ContextCommand.Connection.Dispose()
                ContextCommand.Dispose()
            End If
        End Try

        Return colLines

    End Function

    ''' <summary>
    ''' Runs dbo.GetThinSaleOrderLine for one line. If no row comes back the result is Nothing, and
    ''' if several do the last one wins.
    ''' </summary>
    Public Function GetThinSaleOrderLine(ByVal LineId As System.Int32, Optional ByVal ContextCommand As SqlClient.SqlCommand = Nothing) As ThinSaleOrderLine
        Dim Line As ThinSaleOrderLine
        Dim WithoutContext As Boolean

        If ContextCommand Is Nothing Then
            ContextCommand = New SqlClient.SqlCommand()
            WithoutContext = True
        Else
            WithoutContext = False
        End If

        ' A new connection is used only when the command has none; a command passed in by the
        ' caller keeps its own connection and transaction. Its type, text and parameters are
        ' changed, and existing parameters are cleared before @LineId is added.
        Using SqlConnection As New SqlConnection(ConnString)
            If WithoutContext OrElse ContextCommand.Connection Is Nothing Then
                ContextCommand.Connection = SqlConnection
            End If
            If ContextCommand.Connection.State <> ConnectionState.Open Then
                ContextCommand.Connection.Open()
            End If
            ' A caller's command is left as a stored-procedure call afterwards; before reusing it
            ' for text SQL the caller must reset its CommandType.
            ContextCommand.CommandType = CommandType.StoredProcedure
            ContextCommand.CommandText = "dbo.GetThinSaleOrderLine"
            ContextCommand.Parameters.Clear()
            ContextCommand.Parameters.Add(New SqlParameter("@LineId", LineId))

            Dim Reader As Object = ContextCommand.ExecuteReader()
            While Reader.Read()
                Line = LoadThinSaleOrderLine(Reader)
            End While
            Reader.Close()

        End Using

        Return Line

    End Function

    ''' <summary>
    ''' Runs dbo.MRPGetOrderLinePlanning for the line and maps each row with the thin-line loader.
    ''' The last row wins, and the result is Nothing when there are no rows.
    ''' </summary>
    Public Function GetOrderLinePlanningMRP(ByVal lineId As Integer) As ThinSaleOrderLine
        Dim Line As ThinSaleOrderLine
        Dim Command As New SqlClient.SqlCommand

        Using SqlConnection As New SqlConnection(ConnString)
            Command.Connection = SqlConnection
            Command.Connection.Open()
            Command.CommandType = CommandType.StoredProcedure
            Command.CommandText = "dbo.MRPGetOrderLinePlanning"
            Command.Parameters.Add(New SqlParameter("@LineId", lineId))

            Dim Reader As Object = Command.ExecuteReader()
            While Reader.Read()
                Line = LoadThinSaleOrderLine(Reader)
            End While

        End Using

        Return Line

    End Function

    ''' <summary>
    ''' Thin counterpart of the per-id GetSaleOrderLines: one query per id, missing ids skipped,
    ''' input order kept, and errors rethrown.
    ''' </summary>
    Public Function GetThinSaleOrderLinesByLineIds(ByVal LineIds As List(Of Int32)) As List(Of ThinSaleOrderLine)

        Dim Connection As New SqlConnection(ConnString)
        Dim Command As New SqlCommand
        Dim Reader As SqlDataReader
        Dim SQL As String
        Dim Line As ThinSaleOrderLine
        Dim colLines As New List(Of ThinSaleOrderLine)

        Connection.Open()

        Command.Connection = Connection

        SQL = "  SELECT * "
        SQL &= " FROM tblOrderLines "
        SQL &= " WHERE LineId = <LineId>"

        Try
            For Each LineId As Int32 In LineIds

                Command.CommandText = SQL.Replace("<LineId>", LineId.ToString)

                ' Executing reader
                Reader = Command.ExecuteReader()

                If Reader.Read() Then
                    Line = LoadThinSaleOrderLine(Reader)
                    colLines.Add(Line)
                End If

                Reader.Close()
            Next

        Catch ex As Exception
            Throw ex
        Finally
            Connection.Close()
            Connection.Dispose()
            Command.Dispose()
        End Try

        Return colLines

    End Function

    ''' <summary>
    ''' Returns one row for each store order of the line's order, temporary store orders first and
    ''' then by StoreOrderId. The LEFT JOIN keeps stores that have no tblOrderLinesAndCustomers row,
    ''' giving NULL Boxes, Price and the other allocation values. Errors return Nothing.
    ''' </summary>
    Public Function GetSaleOrderLineStores(ByVal LineId As Int32) As List(Of ThinSaleOrderLineStore)

        Dim Connection As New SqlConnection(ConnString)
        Dim Command As New SqlCommand
        Dim Reader As SqlDataReader
        Dim SQL As String
        Dim SOLine As ThinSaleOrderLineStore
        Dim colLines As New List(Of ThinSaleOrderLineStore)

#Region "Sql Statement"

        ' StoreId is returned under the alias CustomerId, because tblOrderLinesAndCustomers keys
        ' each store's allocation by CustomerId.
        SQL = " SELECT tblOrderLinesAndCustomers.LineId, tblStoreOrders.StoreId AS CustomerId, tblOrderLinesAndCustomers.Boxes, tblOrderLinesAndCustomers.Price, tblOrderLinesAndCustomers.ExternalSequenceNumber, tblOrderLinesAndCustomers.GoalUnits,tblOrderLinesAndCustomers.BoxesInvoiced "
        SQL &= " FROM  tblStoreOrders INNER JOIN "
        SQL &= " tblOrders ON tblStoreOrders.OrderId = tblOrders.OrderId INNER JOIN "
        SQL &= " tblOrderLines ON tblOrders.OrderId = tblOrderLines.OrderId LEFT OUTER JOIN "
        SQL &= " tblOrderLinesAndCustomers ON tblOrderLines.LineId = tblOrderLinesAndCustomers.LineId AND "
        SQL &= " tblStoreOrders.StoreId = tblOrderLinesAndCustomers.CustomerId "
        SQL &= " WHERE tblOrderLines.LineId = " & LineId.ToString()
        SQL &= " ORDER BY tblStoreOrders.IsTemporary DESC, tblStoreOrders.StoreOrderId ASC "

#End Region

        Connection.Open()

        Command.Connection = Connection
        Command.CommandText = SQL

        Try

            '' Executing reader
            Reader = Command.ExecuteReader()
            While Reader.Read()

                SOLine = New ThinSaleOrderLineStore()
                SOLine = LoadSaleOrderLineStore(Reader)

                colLines.Add(SOLine)

            End While

        Catch ex As Exception

            colLines = Nothing

        Finally

            If Reader IsNot Nothing AndAlso Not Reader.IsClosed Then
                Reader.Close()
                Reader.Dispose()
            End If
            Connection.Close()
            Connection.Dispose()
            Command.Dispose()

        End Try


        Return colLines

    End Function

    ''' <summary>
    ''' Id -1 marks a new order: the duplicate PO check runs first and a match throws before
    ''' anything is inserted. Existing orders go to UpdateSaleOrder without that check, so changing
    ''' the PO or due date on an update is not checked here.
    ''' </summary>
    Public Function SaveSaleOrder(ByVal SaleOrder As SaleOrder) As SaleOrder

        'Validate there is not a sale order created for this customer with the same PO#,DueDate
        If SaleOrder.Id = -1 Then

            If FindPO(SaleOrder.Customer.Id, SaleOrder.DueDate, SaleOrder.PONumber) Then
                Throw New Exception("There is already created a sale order for this customer with PO# " & SaleOrder.PONumber.ToString & " and Duedate = " & SaleOrder.DueDate.ToString & " !")
            End If

            Return Me.InsertSaleOrder(SaleOrder)

        Else

            Return Me.UpdateSaleOrder(SaleOrder)

        End If

    End Function
    ''' <summary>
    ''' Turns guesstimate lines into sale order lines through LoadSaleOrderLineFromGuesstimate,
    ''' using a single IN query. Result order follows the database, not the input list. An empty
    ''' list leaves the IN clause empty, so the query fails and the method returns Nothing.
    ''' </summary>
    Public Function GetSaleOrderLinesFromGuesstimateLines(ByVal GuesstimateLineIds As List(Of Int32)) As List(Of SaleOrderLine)

        Dim Connection As New SqlConnection(ConnString)
        Dim Command As New SqlCommand
        Dim Reader As SqlDataReader
        Dim SQL As String
        Dim SOLine As SaleOrderLine
        Dim colLines As New List(Of SaleOrderLine)
        Dim LineIdsString As String = ""

        For Each lineId As Int32 In GuesstimateLineIds
            LineIdsString += lineId.ToString() + ","
        Next
        ' Removes the trailing comma: ids 12 and 15 build "12,15," and become "12,15".
        If LineIdsString.Length > 0 Then
            LineIdsString = LineIdsString.Substring(0, LineIdsString.Length - 1)
        End If
        SQL = " SELECT * from tblGuesstimateLines"
        SQL &= " WHERE GuesstimateLineId IN (" + LineIdsString + ")"

        Connection.Open()

        Command.Connection = Connection
        Command.CommandText = SQL

        Try

            '' Executing reader
            Reader = Command.ExecuteReader()
            While Reader.Read()

                SOLine = New SaleOrderLine()
                SOLine = LoadSaleOrderLineFromGuesstimate(Reader)

                colLines.Add(SOLine)

            End While

        Catch ex As Exception

            ' Unlike GetSaleOrderLines, a failure here returns Nothing instead of rethrowing, so
            ' callers must check for Nothing.
            colLines = Nothing

        Finally

            If Reader IsNot Nothing AndAlso Not Reader.IsClosed Then
                Reader.Close()
                Reader.Dispose()
            End If
            Connection.Close()
            Connection.Dispose()
            Command.Dispose()

        End Try


        Return colLines

    End Function
#End Region


End Class
