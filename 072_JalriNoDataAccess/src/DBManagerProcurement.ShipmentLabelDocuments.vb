' Builds label rows for shipment boxes and reads purchase order line data for them.
' GetFlowerOrderShipmentLabelDocument takes a table of shipment lines and, when the first row's
' ScriptMode is 0, copies each row into a new table of label fields. It pads or trims values
' through GetStringFormat, splits AWB numbers into a leading part and a last four-character part,
' and composes header, general-information and footer text. Any other ScriptMode returns the input
' table as it is. GetFlowerOrderLabelDocumentByPOLine builds a smaller label table for one line,
' using rows from GetProductOrderLinesByPOLineId. The remaining functions build SQL text and run
' it through the inherited GetDataTable, except the two BoxCode lookups, which run on the caller's
' SqlCommand.
Imports System.Data.SqlClient
Imports GalviNor.Core.Win.Shared
Imports JalriNo.Enums
Imports JalriNo.Common.DataAccess
Imports JalriNo.BusinessEntities
Imports JalriNo.General.BusinessEntities
Imports JalriNo.Flowers.BusinessEntities
Imports JalriNo.Products.BusinessEntities
Imports JalriNo.SupplyChain.BusinessEntities
Imports JalriNo.Companies.BusinessEntities
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Hardgoods.BusinessEntities
Imports GalviNor.Core
Imports JalriNo.Infra.ServiceBus
Imports GalviNorAzure.CrossCutting
Imports JalriNo.Integration.Core
Imports GalviNor.Core.Win.DataAccess
Imports JalriNo.Tools
Imports System.Text
Imports System.Net.Mail
Imports System.Net.Mime

Partial Public Class DBManagerProcurement
    Inherits JalriNo.Common.DataAccess.DBManagerCommon
#Region "Get Methods"

#Region "Labels"

    ''' <summary>
    ''' With no input rows, this returns a table that has no columns at all. Otherwise only the
    ''' first row's ScriptMode decides the path for the whole table. Rows from the product branch of
    ''' GetOrdersforProductsThatCanBeOnAFlight carry a constant ScriptMode of 1, so such a table
    ''' comes back unchanged. The input must have every column read below, because the
    ''' missing-column checks cover only a few of them.
    ''' </summary>
    Function GetFlowerOrderShipmentLabelDocument(dtFlowerOrderShipmentLines As DataTable) As DataTable
        Dim dtLabelDocument As DataTable = New DataTable()

        If dtFlowerOrderShipmentLines.Rows.Count > 0 Then
            If (dtFlowerOrderShipmentLines.Rows(0)("ScriptMode") = 0) Then
                Dim hVendorId As Integer = 0
                Dim objSettingsData As DBManagerSettings = New DBManagerSettings(Me.ConnString)
                Dim drConfiguration As DataRow = objSettingsData.GetSalesSettings()

                ' The setting is read once per call and is only tested against zero further down,
                ' to decide whether footers look up a sales customer code. A null setting makes
                ' CType throw.
                hVendorId = CType(drConfiguration("OrderCustomerCodeDefaultValue"), Integer)

                Dim hVendorStandarCodeName As String = ""
                Dim hRack As Integer = 1
                Dim hCustomerCode As String = ""
                Dim objSalesData As DBManagerSales

                Dim hInvoiceId As Integer
                Dim hInvoice As String = ""

                ' A single sales data object is created for the whole call and reused for each
                ' row's customer code lookup.
                objSalesData = New DBManagerSales(Me.ConnString)

                Try
                    Dim drNewRow As DataRow

                    ' Every column is a string except IsLEAWB. Columns that a row never sets stay
                    ' DBNull, and DBNull.ToString() gives "", so the text built from them further
                    ' down simply has empty pieces.
                    dtLabelDocument.Columns.Add("Header", Type.GetType("System.String"))
                    dtLabelDocument.Columns.Add("InformationOFConsecutiveNumber", Type.GetType("System.String"))
                    dtLabelDocument.Columns.Add("PurchaseOrderBoxId", Type.GetType("System.String"))
                    dtLabelDocument.Columns.Add("RackNumber", Type.GetType("System.String"))
                    dtLabelDocument.Columns.Add("GeneralInformation", Type.GetType("System.String"))
                    dtLabelDocument.Columns.Add("AWBNumber", Type.GetType("System.String"))
                    dtLabelDocument.Columns.Add("AAO", Type.GetType("System.String"))
                    dtLabelDocument.Columns.Add("AWB", Type.GetType("System.String"))
                    dtLabelDocument.Columns.Add("ShortAWBNumber", Type.GetType("System.String"))
                    dtLabelDocument.Columns.Add("ProductName", Type.GetType("System.String"))
                    dtLabelDocument.Columns.Add("Footer", Type.GetType("System.String"))
                    dtLabelDocument.Columns.Add("FlowerOrderShipmentId", Type.GetType("System.String"))
                    dtLabelDocument.Columns.Add("TotalConsecutiveNumberByLine", Type.GetType("System.String"))
                    dtLabelDocument.Columns.Add("VendorCode", Type.GetType("System.String"))
                    dtLabelDocument.Columns.Add("IntegrationCode", Type.GetType("System.String"))
                    dtLabelDocument.Columns.Add("BoxCode", Type.GetType("System.String"))
                    dtLabelDocument.Columns.Add("ConsecutiveNumberByLine", Type.GetType("System.String"))
                    dtLabelDocument.Columns.Add("VendorId", Type.GetType("System.String"))
                    dtLabelDocument.Columns.Add("HomeAWB", Type.GetType("System.String"))
                    dtLabelDocument.Columns.Add("VendorStandarCodeName", Type.GetType("System.String"))
                    dtLabelDocument.Columns.Add("POId", Type.GetType("System.String"))
                    dtLabelDocument.Columns.Add("ProductCode", Type.GetType("System.String"))
                    dtLabelDocument.Columns.Add("Pack", Type.GetType("System.String"))
                    dtLabelDocument.Columns.Add("CustomerCode", Type.GetType("System.String"))
                    dtLabelDocument.Columns.Add("InvoiceId", Type.GetType("System.String"))
                    dtLabelDocument.Columns.Add("FlowerPurchaseStandingOrderId", Type.GetType("System.String"))
                    dtLabelDocument.Columns.Add("VendorCodeComplete", Type.GetType("System.String"))
                    dtLabelDocument.Columns.Add("BunchesPerBox", Type.GetType("System.String"))
                    dtLabelDocument.Columns.Add("AWBNumbers", Type.GetType("System.String"))
                    dtLabelDocument.Columns.Add("HomeAWBNumbers", Type.GetType("System.String"))
                    dtLabelDocument.Columns.Add("ShortHomeAWBNumber", Type.GetType("System.String"))
                    dtLabelDocument.Columns.Add("PurchaseOrderId", Type.GetType("System.String"))
                    dtLabelDocument.Columns.Add("POLineId", Type.GetType("System.String"))
                    dtLabelDocument.Columns.Add("LocationCode", Type.GetType("System.String"))
                    dtLabelDocument.Columns.Add("IsLEAWB", Type.GetType("System.Boolean"))
                    dtLabelDocument.Columns.Add("USDAMark", Type.GetType("System.String"))
                    dtLabelDocument.Columns.Add("SequenceNumber", Type.GetType("System.String"))

                    ' Each input row yields exactly one output row, added in input order.
                    For Each drFlowerOrderShipmentLines As DataRow In dtFlowerOrderShipmentLines.Rows
                        drNewRow = dtLabelDocument.NewRow()

                        drNewRow("VendorId") = drFlowerOrderShipmentLines("VendorId").ToString().Trim()
                        drNewRow("POLineId") = drFlowerOrderShipmentLines("POLineId").ToString().Trim()

                        ' A HomeAWB of exactly 12 characters is split. ShortHomeAWBNumber gets
                        ' GetStringFormat's result for the full value with length 4, and
                        ' HomeAWBNumbers keeps the first 8 characters, so "123456789012" gives
                        ' "12345678". With any other length, HomeAWBNumbers holds the whole value
                        ' and ShortHomeAWBNumber stays null.
                        If Not drFlowerOrderShipmentLines("HomeAWB") Is DBNull.Value Then
                            drNewRow("HomeAWB") = drFlowerOrderShipmentLines("HomeAWB")
                            Dim hShortAWBHomeNumber As String = CType(drFlowerOrderShipmentLines("HomeAWB"), String)
                            If hShortAWBHomeNumber.Length = 12 Then
                                Dim hLastSegmentAWBHome As String = GetStringFormat(hShortAWBHomeNumber, 4, "#0000")
                                drNewRow("ShortHomeAWBNumber") = hLastSegmentAWBHome
                                hShortAWBHomeNumber = hShortAWBHomeNumber.Substring(0, hShortAWBHomeNumber.Length - 4)
                            End If
                            drNewRow("HomeAWBNumbers") = hShortAWBHomeNumber.ToString()
                        Else
                            drNewRow("HomeAWB") = ""
                            drNewRow("HomeAWBNumbers") = ""
                        End If

                        ' The lookup runs once for each row. CInt throws if VendorId is empty or
                        ' null, because DBNull.ToString() gives "".
                        hVendorStandarCodeName = GetVendorStandarCodeName(CInt(drFlowerOrderShipmentLines("VendorId").ToString().Trim()))
                        drNewRow("VendorStandarCodeName") = hVendorStandarCodeName.ToString()

                        ' hShipmentId is reused throughout the loop as a scratch Object for
                        ' whatever value is passed to GetStringFormat next. The formatted shipment
                        ' id is the first part of the header.
                        Dim hShipmentId As Object = drFlowerOrderShipmentLines("FlowerOrderShipmentId")
                        Dim hFlowerOrderShipmentId As Object = GetStringFormat(hShipmentId, 3, "#000")
                        Dim hHeader As String = hFlowerOrderShipmentId.ToString()
                        drNewRow("FlowerOrderShipmentId") = hFlowerOrderShipmentId.ToString()

                        ' Header is filled only when a start sequence number exists, as "<shipment
                        ' id>-<start number>". Without one, Header and ConsecutiveNumberByLine
                        ' stay null. The start number is formatted twice, once from the Integer
                        ' and once from the raw value, with the same length and pattern.
                        If Not drFlowerOrderShipmentLines("StartSequenceNumber") Is DBNull.Value Then
                            Dim numStartSequenceNumber As Integer = CType(drFlowerOrderShipmentLines("StartSequenceNumber"), Integer)
                            hShipmentId = numStartSequenceNumber
                            Dim hStartSequenceNumber As Object = GetStringFormat(hShipmentId, 4, "#0000")
                            Dim hHeaderPlusConsecutiveNumberByLine As String = hHeader & "-" & hStartSequenceNumber.ToString()
                            drNewRow("Header") = hHeaderPlusConsecutiveNumberByLine.ToString()
                            hShipmentId = drFlowerOrderShipmentLines("StartSequenceNumber")
                            hStartSequenceNumber = GetStringFormat(hShipmentId, 4, "#0000")
                            drNewRow("ConsecutiveNumberByLine") = hStartSequenceNumber.ToString()
                        End If

                        ' The end sequence number becomes the total shown after the slash in
                        ' InformationOFConsecutiveNumber.
                        If Not drFlowerOrderShipmentLines("EndSequenceNumber") Is DBNull.Value Then
                            Dim numEndSequenceNumberByLine As Integer
                            numEndSequenceNumberByLine = CType(drFlowerOrderShipmentLines("EndSequenceNumber"), Integer)
                            hShipmentId = numEndSequenceNumberByLine
                            Dim hTotalConsecutiveNumberByLine As Object = GetStringFormat(hShipmentId, 4, "#0000")
                            drNewRow("TotalConsecutiveNumberByLine") = hTotalConsecutiveNumberByLine.ToString()
                        End If

                        'InformationOFConsecutiveNumber
                        Dim hInformationOFConsecutiveNumber As String = drNewRow("ConsecutiveNumberByLine").ToString() & "/" & drNewRow("TotalConsecutiveNumberByLine").ToString()
                        ' If the formatted start and end are "0003" and "0012", this holds
                        ' "0003/0012". A missing start or end leaves that side blank, for example
                        ' "/0012".
                        drNewRow("InformationOFConsecutiveNumber") = hInformationOFConsecutiveNumber.ToString()

                        ' AWBNumber has no null check, so it must be present and at least four
                        ' characters long. Otherwise CStr or Substring throws, and the Catch below
                        ' passes that on.
                        hShipmentId = drFlowerOrderShipmentLines("AWBNumber")
                        Dim hAWBNumber As Object = GetStringFormat(hShipmentId, 4, "#0000")
                        drNewRow("ShortAWBNumber") = hAWBNumber.ToString()

                        Dim hLargeAWBNumber As String = CStr(drFlowerOrderShipmentLines("AWBNumber"))
                        ' Everything except the last four characters is kept. For "12345678901",
                        ' AWBNumber becomes "AWB: 1234567" and AWBNumbers becomes "1234567". The
                        ' last four go through GetStringFormat into ShortAWBNumber above.
                        hLargeAWBNumber = hLargeAWBNumber.Substring(0, hLargeAWBNumber.Length - 4)
                        drNewRow("AWBNumber") = "AWB: " & hLargeAWBNumber.ToString()
                        drNewRow("AWBNumbers") = hLargeAWBNumber.ToString()

                        If Not drFlowerOrderShipmentLines("AAO") Is DBNull.Value Then
                            hShipmentId = drFlowerOrderShipmentLines("AAO")
                            Dim hAAONumber As Object = GetStringFormat(hShipmentId, 3, "")
                            drNewRow("AAO") = hAAONumber.ToString()
                        Else
                            drNewRow("AAO") = ""
                        End If

                        If Not drFlowerOrderShipmentLines("AWB") Is DBNull.Value Then
                            drNewRow("AWB") = drFlowerOrderShipmentLines("AWB").ToString()
                        Else
                            drNewRow("AWB") = ""
                        End If

                        ' The output table always has this column, so only the input value decides
                        ' the branch. Because And evaluates both operands, the input table must
                        ' still have an IntegrationCode column.
                        If drNewRow.Table.Columns.Contains("IntegrationCode") And Not drFlowerOrderShipmentLines("IntegrationCode") Is DBNull.Value Then
                            drNewRow("IntegrationCode") = drFlowerOrderShipmentLines("IntegrationCode").ToString()
                        Else
                            drNewRow("IntegrationCode") = String.Empty
                        End If

                        If Not drFlowerOrderShipmentLines("VendorCode") Is DBNull.Value Then
                            hShipmentId = drFlowerOrderShipmentLines("VendorCode")
                            Dim hVendorCode As Object = GetStringFormat(hShipmentId, 2, "")
                            drNewRow("VendorCode") = hVendorCode.ToString()
                        Else
                            drNewRow("VendorCode") = ""
                        End If

                        ' A null LocationCode becomes the text "1" rather than an empty string.
                        If Not drFlowerOrderShipmentLines("LocationCode") Is DBNull.Value Then
                            hShipmentId = drFlowerOrderShipmentLines("LocationCode")
                            Dim hLocationCode As Object = GetStringFormat(hShipmentId, 3, "")
                            drNewRow("LocationCode") = hLocationCode.ToString()
                        Else
                            drNewRow("LocationCode") = "1"
                        End If

                        ' When present, the product integration code overwrites the
                        ' IntegrationCode set just above, so it takes precedence.
                        If Not drFlowerOrderShipmentLines("ProductIntegrationCode") Is DBNull.Value Then
                            drNewRow("IntegrationCode") = drFlowerOrderShipmentLines("ProductIntegrationCode")
                        End If

                        drNewRow("BoxCode") = drFlowerOrderShipmentLines("BoxCode").ToString().Trim()

                        hShipmentId = drFlowerOrderShipmentLines("POId")
                        Dim hPurchaseOrderId As Object = GetStringFormat(hShipmentId, 7, "#0000000")
                        drNewRow("POId") = hPurchaseOrderId.ToString()

                        ' This gives "<VendorCode> - <IntegrationCode> <BoxCode>  <POId>", with
                        ' two spaces before POId. Without a ProductIntegrationCode the integration
                        ' part is left out, even when IntegrationCode was filled from the plain
                        ' IntegrationCode column.
                        If Not drFlowerOrderShipmentLines("ProductIntegrationCode") Is DBNull.Value Then
                            Dim hInformationGeneral As String = drNewRow("VendorCode").ToString() & " - " & drNewRow("IntegrationCode").ToString() & " " & drNewRow("BoxCode").ToString() & "  " & drNewRow("POId").ToString()
                            drNewRow("GeneralInformation") = hInformationGeneral.ToString()
                        Else
                            Dim hInformationGeneral As String = drNewRow("VendorCode").ToString() & " - " & drNewRow("BoxCode").ToString() & "  " & drNewRow("POId").ToString()
                            drNewRow("GeneralInformation") = hInformationGeneral.ToString()
                        End If

                        ' ProductName, BunchesPerBox, Identifier and FlowerPurchaseStandingOrderId
                        ' are copied only if the input has those columns. BunchesPerBox falls back
                        ' to Pack. The footer code below still reads ProductName without this
                        ' check.
                        If dtFlowerOrderShipmentLines.Columns.Contains("ProductName") Then
                            drNewRow("ProductName") = drFlowerOrderShipmentLines("ProductName").ToString().Trim()
                        End If

                        If dtFlowerOrderShipmentLines.Columns.Contains("BunchesPerBox") Then
                            drNewRow("BunchesPerBox") = drFlowerOrderShipmentLines("BunchesPerBox").ToString().Trim()
                        Else : drNewRow("BunchesPerBox") = drFlowerOrderShipmentLines("Pack").ToString().Trim()
                        End If

                        If dtFlowerOrderShipmentLines.Columns.Contains("Identifier") Then
                            drNewRow("PurchaseOrderBoxId") = drFlowerOrderShipmentLines("Identifier").ToString()
                        End If

                        If dtFlowerOrderShipmentLines.Columns.Contains("FlowerPurchaseStandingOrderId") Then
                            drNewRow("FlowerPurchaseStandingOrderId") = drFlowerOrderShipmentLines("FlowerPurchaseStandingOrderId").ToString().Trim()
                        End If

                        drNewRow("ProductCode") = drFlowerOrderShipmentLines("ProductCode").ToString().Trim()

                        drNewRow("Pack") = drFlowerOrderShipmentLines("Pack").ToString().Trim()

                        ' Unlike VendorCode, which goes through GetStringFormat with length 2,
                        ' this keeps the full trimmed vendor code.
                        drNewRow("VendorCodeComplete") = drFlowerOrderShipmentLines("VendorCode").ToString().Trim()

                        drNewRow("PurchaseOrderId") = drFlowerOrderShipmentLines("PurchaseOrderId").ToString().Trim()

                        ' RackNumber stays null when Rack is null. hRack keeps the previous row's
                        ' value, but it is only read inside this block.
                        If Not drFlowerOrderShipmentLines("Rack") Is DBNull.Value Then
                            hRack = CType(drFlowerOrderShipmentLines("Rack"), Integer)
                            hShipmentId = hRack
                            Dim hRackNumer As Object = GetStringFormat(hShipmentId, 2, "#00")
                            drNewRow("RackNumber") = hRackNumer.ToString()
                        End If

                        ' hInvoiceId and hInvoice live outside the loop and change only when this
                        ' row has an InvoiceId. The footer reads them only under the same
                        ' condition, so a value from an earlier row never reaches a later footer.
                        If Not drFlowerOrderShipmentLines("InvoiceId") Is DBNull.Value Then
                            hInvoiceId = CType(drFlowerOrderShipmentLines("InvoiceId"), Int32)
                            Dim hInvoiceNumber As Object = GetStringFormat(drFlowerOrderShipmentLines("InvoiceId"), 6, "#000000")
                            hInvoice = hInvoiceNumber.ToString()
                            drNewRow("InvoiceId") = hInvoice
                        End If

                        Dim hProductName As String = drFlowerOrderShipmentLines("ProductName").ToString().Trim()
                        Dim hFooterElementB As String

                        ' The footer depends on the row. With an invoice and a due date it is
                        ' "P<code> <due date> <name>", with the name passed through
                        ' GetStringFormat at 28. With an invoice but no due date it is the name at
                        ' 39. Without an invoice it is "<POLineReference> <full name>", or the
                        ' name at 39 when there is no reference.
                        If Not drFlowerOrderShipmentLines("InvoiceId") Is DBNull.Value Then

                            If Not drFlowerOrderShipmentLines("OrderDuedate") Is DBNull.Value Then
                                Dim strdate__1 As String = drFlowerOrderShipmentLines("OrderDuedate").ToString()
                                Dim hDueDate As String = GetCSFIDueDate(strdate__1)
                                Dim hProductNameField As Object = hProductName.ToString()
                                Dim hProductNameResults As Object = GetStringFormat(hProductNameField, 28, "")
                                hProductName = hProductNameResults.ToString()
                                ' A zero default setting always uses the six-place invoice number.
                                ' Any other value first tries the customer code linked to the
                                ' invoice.
                                If hVendorId = 0 Then
                                    hFooterElementB = "P" & hInvoice.ToString() & " " & hDueDate.ToString() & " " & hProductName.ToString()
                                Else
                                    hCustomerCode = objSalesData.GetSalesCustomerCode(hInvoiceId)

                                    If hCustomerCode <> "" Then
                                        drNewRow("CustomerCode") = hCustomerCode
                                        ' CustomerCode keeps the code unchanged. Replace strips
                                        ' every "SL", not just a leading one, before the code goes
                                        ' into the footer; for example "SL123" gives "P123 ...".
                                        hCustomerCode = hCustomerCode.Replace("SL", "")
                                        hFooterElementB = "P" & hCustomerCode.ToString() & " " & hDueDate.ToString() & " " & hProductName.ToString()
                                    Else
                                        hFooterElementB = "P" & hInvoice.ToString() & " " & hDueDate.ToString() & " " & hProductName.ToString()
                                    End If
                                End If
                            Else
                                Dim hProductNameField As Object = hProductName.ToString()
                                Dim hProductNameResults As Object = GetStringFormat(hProductNameField, 39, "")
                                hProductName = hProductNameResults.ToString()
                                hFooterElementB = hProductName.ToString()
                            End If
                        Else
                            If Not drFlowerOrderShipmentLines("POLineReference") Is DBNull.Value Then
                                Dim hPOLineReference As String = CType(drFlowerOrderShipmentLines("POLineReference"), String)
                                hFooterElementB = hPOLineReference & " " & hProductName
                            Else
                                Dim hProductNameField As Object = hProductName.ToString()
                                Dim hProductNameResults As Object = GetStringFormat(hProductNameField, 39, "")
                                hProductName = hProductNameResults.ToString()
                                hFooterElementB = hProductName.ToString()
                            End If
                        End If

                        ' A null IsLEAWB is stored as False, so the Boolean column never holds
                        ' DBNull.
                        If drFlowerOrderShipmentLines("IsLEAWB") Is DBNull.Value Then
                            drNewRow("IsLEAWB") = False
                        Else
                            drNewRow("IsLEAWB") = drFlowerOrderShipmentLines("IsLEAWB")
                        End If

                        ' A missing or null USDAMark becomes "0". The output table always has this
                        ' column, so the input table must have one too.
                        If drNewRow.Table.Columns.Contains("USDAMark") AndAlso Not drFlowerOrderShipmentLines("USDAMark") Is DBNull.Value Then
                            drNewRow("USDAMark") = drFlowerOrderShipmentLines("USDAMark")
                        Else
                            drNewRow("USDAMark") = "0"
                        End If

                        ' SequenceNumber stays null when the input value is null.
                        If drNewRow.Table.Columns.Contains("SequenceNumber") AndAlso Not drFlowerOrderShipmentLines("SequenceNumber") Is DBNull.Value Then
                            drNewRow("SequenceNumber") = drFlowerOrderShipmentLines("SequenceNumber")
                        End If

                        ' Every branch of the footer logic above assigns hFooterElementB, so it is
                        ' always set by this point.
                        drNewRow("Footer") = hFooterElementB.ToString()

                        dtLabelDocument.Rows.Add(drNewRow)
                    Next

                Catch ex As Exception
                    ' An error on any row ends the call with an exception, and the rows built so
                    ' far are discarded.
                    Throw ex
                End Try
            Else
                dtLabelDocument = New DataTable()
                ' The caller receives its own table object, not a copy, so changes to the result
                ' also change the input. The new table created on the line above is thrown away.
                dtLabelDocument = dtFlowerOrderShipmentLines
            End If
        End If
        Return dtLabelDocument
    End Function

    ''' <summary>
    ''' Reads BoxCode from tblProductOrderLines. The caller must pass a command whose connection is
    ''' already usable. The id is an Integer, so the concatenated SQL holds only its digits.
    ''' GetFlowerOrderLinesBoxCode below is the same lookup against tblFlowerOrderLines.
    ''' </summary>
    Function GetProductOrderLinesBoxCode(POLineId As Integer, ByRef Command As SqlCommand) As String
        Dim strQuery As String
        Dim strBoxCode As String
        Try
            strQuery = "SELECT BoxCode FROM tblProductOrderLines WHERE POLineId = " & POLineId.ToString()
            Command.CommandText = strQuery

            ' No matching row makes ExecuteScalar return Nothing, which becomes "", so a missing
            ' line and a null BoxCode both return "". A failed query is passed to the caller. The
            ' caller's CommandText is overwritten, and its connection and transaction are used.
            strBoxCode = System.Convert.ToString(Command.ExecuteScalar()).Trim()
        Catch ex As Exception
            Throw
        End Try
        Return strBoxCode
    End Function

    ''' <summary>
    ''' Same as GetProductOrderLinesBoxCode, but reads tblFlowerOrderLines.
    ''' </summary>
    Function GetFlowerOrderLinesBoxCode(POLineId As Integer, ByRef Command As SqlCommand) As String
        Dim strQuery As String
        Dim strBoxCode As String
        Try
            strQuery = "SELECT BoxCode FROM tblFlowerOrderLines WHERE POLineId = " & POLineId.ToString()
            Command.CommandText = strQuery

            ' No matching row and a null BoxCode both return "" here. A failed query is passed to
            ' the caller. The caller's CommandText is replaced.
            strBoxCode = System.Convert.ToString(Command.ExecuteScalar()).Trim()
        Catch ex As Exception
            Throw
        End Try
        Return strBoxCode
    End Function

    Function GetFlowerOrderShipmentPurchaseOrderLinesDataTable(FlowerOrderShipmentId As Integer, SortBy As String, SortMode As String) As DataTable
        Dim strSQL As String
        Dim dtFlowerOrderShipmentPOLines As DataTable = New DataTable()
        ' SortBy is accepted only if it uses word characters, dots, square brackets, commas and
        ' spaces, so "POId, BoxCode" passes. Anything else, including Nothing or "", falls back to
        ' FlowerOrderShipmentId.
        If Not System.Text.RegularExpressions.Regex.IsMatch(If(SortBy, ""), "^[\w\.\[\], ]+$") Then SortBy = "FlowerOrderShipmentId"
        ' A non-blank SortMode becomes exactly "DESC" when it matches case-insensitively, and
        ' "ASC" for any other text. A blank or Nothing value is appended as it is, leaving the
        ' database's default ascending order.
        If Not String.IsNullOrWhiteSpace(SortMode) Then SortMode = If(SortMode.Trim().Equals("DESC", StringComparison.OrdinalIgnoreCase), "DESC", "ASC")
        strSQL = " SELECT * FROM qryFlowerOrderShipmentPurchaseOrderLines WHERE FlowerOrderShipmentId = " & FlowerOrderShipmentId.ToString()
        strSQL = strSQL & " ORDER BY " & SortBy & " " & SortMode

        dtFlowerOrderShipmentPOLines = GetDataTable(strSQL)
        Return dtFlowerOrderShipmentPOLines
    End Function

    ''' <summary>
    ''' Only POTypes.Flowers reads the flower lines view. Every other type value, hardgoods
    ''' included, reads the product lines view.
    ''' </summary>
    Function GetProductOrderLinesByPOLineId(POLineId As Integer, POTypeId As Integer) As DataTable
        Dim strSQL As String

        If (POTypeId = POTypes.Flowers) Then
            strSQL = " SELECT * FROM qryFlowerOrderLines WHERE POLineId = " & POLineId.ToString()
        Else
            strSQL = " SELECT * FROM qryProductOrderLines WHERE POLineId = " & POLineId.ToString()
        End If

        Return GetDataTable(strSQL)
    End Function

    ''' <summary>
    ''' The flower branch runs the same query as GetProductOrderLinesByPOLineId. The other branch
    ''' splits AWBShipment and HomeAWB into the text before the last four characters and the trimmed
    ''' last four. It sets ScriptMode to 1 and reports Stems as -1 for combo lines.
    ''' </summary>
    Function GetOrdersforProductsThatCanBeOnAFlight(POLineId As Integer, POTypeId As Integer) As DataTable
        Dim strSQL As New StringBuilder

        If (POTypeId = POTypes.Flowers) Then
            strSQL.AppendFormat("SELECT * FROM qryFlowerOrderLines WHERE POLineId = {0}", POLineId.ToString())
        Else
            strSQL.Append("SELECT POId,CustomerAccountNumber, POLineId, Slot, SlotNumber, BoxesInTransit, BoxesReceived, Pack, BoxCode, Name, ProductCode, Vendor, Customer, CustomerAccountNumber, InvoiceId , Reference,")
            ' LEN(...) - 4 becomes negative for values shorter than four characters, and SQL
            ' Server's SUBSTRING rejects a negative length. A null AWB gives NULL instead.
            strSQL.Append("SUBSTRING(AWBShipment, 1,LEN(AWBShipment) - 4) As FirstSegmentAWBShipment, SUBSTRING(HomeAWB, 1,LEN(HomeAWB) - 4) As FirstSegmentHomeAWB ,RTRIM(RIGHT(AWBShipment,4)) AS LastSegmentAWBShipment,")
            strSQL.Append("RTRIM(RIGHT(HomeAWB,4)) AS LastSegmentAWBHome,VendorCode,Boxes,MIdCode, 1 as ScriptMode, IntegrationCode, DueDate, IIF(IsCombo = 1, -1, Stems) AS Stems")
            strSQL.AppendFormat(" FROM qryFlowerOrderShipmentProductOrderLines  WHERE  POLineId = {0}", POLineId.ToString())
        End If

        Return GetDataTable(strSQL.ToString)
    End Function


    Function GetProductOrderLinesByPOLineIds(POLineIds As String) As DataTable

        Dim strSQL As String

        ' Keeps only the comma-separated parts that Integer.TryParse accepts, which allows
        ' surrounding spaces and a sign, and re-joins them as plain integers, so "12, x, 7"
        ' becomes "12,7". If no part survives, the query ends in "IN()", so at least one valid id
        ' is needed.
        POLineIds = String.Join(",", If(POLineIds, "").Split(","c).Where(Function(part) Integer.TryParse(part, New Integer())).Select(Function(part) CInt(part.Trim())))
        strSQL = " SELECT * FROM qryProductOrderLines WHERE POLineId IN(" & POLineIds & ")"

        Return GetDataTable(strSQL)
    End Function

    Function GetIntegrationProductOrderLines(POLineIds As String) As DataTable

        Dim strSQL As String

        ' Uses the same id filtering as GetProductOrderLinesByPOLineIds, but returns only the
        ' integration code and recipe columns.
        POLineIds = String.Join(",", If(POLineIds, "").Split(","c).Where(Function(part) Integer.TryParse(part, New Integer())).Select(Function(part) CInt(part.Trim())))
        strSQL = " SELECT IntegrationCode, RecipeId FROM qryProductOrderLines WHERE POLineId IN(" & POLineIds & ")"

        Return GetDataTable(strSQL)
    End Function


    ''' <summary>
    ''' Builds a smaller label table for the rows of a single line, with the shipment-specific
    ''' fields left as empty strings. It differs from GetFlowerOrderShipmentLabelDocument in several
    ''' ways. POId and InvoiceId are padded with length 5 instead of 7 and 6. There is no
    ''' customer-code lookup, and there is no due-date null check. If the line query returns no
    ''' rows, the table comes back with its columns and no rows.
    ''' </summary>
    Function GetFlowerOrderLabelDocumentByPOLine(POLineId As Integer, POTypeId As Integer, SortBy As String, SortMode As String) As DataTable
        Dim dtLabelDocument As DataTable = New DataTable()
        Dim dtProductOrders As DataTable = New DataTable()
        Dim hRack As Integer = 1
        Dim hInvoice As String = ""

        dtProductOrders = GetProductOrderLinesByPOLineId(POLineId, POTypeId)
        dtLabelDocument.Columns.Add("Header", Type.GetType("System.String"))
        dtLabelDocument.Columns.Add("InformationOFConsecutiveNumber", Type.GetType("System.String"))
        dtLabelDocument.Columns.Add("PurchaseOrderBoxId", Type.GetType("System.String"))
        dtLabelDocument.Columns.Add("RackNumber", Type.GetType("System.String"))
        dtLabelDocument.Columns.Add("GeneralInformation", Type.GetType("System.String"))
        dtLabelDocument.Columns.Add("AWBNumber", Type.GetType("System.String"))
        dtLabelDocument.Columns.Add("ShortAWBNumber", Type.GetType("System.String"))
        dtLabelDocument.Columns.Add("ProductName", Type.GetType("System.String"))
        dtLabelDocument.Columns.Add("Footer", Type.GetType("System.String"))
        dtLabelDocument.Columns.Add("FlowerOrderShipmentId", Type.GetType("System.String"))
        dtLabelDocument.Columns.Add("TotalConsecutiveNumberByLine", Type.GetType("System.String"))
        dtLabelDocument.Columns.Add("VendorCode", Type.GetType("System.String"))
        dtLabelDocument.Columns.Add("IntegrationCode", Type.GetType("System.String"))
        dtLabelDocument.Columns.Add("BoxCode", Type.GetType("System.String"))
        dtLabelDocument.Columns.Add("ConsecutiveNumberByLine", Type.GetType("System.String"))
        dtLabelDocument.Columns.Add("POId", Type.GetType("System.String"))

        If dtProductOrders.Rows.Count > 0 Then

            For Each drProductOrderSummary As DataRow In dtProductOrders.Rows

                Dim drNewRow As DataRow = dtLabelDocument.NewRow()
                drNewRow("FlowerOrderShipmentId") = ""
                drNewRow("Header") = ""
                drNewRow("ConsecutiveNumberByLine") = ""
                drNewRow("TotalConsecutiveNumberByLine") = ""
                drNewRow("InformationOFConsecutiveNumber") = ""
                ' Identifier is read unconditionally, so the selected view must supply that
                ' column.
                drNewRow("PurchaseOrderBoxId") = drProductOrderSummary("Identifier").ToString()
                drNewRow("ShortAWBNumber") = ""
                drNewRow("AWBNumber") = ""

                If Not drProductOrderSummary("VendorCode") Is DBNull.Value Then

                    Dim hVendorCode As Object = GetStringFormat(drProductOrderSummary("VendorCode"), 2, "")
                    drNewRow("VendorCode") = hVendorCode.ToString()
                Else
                    drNewRow("VendorCode") = ""
                End If

                ' IntegrationCode is filled only from ProductIntegrationCode and otherwise stays
                ' null. GeneralInformation below leaves it out in that case anyway.
                If Not drProductOrderSummary("ProductIntegrationCode") Is DBNull.Value Then
                    drNewRow("IntegrationCode") = drProductOrderSummary("ProductIntegrationCode")
                End If

                drNewRow("BoxCode") = drProductOrderSummary("BoxCode").ToString().Trim()

                Dim hPOId As Object = GetStringFormat(drProductOrderSummary("POId"), 5, "#00000")
                drNewRow("POId") = hPOId.ToString()

                If Not drProductOrderSummary("ProductIntegrationCode") Is DBNull.Value Then
                    Dim hGeneralInformation As String = drNewRow("VendorCode").ToString() & " - " & drNewRow("IntegrationCode").ToString() & " " & drNewRow("BoxCode").ToString() & "  " & drNewRow("POId").ToString()
                    drNewRow("GeneralInformation") = hGeneralInformation.ToString()

                Else
                    Dim hGeneralInformation As String = drNewRow("VendorCode").ToString() & " - " & drNewRow("BoxCode").ToString() & "  " & drNewRow("POId").ToString()
                    drNewRow("GeneralInformation") = hGeneralInformation.ToString()
                End If

                drNewRow("ProductName") = drProductOrderSummary("ProductName").ToString().Trim()

                drNewRow("RackNumber") = ""

                ' hInvoice is declared outside the loop but is only read in the matching InvoiceId
                ' branch below, so each footer uses its own row's invoice.
                If Not drProductOrderSummary("InvoiceId") Is DBNull.Value Then

                    Dim hInvoiceId As Object = GetStringFormat(drProductOrderSummary("InvoiceId"), 5, "#00000")
                    hInvoice = hInvoiceId.ToString()
                End If

                Dim hProductName As String = drProductOrderSummary("ProductName").ToString().Trim()
                Dim hFooterElementB As String

                ' When an invoice exists, the footer is always "P<invoice> <due date> <name>" with
                ' the name at 28. The due date is read without a null check and passed on as text.
                ' Without an invoice, the footer follows the same POLineReference rule as the
                ' shipment version.
                If Not drProductOrderSummary("InvoiceId") Is DBNull.Value Then
                    Dim strdate__1 As String = drProductOrderSummary("OrderDuedate").ToString()
                    Dim hDueDate As String = GetCSFIDueDate(strdate__1)
                    Dim hProductNameField As Object = hProductName.ToString()
                    Dim hProductNameResults As Object = GetStringFormat(hProductNameField, 28, "")
                    hProductName = hProductNameResults.ToString()
                    hFooterElementB = "P" & hInvoice.ToString() & " " & hDueDate.ToString() & " " & hProductName.ToString()
                Else

                    If Not drProductOrderSummary("POLineReference") Is DBNull.Value Then
                        Dim hPOLineReference As String = CType(drProductOrderSummary("POLineReference"), String)
                        hFooterElementB = hPOLineReference & " " & hProductName
                    Else
                        Dim hProductNameField As Object = hProductName.ToString()
                        Dim hProductNameResults As Object = GetStringFormat(hProductNameField, 39, "")
                        hProductName = hProductNameResults.ToString()
                        hFooterElementB = hProductName.ToString()
                    End If

                End If

                drNewRow("Footer") = hFooterElementB.ToString()
                dtLabelDocument.Rows.Add(drNewRow)

            Next

        End If


        Return dtLabelDocument
    End Function


    ''' <summary>
    ''' Returns POLineId values from the order's lines, in whatever order the query yields them,
    ''' since there is no ORDER BY. The product query filters tblProductOrderLines on its
    ''' FlowerOrderId column. A POType outside the three cases leaves sqlSelect as Nothing when it
    ''' reaches GetDataTable.
    ''' </summary>
    Public Function GetPurchaseOrderLineIds(PurchaseOrderId As Integer, POType As POTypes) As List(Of Integer)
        Dim sqlSelect As String = Nothing
        Dim dtPurchaseOrderLines As New DataTable()
        Dim purchaseOrderLineIds As New List(Of Integer)

        Select Case POType
            Case POTypes.Flowers
                sqlSelect = "SELECT FlowerOrderId AS PurchaseOrderId, tblFlowerOrderLines.*, CustomerOwnerId =(SELECT OwnerCompanyId FROM tblCustomers WHERE tblCustomers.CustomerId = tblFlowerOrderLines.CustomerId) "
                sqlSelect &= "FROM tblFlowerOrderLines WHERE FlowerOrderId = " & PurchaseOrderId.ToString()
            Case POTypes.Products
                sqlSelect = "SELECT FlowerOrderId AS PurchaseOrderId, tblProductOrderLines.*, CustomerOwnerId =(SELECT OwnerCompanyId FROM tblCustomers WHERE tblCustomers.CustomerId = tblProductOrderLines.CustomerId) "
                sqlSelect &= " FROM tblProductOrderLines WHERE FlowerOrderId = " & PurchaseOrderId.ToString()

            Case POTypes.Hardgoods
                sqlSelect = "SELECT HardgoodOrderId AS PurchaseOrderId, * FROM tblHardgoodOrderLines WHERE HardgoodOrderId = " & PurchaseOrderId.ToString()
        End Select

        dtPurchaseOrderLines = GetDataTable(sqlSelect)

        For Each drPOLineId As DataRow In dtPurchaseOrderLines.Rows
            ' CInt throws if a row's POLineId is null. Each row adds one id, so an order with no
            ' lines returns an empty list.
            purchaseOrderLineIds.Add(CInt(drPOLineId("POLineId")))
        Next

        Return purchaseOrderLineIds
    End Function


#End Region
#End Region

End Class
