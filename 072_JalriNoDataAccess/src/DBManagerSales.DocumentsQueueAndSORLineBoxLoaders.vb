' Sales data-access members that build SQL either as concatenated text or as stored-procedure
' calls with typed parameters, covering UPC info, work-order comments, sale-order saving, blob
' files, price uploads, log rows, order lookups, snapshots and standing order request line boxes.
' SaveSaleOrderFixedForOM counts each line's confirmed shipment statuses with
' CountConfirmationItems, saves only the unconfirmed lines, then calls
' UpdateOrderLineShipmentStatuses for every line. SendOrderSnapshotToIntegrationQueue hands an
' object array to QueueOrderChange on a new thread, and that method publishes to the OrdersChanges
' queue with retries. GetSORLineBox fills a multi-table DataSet and passes it to LoadSORLineBox,
' which maps each hardgood row through LoadSORLineBoxHardgood.
Imports JalriNo.Common.DataAccess
Imports JalriNo.BusinessEntities
Imports JalriNo.Enums
Imports JalriNo.Common.BusinessEntities
Imports System.Data.SqlClient
Imports JalriNo.DataAccess.DBManagerCommon
Imports JalriNo.SupplyChain.BusinessEntities
Imports JalriNo.Companies.BusinessEntities
Imports JalriNo.Tools.BLExtensions
Imports JalriNo.Integration.DataAccess
Imports JalriNo.Hardgoods.BusinessEntities
Imports JalriNo.Integration.BusinessEntities
Imports System.Data.Entity.Core.Common.CommandTrees.ExpressionBuilder
Imports JalriNo.SupplyChain.DataAccess
Imports GalviNor.Core.Utils
Imports JalriNo.Enums.Enums
Imports JalriNo.Flowers.DataAccess

Imports JalriNo.Tools.Enumerations
Imports Microsoft.ServiceBus.Messaging
Imports JalriNo.Infra.ServiceBus
Imports Newtonsoft.Json
Imports System.Threading
Imports GalviNor.Core.Win.DataAccess
Imports JalriNo.Integration.BusinessEntities.Enums
Imports System.IO
Imports JalriNo.Products.DataAccess
Imports JalriNo.Products.BusinessEntities
Imports JalriNo.General.DataAccess
Imports GalviNor.Core

Partial Public Class DBManagerSales
	Inherits DBManagerCommon


    ''' <summary>
    ''' Runs GetUpcProductInfoAsString into a table variable of name/value rows, then pivots it into
    ''' one row per ComboId with a column for each of the six listed names; MAX keeps one value when
    ''' a name repeats, and names not in the list are dropped. For example, rows (5,'Upc','123') and
    ''' (5,'RetailPrice','9.99') become one row with ComboId 5, Upc 123, RetailPrice 9.99 and NULL
    ''' in the other four columns. Any exception gives Nothing, so callers must check for Nothing
    ''' instead of catching.
    ''' </summary>
    Public Function GetStructureUPCInfo(ComboId As Integer) As DataTable
        Dim Sql As String = String.Empty
        Try

            ' ComboId is an Integer, so String.Format can only place digits into the batch.
            Sql = String.Format(" DECLARE @UpcInfo TABLE (ComboId INT, [Name] VARCHAR(50), [Values] VARCHAR(500));  
                                    INSERT INTO @UpcInfo (ComboId, [Name], [Values]) EXEC GetUpcProductInfoAsString {0};  
                                    ;WITH StructureUPCInfo AS (SELECT * FROM (SELECT ComboId, [Name] Property, [Values] FROM @UpcInfo) AS SourceTable PIVOT (MAX([Values]) 
                                    FOR Property IN ([Name], [Upc], [PullDate], [RetailPrice], [PullDateTitle], [AdditionalText])) AS PivotTable) 
                                    SELECT * FROM StructureUPCInfo;", ComboId)
            ' 3200 goes to GetDataTable as its second argument.
            Return GetDataTable(Sql, 3200)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads the Comments column of the production work order whose id equals ComboId; the
    ''' DataTable comes from GetDataTable and has no rows when no work order matches.
    ''' </summary>
    Public Function GetWorkOrderComments(ComboId As Integer) As DataTable

        Dim Conn As SqlClient.SqlConnection = New SqlClient.SqlConnection(ConnString)
        Dim Cmd As New SqlClient.SqlCommand
        Dim Sql As String = ""
        Dim dt As DataTable

        Try
            Sql = " SELECT Comments FROM tblProductionWorkOrders "
            Sql += " WHERE ProductionWorkOrderId = " + FormatSQLString(ComboId)

            dt = GetDataTable(Sql)

        Catch ex As Exception
            Throw ex
        Finally
            Conn.Close()
            Conn.Dispose()
            Cmd.Dispose()
        End Try

        Return dt
    End Function

    ''' <summary>
    ''' Saves a copy of the order holding only lines with no confirmed shipment status, then updates
    ''' comments and statuses on every line of the original order. For example, line A with 0
    ''' confirmations and line B with 2 give a saved copy holding only A, while both A and B go
    ''' through UpdateOrderLineShipmentStatuses. Only the saved Id is copied back; the caller's
    ''' object is the one returned, with all its lines.
    ''' </summary>
    Public Function SaveSaleOrderFixedForOM(SaleOrder As SaleOrder) As SaleOrder
        Dim SORfixed As New SaleOrder
        Dim SOclone As New SaleOrder
        Dim SOrder As New SaleOrder

        ' The deep clone lets the saved copy carry a filtered line list while the caller's order
        ' keeps every line for the update loop below.
        SORfixed = DirectCast(SaleOrder.DeepClone(), SaleOrder)
        SORfixed.Lines = New List(Of SaleOrderLine)
        Dim ShipmentStatusesQty As Integer

        For Each Line As SaleOrderLine In SaleOrder.Lines

            ShipmentStatusesQty = 0
            ' A count of zero, meaning no status row equal to 1, decides whether the line is saved
            ' with the order.
            ShipmentStatusesQty = CountConfirmationItems(Line.Id)

            If ShipmentStatusesQty = 0 Then
                SORfixed.Lines.Add(Line)
            Else
                SOrder.Lines.Add(Line)
            End If
        Next

        ' The save runs before any status update, so the updates below act on lines already
        ' written by SaveSaleOrderFixed.
        SOclone = SaveSaleOrderFixed(SORfixed)

        ' This loop covers all original lines, including those left out of the save, so confirmed
        ' lines still get their comments and box count written.
        For Each Line In SaleOrder.Lines

            UpdateOrderLineShipmentStatuses(Line)

        Next

        SaleOrder.Id = SOclone.Id

        Return SaleOrder

    End Function

    ''' <summary>
    ''' Runs two statements in turn on one connection with no transaction: the comment update, then
    ''' the status procedure. If the second fails, the first has already taken effect. A failure is
    ''' rethrown, so a returned value is always True.
    ''' </summary>
    Private Function UpdateOrderLineShipmentStatuses(SaleOrderLine As SaleOrderLine) As Boolean
        Dim Conn As SqlClient.SqlConnection = New SqlClient.SqlConnection(ConnString)
        Dim Cmd As New SqlClient.SqlCommand
        Dim Sql As String = ""
        Dim result As Boolean = True

        ' The connection is opened before the Try block, so an open failure leaves this method
        ' before any statement runs.
        Conn.Open()
        Cmd.Connection = Conn

        Try
            Sql = " UPDATE tblOrderlines SET Comments = " + FormatSQLString(SaleOrderLine.Comments.ToString) + " WHERE LineId = " + FormatSQLString(SaleOrderLine.Id.ToString)
            Cmd.CommandText = Sql


            Cmd.ExecuteNonQuery()

            ' Boxes is sent as a bare number and the line id as a quoted string, matching the
            ' procedure's argument order.
            Sql = " EXEC [dbo].[UpdateOrderLineShipmentStatusesForOpenMarket] " + SaleOrderLine.Boxes.ToString() + ",'" + SaleOrderLine.Id.ToString() + "'"
            Cmd.CommandText = Sql
            Cmd.ExecuteNonQuery()
        Catch ex As Exception
            result = False
            Throw ex
        Finally
            Conn.Close()
            Cmd.Dispose()
            Conn.Dispose()
        End Try
        Return result
    End Function

	''' <summary>
	''' Counts the status rows of one order line whose ShipmentStatus equals 1; zero means the line
	''' has no confirmed shipment.
	''' </summary>
	Private Function CountConfirmationItems(OrderLineId As Integer) As Integer
		Dim Conn As SqlClient.SqlConnection = New SqlClient.SqlConnection(ConnString)
		Dim Cmd As New SqlClient.SqlCommand
		Dim Sql As String = ""
		Dim result As Integer


		Conn.Open()
		Cmd.Connection = Conn

		Try
			Cmd.Parameters.Clear()
			Sql = "Select ISNULL(COUNT(*),0)  FROM tblOrderLineShipmentStatuses WHERE OrderLineId = " + FormatSQLString(OrderLineId) + " AND ShipmentStatus = 1"
			Cmd.CommandText = Sql

			' COUNT(*) returns 0 rather than NULL when nothing matches, so the scalar always
			' converts to an Integer here.
			result = Cmd.ExecuteScalar()

		Catch ex As Exception
			Throw ex
		Finally
			Conn.Close()
			Cmd.Dispose()
			Conn.Dispose()
		End Try

		Return result
    End Function

    ''' <summary>
    ''' Uploads the bytes as nameFile plus extensionFile into Folder and returns that blob's
    ''' address. For example, name "inv", extension ".pdf" and a folder URI ending in "docs/" give
    ''' an address ending in "docs/inv.pdf". Every failure, including a provider that is not a blob
    ''' provider, leaves as an exception.
    ''' </summary>
    Public Function UploadDocumentToBlob(nameFile As String, File() As Byte, Folder As String, extensionFile As String, documentContentType As String) As String
        Try
            ' Because of Or, the upload goes ahead when at least one of name and extension is
            ' non-empty; the ArgumentException below is thrown only when both are empty.
            If Not String.IsNullOrEmpty(extensionFile) Or Not String.IsNullOrEmpty(nameFile) Then
                Dim fullNameFile As String = nameFile.ToString + extensionFile
                Dim providerBlob = DirectCast(GetStorageProvider(), GalviNor.Azure.CrossCutting.IStorageBlobProvider)

                If providerBlob IsNot Nothing Then
                    providerBlob.Upload(fullNameFile, File, documentContentType, Folder, False)
                    ' The URI returned is the folder URI followed by fullNameFile.
                    Return providerBlob.GetBlobUri(Folder).ToString().TrimEnd("/"c) + "/" + fullNameFile
                Else
                    Throw New ArgumentException("Error - Getting Storage Provider")
                End If
            Else
                Throw New ArgumentException("Error - The Name or Extension are empty.")
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Builds the blob name the same way as UploadDocumentToBlob, so the same name, extension and
    ''' folder read back the uploaded bytes.
    ''' </summary>
    Public Function DownloadDocumentFromBlob(nameFile As String, Folder As String, extensionFile As String) As Byte()
        Dim blobBytes As Byte()
        Dim fullNameFile As String = nameFile + extensionFile
        Dim provider = GetStorageProvider()

        blobBytes = provider.Download(fullNameFile, Folder)

        Return blobBytes
    End Function

    ''' <summary>
    ''' Passes the price XML and its category, country and blob link to one procedure call; the
    ''' database does all parsing and saving.
    ''' </summary>
    Public Function SaveUploadDocumentPrices(XmlDocumentPrices As String, Category As String, CategoryId As String, Country As String, linkBlob As String)
        Using Conn = New SqlClient.SqlConnection(connectionString)
            Using Cmd As New SqlClient.SqlCommand("[Production].[SaveUploadDocumentPrices]", Conn)
                Conn.Open()
                Cmd.CommandType = CommandType.StoredProcedure
                Cmd.Parameters.Add(New SqlParameter("@XmlDocument", XmlDocumentPrices))
                Cmd.Parameters.Add(New SqlParameter("@Category", Category))
                Cmd.Parameters.Add(New SqlParameter("@CategoryId", CategoryId))
                Cmd.Parameters.Add(New SqlParameter("@Country", Country))
                Cmd.Parameters.Add(New SqlParameter("@Link", linkBlob))
                Cmd.ExecuteNonQuery()
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Writes one log row through InsertExceptionLogDetails. An empty rangeFrom or rangeTo boxes to
    ''' Nothing, and ADO.NET does not send a parameter whose value is Nothing, so the procedure's
    ''' own default for it applies, if it declares one.
    ''' </summary>
    Public Sub SaveLogCategoryByFile(logNameTable As String, logNameColumn As String, labor As String, category As String, price As Decimal, user As String,
                                     productLaborCostId As String, country As String, errorMessage As String, state As String, pathLoaded As String, rangeFrom As Integer?, rangeTo As Integer?)
        Using Conn = New SqlClient.SqlConnection(connectionString)
            Using Cmd As New SqlClient.SqlCommand("[dbo].[InsertExceptionLogDetails]", Conn)
                Conn.Open()
                Cmd.CommandType = CommandType.StoredProcedure
                Cmd.Parameters.Add(New SqlParameter("@LogNameTable", logNameTable))
                Cmd.Parameters.Add(New SqlParameter("@LogNameColumn", logNameColumn))
                Cmd.Parameters.Add(New SqlParameter("@Labor", labor))
                Cmd.Parameters.Add(New SqlParameter("@Category", category))
                Cmd.Parameters.Add(New SqlParameter("@Price", price))
                Cmd.Parameters.Add(New SqlParameter("@User", user))
                Cmd.Parameters.Add(New SqlParameter("@ProductLaborCostId", productLaborCostId))
                Cmd.Parameters.Add(New SqlParameter("@Country", country))
                Cmd.Parameters.Add(New SqlParameter("@ErrorMessage", errorMessage))
                Cmd.Parameters.Add(New SqlParameter("@State", state))
                Cmd.Parameters.Add(New SqlParameter("@PathLoaded", pathLoaded))
                Cmd.Parameters.Add(New SqlParameter("@RangeFrom", rangeFrom))
                Cmd.Parameters.Add(New SqlParameter("@RangeTo", rangeTo))
                Cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Same call pattern as SaveUploadDocumentPrices, but for materials and with no category
    ''' arguments.
    ''' </summary>
    Public Function SaveUploadDocumentMaterialsPackage(XmlDocumentPrices As String, Country As String, linkBlob As String)
        Using Conn = New SqlClient.SqlConnection(connectionString)
            Using Cmd As New SqlClient.SqlCommand("[Production].[SaveUploadDocumentPricesMaterials]", Conn)
                Conn.Open()
                Cmd.CommandType = CommandType.StoredProcedure
                Cmd.Parameters.Add(New SqlParameter("@XmlDocument", XmlDocumentPrices))
                Cmd.Parameters.Add(New SqlParameter("@Country", Country))
                Cmd.Parameters.Add(New SqlParameter("@Link", linkBlob))
                Cmd.ExecuteNonQuery()
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Returns every row the procedure yields for the identifier; the table is empty, not Nothing,
    ''' when nothing matches.
    ''' </summary>
    Public Function GetOrderIdByProductIdentifier(ProductIdentifier As String) As DataTable
        Dim dt As New DataTable()

        Using Conn = New SqlClient.SqlConnection(connectionString)
            Using Cmd As New SqlClient.SqlCommand("[dbo].[GetOrderInfoByIdentifier]", Conn)
                Conn.Open()
                Cmd.CommandType = CommandType.StoredProcedure
                Cmd.Parameters.Add(New SqlParameter("@ProductIdentifier", ProductIdentifier))

                Using da As New SqlDataAdapter(Cmd)
                    da.Fill(dt)
                End Using
            End Using
        End Using

        Return dt
    End Function

    ''' <summary>
    ''' Returns the facility order code for a line, with the value "FO" reported as "FN" and every
    ''' other value passed through unchanged.
    ''' </summary>
    Public Function GetFacilityOrderByLineId(LineId As Integer) As String
        Dim Result As String

        Using Conn = New SqlClient.SqlConnection(connectionString)
            Using Cmd As New SqlClient.SqlCommand("[dbo].[GetFacilityOrderByLineId]", Conn)
                Conn.Open()
                Cmd.CommandType = CommandType.StoredProcedure
                Cmd.Parameters.Add(New SqlParameter("@LineId", LineId))

                Result = Cmd.ExecuteScalar
                Result = If(Result.Equals("FO"), "FN", Result)
            End Using
        End Using

        Return Result
    End Function

    ''' <summary>
    ''' Hands the snapshot id to LinkOrderAndProductSnapshots; all linking happens in the database.
    ''' </summary>
    Public Sub LinkOrderAndProductSnapshots(OrderSnapshotId As Guid)
        Using Conn = New SqlClient.SqlConnection(connectionString)
            Using Cmd As New SqlClient.SqlCommand("[dbo].[LinkOrderAndProductSnapshots]", Conn)
                Conn.Open()
                Cmd.CommandType = CommandType.StoredProcedure
                Cmd.Parameters.Add(New SqlParameter("@OrderSnapshotId", OrderSnapshotId))
                Cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Returns at once while a foreground thread does the queuing; because IsBackground is False,
    ''' the process cannot end until that thread finishes, retries included.
    ''' </summary>
    Public Sub SendOrderSnapshotToIntegrationQueue(OrderSnapshotId As String, CompanyCode As String)
        Dim ts As New ParameterizedThreadStart(AddressOf QueueOrderChange)
        Dim t As New Thread(ts)
        ' QueueOrderChange reads index 0 as the snapshot id and index 1 as the company code, so
        ' this order must be kept.
        Dim Parameters As Object = New Object() {OrderSnapshotId, CompanyCode}

        t.IsBackground = False
        t.Start(Parameters)
    End Sub

    ''' <summary>
    ''' Publishes one message to the OrdersChanges queue, creating the queue first if it is missing.
    ''' The body is the parameter array as JSON, for example ["a1","XY"], and the session id is the
    ''' company code, so messages for one company share a session. Errors are never rethrown: after
    ''' the retries fail, the message is dropped silently.
    ''' </summary>
    Public Sub QueueOrderChange(Parameters As Object)
        Dim qManager As QueueManager
        Dim msg As BrokeredMessage
        Dim Retries As Integer = 0
        Dim Queued As Boolean = False

        Try
            qManager = New QueueManager("OrdersChanges")
            If Not qManager.QueueExists Then qManager.CreateQueue()
            msg = New BrokeredMessage(JsonConvert.SerializeObject(Parameters))
            msg.ContentType = "text/plain"
            msg.Properties.Add("OrderSnapshotId", Parameters(0))
            msg.Properties.Add("CompanyCode", Parameters(1))
            ' The first attempt uses a fresh GUID as MessageId, while retries use the snapshot id,
            ' so a retried message has a different id from the first try.
            msg.MessageId = Guid.NewGuid().ToString
            msg.SessionId = Parameters(1)
            qManager.QueueMessage(msg)
            Queued = True
        Catch ex As Exception
            ' If the QueueManager itself could not be built, qManager is Nothing and no retry is
            ' tried.
            If Not Parameters Is Nothing AndAlso Not qManager Is Nothing Then
                ' Allows up to three retries after the first failure; sleeps come only after
                ' retries 1 and 2, so the worst case is four sends and four seconds of waiting.
                While Queued = False AndAlso Retries < 3
                    Retries = Retries + 1

                    msg = New BrokeredMessage(JsonConvert.SerializeObject(Parameters))
                    msg.ContentType = "text/plain"
                    msg.Properties.Add("OrderSnapshotId", Parameters(0))
                    msg.Properties.Add("CompanyCode", Parameters(1))
                    msg.MessageId = Parameters(0)
                    msg.SessionId = Parameters(1)

                    Try
                        qManager.QueueMessage(msg)
                        Queued = True
                    Catch ex2 As Exception
                        Queued = False
                        ' The test skips the pause after the third retry, since the loop ends
                        ' there anyway.
                        If Retries < 3 Then Thread.Sleep(2000)
                    End Try
                End While
            End If

        End Try
    End Sub

    ''' <summary>
    ''' Fills every result set of GetSORLinesBoxes and maps it with LoadSORLineBox, so a request
    ''' line with no box yields an empty SORLineBox rather than Nothing.
    ''' </summary>
    Public Function GetSORLineBox(SORequestLineId As Integer) As SORLineBox
        Dim SORLineBox As SORLineBox = New SORLineBox
        Dim result As DataSet = New DataSet()

        Using Conn = New SqlConnection(ConnString)
            Using Cmd As New SqlCommand("[dbo].[GetSORLinesBoxes]", Conn)
                Cmd.CommandType = CommandType.StoredProcedure
                Cmd.Parameters.AddWithValue("@RequestLineId", SORequestLineId)

                Try
                    Conn.Open()
                    Using Da As New SqlDataAdapter(Cmd)
                        Da.Fill(result)
                    End Using
                    SORLineBox = LoadSORLineBox(result)
                Catch ex As Exception
                    Throw ex
                End Try

            End Using
        End Using

        Return SORLineBox
    End Function

    ''' <summary>
    ''' Returns the newest snapshot id for a standing order request, or Guid.Empty when there is
    ''' none, so callers test against Guid.Empty.
    ''' </summary>
    Public Function GetLastStandingOrderRequestSnapshot(StandingOrderRequestId As Integer) As Guid

        Using Conn = New SqlConnection(ConnString)
            Using Cmd As New SqlCommand("[dbo].[GetLastStandingOrderRequestSnapshot]", Conn)
                Cmd.CommandType = CommandType.StoredProcedure
                Cmd.Parameters.AddWithValue("@StandingOrderRequestId", StandingOrderRequestId)

                Try
                    Conn.Open()
                    ' Return the first column of the first row in the result set. 
                    Dim result As Object = Cmd.ExecuteScalar

                    ' The result of a stored procedure execution in ADO.NET will return a null if no value is returned, so check for null and return actual Empty guid if one is encountered
                    If result Is Nothing Then
                        Return New Guid
                    Else
                        ' DirectCast needs the column to come back as a uniqueidentifier; any
                        ' other type throws InvalidCastException.
                        Return DirectCast(result, Guid)
                    End If
                Catch ex As Exception
                    Throw ex
                End Try

            End Using
        End Using
    End Function

    ''' <summary>
    ''' Maps the first row of the first table to the box and each row of the second table to a
    ''' hardgood; extra rows in the first table are ignored. With an empty first table the box keeps
    ''' its constructor values, and the second table is then not read at all.
    ''' </summary>
    Protected Function LoadSORLineBox(dsSORLineBox As DataSet) As SORLineBox
        Dim SORLineBox As New SORLineBox
        If dsSORLineBox.Tables.Count > 0 AndAlso dsSORLineBox.Tables(0).Rows.Count > 0 Then
            ' The row is typed Object, so the column lookups below are resolved at run time.
            Dim drSORLineBox As Object = dsSORLineBox.Tables(0).Rows(0)

            With SORLineBox
                .Id = DBManagerCommon.Cast(drSORLineBox("SORLineBoxId"), TypeCode.Int32, False)
                .RequestLineId = DBManagerCommon.Cast(drSORLineBox("RequestLineId"), TypeCode.Int32, False)
                .BoxCode = DBManagerCommon.Cast(drSORLineBox("BoxCode"), TypeCode.String, False)
                .BoxSizeCode = DBManagerCommon.Cast(drSORLineBox("BoxSizeCode"), TypeCode.String, False)
                .CreationDate = DBManagerCommon.Cast(drSORLineBox("DateCreated"), TypeCode.DateTime, False)
                .CreatedBy = DBManagerCommon.Cast(drSORLineBox("CreatedBy"), TypeCode.String, False)
                ' Only DateModified and ModifiedBy pass True as Cast's third argument; every other
                ' field passes False.
                .DateModified = DBManagerCommon.Cast(drSORLineBox("DateModified"), TypeCode.DateTime, True)
                .ModifiedBy = DBManagerCommon.Cast(drSORLineBox("ModifiedBy"), TypeCode.String, True)
            End With
            ' With no hardgood rows, SORLineBoxHardgoods keeps whatever value the new SORLineBox
            ' gave it.
            If dsSORLineBox.Tables.Count > 1 AndAlso dsSORLineBox.Tables(1).Rows.Count > 0 Then
                SORLineBox.SORLineBoxHardgoods = dsSORLineBox.Tables(1).AsEnumerable.Select(Function(row) LoadSORLineBoxHardgood(row)).ToList()
            End If
        End If
        Return SORLineBox
    End Function
    ''' <summary>
    ''' Maps one hardgood row; the Hardgood object comes from a separate lookup on its id and type,
    ''' made through a new DBManagerHardgoods for each row, so a box with N hardgoods costs N extra
    ''' lookups.
    ''' </summary>
    Protected Function LoadSORLineBoxHardgood(drSORLineBoxHardgoods As DataRow) As SORLineBoxHardgood
        Dim SORLineBoxHardgood As New SORLineBoxHardgood
        Dim DBManagerHardgoods As New Hardgoods.DataAccess.DBManagerHardgoods(ConnString)

        With SORLineBoxHardgood
            .Id = DBManagerCommon.Cast(drSORLineBoxHardgoods.Item("SORLineBoxHardgoodId"), TypeCode.Int32, False)
            .SORLineBoxId = DBManagerCommon.Cast(drSORLineBoxHardgoods.Item("SORLineBoxId"), TypeCode.Int32, False)
            .Hardgood = DBManagerHardgoods.GetThinHardgoodFromIdAndType(DBManagerCommon.Cast(drSORLineBoxHardgoods.Item("HardgoodId"), TypeCode.Int32, False), DBManagerCommon.Cast(drSORLineBoxHardgoods.Item("HardgoodType"), TypeCode.String, False))
            .Quantity = DBManagerCommon.Cast(drSORLineBoxHardgoods.Item("Quantity"), TypeCode.Int32, False)
            .AdditionalText = DBManagerCommon.Cast(drSORLineBoxHardgoods.Item("AdditionalText"), TypeCode.String, True)
            .CreationDate = DBManagerCommon.Cast(drSORLineBoxHardgoods.Item("DateCreated"), TypeCode.DateTime, False)
            .CreatedBy = DBManagerCommon.Cast(drSORLineBoxHardgoods.Item("CreatedBy"), TypeCode.String, False)
            .DateModified = DBManagerCommon.Cast(drSORLineBoxHardgoods.Item("DateModified"), TypeCode.DateTime, True)
            .ModifiedBy = DBManagerCommon.Cast(drSORLineBoxHardgoods.Item("ModifiedBy"), TypeCode.String, True)
        End With
        Return SORLineBoxHardgood
    End Function



End Class
