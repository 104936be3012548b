' Persists sales-side product data and passes changes on to other systems: standing order request
' change types are merged into their table, and product snapshots are written as a database row
' plus a JSON blob. Snapshot saves for sale order lines go on to publish an Event Grid event built
' from the order that owns the product. Blob access goes through a storage provider whose class
' name and connection string are read from the database, and every save and download resolves that
' provider again. Another group of methods generates production planning order lines, then posts
' pending proposal deletions to a remote command service. Recipe UPC label updates can also
' snapshot the product and queue it for integration.
Imports GalviNor.Core.Win.DataAccess
Imports JalriNo.Common.DataAccess
Imports System.Data.SqlClient
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Companies.BusinessEntities
Imports JalriNo.BusinessEntities
Imports JalriNo.Enums
Imports JalriNo.Flowers.BusinessEntities
Imports JalriNo.Products.BusinessEntities
Imports JalriNo.General.BusinessEntities
Imports JalriNo.SupplyChain.BusinessEntities
Imports System.Linq
Imports JalriNo.Hardgoods.BusinessEntities
Imports JalriNo.Products.DataAccess
Imports System.Data
Imports JalriNo.Hardgoods.DataAccess
Imports JalriNo.Flowers.DataAccess
Imports System.Dynamic
Imports GalviNor.Azure.CrossCutting
Imports GalviNor.Azure.DataAccess
Imports System.Configuration
Imports JalriNo.Infra.ServiceBus
Imports JalriNo.Integration.Core
Imports Newtonsoft.Json

Partial Public Class DBManagerSales
    Inherits DBManagerCommon

    ''' <summary>
    ''' Upserts the whole list in one MERGE and writes the generated keys and audit values back onto
    ''' the same objects, which are then returned. An empty list skips the database and comes back
    ''' unchanged. Items with id -1 are treated as new rows.
    ''' </summary>
    Public Function SaveSORequestChangeTypes(SORequestChangeTypes As List(Of StandingOrderRequestChangeType)) As List(Of StandingOrderRequestChangeType)
        If SORequestChangeTypes.Count > 0 Then

            ' The connection is opened outside the Try, so a failed Open leaves the command and
            ' adapter undisposed.
            Dim command As New SqlCommand()
            Dim cnn As New SqlConnection(ConnString)

            cnn.Open()
            command.Connection = cnn
            Dim dt As New DataTable
            Dim da As New SqlClient.SqlDataAdapter
            da.SelectCommand = command
            Try
            Dim sql As String = String.Empty

            For Each SORequestChangeType As StandingOrderRequestChangeType In SORequestChangeTypes
                ' Each item becomes a one-row SELECT, and the rows are chained with UNION ALL so
                ' the MERGE can use the list as an inline source table. Text values pass through
                ' FormatSQLString and the id is written as a bare number.
                sql &= String.Format("SELECT {0} AS StandingOrderRequestChangeTypeId, {1} AS StandingOrderRequestChangeType, {2} AS CreatedBy, {3} AS ModifiedBy, {4} AS IsActive  UNION ALL ",
                                         SORequestChangeType.StandingOrderRequestChangeTypeId, DBManagerCommon.FormatSQLString(SORequestChangeType.StandingOrderRequestChangeType), DBManagerCommon.FormatSQLString(SORequestChangeType.CreatedBy), DBManagerCommon.FormatSQLString(SORequestChangeType.ModifiedBy), SORequestChangeType.IsActive)
            Next
            ' TrimEnd removes any run of the characters U, N, I, O, L, A and space from the end,
            ' not the exact phrase. This strips the trailing " UNION ALL " because the last column
            ' alias, IsActive, ends in 'e', which is not in that set.
            sql = sql.TrimEnd("UNION ALL".ToCharArray())

            command.Parameters.Clear()
            ' Matched rows change only when the source ModifiedBy is not NULL; otherwise every
            ' column keeps its current value. Unmatched rows are inserted with the current date.
            ' The OUTPUT clause returns one row per affected record, tagged INSERT or UPDATE in
            ' $action.
            command.CommandText = String.Format(";WITH T AS({0})
                                        MERGE tblSORChangeTypes AS Target
                                        USING( 
	                                        SELECT T.StandingOrderRequestChangeTypeId, T.StandingOrderRequestChangeType, T.CreatedBy, T.ModifiedBy, T.IsActive FROM T) AS Source ON 
                                            (Target.StandingOrderRequestChangeTypeId = Source.StandingOrderRequestChangeTypeId)
                                        WHEN MATCHED THEN
	                                        UPDATE SET StandingOrderRequestChangeType = (CASE WHEN (Source.ModifiedBy) IS NOT NULL THEN Source.StandingOrderRequestChangeType ELSE Target.StandingOrderRequestChangeType END),
											           ModifiedBy = (CASE WHEN (Source.ModifiedBy) IS NOT NULL THEN Source.ModifiedBy ELSE Target.ModifiedBy END),
											           ModificationDate = (CASE WHEN (Source.ModifiedBy) IS NOT NULL THEN GETDATE() ELSE Target.ModificationDate END),
                                                       IsActive = (CASE WHEN (Source.ModifiedBy) IS NOT NULL THEN Source.IsActive ELSE Target.IsActive END)
                                        WHEN NOT MATCHED BY TARGET THEN
	                                        INSERT(StandingOrderRequestChangeType, CreatedBy, DateCreated, IsActive)
	                                        VALUES(Source.StandingOrderRequestChangeType, Source.CreatedBy, GETDATE(), Source.IsActive)
                                        OUTPUT $action, inserted.StandingOrderRequestChangeTypeId, inserted.StandingOrderRequestChangeType, inserted.CreatedBy, inserted.DateCreated, inserted.ModifiedBy, inserted.ModificationDate;", sql)

            ' The adapter's SELECT command carries the MERGE text, so Fill runs the merge and
            ' loads its OUTPUT rows into dt.
            da.Fill(dt)

            If dt.Rows.Count > 0 Then
                For Each R As DataRow In dt.Rows
                    If R.Item("$action").ToString = "INSERT" Then
                        ' Inserted rows are paired with list items by position. Each INSERT row
                        ' takes the first item still at -1 and then gives it a real id, so the
                        ' next INSERT row finds the next -1 item. With two new items, the first
                        ' output row fills item A and the second fills item B.
                        Dim item As StandingOrderRequestChangeType = (From i As StandingOrderRequestChangeType In SORequestChangeTypes
                                                                      Where i.StandingOrderRequestChangeTypeId = -1).Select(Function(i) i).FirstOrDefault
                        If item IsNot Nothing Then
                            item.StandingOrderRequestChangeTypeId = Convert.ToInt32(R("StandingOrderRequestChangeTypeId"))
                            item.DateCreated = CDate(R("DateCreated").ToString())
                            item.CreatedBy = R("CreatedBy").ToString()
                        End If
                    ElseIf R.Item("$action").ToString = "UPDATE" Then
                        ' Updated rows are matched on their existing id. An id that appears twice
                        ' in the list only updates the first matching object.
                        Dim item As StandingOrderRequestChangeType = (From i As StandingOrderRequestChangeType In SORequestChangeTypes
                                                                      Where i.StandingOrderRequestChangeTypeId = Convert.ToInt32(R("StandingOrderRequestChangeTypeId"))).Select(Function(i) i).FirstOrDefault
                        If item IsNot Nothing Then
                            ' NULL audit columns come back as Nothing instead of failing the
                            ' conversion.
                            item.ModificationDate = If(R("ModificationDate") IsNot DBNull.Value, Convert.ToDateTime(R("ModificationDate")), Nothing)
                            item.ModifiedBy = If(R("ModifiedBy") IsNot DBNull.Value, R("ModifiedBy").ToString(), Nothing)
                        End If
                    End If
                Next
            End If
            Finally
                ' Cleanup runs whether or not the merge or mapping throws. The exception itself is
                ' not caught here and reaches the caller.
                da.Dispose()
                command.Dispose()
                cnn.Close()
                cnn.Dispose()
            End Try
        End If

        Return SORequestChangeTypes

    End Function

    ''' <summary>
    ''' Returns "Success" or a message starting with "Error - " instead of throwing. The input is an
    ''' LZ-string, URI-component-encoded JSON product. PageCaller picks the snapshot table:
    ''' SaleOrderLine, SORLine or ProductOrderLine.
    ''' </summary>
    Public Function SaveSubstituteSaleOrderLineSnapshot(ByVal CompressedProduct As String, ByVal LineId As Integer, ByVal ModifiedBy As String, ByVal PageCaller As String) As String

        Dim cnn As New SqlConnection(ConnString)
        Dim command As New SqlCommand
        Dim tran As SqlTransaction
        Dim msg As String = String.Empty
        Dim serializedProduct As String = String.Empty
        ' Folder in blob storage where SaveJSONToBlob puts every snapshot JSON.
        Dim storageClass As String = "productsnapshot"

        cnn.Open()
        tran = cnn.BeginTransaction()
        command.Connection = cnn
        command.Transaction = tran
        Dim ProductObject As Object

        Try
            If CompressedProduct IsNot Nothing AndAlso CompressedProduct <> String.Empty Then
                Dim ProductDecompressed As Object
                ' The product is decompressed and deserialized, then serialized again, so the
                ' stored JSON reflects the Product type and not the raw client payload.
                ProductDecompressed = LZStringCSharp.LZString.DecompressFromEncodedURIComponent(CompressedProduct)
                ProductObject = JsonConvert.DeserializeObject(Of JalriNo.Products.BusinessEntities.Product)(ProductDecompressed)
                serializedProduct = JsonConvert.SerializeObject(ProductObject)
                ' The stored bytes are the UTF-16 (Encoding.Unicode) form of the JSON.
                Dim compressedProductJSON As Byte() = Text.Encoding.Unicode.GetBytes(serializedProduct)
                ' One new GUID serves as both the snapshot row key and the blob file name, so the
                ' two can be joined later.
                Dim Guid As Guid = Guid.NewGuid

                ' ProductObject is typed Object, so Id is resolved by late binding; it is stored
                ' in the ComboId column.
                Dim ProductIdentifier As Integer = ProductObject.Id
                ' An empty ModifiedBy is written as the SQL literal NULL instead of a quoted empty
                ' string.
                Dim UpdatedBy As String = If(ModifiedBy <> String.Empty, FormatSQLString(ModifiedBy), "NULL")


                If PageCaller = "SaleOrderLine" AndAlso PageCaller <> String.Empty AndAlso serializedProduct <> String.Empty Then
                    ' The row is inserted inside the transaction before the blob upload. If
                    ' SaveJSONToBlob throws, the Catch rolls the row back, so no row points at a
                    ' missing blob.
                    command.CommandText = String.Format(" INSERT INTO tblOrderLinesProductSnapshot (LineProductSnapshotId, LineId, ComboId, ModificationUtcDate, ModifiedBy) VALUES ({0}, {1}, {2}, GETUTCDATE(), {3})", FormatSQLString(Guid.ToString), LineId, ProductIdentifier, UpdatedBy)
                    command.ExecuteNonQuery()
                    SaveJSONToBlob(Guid, compressedProductJSON, storageClass)
                    msg = "Success"
                ElseIf PageCaller = "SORLine" AndAlso PageCaller <> String.Empty AndAlso serializedProduct <> String.Empty Then
                    command.CommandText = String.Format(" INSERT INTO tblSORLinesProductSnapshot (LineProductSnapshotId, LineId, ComboId, ModificationUtcDate, ModifiedBy) VALUES ({0}, {1}, {2}, GETUTCDATE(), {3})", FormatSQLString(Guid.ToString), LineId, ProductIdentifier, UpdatedBy)
                    command.ExecuteNonQuery()
                    SaveJSONToBlob(Guid, compressedProductJSON, storageClass)
                    msg = "Success"
                ElseIf PageCaller = "ProductOrderLine" AndAlso PageCaller <> String.Empty AndAlso serializedProduct <> String.Empty Then
                    command.CommandText = String.Format(" INSERT INTO tblPOLinesProductSnapshot (LineProductSnapshotId, LineId, ComboId, ModificationUtcDate, ModifiedBy) VALUES ({0}, {1}, {2}, GETUTCDATE(), {3})", FormatSQLString(Guid.ToString), LineId, ProductIdentifier, UpdatedBy)
                    command.ExecuteNonQuery()
                    SaveJSONToBlob(Guid, compressedProductJSON, storageClass)
                    msg = "Success"
                Else
                    ' Unknown callers still reach tran.Commit, but nothing has been written at
                    ' that point, so the commit is empty.
                    msg = "Error - " & If(PageCaller = String.Empty, "Page Caller Is Empty", If(serializedProduct = String.Empty, "Serialized Product Is Empty", "Page Caller Or Serialized Product Are Wrong"))
                End If
            Else
                msg = "Error - No Product Was Supplied"
            End If
            ' The event is sent only after the commit. Any exception from the sending code is
            ' caught and traced there, so it cannot turn a committed save into a rollback.
            tran.Commit()

            ' When no product was supplied, ProductObject is still Nothing, and the called method
            ' skips that case.
            PrepareAndSendProductChangesToEventGrid(PageCaller, ProductObject)

        Catch ex As Exception
            ' Rolls back the insert on any failure, including decompression, deserialization or
            ' upload errors, and returns the exception text.
            tran.Rollback()
            msg = "Error - " & ex.Message
        Finally
            cnn.Close()
            cnn.Dispose()
            command.Dispose()
            tran.Dispose()
        End Try

        Return msg
    End Function

    ''' <summary>
    ''' Only SaleOrderLine snapshots raise an event. The product's Identifier looks up its order
    ''' line, and the first matching row supplies the order fields for the payload. All errors are
    ''' written to the trace and never rethrown, so callers are not affected.
    ''' </summary>
    Private Function PrepareAndSendProductChangesToEventGrid(PageCaller As String, deserializedProduct As JalriNo.Products.BusinessEntities.Product)
        Try
            If PageCaller = "SaleOrderLine" AndAlso PageCaller <> String.Empty AndAlso deserializedProduct IsNot Nothing Then
                ' The cast requires Product to be a ThinProduct, which holds the Identifier; a
                ' failed cast is handled by the Catch below.
                Dim productIdentifier As String = CType(deserializedProduct, ThinProduct).Identifier.ToString()
                Dim dteOrderIdByProductIdentifier As DataTable = GetOrderIdByProductIdentifier(productIdentifier)

                ' No matching order row means no event is published.
                If dteOrderIdByProductIdentifier.Rows.Count > 0 Then
                    Dim rowOrderIdByProductIdentifier As DataRow = dteOrderIdByProductIdentifier.Rows(0)
                    Dim lineId As String = rowOrderIdByProductIdentifier("LineId").ToString()
                    ' The company code in the payload comes from a separate lookup by line id, not
                    ' from the order row.
                    Dim facilityOrder As String = GetFacilityOrderByLineId(CInt(lineId))

                    Dim objEventGrid = New With {
                            .OrderId = rowOrderIdByProductIdentifier("OrderId").ToString(),
                            .LineId = lineId,
                            .PONumber = rowOrderIdByProductIdentifier("OrderReference").ToString(),
                            .DeliveryDate = rowOrderIdByProductIdentifier("DeliveryDate").ToString(),
                            .DueDate = rowOrderIdByProductIdentifier("DueDate").ToString(),
                            .SalesProgram = rowOrderIdByProductIdentifier("SalesProgram").ToString(),
                            .Item = rowOrderIdByProductIdentifier("ExternalSequenceNumber").ToString(),
                            .ProductIdentifier = productIdentifier,
                            .CompanyCode = facilityOrder
                            }
                    SendMessageProductChangesToEventGrid(objEventGrid)
                End If
            End If
        Catch ex As Exception
            System.Diagnostics.Trace.TraceError(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Sends nothing, without any error, when either the Event Grid endpoint or the SAS key is
    ''' missing from appSettings.
    ''' </summary>
    Private Function SendMessageProductChangesToEventGrid(objEventGrid As Object)
        Dim EventGridTopicEndPoint As String = ConfigurationManager.AppSettings("EventGridTopicEndpoint")
        Dim EventGridTopicSASKey As String = ConfigurationManager.AppSettings("EventGridTopicSASKey")

        If EventGridTopicEndPoint IsNot Nothing AndAlso EventGridTopicSASKey IsNot Nothing Then
            ' Wraps the payload in an event envelope with a fresh Id, a fixed event type, subject
            ' and data version, and the local time as EventTime.
            Dim objEventToProcess = New With {
                                                .Id = Guid.NewGuid.ToString,
                                                .EventType = "Jalrino.Sales.NotifyChangesFromUC",
                                                .[Data] = objEventGrid,
                                                .EventTime = Date.Now,
                                                .Subject = "UC.ChangedProduct",
                                                .DataVersion = "1.0",
                                                .Topic = ""
                                            }

            ' The publish call takes a list, so the single event is sent as a one-element batch.
            Dim lstEventsToProcess As New List(Of Object)
            lstEventsToProcess.Add(objEventToProcess)
            CloudManagerServices.PublishEventsToEventGrid(EventGridTopicSASKey, EventGridTopicEndPoint, lstEventsToProcess)
        End If
    End Function

    ''' <summary>
    ''' Returns every snapshot of the line, newest first, with the creation time converted by the
    ''' database time-zone function and cut to smalldatetime. PageCaller is only checked for content
    ''' and does not change the query.
    ''' </summary>
    Public Function GetLineProductSnapshotDates(ByVal LineId As Integer, ByVal PageCaller As String) As DataTable
        Dim sql As String
        Try
            ' In VB, Nothing compares equal to String.Empty, so a Nothing PageCaller already fails
            ' the first test. In that case the function falls through and returns Nothing.
            If PageCaller <> String.Empty AndAlso PageCaller IsNot Nothing Then
                sql = String.Format("SELECT ProductSnapshotId, " &
                                    "CAST(dbo.GetDateApplyingOffsetTimeZone(CreationUtcDate) as smalldatetime) CreationUtcDate, " &
                                    "ComboId  " &
                                    " FROM tblProductSnapshots " &
                                    " WHERE LineId = {0} order by CreationUtcDate desc", LineId)
                Return GetDataTable(sql, 3600)
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Wraps one downloaded snapshot in a two-column table so callers get the JSON text with its
    ''' id. Any download or decode failure returns Nothing instead of an empty table.
    ''' </summary>
    Public Function GetProductSnapshot(ByVal ProductSnapshotId As String) As DataTable
        Dim dt As New DataTable
        Dim Common As New DBManagerCommon(ConnString)
        Dim ProductSnapshotIdColumn As New DataColumn("ProductSnapshotId")
        ProductSnapshotIdColumn.DataType = Type.GetType("System.String")
        Dim SerializedProductSnapshotColumn As New DataColumn("SerializedProduct")
        SerializedProductSnapshotColumn.DataType = Type.GetType("System.String")
        ' The blob container is named after the Code returned by this single-value query on
        ' tblCompanies. This runs before the Try, so a failure here throws to the caller.
        Dim ContainerName As Object = ExecuteScalar("SELECT Code FROM tblCompanies").ToString()

        dt.Columns.Add(ProductSnapshotIdColumn)
        dt.Columns.Add(SerializedProductSnapshotColumn)

        Try
            Dim storageClass As String = "productsnapshot"
            ' Downloads the "json" document with this id from the productsnapshot folder, using a
            ' separate DBManagerCommon built on the same connection string.
            Dim FileInBytes() As Byte = Common.DownloadDocumentFromBlob(ProductSnapshotId, "json", storageClass, ContainerName)
            ' The bytes are decoded as UTF-8 text.
            Dim TextString As String = Text.Encoding.UTF8.GetString(FileInBytes)
            Dim newRow As DataRow = dt.NewRow
            newRow("ProductSnapshotId") = ProductSnapshotId
            newRow("SerializedProduct") = TextString
            dt.Rows.Add(newRow)
        Catch ex As Exception
            dt = Nothing
            Trace.TraceError(ex.Message)
        End Try

        Return dt
    End Function

    ''' <summary>
    ''' Stores the bytes as "&lt;guid&gt;.json" with a JSON content type in the given folder. The
    ''' last Upload argument is passed as False unchanged.
    ''' </summary>
    Public Function SaveJSONToBlob(JSONId As Guid, File As Byte(), Folder As String)
        Try
            Dim ext As String = JSONId.ToString + ".json"
            Dim ContentType As String = "application/json"
            Dim provider As IStorageProvider = GetStorageProvider()

            If provider IsNot Nothing Then
                provider.Upload(ext, File, ContentType, Folder, False)
            Else
                ' A missing provider becomes an exception, so callers such as the snapshot save
                ' roll back instead of returning success.
                Throw New ArgumentException("Error - Getting Storage Provider")
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Reads back a blob written by SaveJSONToBlob, using the same "&lt;guid&gt;.json" naming in
    ''' the same folder.
    ''' </summary>
    Public Function DownloadJSONFromBlob(JSONId As Guid, Folder As String) As Byte()
        Dim File As Byte()

        Try
            Dim ext As String = JSONId.ToString + ".json"
            Dim provider As IStorageProvider
            provider = GetStorageProvider()
            File = provider.Download(ext, Folder)

        Catch ex As Exception
            Throw ex
        End Try

        Return File

    End Function

    ''' <summary>
    ''' Builds the storage provider from the first row of the GetStorageProviderConnection database
    ''' function. The row's ClassType names the implementation, and its ConnString is passed to that
    ''' type's constructor. A missing row, an empty or NULL column, or a type that cannot be created
    ''' all throw, so callers never get Nothing back.
    ''' </summary>
    Public Function GetStorageProvider() As IStorageProvider

        Dim Result As IStorageProvider = Nothing

        Try

            Dim dtStorageConnection As New DataTable
            Dim ConnectionString As String
            Dim ClassType As String

            dtStorageConnection = GetDataTable(String.Format("SELECT * FROM [dbo].[GetStorageProviderConnection]()"))

            If dtStorageConnection.Rows.Count > 0 Then
                ' The DBNull test comes first and uses OrElse, so the empty-string comparison
                ' never runs on a NULL value.
                If dtStorageConnection.Rows(0).Item("ConnString") Is DBNull.Value OrElse dtStorageConnection.Rows(0).Item("ConnString") = String.Empty Then
                    Throw New ArgumentException("Azure Storage Connection Is Not Defined On DataBase")
                End If

                ConnectionString = dtStorageConnection.Rows(0).Item("ConnString").ToString()

                If dtStorageConnection.Rows(0).Item("ClassType") Is DBNull.Value OrElse dtStorageConnection.Rows(0).Item("ClassType") = String.Empty Then
                    Throw New ArgumentException("Azure Storage ClassType Is Not Defined On DataBase")
                End If

                ClassType = dtStorageConnection.Rows(0).Item("ClassType").ToString()

                ' Type.GetType needs a name it can resolve, normally assembly-qualified. An
                ' unresolved name gives Nothing, and CreateInstance then throws.
                Result = Activator.CreateInstance(Type.GetType(ClassType), {ConnectionString})

            Else
                Throw New ArgumentException("Azure Storage Connection Is Not Defined On DataBase")
            End If

        Catch ex As Exception
            Throw ex
        End Try

        Return Result

    End Function

    ''' <summary>
    ''' Runs the stored procedure that updates one recipe UPC label property on the product box. It
    ''' then optionally snapshots the product and pushes it to integration. Failures surface as
    ''' exceptions, so the True result only means every step finished.
    ''' </summary>
    Public Function UpdateRecipeUPCLabelsPropertyValue(ProductId As Integer, PropertyName As String, Value As String, LineId As Integer, CreatedBy As String) As Boolean

        Dim ProductsDA As New DBManagerProducts(ConnString)
        Dim UndefinedPosition As Integer = -1
        Dim ContainerName As Object = ExecuteScalar("SELECT Code FROM tblCompanies").ToString()
        ' The container code and the integration flag are read before the update. A failure in
        ' either query stops the method before anything changes.
        Dim CylaFenContinuousIntegrationEnabled As Boolean = Convert.ToBoolean(ExecuteScalar("SELECT TOP 1 CylaFenContinuousIntegrationEnabled FROM [Settings.Sales]"))

        Using connection As New SqlConnection(ConnString)
            Using command As New SqlCommand("UpdateRecipeUPCLabelsPropertyValue", connection)
                connection.Open()
                command.CommandType = CommandType.StoredProcedure
                command.Parameters.AddWithValue("@ProductBoxId", ProductId)
                command.Parameters.AddWithValue("@PropertyName", PropertyName)
                command.Parameters.AddWithValue("@value", Value)
                command.Parameters.AddWithValue("@ModifiedBy", CreatedBy)
                command.ExecuteScalar()
            End Using
        End Using

        'Saving Product in the ProductSnapshot Table when the product belongs to an orderline
        If LineId <> UndefinedPosition Then ProductsDA.SaveProductSnapshot(ProductId, ContainerName, CreatedBy)

        ' With continuous integration on, the product is reloaded after the update, so the queue
        ' and the allocation process get the updated definition.
        If CylaFenContinuousIntegrationEnabled Then
            Dim Product As Product = ProductsDA.GetProduct(ProductId)
            ProductsDA.SendProductToCylaFenIntegrationQueue(Product)
            ProductsDA.SendProductDefinitionToAllocationProcess(Product)
        End If

        Return True

    End Function

    ''' <summary>
    ''' Generates a production planning order line for each sale order line. It then gathers up to
    ''' ten pending proposal deletions and posts them to the command service at endPoint.
    ''' </summary>
    Public Sub SaveProductionPlanningOrdersWithLEIntegration(ByVal SaleOrderLines As List(Of SaleOrderLine), userName As String, endPoint As String)

        Dim salesDA As New DBManagerSettings(connectionString)
        Dim cmd As New SqlClient.SqlCommand()
        Dim cnn As New SqlConnection(ConnString)

        Dim sql As String
        Dim lineId As Integer
        Dim lstProposalMessage As New List(Of ProposalMessageLE)

        cnn.Open()
        cmd.Connection = cnn

        Try
            ' Each line runs its own procedure call on the shared connection, with no transaction,
            ' so lines processed before a failure stay generated.
            For index = 0 To SaleOrderLines.Count - 1
                lineId = SaleOrderLines(index).Id
                sql = " EXEC [dbo].[Production_GenerateProductionPlanningOrderLine] @LineId, @UserName"
                cmd.CommandText = sql
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@LineId", lineId)
                cmd.Parameters.AddWithValue("@UserName", userName.ToString())
                cmd.ExecuteNonQuery()
            Next

            ' The endpoint is checked only after all lines are generated. An empty endpoint still
            ' leaves those lines in place and then throws.
            If endPoint = "" Then
                Throw New Exception("Error EndPoint not defined")
            End If

            'Get Records in tblProductionPlanningOrderLinesProposalToDelete 
            Dim strSql As String = " SELECT TOP 10  * FROM tblProductionPlanningOrderLinesProposalToDelete"
            Dim dtProposalToDelete As DataTable = GetDataTable(strSql, 3600)

            Dim OrderLineId As Integer
            Dim Boxes As Integer
            Dim GlobalId As Guid
            Dim ActionToExecute As String

            For Each proposalRow As DataRow In dtProposalToDelete.Rows
                OrderLineId = Convert.ToInt32(proposalRow("ProductionPlanningOrderLineId").ToString)
                Boxes = Convert.ToInt32(proposalRow("Boxes").ToString)
                ' Guid.Parse throws on a malformed GlobalId, which aborts the whole call before
                ' anything is posted.
                GlobalId = Guid.Parse(proposalRow("GlobalId").ToString)
                ActionToExecute = proposalRow("ActionToExecute").ToString

                Dim oMessage As New ProposalMessageLE
                oMessage.ActionToExecute = proposalRow("ActionToExecute").ToString
                oMessage.GlobalId = Guid.Parse(proposalRow("GlobalId").ToString)
                oMessage.Boxes = Convert.ToInt32(proposalRow("Boxes").ToString)
                lstProposalMessage.Add(oMessage)
            Next

            If lstProposalMessage.Count > 0 Then

                Dim strProposalMessage As String = JsonConvert.SerializeObject(lstProposalMessage)

                ' The command envelope is single-quoted JSON-like text that names the remote
                ' service and method. The serialized proposal list goes in as the value of its
                ' 'message' parameter.
                Dim data As String = "{'Session':{'SessionId':null,'UserId':null,'SystemClientId':null,'InstanceCode':null,'Culture':null},'RequestID':'6b55b4c5-de28-4774-1e25-f752bebb1cf2','ServiceName':'JalriNoShippingService','MethodName':'SaveOrdersRequestDeleteProposalOrderFromReader','Params':[{'Name':'message','Value':'" + strProposalMessage + "','Type':null,'Direction':1,'SerializedValue':false}],'GenericParams':null,'Args':null,'FullName':'','Serialized':true,'SerializerType':'GalviNor.Core.Serialization.JsonSerializer, GalviNor.Core.Serialization'}"
                ' The path is appended directly, so endPoint must end with a slash.
                Dim request As System.Net.HttpWebRequest = System.Net.WebRequest.Create(endPoint + "WinWebServiceCommand.svc/ExecuteCommandStream")
                ' ServicePointManager settings are process-wide, so this changes the TLS choice
                ' for every later request in the process.
                System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.SystemDefault

                Dim encoding As System.Text.UTF8Encoding = New System.Text.UTF8Encoding()
                Dim postByteArray() As Byte = encoding.GetBytes(data)
                request.Method = "POST"
                request.ContentType = "text/plain"
                request.ContentLength = postByteArray.Length
                Using dataStream = request.GetRequestStream()
                    dataStream.Write(postByteArray, 0, postByteArray.Length)
                End Using

                ' Any HTTP error status makes GetResponse throw. On success the response body is
                ' closed without being read.
                Dim response As System.Net.WebResponse = request.GetResponse()
                response.Close()

            End If


        Catch ex As Exception
            Throw ex
        Finally

            ' The connection is closed through the command in every path, including when the
            ' endpoint check throws.
            cmd.Connection.Close()
            cmd.Connection.Dispose()
            cmd.Dispose()

        End Try

    End Sub

    ''' <summary>
    ''' Returns the pending proposal deletions for one order line. No rows give an empty list, while
    ''' any query or parse failure gives Nothing, so callers must check for both.
    ''' </summary>
    Public Function GetDeletePlanningOrders(LineId As Integer) As List(Of ProposalMessageLE)
        Dim lstProposalMessage As New List(Of ProposalMessageLE)

        Try

            'Get Records in tblProductionPlanningOrderLinesProposalToDelete 
            Dim strSql = String.Format("SELECT * FROM tblProductionPlanningOrderLinesProposalToDelete WHERE OrderLineId = {0}", LineId)
            Dim dtProposalToDelete As DataTable = GetDataTable(strSql, 3600)

            For Each proposalRow As DataRow In dtProposalToDelete.Rows
                Dim oMessage As New ProposalMessageLE
                oMessage.ActionToExecute = proposalRow("ActionToExecute").ToString
                oMessage.GlobalId = Guid.Parse(proposalRow("GlobalId").ToString)
                oMessage.Boxes = Convert.ToInt32(proposalRow("Boxes").ToString)
                lstProposalMessage.Add(oMessage)
            Next
        Catch ex As Exception
            lstProposalMessage = Nothing
        End Try


        Return lstProposalMessage

    End Function

End Class
