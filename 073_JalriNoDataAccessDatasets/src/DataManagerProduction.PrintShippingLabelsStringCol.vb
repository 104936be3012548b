' Builds the printer script text for a work order line's shipping labels, and computes a check
' digit for 13-digit codes. The label method reads the work order row and pulls company and
' distribution center names from the GetShippingLabel procedure. It loads the customer's label
' template for the printer model and fills it once with line-level values. It then walks the
' line's inventory boxes, stamping each label with its box id and sequence number, repeating it
' per copy, logging it and appending it to the returned string. An empty template falls back to a
' separate script builder for two label types.
Imports System
Imports System.Data
Imports System.Data.SqlClient

Imports JalriNo.DataTransferObjects
Imports GalviNor.Core.Services.DTO
Imports GalviNor.Core.Services
Imports GalviNor.Core

Partial Public Class DataManagerProduction
    Inherits DataManagerCommon


    ''' <summary>
    ''' Returns the concatenated script, or an empty string when no box yields a label or no
    ''' template or builder applies. The row must carry LineId, CustomerId, OrderId, InvoiceId,
    ''' ProductionWorkOrderId, ProductionWorkOrderLineId, ProgrammingId, BomLineId, Name or
    ''' ComboName, Pack, BoxCode, CustomerCode and LineBoxes, plus the nullable PONumber, Employee,
    ''' VendorCode and ExternalSequenceNumber columns; a missing column throws.
    ''' </summary>
    Public Function PrintShippingLabelsStringCol(ByVal CompanyId As Integer, ByVal ServerPath As String, ByVal PrinterName As String, ByVal drWorkOrder As DataRow, Optional ByVal PendingCompletePrinter As Boolean = False, Optional ByVal PrinterModelId As Integer? = Nothing) As String
        Dim dmCustomer As New DataManagerCustomers(ConnectionString)
        Dim dmPrinting As New DataManagerPrinting(ConnectionString)
        Dim dmOrders As New DataManagerSales(ConnectionString)
        Dim dmCompanies As New DataManagerCompanies(ConnectionString)
        Dim dtWorkOrderLineInventoryBoxes As New DataTable()
        Dim drInventoryBox As DataRow
        Dim ShippingLabelCompanyName As String
        Dim ShippingLabelCompanyCode As String
        Dim ShippingLabelLongDC As String
        Dim LastSequenceLabel As Integer
        Dim LineId As Integer = CInt(drWorkOrder("LineId"))
        Dim CustomerShippingLabelId As Integer = dmCustomer.GetShippingLabelTypeId(CInt(drWorkOrder("CustomerId")))
        Dim ProductionWorkOrderId As String = CStr(drWorkOrder("ProductionWorkOrderId"))

        Dim ShippingMode As Enums.ShippingMode
        Dim InvoicingMode As Enums.InvoicingMode
        Dim LabelPrintingMode As Enums.LabelPrintingMode

        dmOrders.GetOrderModesByLineId(LineId, ShippingMode, InvoicingMode, LabelPrintingMode)

        Dim lstParams As New List(Of SqlParameter)
        lstParams.Add(New SqlParameter("@orderId", Integer.Parse(CStr(drWorkOrder("OrderId")))))
        lstParams.Add(New SqlParameter("@companyId", CompanyId))
        lstParams.Add(New SqlParameter("@customerId", Integer.Parse(CStr(drWorkOrder("CustomerId")))))

        Dim dsResult As DataSet = ExecuteProcedureDataSet("GetShippingLabel", lstParams)
        ' Only the first rows of result tables 1 and 2 are read, so the procedure must return at
        ' least three tables, each of these with a row, or the indexing throws. The names are
        ' trimmed and upper-cased before they go onto the label.
        ShippingLabelCompanyName = CStr(dsResult.Tables(1).Rows(0)("Name")).Trim().ToUpper()
        ShippingLabelCompanyCode = CStr(dsResult.Tables(1).Rows(0)("Code")).Trim().ToUpper()
        ShippingLabelLongDC = CStr(dsResult.Tables(2).Rows(0)("Name")).Trim().ToUpper()


        dtWorkOrderLineInventoryBoxes = GetProductionWorkOrderLineInventoryBoxes(CInt(drWorkOrder("ProductionWorkOrderLineId")), CInt(drWorkOrder("ProgrammingId")), CInt(drWorkOrder("BomLineId")))

        ' One slot per inventory box; this array is passed only to the fallback builder below.
        Dim dtBoxes(dtWorkOrderLineInventoryBoxes.Rows.Count - 1) As Integer

        ' Without a ShipDate column the counter starts at 0 and nothing is logged. With one, it
        ' continues after the last logged sequence for that line and date: a last sequence of 4
        ' gives 5.
        If (drWorkOrder.Table.Columns.Contains("ShipDate")) Then
            LastSequenceLabel = GetLastSequenceLabel(LineId, CStr(drWorkOrder("ShipDate"))) + 1
        End If

        Dim defaultPrinterName As String


        ' PrinterModelId is set to 0 first, so a default is in place before the printer lookup for
        ' the task's model runs.
        If PrinterModelId Is Nothing Then
            PrinterModelId = 0
            dmCompanies.GetPrinterByPrintingTask(0, defaultPrinterName, PrinterModelId, -1)
        End If

        Dim labelCopies As Integer = 1


        labelCopies = dmCustomer.GetShippingLabelsQuantity(CInt(drWorkOrder("CustomerId")))

        Dim ScriptSequence As String = String.Empty
        Dim ScriptResult As String = String.Empty
        Dim LabelTemplate As String = dmPrinting.GetShippingLabelTemplate(PrinterModelId.Value, CustomerShippingLabelId)
        Dim CustomerShippingLabelName As String = dmPrinting.GetShippingLabelName(CustomerShippingLabelId)

        Dim boxLabel As BoxLabeInfo

        If drWorkOrder.Table.Columns.Contains("ComboName") Then
            boxLabel.ProductName = CStr(drWorkOrder("ComboName")).Trim()
        Else
            boxLabel.ProductName = CStr(drWorkOrder("Name")).Trim()
        End If

        boxLabel.PONumber = If(Not IsDBNull(drWorkOrder("PONumber")), CStr(drWorkOrder("PONumber")).Trim(), String.Empty)
        boxLabel.OrderId = CInt(drWorkOrder("InvoiceId"))
        boxLabel.Pack = CInt(drWorkOrder("Pack"))
        boxLabel.BoxCode = CStr(drWorkOrder("BoxCode")).Trim()
        boxLabel.Employee = If(Not IsDBNull(drWorkOrder("Employee")), CStr(drWorkOrder("Employee")).Trim(), String.Empty)
        boxLabel.VendorCode = If(Not IsDBNull(drWorkOrder("VendorCode")), CStr(drWorkOrder("VendorCode")).ToString().Trim(), String.Empty)
        boxLabel.ExternalSequenceNumber = If(Not IsDBNull(drWorkOrder("ExternalSequenceNumber")), Integer.Parse(CStr(drWorkOrder("ExternalSequenceNumber"))), 0)
        boxLabel.CompanyAddress.AccountNumber = drWorkOrder("CustomerCode").ToString().Trim()
        boxLabel.LineBoxes = CInt(drWorkOrder("LineBoxes"))

        Dim vendor As String
        Dim BoxId As Integer

        ' Line-level placeholders are replaced once here. Only <BoxId> and <Quantity> differ per
        ' box, so they are filled on a copy inside the loop and the template itself stays
        ' reusable. Order 42 prints as 000042 and ExternalSequenceNumber 5 prints as 05.
        If LabelTemplate <> "" Then
            LabelTemplate = LabelTemplate.Replace("<Customer>", ShippingLabelLongDC)
            LabelTemplate = LabelTemplate.Replace("<PONumber>", boxLabel.PONumber)
            LabelTemplate = LabelTemplate.Replace("<Company>", ShippingLabelCompanyName)
            LabelTemplate = LabelTemplate.Replace("<Order>", Format(boxLabel.OrderId, "#000000"))
            LabelTemplate = LabelTemplate.Replace("<AccountNumber>", boxLabel.CompanyAddress.AccountNumber)
            LabelTemplate = LabelTemplate.Replace("<CompanyCode>", ShippingLabelCompanyCode)
            LabelTemplate = LabelTemplate.Replace("<Product>", boxLabel.ProductName)
            LabelTemplate = LabelTemplate.Replace("<BoxCode>", boxLabel.BoxCode)
            LabelTemplate = LabelTemplate.Replace("<Pack>", boxLabel.Pack.ToString())
            LabelTemplate = LabelTemplate.Replace("<Employee>", boxLabel.Employee)

            ' Vendor codes longer than four characters are cut, so ABCDEF becomes ABCD.
            vendor = If(boxLabel.VendorCode.Length > 4, boxLabel.VendorCode.Substring(0, 4), boxLabel.VendorCode)
            LabelTemplate = LabelTemplate.Replace("<VendorCode>", vendor)
            LabelTemplate = LabelTemplate.Replace("<ExternalSequenceNumber>", boxLabel.ExternalSequenceNumber.ToString("#00"))
            LabelTemplate = LabelTemplate.Replace("<Boxes>", CStr(boxLabel.LineBoxes))
            LabelTemplate = LabelTemplate.Replace("<ProductionWorkOrderId>", ProductionWorkOrderId)

            For Each drInventoryBox In dtWorkOrderLineInventoryBoxes.Rows
                BoxId = CInt(drInventoryBox("BoxId"))

                ' A True result skips the box entirely: it gets no label, no log entry and no
                ' advance of the sequence counter.
                Dim result = GetAndValidateFloralRequestScript(BoxId, ScriptResult)

                Dim BoxSequence = GetSequenceByBoxId(BoxId)

                If result Then
                    Continue For
                Else


                    ' A stored sequence for the box overrides the running counter, and counting
                    ' continues from it. With the counter at 5, a box stored as 2 prints 2 and the
                    ' next new box prints 3.
                    If Not BoxSequence = 0 Then
                        LastSequenceLabel = BoxSequence
                    End If

                    ' Box ids are zero-padded to ten digits, so 1234 becomes 0000001234.
                    ' <Quantity> receives the sequence number, not a count.
                    ScriptSequence = LabelTemplate.Replace("<BoxId>", Format(BoxId, "#0000000000"))
                    ScriptSequence = ScriptSequence.Replace("<Quantity>", LastSequenceLabel)


                    ' Copies are consecutive repeats of the same filled label, so 3 copies append
                    ' it three times.
                    If (labelCopies > 1) Then
                        Dim singleLabel As String = ScriptSequence
                        Dim i As Integer
                        For i = 2 To labelCopies
                            ScriptSequence &= singleLabel
                        Next
                    End If

                    ' Each printed box is logged with the sequence number it was given, when the
                    ' row has a ShipDate column.
                    If drWorkOrder.Table.Columns.Contains("ShipDate") Then
                        SaveLogPrintShippingLabel(LineId, CStr(drWorkOrder("ShipDate")), BoxId, LastSequenceLabel)
                    End If
                    ScriptResult &= ScriptSequence
                    ' The counter advances only after a label has been produced.
                    LastSequenceLabel += 1

                End If
            Next

        Else

            ' With no template, only label types 7 and 9 get a script, built separately with vbCr
            ' passed in. Any other type returns an empty string.
            If ((CustomerShippingLabelId = 7) Or (CustomerShippingLabelId = 9)) Then
                ScriptResult = GetShippingLabelPrinterScript(CustomerShippingLabelId, boxLabel, dtBoxes, vbCr, labelCopies)

            End If

        End If

        Return ScriptResult

    End Function


    'this function calculates the checksum number from GTIN 14 codes
    Function CalculateChecksumDigitGTIN13(ByVal Code As String) As Integer
        ' Any length other than 13 returns -1 instead of a digit. A non-digit character makes
        ' Convert.ToInt32 throw.
        If (Not Code.Length = 13) Then
            Return -1
        End If

        Dim code1 As String
        code1 = Code
        Dim checksum As Integer = 0
        Dim CurrentDigit As Integer
        Dim position As Integer = 1
        Dim charLen As Integer = code1.Length()

        ' index counts down while position counts up, so odd positions from the left (index odd)
        ' are weighted 3 and even ones 1. For 1234567890123 the weighted sum is 109.
        For index As Integer = charLen To 1 Step -1
            CurrentDigit = System.Convert.ToInt32(code1.Substring(position - 1, 1))
            If index Mod 2 = 0 Then
                checksum += CurrentDigit * 1
            Else
                checksum += CurrentDigit * 3
            End If
            position += 1
        Next

        ' Subtracting from 1000 keeps the value positive, since 13 digits weigh at most 243. A sum
        ' of 109 gives 891 mod 10 = 1, and a sum that is a multiple of 10 gives 0.
        Return ((1000 - checksum)) Mod 10

    End Function

End Class
