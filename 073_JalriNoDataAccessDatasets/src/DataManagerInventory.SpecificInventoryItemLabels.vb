' Creates inventory box records for purchase order lines, records label printing on the order
' line, and builds printer label scripts for those boxes. GetInventoryItemLabelScripts has three
' paths: reprinting existing boxes, creating new boxes through
' LoadBoxesPurchaseOrderInventoryItems, or using identifiers the caller supplies. It then fills a
' printer template with order line values and repeats the template once per box identifier, adding
' RFID data to each copy. PrintSpecificInventoryItemLabels does the same fill for a given
' identifier list after adding to LabelsPrinted. New box identifiers come from a shared settings
' counter that wraps back to 1 past a maximum and is saved before the transaction commits. Other
' functions read order lines and storage zones.
#Region "Namespaces"

	Imports System.Data.SqlClient
	Imports JalriNo.SupplyChain.BusinessEntities
	Imports JalriNo.BusinessEntities

#End Region

Partial Public Class DataManagerInventory
      Inherits DataManagerCommon

#Region "Boxes Printing"

      ''' <summary>
      ''' Creates Boxes new inventory items for one order line and links each one to the line, all
      ''' through one command and one transaction. The order line update, the item inserts, the link
      ''' rows and the saved counter are committed together or rolled back together. Counter
      ''' example: with a counter of 998, a maximum of 999 and Boxes = 3, the boxes get numbers 999,
      ''' 1 and 2, and 2 is written back as the new counter.
      ''' </summary>
      Private Sub LoadBoxesPurchaseOrderInventoryItems(ByVal POLineId As Integer, ByVal Boxes As Integer, ByVal POTypeId As FlowerBoxTypes, ByVal Pack As Integer, ByVal BoxCode As String)

          Dim cn As New SqlConnection(_ConnectionString)
          Dim cm As New SqlCommand
          Dim tr As SqlTransaction
          Dim dbProducts As New Products.DataAccess.DBManagerProducts(_ConnectionString)
          Dim i As New InventoryItem
          Dim boxItem As New PurchaseOrderInventoryItem
          Dim dbs As New DBManagerSettings(_ConnectionString)
          Dim dbsc As New JalriNo.SupplyChain.DataAccess.DBManagerSupplyChain(_ConnectionString)
          Dim dbProc As New DBManagerProcurement(_ConnectionString)
          Dim sql As String

          ' The settings row read here, outside the transaction, supplies the identifier format
          ' and the wrap limit. Its counter value is overwritten by the locked read inside the
          ' transaction, so only that later value is used for numbering.
          Dim dr As DataRow = dbs.GetInventorySettings(Nothing)
          Dim identifierCounter As Long = CLng(dr("BoxIdentifierCounter"))
          Dim identifierFormat As String = dr("BoxIdentifierFormat").ToString
          Dim identifierMaxValue As Long = CLng(dr("BoxIdentifierMaxValue"))

          cn.Open()
          tr = cn.BeginTransaction()

          cm.Connection = cn
          cm.CommandType = CommandType.Text
          cm.Transaction = tr
          ' A timeout of 900 seconds allows long inserts, because each box adds an inventory item
          ' and a link row through this same command.
          cm.CommandTimeout = 900

          Try
              ' The counter is read again inside the transaction with an update lock, so a
              ' concurrent receipt waits until this one commits or rolls back.
              cm.CommandText = "SELECT BoxIdentifierCounter FROM [Settings.Inventory] WITH (UPDLOCK) WHERE Id = 0"
              identifierCounter = CLng(cm.ExecuteScalar())

              ' Flower lines and product lines are kept in separate tables, but both have the
              ' columns updated here. The table is chosen from the box type passed in.
              If POTypeId = FlowerBoxTypes.Flowers Then
                  sql = "UPDATE tblFlowerOrderLines SET"
              ElseIf POTypeId = FlowerBoxTypes.Products Then
                  sql = "UPDATE tblProductOrderLines SET"
              End If

              ' The timestamp is built with the invariant culture and seconds set to 00. This
              ' gives the same literal text on any server locale, at minute precision.
              sql &= " DateLabelsPrinted = '" & DateTime.Now.ToString("yyyy-MM-ddTHH:mm:00", System.Globalization.CultureInfo.InvariantCulture) & "'"
              ' A first print adds the box count to both LabelsPrinted and BoxesInTransit, so the
              ' boxes count as labeled and in transit. PrintSpecificInventoryItemLabels adds only
              ' to LabelsPrinted.
              sql &= ", LabelsPrinted = LabelsPrinted + " & Boxes.ToString
              sql &= ", BoxesInTransit = BoxesInTransit + " & Boxes.ToString
              sql &= " WHERE POLineId = " & POLineId.ToString
              cm.CommandText = sql
              cm.ExecuteNonQuery()

              Dim boxNumber As Integer
              ' Runs Boxes times. If Boxes is zero or negative, no items are created and the
              ' locked counter is written back unchanged.
              For boxNumber = 0 To Boxes - 1
                  identifierCounter += 1
                  ' The counter is incremented before it is used, so the first new box gets the
                  ' stored value plus one. Once that passes BoxIdentifierMaxValue, numbering
                  ' restarts at 1, not 0.
                  If identifierCounter > identifierMaxValue Then
                      identifierCounter = 1
                  End If

                  i = New InventoryItem
                  Dim objIdentifierNumber = identifierCounter
                  ' The number is formatted with the settings pattern, then backticks are turned
                  ' into apostrophes and spaces are trimmed. For example, a pattern of "000000"
                  ' turns 42 into "000042".
                  Dim objBoxIdentifier = Format(objIdentifierNumber, identifierFormat).Replace("`", "'").Trim

                  ' This looks up the shipment line for the order line and box type. When it
                  ' returns Nothing, the link row stores -1.
                  Dim flowerOrderShipmentLineId = dbProc.GetFlowerOrderShipmentLineIdByPOLineId(POLineId, POTypeId, Nothing)

                  i.Identifier = objBoxIdentifier.ToString
                  i.Pack = Pack
                  i.ContainerCode = BoxCode
                  i.DateCreated = Now.Date
                  ' Passing cm runs the insert inside this transaction. The returned item supplies
                  ' the InventoryItemId that the link row uses below.
                  i = dbsc.SaveInventoryItem(i, cm)

                  boxItem = New PurchaseOrderInventoryItem
                  boxItem.InventoryItemId = i.InventoryItemId
                  boxItem.POLineId = POLineId
                  If flowerOrderShipmentLineId Is Nothing Then
                      boxItem.FlowerOrderShipmentLineId = -1
                  Else
                      boxItem.FlowerOrderShipmentLineId = flowerOrderShipmentLineId.Value
                  End If
                  boxItem.POTypeId = POTypeId
                  ' New boxes are linked with Rack 0.
                  boxItem.Rack = 0
                  dbProc.SavePurchaseOrderIventoryItem(boxItem, cm)
              Next

              ' The counter is saved through the same transaction that locked it. Other receipts
              ' waiting on the lock therefore read this new value and do not reuse identifiers.
              DBManagerSettings.UpdateInventoryBoxIdentifierCounter(identifierCounter, cm)
              tr.Commit()

          Catch ex As Exception
              tr.Rollback()
              Throw ex
          Finally
              ' Cleanup runs whether the transaction committed or rolled back. The connection is
              ' closed before the transaction, command and connection objects are disposed.
              cn.Close()
              tr.Dispose()
              cm.Dispose()
              cn.Dispose()
          End Try

      End Sub

      ''' <summary>
      ''' Returns every column of the flower order lines for one purchase order, sorted by POLineId.
      ''' Long.Parse throws before any query runs if the id is not numeric or does not fit in a
      ''' Long.
      ''' </summary>
      Public Function GetPurchaseOrderLines(ByVal PurchaseOrderId As String) As DataTable

          Dim sql As String

          sql = " SELECT * FROM qryFlowerOrderLines WHERE POId = " & Long.Parse(PurchaseOrderId).ToString
          sql &= " ORDER BY POLineId ASC "

          Return MyBase.GetDataTable(sql)

      End Function

      ''' <summary>
      ''' Combines flower and product lines for one purchase order into one table with the same
      ''' columns. OrderType holds the text 'Bulk' or 'Product', and BoxType holds 0 for flower
      ''' lines and 1 for product lines. That BoxType can be passed to GetStorageZone. UNION ALL
      ''' keeps every row from both sources, and the ORDER BY sorts the combined result.
      ''' </summary>
      Public Function GetAllPurchaseOrderLines(ByVal PurchaseOrderId As String) As DataTable

          Dim sql As String

          sql = " SELECT POLineId, InvoiceId, Customer, Name, BoxCode, Boxes, Pack, Cost, 'Bulk' AS OrderType, 0 AS BoxType FROM qryFlowerOrderLines WHERE POId = " & Long.Parse(PurchaseOrderId).ToString
          sql &= " UNION ALL "
          sql &= " SELECT POLineId, InvoiceId, Customer, Name, BoxCode, Boxes, Pack, Cost, 'Product' AS OrderType, 1 AS BoxType  FROM qryProductOrderLines WHERE POId = " & Long.Parse(PurchaseOrderId).ToString
          sql &= " ORDER BY POLineId ASC "

          Return MyBase.GetDataTable(sql)

      End Function

      ''' <summary>
      ''' Sends flower lines to the flowers inventory query. Any BoxType that is not
      ''' FlowerBoxTypes.Flowers goes to the products query.
      ''' </summary>
      Public Function GetStorageZone(ByVal POLineId As Integer, ByVal BoxType As Integer) As String

          If BoxType = FlowerBoxTypes.Flowers Then
              Return GetStorageZone(POLineId)
          Else
              Return GetProductStorageZone(POLineId)
          End If

      End Function

      ''' <summary>
      ''' Returns the trimmed Zone of the first matching products inventory row. If there is no row
      ''' or Zone is null, it returns Nothing.
      ''' </summary>
      Private Function GetProductStorageZone(ByVal POLineId As Integer) As String

          Dim _Return As String
          Dim dt As DataTable
          Dim sql As String

          sql = " SELECT Zone FROM qryProductsInventory WHERE POLineID = " & POLineId.ToString
          dt = MyBase.GetDataTable(sql)
          ' The table is disposed only when it has rows.
          If dt.Rows.Count > 0 Then
              If Not dt.Rows(0)("Zone") Is System.DBNull.Value Then _Return = CStr(dt.Rows(0)("Zone")).Trim
              dt.Dispose()
          End If

          Return _Return

      End Function

      ''' <summary>
      ''' This is the flower version of the product zone lookup. It returns the trimmed Zone from
      ''' the first matching flowers inventory row, or Nothing when there is no row or Zone is null.
      ''' </summary>
      Public Function GetStorageZone(ByVal POLineId As Integer) As String

          Dim _Return As String
          Dim dt As DataTable
          Dim sql As String

          sql = " SELECT Zone FROM qryFlowersInventory WHERE POLineID = " & POLineId.ToString
          dt = MyBase.GetDataTable(sql)
          If dt.Rows.Count > 0 Then
              If Not dt.Rows(0)("Zone") Is System.DBNull.Value Then _Return = CStr(dt.Rows(0)("Zone")).Trim
              dt.Dispose()
          End If

          Return _Return

      End Function

      ''' <summary>
      ''' Adds the number of given identifiers to LabelsPrinted and commits that change. It then
      ''' builds one filled label per identifier from the template for PrinterModelId. It creates no
      ''' inventory items and does not change BoxesInTransit. When the model has no template, it
      ''' returns an empty string, but the count has already been committed.
      ''' </summary>
      Public Function PrintSpecificInventoryItemLabels(ByVal POId As Integer, ByVal drOrderLine As DataRow, identifiers As List(Of String), ByVal bReprint As Boolean, POType As Integer, ByVal PrinterModelId As Integer, SelectedPrinter As String) As String

          Dim dtBoxes As DataTable
          Dim sql As String
          Dim boxes As Integer = 0
          Dim Certification As String = ""
          Dim Stems As Integer = 0
          Dim dr As DataRow
          Dim bUseBoxCounter As Boolean
          Dim boxId As String

          Dim cn As New SqlConnection(_ConnectionString)
          Dim cm As New SqlCommand
          Dim tr As SqlTransaction

          Try
              cn.Open()
              tr = cn.BeginTransaction
              cm.Connection = cn
              cm.CommandType = CommandType.Text
              cm.Transaction = tr
              cm.CommandTimeout = 900
              ' POType 0 selects the flower line table. Any other value selects the product line
              ' table.
              If POType = 0 Then
                  dtBoxes = GetPurchaseOrderInventoryItems(drOrderLine("POLineId"), drOrderLine("BoxesInTransit"), FlowerBoxTypes.Flowers)
                  sql = "UPDATE tblFlowerOrderLines SET"
              Else
                  dtBoxes = GetPurchaseOrderInventoryItems(drOrderLine("POLineId"), drOrderLine("BoxesInTransit"), FlowerBoxTypes.Products)
                  sql = "UPDATE tblProductOrderLines SET"
              End If
              sql &= " DateLabelsPrinted = '" & DateTime.Now.ToString("yyyy-MM-ddTHH:mm:00", System.Globalization.CultureInfo.InvariantCulture) & "'"
              ' Example: three identifiers add 3 to LabelsPrinted, whatever BoxesInTransit holds.
              sql &= ", LabelsPrinted = LabelsPrinted + " & identifiers.Count.ToString
              sql &= " WHERE POLineId = " & drOrderLine("POLineId").ToString
              cm.CommandText = sql
              cm.ExecuteNonQuery()

              tr.Commit()
          Catch ex As Exception
              If tr IsNot Nothing Then tr.Rollback()
              Throw ex
          Finally
              cn.Close()
              If tr IsNot Nothing Then tr.Dispose()
              cm.Dispose()
              cn.Dispose()
          End Try

          Dim script As String = ""
          Dim dbc As New DataManagerCompanies(_ConnectionString)
          Dim printerName As String = ""
          Dim dbp As New DataManagerPrinting(_ConnectionString)
          Dim printerScript As String = ""
          Dim drName As String = ""

          printerName = SelectedPrinter
          ' The printer name from the caller is stored, but the script depends only on the
          ' template returned for the printer model.
          printerScript = dbp.GetInventoryLabelTemplate(PrinterModelId, 0)
          If printerScript <> "" Then
              script = ""

              drName = CStr(drOrderLine("Name")).Trim
              ' POId is padded to six digits, so 1234 prints as 001234. The print date uses a
              ' two-digit year.
              printerScript = printerScript.Replace("<PONumber>", Format(POId, "#000000"))
              printerScript = printerScript.Replace("<DatePrinted>", Format(Today.Date, "MM/dd/yy"))
              printerScript = printerScript.Replace("<Product>", drName)
              printerScript = printerScript.Replace("<BoxCode>", CStr(drOrderLine("BoxCode")).Trim)
              printerScript = printerScript.Replace("<Pack>", CStr(drOrderLine("Pack")))
              ' IntegrationCode is always left blank here. GetInventoryItemLabelScripts fills it
              ' from the row when the row has the column.
              printerScript = printerScript.Replace("<IntegrationCode>", "")
              If POType = 0 Then
                  printerScript = printerScript.Replace("<VendorCode>", "")
              Else
                  printerScript = printerScript.Replace("<VendorCode>", drOrderLine("VendorCode").ToString.Trim)
              End If
              printerScript = printerScript.Replace("<Vendor>", CStr(drOrderLine("Vendor")).Trim)
              ' Certification is still an empty string at this point, so the placeholder is
              ' removed rather than filled.
              printerScript = printerScript.Replace("<FlorVerdeCertification>", Certification)
              ' Stems stays 0 when the column is missing, null or not numeric, and then prints as
              ' "0 Stems". A negative value prints as "(Combo)" with no unit.
              If drOrderLine.Table.Columns.Contains("Stems") Then
                  If Not drOrderLine("Stems") Is System.DBNull.Value Then
                      Integer.TryParse(CStr(drOrderLine("Stems")), Stems)
                  End If
              End If
              If Stems < 0 Then
                  printerScript = printerScript.Replace("<Quantity>", "(Combo)")
                  printerScript = printerScript.Replace("<UoM>", "")
              Else
                  printerScript = printerScript.Replace("<Quantity>", CStr(Stems))
                  printerScript = printerScript.Replace("<UoM>", "Stems")
              End If
              If Not drOrderLine("Reference") Is System.DBNull.Value Then
                  printerScript = printerScript.Replace("<Reference>", CStr(drOrderLine("Reference")).Trim)
              Else
                  printerScript = printerScript.Replace("<Reference>", "")
              End If
              If drOrderLine.Table.Columns.Contains("StemsPerBox") Then
                  If Not drOrderLine("StemsPerBox") Is System.DBNull.Value Then
                      printerScript = printerScript.Replace("<StemsPerBox>", CStr(drOrderLine("StemsPerBox")).Trim)
                  Else
                      printerScript = printerScript.Replace("<StemsPerBox>", "")
                  End If
              End If

              ' The order number and customer use three cases. With an invoice, the label shows
              ' "Order# " and the six-digit invoice id plus the customer in upper case. Without an
              ' invoice but with a customer, the label shows the customer only. With neither, it
              ' shows OPEN INVENTORY.
              If Not drOrderLine("InvoiceId") Is System.DBNull.Value Then
                  printerScript = printerScript.Replace("<Order>", "Order# " & Format(drOrderLine("InvoiceId"), "#000000"))
                  printerScript = printerScript.Replace("<Customer>", CStr(drOrderLine("Customer")).Trim.ToUpper)
              Else
                  If Not drOrderLine("Customer") Is System.DBNull.Value Then
                      printerScript = printerScript.Replace("<Order>", "")
                      printerScript = printerScript.Replace("<Customer>", CStr(drOrderLine("Customer")).Trim.ToUpper)
                  Else
                      printerScript = printerScript.Replace("<Order>", "")
                      printerScript = printerScript.Replace("<Customer>", "OPEN INVENTORY")
                  End If
              End If
              ' DueDate is cleared when its column is missing. The AWB, account, slot and MIdCode
              ' placeholders below are replaced only when their columns exist, so otherwise the
              ' tag text stays in the script.
              If drOrderLine.Table.Columns.Contains("DueDate") Then
                  If drOrderLine("DueDate") Is System.DBNull.Value Then
                      printerScript = printerScript.Replace("<DueDate>", "")
                  Else
                      printerScript = printerScript.Replace("<DueDate>", CDate(drOrderLine("DueDate")).ToString("MM/dd/yyyy"))
                  End If
              Else
                  printerScript = printerScript.Replace("<DueDate>", "")
              End If

              If drOrderLine.Table.Columns.Contains("PullDate") Then
                  If drOrderLine("PullDate") Is System.DBNull.Value Then
                      printerScript = printerScript.Replace("<PullDate>", "")
                  Else
                      printerScript = printerScript.Replace("<PullDate>", CStr(drOrderLine("PullDate")).Trim)
                  End If
              Else
                  printerScript = printerScript.Replace("<PullDate>", "")
              End If
              If drOrderLine.Table.Columns.Contains("FirstSegmentAWBShipment") Then
                  If drOrderLine("FirstSegmentAWBShipment") Is System.DBNull.Value = False Then
                      printerScript = printerScript.Replace("<FirstSegmentAWBShipment>", drOrderLine("FirstSegmentAWBShipment").ToString.Trim)
                  Else
                      printerScript = printerScript.Replace("<FirstSegmentAWBShipment>", "")
                  End If
              End If
              If drOrderLine.Table.Columns.Contains("FirstSegmentHomeAWB") Then
                  If drOrderLine("FirstSegmentHomeAWB") Is System.DBNull.Value = False Then
                      printerScript = printerScript.Replace("<FirstSegmentHomeAWB>", drOrderLine("FirstSegmentHomeAWB").ToString.Trim)
                  Else
                      printerScript = printerScript.Replace("<FirstSegmentHomeAWB>", "")
                  End If
              End If

              If drOrderLine.Table.Columns.Contains("LastSegmentAWBShipment") Then
                  If drOrderLine("LastSegmentAWBShipment") Is System.DBNull.Value = False Then
                      printerScript = printerScript.Replace("<LastSegmentAWBShipment>", drOrderLine("LastSegmentAWBShipment").ToString.Trim)
                  Else
                      printerScript = printerScript.Replace("<LastSegmentAWBShipment>", "")
                  End If
              End If
              If drOrderLine.Table.Columns.Contains("LastSegmentAWBHome") Then
                  If drOrderLine("LastSegmentAWBHome") Is System.DBNull.Value = False Then
                      printerScript = printerScript.Replace("<LastSegmentAWBHome>", drOrderLine("LastSegmentAWBHome").ToString.Trim)
                  Else
                      printerScript = printerScript.Replace("<LastSegmentAWBHome>", "")
                  End If
              End If
              If drOrderLine.Table.Columns.Contains("CustomerAccountNumber") Then
                  If drOrderLine("CustomerAccountNumber") Is System.DBNull.Value = False Then
                      printerScript = printerScript.Replace("<CustomerAccountNumber>", drOrderLine("CustomerAccountNumber").ToString.Trim)
                  Else
                      printerScript = printerScript.Replace("<CustomerAccountNumber>", "")
                  End If
              End If
              ' Slot is filled only when the row has both columns. Slot takes precedence, and
              ' SlotNumber is used only when Slot is null.
              If drOrderLine.Table.Columns.Contains("Slot") AndAlso drOrderLine.Table.Columns.Contains("SlotNumber") Then
                  If drOrderLine("Slot") Is System.DBNull.Value = False Then
                      printerScript = printerScript.Replace("<Slot>", drOrderLine("Slot").ToString.Trim)
                  ElseIf Not drOrderLine("SlotNumber") Is DBNull.Value Then
                      printerScript = printerScript.Replace("<Slot>", drOrderLine("SlotNumber").ToString.Trim)
                  Else
                      printerScript = printerScript.Replace("<Slot>", "")
                  End If
              End If
              If drOrderLine.Table.Columns.Contains("MIdCode") Then
                  If drOrderLine("MIdCode") Is System.DBNull.Value = False Then
                      printerScript = printerScript.Replace("<MIdCode>", drOrderLine("MIdCode").ToString.Trim)
                  Else
                      printerScript = printerScript.Replace("<MIdCode>", "")
                  End If
              End If

              ' The line number comes from the last four characters of POLineId, padded to four
              ' digits. For example, 123456 gives 3456 and 45 gives 0045.
              printerScript = printerScript.Replace("<Line>", Format(CInt(Microsoft.VisualBasic.Right(CStr(drOrderLine("POLineId")), 4)), "#0000"))

              'Print new product labels'
              For Each boxId In identifiers
                  ' Each identifier gets its own copy of the filled template. The copies are
                  ' joined with no separator, in list order.
                  script &= printerScript.Replace("<BoxId>", boxId)
              Next

          End If
          Return script
      End Function

      ''' <summary>
      ''' On reprint, this updates the printed label counts and reads the line's existing boxes, up
      ''' to BoxesInTransit. On a first print without Identifiers, it creates BoxesToReceive new
      ''' boxes and then reads them back. When Identifiers are given, no boxes are created or read,
      ''' and those identifiers are printed. After that, it sends the box printed event, joins the
      ''' vendor certifications and fills the template.
      ''' </summary>
      Public Function GetInventoryItemLabelScripts(BoxesToReceive As Integer, POId As Integer, drOrderLine As DataRow,
                                                   POType As Integer, bReprint As Boolean, PrinterModelId As Integer,
                                                   Optional Identifiers As List(Of String) = Nothing) As String

          Dim dtBoxes As DataTable
          Dim sql As String
          Dim boxes As Integer = 0
          Dim Certification As String = ""
          Dim Stems As Integer = 0
          Dim dr As DataRow
          Dim bUseBoxCounter As Boolean
          Dim boxId As Integer

          If bReprint Then
              UpdatePrintedLabels(BoxesToReceive, drOrderLine, POType)
              dtBoxes = GetPurchaseOrderInventoryItems(drOrderLine("POLineId"), drOrderLine("BoxesInTransit"), POType)
          Else
              If Identifiers Is Nothing Then
                  ' LoadBoxesPurchaseOrderInventoryItems commits its own transaction before the
                  ' read that follows. That read can therefore see the boxes just created.
                  LoadBoxesPurchaseOrderInventoryItems(drOrderLine("POLineId"), BoxesToReceive, POType,
                                                       drOrderLine("Pack"), drOrderLine("BoxCode"))
                  dtBoxes = GetPurchaseOrderInventoryItems(drOrderLine("POLineId"), BoxesToReceive, POType)
              End If
          End If

          ' The event is sent with -1 for the shipment id.
          Dim PurchaseOrderShipmentId As Integer = -1

          ' The event is sent before the template is checked, so it still goes out when the
          ' printer model has no template.
          SendThirdBoxPrintedEvent(dtBoxes, drOrderLine, PurchaseOrderShipmentId, POType, bReprint, POId)

          ' The certification aliases fill the FlorVerdeCertification placeholder below.
          Certification = GetVendorCertifications(drOrderLine("VendorId"))

          Dim dbp As New DataManagerPrinting(_ConnectionString)
          Dim printerScript As String = dbp.GetInventoryLabelTemplate(PrinterModelId, 0)
          Dim script As String = String.Empty

          If printerScript <> "" Then
              Dim drName = CStr(drOrderLine("Name")).Trim
              printerScript = printerScript.Replace("<PONumber>", Format(POId, "#000000"))
              printerScript = printerScript.Replace("<DatePrinted>", Format(Today.Date, "MM/dd/yy"))
              printerScript = printerScript.Replace("<Product>", drName)
              printerScript = printerScript.Replace("<BoxCode>", CStr(drOrderLine("BoxCode")).Trim)
              printerScript = printerScript.Replace("<Pack>", CStr(drOrderLine("Pack")))
              ' IntegrationCode is optional. It is filled only when the row has the column and the
              ' value is not null.
              If drOrderLine.Table.Columns.Contains("IntegrationCode") AndAlso
                   Not drOrderLine("IntegrationCode") Is DBNull.Value Then
                  printerScript = printerScript.Replace("<IntegrationCode>", CStr(drOrderLine("IntegrationCode")).Trim)
              Else
                  printerScript = printerScript.Replace("<IntegrationCode>", "")
              End If
              ' Flower lines leave VendorCode blank. Product lines use VendorCode when it is
              ' present, then fall back to ProductCode, and otherwise leave it blank.
              If POType = 0 Then
                  printerScript = printerScript.Replace("<VendorCode>", "")
              Else
                  If drOrderLine.Table.Columns.Contains("VendorCode") AndAlso
                       Not drOrderLine("VendorCode") Is DBNull.Value Then
                      printerScript = printerScript.Replace("<VendorCode>", CStr(drOrderLine("VendorCode")).Trim)
                  ElseIf drOrderLine.Table.Columns.Contains("ProductCode") AndAlso Not drOrderLine("ProductCode") _
                          Is System.DBNull.Value Then
                      printerScript = printerScript.Replace("<VendorCode>", CStr(drOrderLine("ProductCode")).Trim)
                  Else
                      printerScript = printerScript.Replace("<VendorCode>", "")
                  End If
              End If
              printerScript = printerScript.Replace("<Vendor>", CStr(drOrderLine("Vendor")).Trim)
              printerScript = printerScript.Replace("<FlorVerdeCertification>", Certification)
              If drOrderLine.Table.Columns.Contains("Stems") Then
                  If Not drOrderLine("Stems") Is System.DBNull.Value Then Integer.TryParse(CStr(drOrderLine("Stems")), Stems)
              End If
              ' This uses the same Stems rule as PrintSpecificInventoryItemLabels: a negative
              ' value prints "(Combo)" with no unit, and missing or unreadable values print "0
              ' Stems".
              If Stems < 0 Then
                  printerScript = printerScript.Replace("<Quantity>", "(Combo)")
                  printerScript = printerScript.Replace("<UoM>", "")
              Else
                  printerScript = printerScript.Replace("<Quantity>", CStr(Stems))
                  printerScript = printerScript.Replace("<UoM>", "Stems")
              End If
              If Not drOrderLine("Reference") Is System.DBNull.Value Then
                  printerScript = printerScript.Replace("<Reference>", CStr(drOrderLine("Reference")).Trim)
              Else
                  printerScript = printerScript.Replace("<Reference>", "")
              End If
              If Not drOrderLine("InvoiceId") Is System.DBNull.Value Then
                  printerScript = printerScript.Replace("<Order>", "Order# " & Format(drOrderLine("InvoiceId"), "#000000"))
                  printerScript = printerScript.Replace("<Customer>", CStr(drOrderLine("Customer")).Trim.ToUpper)
              Else
                  If Not drOrderLine("Customer") Is System.DBNull.Value Then
                      printerScript = printerScript.Replace("<Order>", "")
                      printerScript = printerScript.Replace("<Customer>", CStr(drOrderLine("Customer")).Trim.ToUpper)
                  Else
                      printerScript = printerScript.Replace("<Order>", "")
                      printerScript = printerScript.Replace("<Customer>", "OPEN INVENTORY")
                  End If
              End If
              If drOrderLine.Table.Columns.Contains("DueDate") Then
                  If drOrderLine("DueDate") Is System.DBNull.Value Then
                      printerScript = printerScript.Replace("<DueDate>", "")
                  Else
                      printerScript = printerScript.Replace("<DueDate>", CDate(drOrderLine("DueDate")).ToString("MM/dd/yyyy"))
                  End If
              Else
                  printerScript = printerScript.Replace("<DueDate>", "")
              End If

              If drOrderLine.Table.Columns.Contains("PullDate") Then
                  If drOrderLine("PullDate") Is System.DBNull.Value Then
                      printerScript = printerScript.Replace("<PullDate>", "")
                  Else
                      printerScript = printerScript.Replace("<PullDate>", CStr(drOrderLine("PullDate")).Trim)
                  End If
              Else
                  printerScript = printerScript.Replace("<PullDate>", "")
              End If

              If drOrderLine.Table.Columns.Contains("FirstSegmentAWBShipment") Then
                  If drOrderLine("FirstSegmentAWBShipment") Is System.DBNull.Value = False Then
                      printerScript = printerScript.Replace("<FirstSegmentAWBShipment>", drOrderLine("FirstSegmentAWBShipment").ToString.Trim)
                  Else
                      printerScript = printerScript.Replace("<FirstSegmentAWBShipment>", "")
                  End If
              End If

              If drOrderLine.Table.Columns.Contains("FirstSegmentHomeAWB") Then
                  If drOrderLine("FirstSegmentHomeAWB") Is System.DBNull.Value = False Then
                      printerScript = printerScript.Replace("<FirstSegmentHomeAWB>", drOrderLine("FirstSegmentHomeAWB").ToString.Trim)
                  Else
                      printerScript = printerScript.Replace("<FirstSegmentHomeAWB>", "")
                  End If
              End If
              If drOrderLine.Table.Columns.Contains("LastSegmentAWBShipment") Then
                  If drOrderLine("LastSegmentAWBShipment") Is System.DBNull.Value = False Then
                      printerScript = printerScript.Replace("<LastSegmentAWBShipment>", drOrderLine("LastSegmentAWBShipment").ToString.Trim)
                  Else
                      printerScript = printerScript.Replace("<LastSegmentAWBShipment>", "")
                  End If
              End If
              If drOrderLine.Table.Columns.Contains("LastSegmentAWBHome") Then
                  If drOrderLine("LastSegmentAWBHome") Is System.DBNull.Value = False Then
                      printerScript = printerScript.Replace("<LastSegmentAWBHome>", drOrderLine("LastSegmentAWBHome").ToString.Trim)
                  Else
                      printerScript = printerScript.Replace("<LastSegmentAWBHome>", "")
                  End If
              End If
              If drOrderLine.Table.Columns.Contains("CustomerAccountNumber") Then
                  If drOrderLine("CustomerAccountNumber") Is System.DBNull.Value = False Then
                      printerScript = printerScript.Replace("<CustomerAccountNumber>", drOrderLine("CustomerAccountNumber").ToString.Trim)
                  Else
                      printerScript = printerScript.Replace("<CustomerAccountNumber>", "")
                  End If
              End If
              If drOrderLine.Table.Columns.Contains("Slot") AndAlso drOrderLine.Table.Columns.Contains("SlotNumber") Then
                  If drOrderLine("Slot") Is System.DBNull.Value = False Then
                      printerScript = printerScript.Replace("<Slot>", drOrderLine("Slot").ToString.Trim)
                  ElseIf Not drOrderLine("SlotNumber") Is System.DBNull.Value Then
                      printerScript = printerScript.Replace("<Slot>", drOrderLine("SlotNumber").ToString.Trim)
                  Else
                      printerScript = printerScript.Replace("<Slot>", "")
                  End If
              End If
              If drOrderLine.Table.Columns.Contains("MIdCode") Then
                  If drOrderLine("MIdCode") Is System.DBNull.Value = False Then
                      printerScript = printerScript.Replace("<MIdCode>", drOrderLine("MIdCode").ToString.Trim)
                  Else
                      printerScript = printerScript.Replace("<MIdCode>", "")
                  End If
              End If

              If drOrderLine.Table.Columns.Contains("StemsPerBox") Then
                  If Not drOrderLine("StemsPerBox") Is System.DBNull.Value Then
                      printerScript = printerScript.Replace("<StemsPerBox>", drOrderLine("StemsPerBox").ToString.Trim)
                  Else
                      printerScript = printerScript.Replace("<StemsPerBox>", "")
                  End If
              End If
              ' POLineId gives the last four digits, padded with zeros. For example, 7 gives 0007.
              printerScript = printerScript.Replace("<Line>", Format(CInt(Microsoft.VisualBasic.Right(CStr(drOrderLine("POLineId")), 4)), "#0000"))

              'Print new product labels'
              script = ReplaceIdentifiersInScript(printerScript, Identifiers, dtBoxes)
          End If

          ' The script is an empty string when the printer model has no template.
          Return script
      End Function

      ''' <summary>
      ''' Joins the Alias of each vendor certification row with " - ". For example, rows A and B
      ''' give "A - B", one row gives just its alias, and no rows give an empty string.
      ''' </summary>
      Private Function GetVendorCertifications(vendorId As Integer) As String

          Dim dbVendor As New DataManagerVendors(_ConnectionString, "")
          Dim dtCertifications = dbVendor.GetVendorCertifications(vendorId)
          Dim cert = String.Empty

          For Each drCerti As DataRow In dtCertifications.Rows
              If cert.Length > 0 Then
                  cert &= " - " & drCerti("Alias").ToString
              Else
                  cert &= drCerti("Alias").ToString
              End If
          Next

          Return cert
      End Function

      ''' <summary>
      ''' Builds the final script by filling BoxId in one copy of the template per box and adding
      ''' RFID data for that box. A supplied identifier list takes precedence. Otherwise, the
      ''' Identifier column of dtBoxes is used.
      ''' </summary>
      Private Function ReplaceIdentifiersInScript(printerScript As String, identifiers As List(Of String),
                                                  dtBoxes As DataTable) As String

          Dim script = New Text.StringBuilder
          Dim db As New General.DataAccess.DBManagerGeneral(_ConnectionString)
          ' The key is read once per call and passed to ReplaceDataRFID for every box copy.
          Dim hexaEpcKey As String = db.GetWiscanHexaKey()

          If Not identifiers Is Nothing Then
              For Each boxId In identifiers
                  ' The BoxId is placed in the copy before ReplaceDataRFID runs, and that call
                  ' receives the same box identifier.
                  Dim currentRow = printerScript.Replace("<BoxId>", CStr(boxId))

                  currentRow = ReplaceDataRFID(currentRow, hexaEpcKey, CStr(boxId))

                  script.Append(currentRow)
              Next
          Else
              ' Identifiers from the table are trimmed before use. The rows are processed in table
              ' order.
              For Each dr As DataRow In dtBoxes.Rows
                  Dim boxId = dr("Identifier").ToString.Trim
                  Dim currentRow = printerScript.Replace("<BoxId>", boxId)

                  currentRow = ReplaceDataRFID(currentRow, hexaEpcKey, boxId)

                  script.Append(currentRow)
              Next
          End If

          Return script.ToString()
      End Function

#End Region

  End Class
