' Covers two jobs: box-level inventory reads and deletes, and receiving purchase orders. The rest
' of the class supplies the connection string and GetDataTable. Box identifiers from callers are
' first mapped to an internal BoxId through DBManagerSupplyChain.GetBoxIdFromIdentifier, and every
' query filters on that mapped value. Most methods build SQL text and read it through
' GetDataTable. DeleteFlowerBox and the ReceiveFlowerOrder overloads instead open their own
' SqlConnection and run several statements under one SqlTransaction, so all of them commit or roll
' back together. A private helper publishes an Event Grid event describing a batch of printed
' boxes.
Imports System.Data.SqlClient
Imports System.Configuration
Imports System.Text
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.BusinessEntities
Imports JalriNo.Enums
Imports JalriNo.Common.DataAccess
Imports JalriNo.Flowers.DataAccess
Imports JalriNo.Integration.Core
Imports JalriNo.Inventory.BusinessEntities

Imports JalriNo.General.DataAccess
Imports JalriNo.General.BusinessEntities
Imports JalriNo.Tools
Imports JalriNo.SupplyChain.DataAccess
Imports JalriNo.SupplyChain.BusinessEntities
Imports JalriNo.Hardgoods.DataAccess
Imports GalviNor.Azure.EventGridV4
Imports GalviNor.Azure.EventGridV4.Models
Imports Newtonsoft.Json
Imports JalriNo.Products.DataAccess
Imports JalriNo.Edi.DataAccess

Partial Public Class DataManagerInventory
    Inherits DataManagerCommon

    ''' <summary>
    ''' Publishes one Event Grid event whose data is the whole printedBoxes list. An empty list
    ''' returns at once, before any configuration is read. Both app settings must exist, because
    ''' ToString is called on each lookup result. The endpoint and SAS key are read again and a new
    ''' client is built on every call.
    ''' </summary>
    Private Sub SendThirdBoxesPrintedEvent(printedBoxes As List(Of BoxCreated), isReprinted As Boolean)
        If Not printedBoxes.Any Then Return
        Dim eventTopicEndpoint As String = ConfigurationManager.AppSettings("EventGridTopicEndpoint").ToString
        Dim eventTopicSASKey As String = ConfigurationManager.AppSettings("EventGridTopicSASKey").ToString
        Dim eventGridClient As EventGridClient = New EventGridClient(New EventGridCredentials() With {.SasKey = eventTopicSASKey, .ServiceURL = eventTopicEndpoint})
        Dim eventGridEvents As New List(Of EventGridEvent)
        ' The event type depends only on isReprinted. The subject embeds the box count: for three
        ' boxes it reads "3 boxes have been printed". The Id is a fresh GUID per call, and
        ' EventTime is in UTC.
        eventGridEvents.Add(New EventGridEvent() With {
            .Id = Guid.NewGuid().ToString(),
            .EventType = IIf(isReprinted, "JalriNo.Inventory.ThirdBoxesReprinted", "JalriNo.Inventory.ThirdBoxesPrinted"),
            .DataVersion = "1.0",
            .Subject = $"{printedBoxes.Count} boxes have been printed",
            .EventTime = DateTime.UtcNow,
            .Data = printedBoxes
            })
        If eventGridEvents.Any Then
            ' Wait blocks the calling thread until publishing finishes. A failed publish surfaces
            ' from Wait as an AggregateException, and this method does not catch it.
            eventGridClient.PublishEvents(eventGridEvents).Wait()
        End If
    End Sub

    ''' <summary>
    ''' Deletes one received box from a purchase order, decrements that order line's BoxesReceived,
    ''' and logs the change, all in one transaction. It always returns a one-element list. The
    ''' element is the caller's barcode text when BoxId was non-numeric and the delete committed,
    ''' and String.Empty when the transaction failed. It is Nothing when BoxId was numeric or when
    ''' no matching box was found. For example, "A77" that commits returns {"A77"}, while "5501"
    ''' that commits returns {Nothing}.
    ''' </summary>
    Public Function DeleteFlowerBox(CompanyId As Short, OrderId As Integer, BoxId As String, BoxType As FlowerBoxTypes, UserName As String) As List(Of String)
        Dim strSQLstring As String
        Dim dtFlowerOrderLine As New DataTable
        Dim dtData As New DataTable
        Dim dtData2 As New DataTable
        Dim Success As Boolean = False
        ' The connection is opened only when the identifier resolves. The same open connection is
        ' reused later by the transaction.
        Dim adoConnMaintenance As New SqlConnection(strConnString)
        Dim adoDataManagerFlowers As New DataManagerFlowers(strConnString)
        Dim adoCommand As New SqlCommand
        Dim adoTransaction As SqlTransaction
        Dim adoReader As SqlDataReader
        Dim adoReader2 As SqlDataReader
        Dim intPOLineId As Integer
        Dim intBoxesReceived As Integer
        Dim intBoxesReceived2 As Integer
        Dim strProduct As String
        Dim intTypeId As Integer
        Dim intVarietyId As Integer
        Dim intGradeId As Integer
        Dim intColorId As Integer
        Dim intFlowerOrderId As Integer
        Dim adoDBManagerSupplyChain As New DBManagerSupplyChain(strConnString)
        Dim identifier As Nullable(Of Integer)
        Dim inventoryItemId As Guid
        Dim barCodeBoxId As String = Nothing
        Dim result As String = Nothing
        Dim listBoxes As New List(Of String)


        'Get BoxId
        identifier = adoDBManagerSupplyChain.GetBoxIdFromIdentifier(BoxId.ToString())

        ' The barcode text is kept here because BoxId is overwritten below with the internal id
        ' read from the database.
        If (Not String.IsNullOrWhiteSpace(BoxId) AndAlso Not IsNumeric(BoxId)) Then
            barCodeBoxId = BoxId
        End If

        If identifier IsNot Nothing Then
            ' Both branches select the same inventory columns. Flower boxes join to
            ' tblFlowerOrderLines and everything else joins to tblProductOrderLines. Both branches
            ' also require the line's FlowerOrderId to equal OrderId, so a box from another order
            ' or company is treated as not found.
            If BoxType = FlowerBoxTypes.Flowers Then

                strSQLstring = "Select tblFlowersInventory.BoxId, tblFlowersInventory.POLineId, tblFlowersInventory.InventoryItemId "
                strSQLstring = strSQLstring & " FROM tblFlowersInventory INNER JOIN tblFlowerOrderLines On tblFlowersInventory.POLineId = tblFlowerOrderLines.POLineId"
                strSQLstring = strSQLstring & " WHERE CompanyId = " & CompanyId.ToString()
                strSQLstring = strSQLstring & " And BoxId = " & identifier.ToString()
                strSQLstring = strSQLstring & " And FlowerOrderId = " & OrderId.ToString()
            Else

                strSQLstring = "Select tblFlowersInventory.BoxId, tblFlowersInventory.POLineId, tblFlowersInventory.InventoryItemId "
                strSQLstring = strSQLstring & " FROM tblFlowersInventory INNER JOIN tblProductOrderLines On tblFlowersInventory.POLineId = tblProductOrderLines.POLineId"
                strSQLstring = strSQLstring & " WHERE CompanyId = " & CompanyId.ToString()
                strSQLstring = strSQLstring & " And BoxId = " & identifier.ToString()
                strSQLstring = strSQLstring & " And FlowerOrderId = " & OrderId.ToString()
            End If

            'Find POLineId in Flowers or Products inventory
            adoConnMaintenance.Open()
            adoCommand = New SqlCommand(strSQLstring, adoConnMaintenance)
            adoReader = adoCommand.ExecuteReader()
            ' Only the first matching row is used. The POLineId and InventoryItemId it yields
            ' drive every delete and update that follows.
            If adoReader.Read Then
                ' BoxId now holds the internal box id. The DELETE from tblFlowersInventory uses
                ' this value, not the caller's identifier.
                BoxId = adoReader.Item("BoxId")
                intPOLineId = CType(adoReader.Item("POLineId"), Integer)
                inventoryItemId = DirectCast(adoReader.Item("InventoryItemId"), Guid)
            Else
                BoxId = ""
            End If
            adoReader.Close()
            ' An empty BoxId means nothing matched. The connection is disposed here, the
            ' transactional block is skipped, and the result stays Nothing.
            If BoxId = "" Then
                adoConnMaintenance.Dispose()
            End If

        Else
            ' No identifier could be resolved. The connection was never opened, and the delete
            ' block below is skipped.
            BoxId = ""
        End If


        If Not BoxId = "" Then
            Try
                ' The transaction starts on the connection opened during the lookup. The reader
                ' was closed just before, so the command can be reused for the statements that
                ' follow.
                adoTransaction = adoConnMaintenance.BeginTransaction()
                adoCommand.Transaction = adoTransaction
                If BoxType = FlowerBoxTypes.Flowers Then
                    'Get flower type, etc
                    strSQLstring = "Select * FROM tblFlowerOrderLines WHERE POLineId = " & intPOLineId.ToString()
                    adoCommand.CommandText = strSQLstring
                    ' The order line is read through GetDataTable, not through the transactional
                    ' command. Rows(0) assumes the line still exists, and an error here is handled
                    ' by the Catch, which rolls back.
                    dtFlowerOrderLine = GetDataTable(strSQLstring)
                    ' The id columns pass through ToString and then convert implicitly to Integer
                    ' when assigned.
                    intTypeId = dtFlowerOrderLine.Rows(0).Item("TypeId").ToString()
                    intGradeId = dtFlowerOrderLine.Rows(0).Item("GradeId").ToString()
                    intColorId = dtFlowerOrderLine.Rows(0).Item("ColorId").ToString()
                    intVarietyId = dtFlowerOrderLine.Rows(0).Item("VarietyId")

                    'Write to flower order change log
                    intBoxesReceived = dtFlowerOrderLine.Rows(0).Item("BoxesReceived")
                    ' The product text comes from the flower name helper, built from type, grade,
                    ' color and variety. It is written to the change log below.
                    strProduct = adoDataManagerFlowers.GetFlowerCompleteName(intTypeId, intGradeId, intColorId, intVarietyId)
                    ' The old and new counts are kept for the log. For example, 12 boxes received
                    ' gives an OldValue of 12 and a NewValue of 11.
                    intBoxesReceived2 = intBoxesReceived - 1
                Else
                    'Get Product info
                    strSQLstring = "Select * FROM  tblProductOrderLines  WHERE POLineId = " & intPOLineId.ToString()
                    adoCommand.CommandText = strSQLstring
                    dtFlowerOrderLine = GetDataTable(strSQLstring)
                    ' For product lines, the product name is taken straight from the line's Name
                    ' column and trimmed.
                    strProduct = dtFlowerOrderLine.Rows(0).Item("Name").ToString().Trim()

                    'Write to flower order change log
                    intBoxesReceived = dtFlowerOrderLine.Rows(0).Item("BoxesReceived").ToString().Trim()
                    intBoxesReceived2 = intBoxesReceived - 1
                End If


                ' The inventory row is removed by internal BoxId and company for both box types.
                ' The purchase-order link row and the inventory item row go next, both keyed by
                ' the InventoryItemId read during the lookup.
                strSQLstring = "DELETE FROM tblFlowersInventory"
                strSQLstring = strSQLstring & " WHERE BoxId = " & BoxId.ToString()
                strSQLstring = strSQLstring & " And CompanyId = " & CompanyId.ToString()
                adoCommand.CommandText = strSQLstring
                adoCommand.ExecuteNonQuery()

                ' The link row between the purchase order and the inventory item is deleted before
                ' the item row itself.
                strSQLstring = "DELETE FROM tblPurchaseOrderInventoryItems"
                strSQLstring = strSQLstring & " WHERE InventoryItemId = '" & inventoryItemId.ToString() & "'"
                adoCommand.CommandText = strSQLstring
                adoCommand.ExecuteNonQuery()

                strSQLstring = "DELETE FROM tblInventoryItems"
                strSQLstring = strSQLstring & " WHERE InventoryItemId = '" & inventoryItemId.ToString() & "'"
                adoCommand.CommandText = strSQLstring
                adoCommand.ExecuteNonQuery()

                ' The decrement is computed in SQL from the stored value, not from
                ' intBoxesReceived. The logged counts therefore reflect the earlier read, while
                ' the table reflects the current value minus one.
                If BoxType = FlowerBoxTypes.Flowers Then
                    'Subtract from flower line items
                    strSQLstring = "UPDATE tblFlowerOrderLines SET BoxesReceived = BoxesReceived - 1"
                    strSQLstring = strSQLstring & " WHERE POLineId = " & intPOLineId.ToString()
                    adoCommand.CommandText = strSQLstring
                    adoCommand.ExecuteNonQuery()
                Else
                    'Subtract from product line items
                    strSQLstring = "UPDATE tblProductOrderLines SET BoxesReceived = BoxesReceived - 1"
                    strSQLstring = strSQLstring & " WHERE POLineId = " & intPOLineId.ToString()
                    adoCommand.CommandText = strSQLstring
                    adoCommand.ExecuteNonQuery()
                End If

                ' The log row records FieldName 'DeletingBoxes' with the old and new counts. The
                ' user and product are bound as parameters, while the order id and counts are
                ' inlined as numbers.
                strSQLstring = "INSERT INTO tblFlowerOrdersAndChanges (FlowerOrderId, ChangedBy, "
                strSQLstring = strSQLstring & "FieldName, OldValue, NewValue, Product, LogDate) VALUES ("
                strSQLstring = strSQLstring & OrderId.ToString() & ","
                strSQLstring = strSQLstring & "@ChangedBy,"
                strSQLstring = strSQLstring & "'DeletingBoxes',"
                strSQLstring = strSQLstring & intBoxesReceived.ToString() & ","
                strSQLstring = strSQLstring & intBoxesReceived2.ToString() & ","
                strSQLstring = strSQLstring & "@Product,"
                strSQLstring = strSQLstring & "GETDATE()"
                strSQLstring = strSQLstring & ")"
                adoCommand.CommandText = strSQLstring
                ' These parameters are added just once, to the single reused command, right before
                ' the only statement that references them.
                adoCommand.Parameters.AddWithValue("@ChangedBy", UserName.ToString())
                adoCommand.Parameters.AddWithValue("@Product", strProduct.ToString())
                adoCommand.ExecuteNonQuery()

                ' The commit makes the inventory deletes, the line decrement and the log row
                ' permanent together. Only after the commit does the result become the barcode
                ' text.
                adoTransaction.Commit()
                result = barCodeBoxId
            Catch ex As Exception
                adoTransaction.Rollback()
                result = String.Empty
            Finally
                ' On the path through the transaction, the connection, command and transaction are
                ' all released here, whether it committed or not.
                adoConnMaintenance.Close()
                adoConnMaintenance.Dispose()
                adoCommand.Dispose()
                adoTransaction.Dispose()
            End Try
        End If

        ' Exactly one entry is added whatever path was taken. Callers must inspect that single
        ' value to learn the outcome.
        listBoxes.Add(result)
        Return listBoxes
    End Function

    'AH-839 PI2.5 Inventory: When printing SC labels pick item 
    Public Function GetFlowerLabelsPrinted(ByVal POLineId As Integer, ByVal BoxType As FlowerBoxTypes) As Integer

        'Get data
        Dim strSQLstring As String = "SELECT COUNT(*) AS Boxes FROM tblFlowersInventory WHERE POLineId = " & POLineId.ToString()
        ' Counts tblFlowersInventory rows for the order line that have the given box type, with
        ' the enum compared as its integer value. COUNT returns a row even when none match, so
        ' Rows(0) holds 0 in that case.
        strSQLstring = strSQLstring & " AND BoxType = " &
               CInt(BoxType).ToString()
        ' The table is released after its single value is read.
        Dim dt As DataTable = GetDataTable(strSQLstring)

        'Return
        GetFlowerLabelsPrinted = CType(dt.Rows(0).Item("Boxes"), Integer)

        dt.Dispose()

    End Function

    'Gets the boxes in transit for an order line item
    Public Function GetFlowerBoxesInTransit(ByVal POLineId As Integer, ByVal BoxType As FlowerBoxTypes) As Integer
        '-------------------------------------------------------------------------------------------------------
        ' Procedure:    GetFlowerBoxesInTransit
        ' Description:  Gets the number of boxes that are in transit for an order line item under the
        '               For order tags.
        ' 
        ' Parameters:     POLineId - tblFlowerOrderLines.POLineId
        ' 
        ' Modification history:
        '
        ' Date          Reason
        ' 06/26/09      Initial creation
        '-------------------------------------------------------------------------------------------------------

        'Get data
        Dim adoConnection As New SqlConnection(strConnString)
        Dim adoCommand As New SqlCommand

        Dim strSQL As String

        ' Flower lines and product lines keep BoxesInTransit in different tables. Any other box
        ' type leaves strSQL as Nothing, the command fails, and the Catch returns 0.
        If BoxType = FlowerBoxTypes.Flowers Then
            strSQL = "SELECT BoxesInTransit FROM tblFlowerOrderLines WHERE POLineId = " & POLineId.ToString()
        Else
            If BoxType = FlowerBoxTypes.Products Then
                strSQL = "SELECT BoxesInTransit FROM tblProductOrderLines WHERE POLineId = " & POLineId.ToString()
            End If
        End If

        Try

            adoConnection.Open()

            adoCommand.Connection = adoConnection
            adoCommand.CommandType = CommandType.Text
            adoCommand.CommandText = strSQL

            ' When no line matches, ExecuteScalar returns Nothing, and CType turns that into 0. A
            ' NULL column value cannot be converted to Integer, so the Catch handles it.
            GetFlowerBoxesInTransit = CType(adoCommand.ExecuteScalar(), Integer)

        Catch ex As Exception
            ' Every error yields 0, which callers cannot tell apart from a line with no boxes in
            ' transit.
            GetFlowerBoxesInTransit = 0

        Finally
            adoConnection.Close()
            adoConnection.Dispose()
            adoCommand.Dispose()
        End Try

    End Function

    Public Function GetStemsInFlowersInventory(ByVal CompanyId As Integer, ByVal FlowerId As Integer, ByVal GradeId As Integer, ByVal ColorId As Integer, ByVal VarietyId As Integer) As Integer
        '-------------------------------------------------------------------------------------------------------
        ' Procedure:    GetStemsInFlowersInventory
        ' Description:  Gets the total number of stems in the flowers inventory for a flower type,
        '               grade, color and variety
        ' Parameters:   CompanyId - tblCompanies.CompanyId
        '               FlowerId - tblFlowers.FlowerId
        '               GradeId - tblGrades.GradeId
        '               ColorId - tblColors.ColorId
        '               VarietyId - tblVarieties.VarietyId
        ' Modification history:
        '  Date		    Reason
        '  10/22/09     Initial creation
        '-------------------------------------------------------------------------------------------------------
        Dim strSQL As String
        Dim dt As DataTable
        Dim intStemsInInventory As Integer

        ' Stems are counted as Pack times Stems per inventory row, then summed. Two rows with Pack
        ' 10 and Stems 25 give 500. ISNULL makes the sum 0 when nothing matches, so the single row
        ' is always present and non-null.
        strSQL = "SELECT ISNULL(SUM(Pack * Stems), 0) AS Stems FROM qryFlowersInventory"
        strSQL = strSQL & " WHERE CompanyId = " & CompanyId.ToString()
        strSQL = strSQL & " AND TypeId = " & FlowerId.ToString()
        strSQL = strSQL & " AND GradeId = " & GradeId.ToString()
        strSQL = strSQL & " AND ColorId = " & ColorId.ToString()
        strSQL = strSQL & " AND VarietyId = " & VarietyId.ToString()

        ' The table is disposed once its single value has been converted.
        dt = GetDataTable(strSQL)
        intStemsInInventory = CType(dt.Rows(0).Item("Stems"), Integer)
        dt.Dispose()

        Return intStemsInInventory

    End Function

    Public Function GetFlowerBoxIds(ByVal POLineId As Integer, ByVal Boxes As Integer, ByVal BoxType As FlowerBoxTypes) As DataTable
        Dim strSQL As String

        ' Returns at most Boxes rows, newest first, because they are ordered by internal BoxId
        ' descending. Boxes = 3 on a line with ten boxes returns the three highest ids, and Boxes
        ' = 0 returns an empty table.
        strSQL = " SELECT  TOP " & Boxes.ToString & " tblFlowersInventory.BoxId AS ReferenceBoxId, tblFlowersInventory.CompanyId, tblFlowersInventory.POLineId, "
        strSQL = strSQL & " tblFlowersInventory.DumpingReasonId, tblFlowersInventory.DateOut, tblFlowersInventory.DateReturned, "
        strSQL = strSQL & " tblFlowersInventory.InPhysicalInventory, tblFlowersInventory.BoxType, tblFlowersInventory.Pack, tblFlowersInventory.ZoneId, "
        strSQL = strSQL & " tblFlowersInventory.WeekOut, tblFlowersInventory.DateCreated, tblFlowersInventory.CustomerGroupId, tblFlowersInventory.ProductId,"
        strSQL = strSQL & " tblFlowersInventory.InventoryPickingOrderLineBoxesPickedId, tblFlowersInventory.DateAssignedToPickingOrder, "
        strSQL = strSQL & " tblFlowersInventory.ForeignBarcode, tblFlowersInventory.StatusId, tblFlowersInventory.Status, tblFlowersInventory.DateApproved, "
        strSQL = strSQL & " tblFlowersInventory.ApprovedBy, tblFlowersInventory.ReceivingTime, tblFlowersInventory.BoxCode, tblFlowersInventory.PalletId, "
        strSQL = strSQL & " tblFlowersInventory.ProductionPlanningOrderBatchId, tblFlowersInventory.MoveBoxesBy, tblFlowersInventory.InventoryItemId, "
        ' The internal tblFlowersInventory.BoxId comes back as ReferenceBoxId, and the inventory
        ' item's Identifier is exposed under the name BoxId. Callers reading BoxId get the
        ' identifier, not the internal key.
        strSQL = strSQL & " tblInventoryItems.Identifier AS BoxId"
        ' Inner joins drop any box that lacks a purchase-order link row or an inventory item row.
        strSQL = strSQL & " FROM tblInventoryItems INNER JOIN"
        strSQL = strSQL & " tblPurchaseOrderInventoryItems ON tblInventoryItems.InventoryItemId = tblPurchaseOrderInventoryItems.InventoryItemId INNER JOIN"
        strSQL = strSQL & " tblFlowersInventory ON tblPurchaseOrderInventoryItems.InventoryItemId = tblFlowersInventory.InventoryItemId"
        ' Rows are limited to one order line and one box type.
        strSQL = strSQL & " WHERE tblFlowersInventory.POLineId = " & POLineId.ToString() & " AND tblFlowersInventory.BoxType = " & CInt(BoxType).ToString()
        strSQL = strSQL & " ORDER BY tblFlowersInventory.BoxId DESC"

        Return GetDataTable(strSQL)
    End Function

    Public Function GetBoxInFlowersInventory(ByVal CompanyId As Short, ByVal BoxId As String) As DataRow
        '-------------------------------------------------------------------------------------------------------
        ' Procedure:    GetBoxInFlowersInventory
        ' Description:  Gets the BoxId
        ' 
        ' Parameters:     CompanyId - tblFlowersInventory.CompanyId
        '                 BoxId - tblFlowersInventory.BoxId
        '
        ' Return:         DataRow
        ' 
        ' Modification history:
        '
        ' Date          Reason
        ' 06/26/09      Initial creation
        '-------------------------------------------------------------------------------------------------------
        Dim strSQL As String
        Dim dt As DataTable
        Dim dr As DataRow
        Dim dbManagerSupplyChain As DBManagerSupplyChain = New DBManagerSupplyChain(strConnString)
        ' Returns Nothing without querying when the identifier does not map to an internal box id.
        Dim identifier As Nullable(Of Integer) = dbManagerSupplyChain.GetBoxIdFromIdentifier(BoxId.ToString)

        If identifier IsNot Nothing Then
            ' Three views are searched with UNION ALL: flowers, products and post-harvest. PoType
            ' tags the source as 0, 1 or 2. The post-harvest branch filters only by BoxId, not by
            ' company, and it uses FarmHarvestReceptionPackCode as its BoxCode.
            strSQL = "SELECT Zone, BoxId, POLineId, InvoiceId, ISNULL(Customer, 'Open Inventory') AS Customer, Name, BoxCode, Pack, InventoryPickingOrderLineBoxesPickedId , StatusId, 0 As PoType   FROM qryFlowersInventory"
            strSQL = strSQL & " WHERE CompanyId = " & CompanyId.ToString()
            strSQL = strSQL & " AND BoxId = " & CType(identifier.Value, Long).ToString

            strSQL = strSQL & " UNION ALL "
            strSQL = strSQL & "SELECT Zone, BoxId, POLineId, InvoiceId, ISNULL(Customer, 'Open Inventory') AS Customer, Name, BoxCode, Pack, InventoryPickingOrderLineBoxesPickedId, StatusId, 1 As PoType FROM qryProductsInventory"
            strSQL = strSQL & " WHERE CompanyId = " & CompanyId.ToString()
            strSQL = strSQL & " AND BoxId = " & CType(identifier.Value, Long).ToString

            strSQL = strSQL & " UNION ALL "
            strSQL = strSQL & "SELECT Zone, BoxId, POLineId, InvoiceId, ISNULL(Customer, 'Open Inventory') AS Customer, Name, FarmHarvestReceptionPackCode AS BoxCode, Pack, InventoryPickingOrderLineBoxesPickedId, StatusId, 2 As PoType FROM qryPostHarvestInventory"
            strSQL = strSQL & " WHERE  BoxId = " & CType(identifier.Value, Long).ToString

            ' A box that is in none of the three views yields an empty table.
            dt = GetDataTable(strSQL)
        Else
            Return Nothing
        End If

        ' An empty table makes Rows(0) throw, and that is turned into a Nothing result. When
        ' several rows match, the first row returned is used.
        Try
            dr = dt.Rows(0)
        Catch
            dr = Nothing
        End Try

        Return dr
    End Function

    ''' <summary>
    ''' Looks for an older box of the same product than the given box, skipping the boxes in
    ''' ListBoxes. It returns an empty ArrayList when none is found. Otherwise it returns two
    ''' entries, the product Name and then the POId of the oldest qualifying box.
    ''' </summary>
    Public Function GetAgeBox(ByVal BoxId As Integer, ByVal ListBoxes As String) As ArrayList
        '-------------------------------------------------------------------------------------------------------
        ' Procedure:    GetAgeBox
        ' Description:  Gets the Age of the boxes to define what is the oldest box
        ' 
        ' Parameters:     BoxId - tblFlowersInventory.BoxId
        '                 ListBoxes - tblFlowersInventory.BoxId list of the boxes with same age
        '
        ' Return:         ArrayList
        ' 
        ' Modification history:
        '
        ' Date          Reason
        ' 08/02/15      Initial creation
        '-------------------------------------------------------------------------------------------------------
        Dim strSQL As String
        Dim dtBoxAge As DataTable
        Dim drBoxAge As DataRow
        Dim strAgeSQL As String
        Dim dtAgeBoxId As DataTable
        Dim drAgeBoxId As DataRow
        Dim intAge As Integer
        Dim strProduct As String
        Dim intPOLineIdOld As Integer
        ' The current time on the application server is formatted as invariant ISO text, so SQL
        ' Server parses it the same way under any culture. All ages below are measured against
        ' this one timestamp.
        Dim CurrentDate As String = DateTime.Now.ToString("yyyy-MM-dd'T'HH:mm:ss", Globalization.CultureInfo.InvariantCulture)
        Dim ValueReturn As New ArrayList

        ' Reads the given box from both the flower and product views. InventoryType is '0' for
        ' flowers and '1' for products, and AgeBox is whole days since DateCreated. Flower rows
        ' carry grouping ids, and product rows carry RecipeId.
        strSQL = " select BoxId,PoId,TypeId ,ColorId,GradeId,VarietyId, NULL AS RecipeId, '0' AS InventoryType, DATEDIFF(day,DateCreated,'" & CurrentDate & "') AS AgeBox from qryFlowersInventory where BoxId = '" & BoxId.ToString() & "' "
        strSQL = strSQL & " UNION ALL "
        strSQL = strSQL & " select BoxId,PoId,NULL AS TypeId, NULL AS ColorId, NULL AS GradeId, NULL AS VarietyId, RecipeId,'1' AS InventoryType, DATEDIFF(day,DateCreated,'" & CurrentDate & "') AS AgeBox from qryProductsInventory where BoxId = '" & BoxId.ToString() & "' "
        dtBoxAge = GetDataTable(strSQL)

        Try
            drBoxAge = dtBoxAge.Rows(0)
        Catch
            drBoxAge = Nothing
        End Try

        ' Only this box's own age is taken from here. Later queries compare the ages of other
        ' boxes against it.
        intAge = CType(drBoxAge("AgeBox"), Integer)

        ' Normalises the caller's comma-separated list into plain integers for the NOT IN clause.
        ' Bad input throws ArgumentException before any further query runs.
        Dim strListBoxes As String = ToBoxIdList(ListBoxes)

        ' InventoryType is returned as text. Comparing it with 0 relies on VB's implicit
        ' conversion, so '0' matches.
        If drBoxAge("InventoryType") = 0 Then
            strAgeSQL = " select * ,DATEDIFF(day,DateCreated,'" & CurrentDate & "') AS AgeBox from  "
            strAgeSQL = strAgeSQL & " qryFlowersInventory "
            strAgeSQL = strAgeSQL & " where BoxId not in (" & strListBoxes & ") "
            ' Type and color must always match. Grade and variety are added as filters only when
            ' the given box has values for them, so a NULL grade or variety widens the search.
            strAgeSQL = strAgeSQL & " AND TypeId = " & drBoxAge("TypeId").ToString
            strAgeSQL = strAgeSQL & " AND ColorId = " & drBoxAge("ColorId").ToString
            If Not drBoxAge("GradeId") Is DBNull.Value Then
                strAgeSQL = strAgeSQL & " AND GradeId = " & drBoxAge("GradeId").ToString
            End If
            If Not drBoxAge("VarietyId") Is DBNull.Value Then
                strAgeSQL = strAgeSQL & " AND VarietyId = " & drBoxAge("VarietyId").ToString
            End If
            ' The comparison is strictly greater. With a box 3 days old, only boxes aged 4 days or
            ' more qualify, and boxes of the same age are excluded.
            strAgeSQL = strAgeSQL & " AND  DATEDIFF(day,DateCreated,'" & CurrentDate & "') > '" & intAge.ToString & "' "
            ' Descending age puts the oldest qualifying box in the first row, which is the only
            ' row read below.
            strAgeSQL = strAgeSQL & "order by AgeBox desc "
            dtAgeBoxId = GetDataTable(strAgeSQL)
        End If

        ' Product boxes are matched on RecipeId alone, with the same age rule and exclusion list
        ' as flowers.
        If drBoxAge("InventoryType") = 1 Then
            strAgeSQL = " select *,DATEDIFF(day,DateCreated,'" & CurrentDate & "') AS AgeBox, '1' AS InventoryType from "
            strAgeSQL = strAgeSQL & " qryProductsInventory "
            strAgeSQL = strAgeSQL & " where BoxId not in (" & strListBoxes & ") "
            strAgeSQL = strAgeSQL & " AND RecipeId =  " & drBoxAge("RecipeId").ToString
            strAgeSQL = strAgeSQL & " AND  DATEDIFF(day,DateCreated,'" & CurrentDate & "') > '" & intAge.ToString & "' "
            strAgeSQL = strAgeSQL & "order by AgeBox desc "
            dtAgeBoxId = GetDataTable(strAgeSQL)
        End If
        dtAgeBoxId = GetDataTable(strAgeSQL)

        ' No older box means the returned ArrayList stays empty.
        If dtAgeBoxId.Rows.Count = 0 Then
            intPOLineIdOld = 0
        Else
            drAgeBoxId = dtAgeBoxId.Rows(0)
            strProduct = CType(drAgeBoxId("Name"), String)
            ' The second returned entry is the POId column of the oldest box.
            intPOLineIdOld = CType(drAgeBoxId("POId"), Integer)

            ValueReturn.Add(strProduct)
            ValueReturn.Add(intPOLineIdOld)
        End If

        Return ValueReturn
    End Function

    ''' <summary>
    ''' Turns text such as "'12', 15" into "12,15". Each comma-separated piece is trimmed of spaces
    ''' and single quotes and parsed as a Long with invariant culture. An empty string or any
    ''' non-numeric piece throws ArgumentException, so the IN list receives only integer text.
    ''' </summary>
    Private Shared Function ToBoxIdList(ByVal ListBoxes As String) As String
        Dim ids As New List(Of String)
        For Each item As String In ListBoxes.Split(","c)
            Dim value As Long
            If Not Long.TryParse(item.Trim().Trim("'"c).Trim(), Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, value) Then
                Throw New ArgumentException("ListBoxes must contain box ids separated by commas.", "ListBoxes")
            End If
            ' Re-formatting the parsed Long, rather than reusing the input text, drops the quotes
            ' and stray spaces.
            ids.Add(value.ToString(Globalization.CultureInfo.InvariantCulture))
        Next
        Return String.Join(",", ids)
    End Function

    Public Function GetBoxOutOfFlowersInventory(ByVal CompanyId As Short, ByVal BoxId As String) As DataRow
        '-------------------------------------------------------------------------------------------------------
        ' Procedure:    GetBoxOutOfFlowersInventory
        ' Description:  Gets the BoxId
        ' 
        ' Parameters:     CompanyId - tblFlowersInventory.CompanyId
        '                 BoxId - tblFlowersInventory.BoxId
        '
        ' Return:         DataRow
        ' 
        ' Modification history:
        '
        ' Date          Reason
        ' 06/26/09      Initial creation
        '-------------------------------------------------------------------------------------------------------
        Dim strSQL As String
        Dim dt As DataTable
        Dim dr As DataRow
        Dim identifier As Nullable(Of Integer)
        Dim dbManagerSupplyChain As DBManagerSupplyChain = New DBManagerSupplyChain(strConnString)
        ' Works like GetBoxInFlowersInventory but searches the dumped-box views. Zone is the
        ' literal '-', and no PoType column is returned. An unresolved identifier returns Nothing.
        identifier = dbManagerSupplyChain.GetBoxIdFromIdentifier(BoxId.ToString)

        If identifier IsNot Nothing Then
            ' Flower and product branches filter by company and box id. The post-harvest branch
            ' filters by box id only and takes BoxCode from FarmHarvestReceptionPackCode.
            strSQL = "SELECT '-' AS Zone, BoxId, POLineId, InvoiceId, ISNULL(Customer, 'Open Inventory') AS Customer, Name, BoxCode, Pack, InventoryPickingOrderLineBoxesPickedId, StatusId FROM qryFlowersDumped"
            strSQL = strSQL & " WHERE CompanyId = " & CompanyId.ToString()
            strSQL = strSQL & " AND BoxId = " & identifier.Value.ToString

            strSQL = strSQL & " UNION ALL "
            strSQL = strSQL & "SELECT '-' AS Zone, BoxId, POLineId, InvoiceId, ISNULL(Customer, 'Open Inventory') AS Customer, Name, BoxCode, Pack, InventoryPickingOrderLineBoxesPickedId, StatusId FROM qryProductsDumped"
            strSQL = strSQL & " WHERE CompanyId = " & CompanyId.ToString()
            strSQL = strSQL & " AND BoxId = " & identifier.Value.ToString

            strSQL = strSQL & " UNION ALL "
            strSQL = strSQL & "SELECT '-' AS Zone, BoxId, POLineId, InvoiceId, ISNULL(Customer, 'Open Inventory') AS Customer, Name, FarmHarvestReceptionPackCode AS BoxCode, Pack, InventoryPickingOrderLineBoxesPickedId, StatusId FROM qryPostHarvestDumped"
            strSQL = strSQL & " WHERE  BoxId = " & CType(identifier.Value, Long).ToString
        Else
            Return Nothing
        End If


        ' Runs the combined query. Only the first row, if any, is returned.
        dt = GetDataTable(strSQL)

        ' An empty result makes Rows(0) throw, which is converted into Nothing for the caller.
        Try
            dr = dt.Rows(0)
        Catch
            dr = Nothing
        End Try


        Return dr
    End Function

    ''' <summary>
    ''' Marks an order received and closed and writes one log row, all in one transaction. Any
    ''' failure rolls back and returns False without rethrowing.
    ''' </summary>
    Public Function ReceiveFlowerOrder(ByVal OrderId As Integer, ByVal UserName As String) As Boolean
        '-------------------------------------------------------------------------------------------------------
        ' Procedure:    ReceiveFlowerOrder
        ' Description:  If the order has arrived, then user defined when the order was received
        '               ( DateReceived) in the tblFlowerOrders and closed(DateClosed) in tblFlowerOrders table 
        '               ( some populations are in tblFlowerOrderLines ), if the user defined the order received.
        ' Parameters:  OrderId  - tblFlowerOrders.FlowerOrderId
        '               UserName - The User that received the order
        '
        ' Modification history:
        '
        ' Date          Reason
        ' 10/16/13      Added week parameter. 
        ' 07/16/13      add the user who received the order.
        ' 04/18/13      Pass datetime.utcnow when needed.
        ' 8/15/12       Initial Creation
        '-------------------------------------------------------------------------------------------------------

        Dim strSQLstring As New StringBuilder()

        Dim adoConnection As New SqlConnection(strConnString)
        Dim adoCommand As New SqlCommand
        Dim adoTransaction As SqlTransaction

        Dim intWeek As Integer = DataManagerCompanies.GetWeekOfYear(DayOfWeek.Sunday, Today)

        Try
            adoConnection.Open()
            ' The transaction is begun right after Open. A failure in Open leaves adoTransaction
            ' as Nothing, which the Catch and Finally check for.
            adoTransaction = adoConnection.BeginTransaction()
            adoCommand.Connection = adoConnection
            adoCommand.CommandType = CommandType.Text
            adoCommand.Transaction = adoTransaction

            strSQLstring.Clear()
            ' DateReceived is written only while it is still NULL, so receiving the same order
            ' again keeps the first received date.
            strSQLstring.Append("UPDATE tblFlowerOrders SET DateReceived = dbo.GetDateApplyingOffsetTimeZone(GETUTCDATE()) ")
            strSQLstring.AppendFormat(" WHERE FlowerOrderId = {0}", OrderId.ToString)
            strSQLstring.Append(" AND DateReceived IS NULL")
            adoCommand.CommandText = strSQLstring.ToString
            adoCommand.ExecuteNonQuery()

            strSQLstring.Clear()
            ' DateClosed has no NULL guard, so each call moves it to the current offset-adjusted
            ' time.
            strSQLstring.Append("UPDATE tblFlowerOrders SET DateClosed = dbo.GetDateApplyingOffsetTimeZone(GETUTCDATE()) ")
            strSQLstring.AppendFormat(" WHERE FlowerOrderId = {0}", OrderId.ToString)
            adoCommand.CommandText = strSQLstring.ToString
            adoCommand.ExecuteNonQuery()

            strSQLstring.Clear()
            strSQLstring.Append("INSERT INTO tblFlowerOrdersAndChanges (FlowerOrderId, ChangedBy, FieldName, OldValue, NewValue, Product, LogDate) VALUES ")
            strSQLstring.Append("")
            ' The log row records the change from 'Opened' to 'Received' with no product. Only the
            ' user name is bound as a parameter.
            strSQLstring.AppendFormat("({0}, @ChangedBy, 'Order Received','Opened','Received', NULL, dbo.GetDateApplyingOffsetTimeZone(GETUTCDATE()))", OrderId.ToString)
            adoCommand.CommandText = strSQLstring.ToString
            adoCommand.Parameters.AddWithValue("@ChangedBy", UserName.ToString)
            adoCommand.ExecuteNonQuery()

            ' The commit applies both date updates and the log row together.
            adoTransaction.Commit()
            Return True
        Catch
            ' The rollback is guarded because the failure may have happened before the transaction
            ' existed.
            If adoTransaction IsNot Nothing Then adoTransaction.Rollback()
            Return False
        Finally
            adoConnection.Close()
            If adoTransaction IsNot Nothing Then adoTransaction.Dispose()
            adoCommand.Dispose()
            adoConnection.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Updates the received flower on the table tblFlowerOrders.
    ''' </summary>
    ''' <param name="OrderId">Flower order id.</param>
    ''' <returns>True if updated, false if an error has happened.</returns>
    ''' <remarks>
    ''' <creation>07/02/2020</creation>
    ''' </remarks>
    Public Function ReceiveFlowerOrder(ByVal OrderId As Integer) As Boolean
        ' Sets only DateReceived. It does not touch DateClosed, write a log row or check for NULL,
        ' so each call overwrites the received date.
        Dim strSQLstring As String
        Dim sqlConnection As New SqlConnection(strConnString)
        Dim sqlCommand As New SqlCommand
        sqlConnection.Open()
        ' The connection is opened and the transaction begun before the Try block, so the Catch
        ' and Finally cover only the update itself.
        Dim sqlTransaction As SqlTransaction = sqlConnection.BeginTransaction()


        sqlCommand.Connection = sqlConnection
        sqlCommand.CommandType = CommandType.Text
        sqlCommand.Transaction = sqlTransaction
        Try
            strSQLstring = "UPDATE tblFlowerOrders SET DateReceived = dbo.GetDateApplyingOffsetTimeZone(GETUTCDATE()) WHERE FlowerOrderId = @FlowerOrderId"

            ' The order id is passed as text to an Int parameter, and SqlClient converts it when
            ' the command runs.
            sqlCommand.Parameters.Add("@FlowerOrderId", SqlDbType.Int).Value = OrderId.ToString()

            sqlCommand.CommandText = strSQLstring
            sqlCommand.ExecuteNonQuery()
            sqlTransaction.Commit()
            Return True
        Catch ex As Exception
            sqlTransaction.Rollback()
            ReceiveFlowerOrder = False
            Throw ex
        Finally
            sqlConnection.Close()
            sqlTransaction.Dispose()
            sqlCommand.Dispose()
            sqlConnection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Update the flower order received in the purchase flower order sold.
    ''' </summary>
    ''' <param name="OrderId">Flower order id Received</param>
    ''' <param name="UserName">Username</param>
    ''' <param name="POType">Product or flower order</param>
    ''' <returns>
    ''' <creation>09/01/2020</creation>
    ''' </returns>
    ''' <remarks></remarks>
    Public Function ReceiveFlowerOrder(ByVal OrderId As Integer, ByVal UserName As String, ByVal POType As POTypes) As Boolean
        '-------------------------------------------------------------------------------------------------------
        ' Procedure:    ReceiveFlowerOrder
        ' Description:  If the order has arrived, then user defined when the order was received
        '               ( DateReceived) in the tblFlowerOrders and closed(DateClosed) in tblFlowerOrders table 
        '               ( some populations are in tblFlowerOrderLines ), if the user defined the order received.
        ' Parameters:  OrderId  - tblFlowerOrders.FlowerOrderId
        '               UserName - The User that received the order
        '               POType - Type of order PO/FO
        ' Modification history:
        '
        ' Date          Reason
        ' 09/01/2020    Added new parameter. 
        ' 10/16/13      Added week parameter. 
        ' 07/16/13      add the user who received the order.
        ' 04/18/13      Pass datetime.utcnow when needed.
        ' 8/15/12       Initial Creation
        '-------------------------------------------------------------------------------------------------------

        Dim strSQLstring As New StringBuilder()

        ' Extends the receiving logic with accounts-payable handling. Everything runs in one
        ' transaction, and failures roll back and then rethrow.
        Dim adoConnection As New SqlConnection(strConnString)
        Dim adoCommand As New SqlCommand
        Dim adoTransaction As SqlTransaction

        Dim intWeek As Integer = DataManagerCompanies.GetWeekOfYear(DayOfWeek.Sunday, Today)
        Dim dmQuality As DataManagerQuality = New DataManagerQuality(strConnString)
        Dim dmSetting As DataManagerSettings = New DataManagerSettings(strConnString)
        Dim dmAccounting As DataManagerAccounting = New DataManagerAccounting(strConnString)
        Dim settingRow As DataRow
        Dim isAccountPayableCreated As Boolean
        Dim dataTablePO As DataTable
        Dim dmProcurement As DataManagerProcurement = New DataManagerProcurement(strConnString)

        'AH-6028
        Select Case POType
            ' Order lines are loaded for the matching order kind through separate manager calls,
            ' before and outside the transaction. Any other POType leaves dataTablePO as Nothing.
            Case POTypes.Flowers
                dataTablePO = dmProcurement.GetFlowerOrderLines(OrderId)
            Case POTypes.Products
                dataTablePO = dmProcurement.GetProductOrderLines(OrderId)
            Case POTypes.Hardgoods
                dataTablePO = dmProcurement.GetHardgoodOrderLines(OrderId)
        End Select

        Try
            adoConnection.Open()
            adoTransaction = adoConnection.BeginTransaction()
            adoCommand.Connection = adoConnection
            adoCommand.CommandType = CommandType.Text
            adoCommand.Transaction = adoTransaction

            strSQLstring.Clear()
            ' The same receive steps as the two-parameter overload: DateReceived is set only once,
            ' DateClosed is refreshed, and one log row is written.
            strSQLstring.Append("UPDATE tblFlowerOrders SET DateReceived = dbo.GetDateApplyingOffsetTimeZone(GETUTCDATE()) ")
            strSQLstring.AppendFormat(" WHERE FlowerOrderId = {0}", OrderId.ToString)
            strSQLstring.Append(" AND DateReceived IS NULL")
            adoCommand.CommandText = strSQLstring.ToString
            adoCommand.ExecuteNonQuery()

            strSQLstring.Clear()
            strSQLstring.Append("UPDATE tblFlowerOrders SET DateClosed = dbo.GetDateApplyingOffsetTimeZone(GETUTCDATE()) ")
            strSQLstring.AppendFormat(" WHERE FlowerOrderId = {0}", OrderId.ToString)
            adoCommand.CommandText = strSQLstring.ToString
            adoCommand.ExecuteNonQuery()

            strSQLstring.Clear()
            strSQLstring.Append("INSERT INTO tblFlowerOrdersAndChanges (FlowerOrderId, ChangedBy, FieldName, OldValue, NewValue, Product, LogDate) VALUES ")
            strSQLstring.AppendFormat("({0}, @ChangedBy, 'Order Received','Opened', 'Received', NULL, dbo.GetDateApplyingOffsetTimeZone(GETUTCDATE()))", OrderId.ToString)
            adoCommand.CommandText = strSQLstring.ToString
            adoCommand.Parameters.AddWithValue("@ChangedBy", UserName.ToString)
            adoCommand.ExecuteNonQuery()
            ' The parameter collection is cleared so that the command can be handed to the
            ' accounting methods without the @ChangedBy parameter still attached.
            adoCommand.Parameters.Clear()

            ' AH-5593	Purchase orders receiving should show a summary of what was received
            '-----------------------------------------------------------------------------------------------
            'Update Account Payable
            '-----------------------------------------------------------------------------------------------

            '1.- Check if exists the AP and is editable
            settingRow = DataManagerSettings.GetAccountingSettings()
            ' Accounts payable are touched only when an accounting settings row exists and its
            ' PurchaseOrdersInvoiceMode is InvoiceOnDate. Otherwise only the receive stamps are
            ' committed.
            If settingRow IsNot Nothing Then
                If settingRow("PurchaseOrdersInvoiceMode") = PurchaseOrdersInvoiceMode.InvoiceOnDate Then
                    'If exists get the id
                    Dim accountPayableId As Integer = dmAccounting.GetAccountPayableId(OrderId, POType)
                    ' GetAccountPayableId returns -1 when no payable exists for this order and
                    ' kind. That -1 is the value passed to the insert call. Both the update and
                    ' insert calls receive adoCommand, so their work joins this transaction.
                    If accountPayableId <> -1 Then
                        'If is in editable status then try to update it
                        isAccountPayableCreated = dmAccounting.UpdateAccountPayableFromPO(accountPayableId, OrderId, POType, UserName, dataTablePO, adoCommand)
                    Else
                        'Doesn't exists so this works and creates the ap
                        isAccountPayableCreated = dmAccounting.InsertAccountPayableFromPO(accountPayableId, OrderId, POType, UserName, dataTablePO, adoCommand)
                    End If
                End If
            End If
            ' The commit covers the receive stamps, the log row and any accounts-payable changes.
            ' If one fails, none of them persist.
            adoTransaction.Commit()
            Return True
        Catch ex As Exception
            ' The rollback is guarded because Open may fail before a transaction exists. The
            ' exception is rethrown after rollback, and the Finally then releases the connection,
            ' transaction and command.
            If adoTransaction IsNot Nothing Then adoTransaction.Rollback()
            ReceiveFlowerOrder = False
            Throw ex
        Finally
            adoConnection.Close()
            If adoTransaction IsNot Nothing Then adoTransaction.Dispose()
            adoCommand.Dispose()
            adoConnection.Dispose()
        End Try

    End Function


End Class
