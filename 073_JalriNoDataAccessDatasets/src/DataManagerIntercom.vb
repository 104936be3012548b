Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports JalriNo.DataAccess
Imports JalriNo.Tools
Imports System.Web.Mail
Imports JalriNo.Enums
Imports JalriNo.BusinessEntities
Imports JalriNo.Edi.BusinessEntities

''' <summary>
''' Copies released orders and their lines from a source company database into a destination company
''' database, then marks each source order with where it was copied to. TransferOrders reads the
''' requested orders through ReadOrders and calls InsertOrder once per row, then sums each per-order
''' ExecutionResponse into one result. InsertOrder writes the destination header and lines inside
''' one transaction and commits. It then updates the source order on a separate connection with no
''' transaction. Both databases come from the shared SourceCompany and DestinationCompany values, so
''' these must be set before any transfer runs, and every caller in the process sees the same pair.
''' </summary>
Public MustInherit Class DataManagerIntercom

#Region "Variables"

#Region "Structs"

    ''' <summary>
    ''' Outcome of one order or the sum of many. Done is false when an order was not newly inserted,
    ''' whether as a warning or an error. The two logs hold one line per order. AffectedRows,
    ''' WarningRows and ErrorRows count inserted, already-transferred and failed orders, and
    ''' Exception is set only on the error path.
    ''' </summary>
    Public Structure ExecutionResponse
        Public Exception As Exception
        Public EventLog As String
        Public HTMLLog As String
        Public Done As Boolean
        Public AffectedRows As Integer
        Public WarningRows As Integer
        Public ErrorRows As Integer
    End Structure

    ''' <summary>
    ''' ConnString opens the company's database, Name goes into log text and the SentBy/SentTo
    ''' columns, and Id goes into SentByCompanyId.
    ''' </summary>
    Public Structure Company
        Public Name As String
        Public Id As Integer
        Public ConnString As String
    End Structure

#End Region

#Region "Events"



#End Region

#End Region

#Region "Constructors"

    ''' <summary>
    ''' Shared fields: ReadOrders, ReadOrderLines and InsertOrder read them directly, so changing
    ''' them between calls changes which databases later orders are read from and written to.
    ''' </summary>
    Protected Shared _sourceCompany As Company
    Protected Shared _destinationCompany As Company

#End Region

#Region "Properties"

    Public Shared Property SourceCompany() As Company
        Get
            Return _sourceCompany
        End Get
        Set(ByVal value As Company)
            _sourceCompany = value
        End Set
    End Property

    Public Shared Property DestinationCompany() As Company
        Get
            Return _destinationCompany
        End Get
        Set(ByVal value As Company)
            _destinationCompany = value
        End Set
    End Property

#End Region

#Region "Methods"

    ''' <summary>
    ''' Builds a SQL literal for the concatenated queries. Blank or whitespace-only text becomes the
    ''' keyword NULL. Otherwise single quotes become backticks and the trimmed value is quoted, e.g.
    ''' " O'Hara " gives 'O`Hara'. Text must not be Nothing because Trim is called on it.
    ''' </summary>
    Protected Shared Function FormatSqlString(ByVal Text As String)
        If Text.Trim = "" Then
            Return "NULL"
        Else
            Return "'" + Text.Replace("'", "`").Trim + "'"
        End If
    End Function

    ''' <summary>
    ''' Returns the current maximum of IdName plus one, e.g. a maximum of 41 gives 42. It runs on
    ''' the caller's command, so it shares that connection and transaction and overwrites
    ''' CommandText. On an empty table MAX is NULL, the cast of DBNull throws, and 0 is returned.
    ''' </summary>
    Protected Shared Function GetNextId(ByVal cmd As SqlCommand, ByVal TableName As String, ByVal IdName As String) As Integer
        cmd.CommandType = Data.CommandType.Text
        cmd.CommandText = "SELECT MAX(" & IdName & ") + 1 AS MaxId FROM " + TableName
        Dim Obj As Object = cmd.ExecuteScalar()
        Dim NextId As Integer

        Try
            NextId = CType(Obj, Integer)
        Catch ex As Exception
            NextId = 0
        End Try

        Return NextId
    End Function

    ''' <summary>
    ''' Same as the overload above, limited to rows where FilterColumn equals FilterCondition. The
    ''' condition is pasted into the SQL as given, so a text value must arrive already quoted;
    ''' InsertOrder passes "0" to number invoices within company 0.
    ''' </summary>
    Protected Shared Function GetNextId(ByVal cmd As SqlCommand, ByVal TableName As String, ByVal IdName As String, ByVal FilterColumn As String, ByVal FilterCondition As String) As Integer
        cmd.CommandType = Data.CommandType.Text
        cmd.CommandText = "SELECT MAX(" & IdName & ") + 1 AS MaxId FROM " & TableName & " WHERE " & FilterColumn & " = " & FilterCondition
        Dim Obj As Object = cmd.ExecuteScalar()
        Dim NextId As Integer

        Try
            NextId = CType(Obj, Integer)
        Catch ex As Exception
            NextId = 0
        End Try

        Return NextId
    End Function

    Protected Shared Function ReadOrders(ByVal OrderNumbers As String) As DataTable
        Dim Table = New DataTable
        Dim Query As String = ""
        Dim Con As New SqlConnection(_sourceCompany.ConnString)
        Dim Numbers As String() = OrderNumbers.Split(","c)
        Dim ParamNames As New List(Of String)

        For Index As Integer = 0 To Numbers.Length - 1
            ParamNames.Add("@InvoiceId" & Index.ToString)
        Next

        Query = "SELECT * "
        Query += " FROM tblOrders"
        Query += " WHERE CompanyId = 0"
        Query += " AND InvoiceId IN (" & String.Join(",", ParamNames) & ")"
        Query += " AND Released = 1 "

        Dim DA As New SqlDataAdapter(Query, Con)

        For Index As Integer = 0 To Numbers.Length - 1
            DA.SelectCommand.Parameters.AddWithValue(ParamNames(Index), Numbers(Index).Trim.Trim("'"c))
        Next

        DA.Fill(Table)
        Return Table
    End Function

    ''' <summary>
    ''' Returns every line of one source order; OrderId is an Integer, so only digits reach the
    ''' query text.
    ''' </summary>
    Protected Shared Function ReadOrderLines(ByVal OrderId As Integer) As DataTable
        Dim Table = New DataTable
        Dim Query As String = ""
        Dim Con As New SqlConnection(_sourceCompany.ConnString)

        Query = "SELECT * FROM tblOrderLines "
        Query += " WHERE OrderId = " + OrderId.ToString

        Dim DA As New SqlDataAdapter(Query, Con)
        DA.Fill(Table)
        Return Table
    End Function

    ''' <summary>
    ''' Copies one source order to the destination. The destination is searched for an order whose
    ''' RelatedOrderId equals OrderId. If none is found, the header and all lines are inserted;
    ''' otherwise only a warning is recorded. In both cases, after the commit, the source order is
    ''' stamped with the transfer time, destination name and destination order id.
    ''' </summary>
    Protected Shared Function InsertOrder(ByVal OrderId As Integer, ByRef OrderNumber As Integer, ByVal CompanyId As Integer, ByVal CustomerId As Integer, ByVal CarrierId As Integer, ByVal DueDate As Date, ByVal WeekId As Integer, _
        ByVal PONumber As String, ByVal CutoffTime As String, ByVal SaleTypeId As Integer, ByVal Comments As String, ByVal CreatedBy As String, ByVal DateCreated As Date, ByVal SalesPerson As String) As ExecutionResponse
        Dim Con As New SqlConnection(_destinationCompany.ConnString)
        Dim ConSource As New SqlConnection(_sourceCompany.ConnString)
        Dim Comm As New SqlCommand
        Dim CommSource As New SqlCommand
        Dim Trans As SqlTransaction
        Dim ExRes As ExecutionResponse
        Dim DataRow As DataRow
        Dim LineId As Integer
        Dim OrderIdDest As Integer
        Dim InvoiceId As Integer
        Dim DateTransferred As Date = Date.Now
        Dim Query As String
        Dim RelatedOrderId As Object
        Dim RetailPrice As String
        Dim Name As String
        Dim BoxCode As String
        Dim Slot As String
        Dim UPCName As String
        Dim PullDate As String
        Dim UPC As String
        ' Lines are read from the source through ReadOrderLines' own connection before the
        ' destination transaction begins.
        Dim OrderLines As DataTable = ReadOrderLines(OrderId)

        Try
            Con.Open()
            Trans = Con.BeginTransaction

            Comm.Connection = Con
            Comm.CommandType = Data.CommandType.Text
            Comm.Transaction = Trans

            ' The destination's RelatedOrderId holds the source OrderId, written by the insert
            ' below, so a repeated transfer of the same order finds the earlier copy here.
            Query = "SELECT OrderId FROM tblOrders WHERE RelatedOrderId = " + OrderId.ToString
            Comm.CommandText = Query
            RelatedOrderId = Comm.ExecuteScalar

            ' ExecuteScalar returns Nothing when no destination row matches, which leads to the
            ' insert branch.
            If RelatedOrderId = Nothing Then
                ' Both ids are computed on Comm inside the transaction, before the header insert,
                ' from rows already in the destination.
                OrderIdDest = GetNextId(Comm, "tblOrders", "OrderId")
                InvoiceId = GetNextId(Comm, "tblOrders", "InvoiceId", "CompanyId", "0")

                ' Values follow the column list. CompanyId is fixed at 0, and the two literal
                ' zeros fill SaleTypeId and AllowLastTimeChanges. SentBy and SentByCompanyId come
                ' from the source company, RelatedOrderId is the source OrderId, and Released is
                ' 1.
                Query = "INSERT INTO tblOrders (OrderId, InvoiceId, CompanyId, CustomerId, CarrierId"
                Query += ", DueDate, WeekId, PONumber, CutoffTime, Comments, DateCreated, CreatedBy"
                Query += ", SalesPerson, SaleTypeId, AllowLastTimeChanges, DateTransferred, SentBy, SentByCompanyId, RelatedOrderId, Released"
                Query += ") VALUES ("
                Query += OrderIdDest.ToString + ","
                Query += InvoiceId.ToString + ","
                Query += "0,"
                Query += CustomerId.ToString + ","
                Query += CarrierId.ToString + ","

                ' Dates are written as yyyyMMdd HH:mm:ss with the invariant culture, a form SQL
                ' Server reads the same way regardless of its language setting.
                Query += FormatSqlString(DueDate.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture)) + ","
                Query += WeekId.ToString + ","
                Query += FormatSqlString(PONumber) + ","
                Query += FormatSqlString(CutoffTime) + ","
                Query += FormatSqlString(Comments) + ","
                Query += FormatSqlString(DateCreated.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture)) + ","
                Query += FormatSqlString(CreatedBy) + ","
                Query += FormatSqlString(SalesPerson) + ","
                Query += "0,"
                Query += "0,"
                Query += FormatSqlString(DateTransferred.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture)) + ","
                Query += FormatSqlString(_sourceCompany.Name) + ","
                Query += FormatSqlString(_sourceCompany.Id) + ","
                Query += OrderId.ToString + ","
                Query += "1)"

                Comm.CommandText = Query
                Comm.ExecuteNonQuery()

                ' LineId is used only by the fallback insert below: it starts at the destination
                ' maximum plus one and rises after each fallback row.
                LineId = GetNextId(Comm, "tblOrderLines", "LineId")

                For Each DataRow In OrderLines.Rows
                    ' BoxCode is cast directly, so a null BoxCode throws and sends the whole order
                    ' to the error path.
                    BoxCode = CType(DataRow("BoxCode"), String)
                    BoxCode = FormatSqlString(BoxCode)

                    Try
                        ' Assigning DBNull to a String throws, so a null Name is caught and
                        ' written as NULL; Slot, UPCName, UPC, PullDate and RetailPrice are
                        ' handled the same way below.
                        Name = DataRow("Name")
                        Name = FormatSqlString(Name)
                    Catch ex As Exception
                        Name = "NULL"
                    End Try

                    Try
                        Slot = DataRow("Slot")
                        Slot = FormatSqlString(Slot)
                    Catch ex As Exception
                        Slot = "NULL"
                    End Try

                    Try
                        UPCName = DataRow("UPCName")
                        UPCName = FormatSqlString(UPCName)
                    Catch ex As Exception
                        UPCName = "NULL"
                    End Try

                    Try
                        UPC = DataRow("UPC")
                        UPC = FormatSqlString(UPC)
                    Catch ex As Exception
                        UPC = "NULL"
                    End Try

                    Try
                        PullDate = DataRow("PullDate")
                        PullDate = FormatSqlString(PullDate)
                    Catch ex As Exception
                        PullDate = "NULL"
                    End Try

                    Try
                        RetailPrice = DataRow("RetailPrice")
                        RetailPrice = FormatSqlString(RetailPrice)
                    Catch ex As Exception
                        RetailPrice = "NULL"
                    End Try

                    ' The first attempt leaves LineId out so the destination supplies it. Numeric
                    ' columns are pasted as their string form, and Price is always 0.
                    Query = "INSERT INTO tblOrderLines "
                    Query += "(OrderId, ProductId, RecipeId, IsCombo, Name, BoxCode, Slot"
                    Query += ", UPC, PullDate, RetailPrice, Boxes, Pack, PackUnit, Stems, Roses, Price"
                    Query += ", UPCType, UPCName"
                    Query += ") VALUES ("
                    Query += OrderIdDest.ToString()
                    Query += "," + CType(DataRow("ProductId"), String)
                    Query += "," + CType(DataRow("RecipeId"), String)
                    Query += "," + CType(DataRow("IsCombo"), String)
                    ' ToUpper leaves the NULL keyword unchanged and upper-cases quoted text, e.g.
                    ' 'rose' becomes 'ROSE'.
                    Query += "," + Name.ToUpper
                    Query += "," + BoxCode.ToUpper
                    Query += "," + Slot
                    Query += "," + UPC
                    Query += "," + PullDate
                    Query += "," + RetailPrice
                    Query += "," + CType(DataRow("Boxes"), String)
                    Query += "," + CType(DataRow("Pack"), String)
                    Query += "," + CType(DataRow("PackUnit"), String)
                    Query += "," + CType(DataRow("Stems"), String)
                    Query += "," + CType(DataRow("Roses"), String)
                    Query += ",0"
                    Query += "," + CType(DataRow("UPCType"), String)
                    Query += "," + UPCName
                    Query += ")"

                    Comm.CommandText = Query

                    ' If the insert without LineId fails, the same row is retried with an explicit
                    ' LineId. A failure of the retry reaches the outer Catch and rolls back the
                    ' header and every line already inserted for this order.
                    Try
                        Comm.ExecuteNonQuery()
                    Catch ex As Exception
                        Query = "INSERT INTO tblOrderLines "
                        Query += "(LineId, OrderId, ProductId, RecipeId, IsCombo, Name, BoxCode, Slot"
                        Query += ", UPC, PullDate, RetailPrice, Boxes, Pack, PackUnit, Stems, Roses, Price"
                        Query += ", UPCType, UPCName"
                        Query += ") VALUES ("
                        Query += LineId.ToString()
                        Query += "," + OrderIdDest.ToString
                        Query += "," + CType(DataRow("ProductId"), String)
                        Query += "," + CType(DataRow("RecipeId"), String)
                        Query += "," + CType(DataRow("IsCombo"), String)
                        Query += "," + Name.ToUpper
                        Query += "," + BoxCode.ToUpper
                        Query += "," + Slot
                        Query += "," + UPC
                        Query += "," + PullDate
                        Query += "," + RetailPrice
                        Query += "," + CType(DataRow("Boxes"), String)
                        Query += "," + CType(DataRow("Pack"), String)
                        Query += "," + CType(DataRow("PackUnit"), String)
                        Query += "," + CType(DataRow("Stems"), String)
                        Query += "," + CType(DataRow("Roses"), String)
                        Query += ",0"
                        Query += "," + CType(DataRow("UPCType"), String)
                        Query += "," + UPCName
                        Query += ")"

                        Comm.CommandText = Query
                        Comm.ExecuteNonQuery()
                        ' The counter advances only after a fallback insert, so successive
                        ' fallback rows get LineId, LineId+1, and so on.
                        LineId += 1
                    End Try
                Next DataRow

                ' ExRes starts as a zeroed structure, so AffectedRows ends at 1 for this order.
                With ExRes
                    .Done = True
                    .Exception = Nothing
                    .EventLog = " - Order# " + OrderId.ToString + " has been transferred successfully. [" + DestinationCompany.Name + ". Order# " + OrderIdDest.ToString + "]"
                    .HTMLLog = " - Order# <b>" + OrderId.ToString + "</b> has been transferred successfully. " + _
                        "<font color='gray'>[" + DestinationCompany.Name + ". Order# <b>" + OrderIdDest.ToString + "</b>]</font>"
                    .AffectedRows += 1
                End With
            Else
                ' The existing destination id is kept so the source update below still records
                ' which destination order holds the copy.
                OrderIdDest = CType(RelatedOrderId, Integer)

                With ExRes
                    .Done = False
                    .Exception = Nothing
                    .EventLog = " - WARNING: Order# " + OrderId.ToString + " was already transferred. [" + DestinationCompany.Name + ". Order# " + OrderIdDest.ToString + "]"
                    .HTMLLog = " - WARNING: Order# <b>" + OrderId.ToString + "</b> was already transferred. " + _
                        "<font color='gray'>[" + DestinationCompany.Name + ". Order# <b>" + OrderIdDest.ToString + "</b>]</font>"
                    .WarningRows += 1
                End With
            End If

            ' The commit comes before the source is touched. If the source update then fails, the
            ' destination rows stay committed and the order is still reported through the error
            ' path.
            Trans.Commit()

            'Source DB:
            ConSource.Open()
            CommSource.Connection = ConSource
            CommSource.CommandType = Data.CommandType.Text

            ' Links the source order to its copy: SentTo receives the destination name and
            ' RelatedOrderId the destination order id, mirroring the link stored in the
            ' destination.
            Query = "UPDATE tblOrders SET DateTransferred = '" & DateTransferred.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "'"
            Query += ", SentTo = " + FormatSqlString(_destinationCompany.Name)
            Query += ", RelatedOrderId = " + OrderIdDest.ToString
            Query += " WHERE OrderId = " + OrderId.ToString

            CommSource.CommandText = Query
            CommSource.ExecuteNonQuery()
        Catch ex As Exception
            ' Trans is Nothing when Open or BeginTransaction failed, and its Connection is Nothing
            ' once committed, so a rollback is attempted only for failures before the commit.
            If Trans IsNot Nothing AndAlso Trans.Connection IsNot Nothing Then Trans.Rollback()

            ' The error overwrites Done and both logs but keeps earlier counters, so a failure
            ' after a successful insert leaves both AffectedRows and ErrorRows at 1.
            With ExRes
                .Done = False
                .Exception = ex
                .EventLog = " - ERROR: Order# " + OrderId.ToString + " cannot be transferred to '" + DestinationCompany.Name + "'. Message: " + ex.Message
                .HTMLLog = " - ERROR: Order# <b>" + OrderId.ToString + "</b> cannot be transferred to '" + DestinationCompany.Name _
                    + "'. <font color='gray'><b>Message:</b> " + ex.Message + "</font>"
                .ErrorRows += 1
            End With
        End Try

        ' Both connections are closed here whether or not they were opened, after every path
        ' through the Try.
        ConSource.Close()
        Con.Close()

        If Trans IsNot Nothing Then Trans.Dispose()
        Comm.Dispose()
        CommSource.Dispose()
        Con.Dispose()
        ConSource.Dispose()

        Return ExRes
    End Function

    ''' <summary>
    ''' Public entry point. Done starts true and turns false if any order ends as a warning or an
    ''' error. Logs are joined one line per order, with &lt;br&gt; added for HTML, and the counters
    ''' are summed. When no order matches, Done stays true, the counters stay 0 and the logs stay
    ''' Nothing.
    ''' </summary>
    Public Shared Function TransferOrders(ByVal OrderNumbers As String) As ExecutionResponse
        Dim Orders As DataTable = ReadOrders(OrderNumbers)
        Dim ExRes As ExecutionResponse
        Dim ExResAux As ExecutionResponse

        ExRes.Done = True

        Dim DataRow As DataRow
        Dim Comments As String
        Dim CreatedBy As String
        Dim SalesPerson As String

        For Each DataRow In Orders.Rows
            ' Null Comments, CreatedBy and SalesPerson become empty strings, which FormatSqlString
            ' later writes as NULL.
            If Not DataRow("Comments") Is System.DBNull.Value Then
                Comments = CType(DataRow("Comments"), String).Trim
            Else
                Comments = ""
            End If

            If Not DataRow("CreatedBy") Is System.DBNull.Value Then
                CreatedBy = CType(DataRow("CreatedBy"), String).Trim
            Else
                CreatedBy = ""
            End If

            If Not DataRow("SalesPerson") Is System.DBNull.Value Then
                SalesPerson = CType(DataRow("SalesPerson"), String).Trim
            Else
                SalesPerson = ""
            End If

            ' Null PONumber and CutoffTime also become empty strings, and the sale type is always
            ' passed as 0.
            ExResAux = InsertOrder(CType(DataRow("OrderId"), Integer),
                DataRow("InvoiceId"),
                CType(DataRow("CompanyId"), Integer),
                CType(DataRow("CustomerId"), Integer),
                CType(DataRow("CarrierId"), Integer),
                CType(DataRow("DueDate"), Date),
                CType(DataRow("WeekId"), Integer),
                If(DataRow("PONumber") Is System.DBNull.Value, "", CType(DataRow("PONumber"), String)),
                If(DataRow("CutoffTime") Is System.DBNull.Value, "", CType(DataRow("CutoffTime"), String)),
                0,
                Comments,
                CreatedBy,
                CType(DataRow("DateCreated"), Date),
                SalesPerson
            )

            ' An already-transferred order also clears Done, because InsertOrder reports Done
            ' false for warnings.
            If Not ExResAux.Done Then ExRes.Done = False

            ExRes.EventLog += ExResAux.EventLog + vbNewLine
            ExRes.HTMLLog += ExResAux.HTMLLog + vbNewLine + "<br>"
            ExRes.AffectedRows += ExResAux.AffectedRows
            ExRes.WarningRows += ExResAux.WarningRows
            ExRes.ErrorRows += ExResAux.ErrorRows
        Next DataRow

        Return ExRes
    End Function

#End Region

End Class
