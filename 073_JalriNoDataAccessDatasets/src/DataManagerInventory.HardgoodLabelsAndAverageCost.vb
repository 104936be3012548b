' Registers received hardgood boxes in inventory, produces their box labels and keeps each
' hardgood's average cost current. PrintHardgoodLabels and PrintHardgoodLabelsString either reuse
' a purchase-order line's existing boxes on a reprint or insert new ones through
' LoadBoxesInHardgoodsInventory. They then read the box ids back with GetHardgoodBoxIds and build
' one label per box, from a stored template when the printer model has one and from built-in
' command lines otherwise. The six-parameter LoadBoxesInHardgoodsInventory takes box ids from a
' shared counter row, inserts the boxes, updates the order line and calls RecalculateAverageCost,
' all in one transaction on one command. RecalculateAverageCost relies on GetAverageCost and
' GetTotalCostByHardgood running on that same command, so their reads see the uncommitted boxes.
Imports System.Data.SqlClient
Imports JalriNo.DataAccess
Imports JalriNo.BusinessEntities
Imports JalriNo.Enums
Imports JalriNo.Hardgoods.DataAccess
Imports JalriNo.Products.DataAccess
Imports JalriNo.Products.BusinessEntities
Imports JalriNo.Inventory.BusinessEntities
Imports JalriNo.General.BusinessEntities
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Common.DataAccess
Imports GenCode128
Imports JalriNo.Tools
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Partial Public Class DataManagerInventory
    Inherits DataManagerCommon

    ''' <summary>
    ''' Returns True without printing when ReleaseLabels is False, though new boxes are still
    ''' inserted unless bReprint is set. Otherwise it returns the result of PrintLabels, or False
    ''' when no label text was produced, for example with no box rows and no template.
    ''' </summary>
    Public Function PrintHardgoodLabels(CompanyId As Short, BoxesToReceive As Integer, OrderId As Integer, POId As Integer, drProduct As DataRow, bReprint As Boolean, ZoneId As Integer, ReleaseLabels As Boolean, SelectedPrinted As String, SelectedPrinterModelId As Integer, VendorCertification As String) As Boolean
        Dim dtBoxesInInventory As DataTable
        Dim drInventory As DataRow
        Dim sZPL As String = ""
        If bReprint Then
            ' A reprint inserts nothing and asks for as many boxes as the line's BoxesReceived
            ' column already counts.
            dtBoxesInInventory = GetHardgoodBoxIds(CInt(drProduct("POLineId")), CInt(drProduct("BoxesReceived")))
        Else
            Dim Boxes As Integer = BoxesToReceive
            ' New boxes are inserted before the label loop so that GetHardgoodBoxIds can return
            ' their ids. The six arguments select the overload that draws ids from the settings
            ' counter and recalculates average cost, and an exception there leaves this method
            ' before any label is built.
            LoadBoxesInHardgoodsInventory(CompanyId, CInt(drProduct("POLineId")), Boxes, CInt(drProduct("Pack")), ZoneId, OrderId)
            dtBoxesInInventory = GetHardgoodBoxIds(CInt(drProduct("POLineId")), Boxes)
        End If
        sZPL = ""
        If ReleaseLabels Then
            ' Built-in label: one block per box row, opened by commands prefixed with control
            ' character 2 and closed by E, with a carriage return after each command line. This
            ' text is discarded below whenever the printer model has a template.
            For Each drInventory In dtBoxesInInventory.Rows
                sZPL = sZPL & Chr(2) & "Kf0040"
                sZPL = sZPL & Chr(2) & "L"
                sZPL = sZPL & "D11" & vbCr
                sZPL = sZPL & "1X1100002400001l03900002" & vbCr
                sZPL = sZPL & "1X1100000680001l03900002" & vbCr
                sZPL = sZPL & "1X1100000010267l00020067" & vbCr

                sZPL = sZPL & "1911" & "S" & "000200000200750050" & CStr(drProduct("Name")).Trim.ToUpper & vbCr
                sZPL = sZPL & "1911" & "S" & "000160000200750050" & CStr(drProduct("Type")).Trim.ToUpper & " # " & Format(drProduct("HardgoodId"), "#0000") & vbCr
                ' The order text is chosen in this order. An invoice id that is present and
                ' non-zero prints ORDER# with six digits plus the customer, so 123 gives ORDER#
                ' 000123. Otherwise the customer prints alone, and with no customer it prints OPEN
                ' INVENTORY. The template branch follows the same order.
                If drProduct("InvoiceId") IsNot DBNull.Value AndAlso drProduct("InvoiceId") <> 0 Then
                    sZPL = sZPL & "1911" & "S" & "000080000200700050ORDER# " & Format(drProduct("InvoiceId"), "#000000") & "  " & CStr(drProduct("Customer")).Trim.ToUpper & vbCr
                Else
                    If drProduct("Customer") IsNot DBNull.Value Then
                        sZPL = sZPL & "1911" & "S" & "000080000200700050" & CStr(drProduct("Customer")).Trim.ToUpper & vbCr
                    Else
                        sZPL = sZPL & "1911" & "S" & "000080000200700050OPEN INVENTORY" & vbCr
                    End If
                End If
                sZPL = sZPL & "1911" & "S" & "000250000600900060P.O# " & vbCr
                sZPL = sZPL & "1911" & "S" & "000250007400900120" & Format(POId, "#000000") & vbCr
                ' The box id goes into the barcode command and also prints as readable text,
                ' padded to ten digits: 52 prints as 0000000052.
                sZPL = sZPL & "1D9304600000015" & Format(drInventory("BoxId"), "#0000000000") & vbCr
                sZPL = sZPL & "1911" & "S" & "000029017000500040Box ID#" & vbCr
                sZPL = sZPL & "1911" & "S" & "000008017000500040" & Format(drInventory("BoxId"), "#0000000000") & vbCr
                ' The line number is the last four characters of POLineId, reparsed and padded:
                ' 1234567 gives 4567, 100023 gives 0023 and 12 gives 0012.
                sZPL = sZPL & "1911" & "S" & "000010028001200120" & Format(CInt(Right(CStr(drProduct("POLineId")), 4)), "#0000") & vbCr
                sZPL = sZPL & "1911" & "S" & "000250027000900075 x " & CStr(drProduct("Pack")) & vbCr
                sZPL = sZPL & "E" & vbCr
            Next

            Dim dataManager = New DataManagerCompanies(Me.ConnectionString)
            Dim sPrinterName As String = ""
            Dim iPrinterModelId As Integer
            Dim dataManagerPrinting As DataManagerPrinting = New DataManagerPrinting(Me.ConnectionString)
            Dim sProductName As String = ""
            Dim sUoM As String = ""
            Dim sVendorCode As String = ""
            Dim sContent As String = ""

            ' Only Nothing triggers the lookup of the printer assigned to printing task 2 in this
            ' zone. Any other value is used together with the caller's model id.
            If SelectedPrinted Is Nothing Then
                dataManager.GetPrinterByPrintingTask(2, sPrinterName, iPrinterModelId, ZoneId)
            Else
                sPrinterName = SelectedPrinted
                iPrinterModelId = SelectedPrinterModelId
            End If


            ' The template is chosen by printer model, and an empty result keeps the built-in
            ' labels built above.
            sContent = dataManagerPrinting.GetInventoryLabelTemplate(iPrinterModelId, 1)

            If sContent <> "" Then
                ' Clearing here drops the built-in labels, so the output holds template copies
                ' only.
                sZPL = ""

                sProductName = CStr(drProduct("Name")).Trim.ToUpper

                sUoM = sUoM & CStr(drProduct("Type")).Trim.ToUpper & " # " & Format(drProduct("HardgoodId"), "#0000")

                If drProduct("VendorCode") IsNot DBNull.Value Then
                    sVendorCode = CStr(drProduct("VendorCode")).Trim
                End If

                ' Product-level placeholders are filled once in sContent, and only <BoxId> is left
                ' for the per-box pass at the end.
                sContent = sContent.Replace("<PONumber>", Format(POId, "#000000"))

                ' String.Replace substitutes every occurrence, so the first box row's DateCreated
                ' fills <DatePrinted> and later passes find nothing to replace.
                For Each drInventory In dtBoxesInInventory.Rows
                    sContent = sContent.Replace("<DatePrinted>", CDate(drInventory("DateCreated")).ToString("MM/dd/yyyy"))
                Next


                sContent = sContent.Replace("<Product>", sProductName)
                ' <BoxCode> and <Quantity> always print empty on template labels.
                sContent = sContent.Replace("<BoxCode>", "")
                sContent = sContent.Replace("<Pack>", CStr(drProduct("Pack")))
                sContent = sContent.Replace("<Quantity>", "")
                sContent = sContent.Replace("<UoM>", sUoM)
                sContent = sContent.Replace("<VendorCode>", sVendorCode)
                sContent = sContent.Replace("<Vendor>", CStr(drProduct("Vendor")).Trim)

                ' The DueDate column is optional in drProduct's table. A missing column and a null
                ' value both blank the placeholder.
                If drProduct.Table.Columns.Contains("DueDate") Then
                    If drProduct("DueDate") Is DBNull.Value Then
                        sContent = sContent.Replace("<DueDate>", "")
                    Else
                        sContent = sContent.Replace("<DueDate>", CDate(drProduct("DueDate")).ToString("MM/dd/yyyy"))
                    End If
                Else
                    sContent = sContent.Replace("<DueDate>", "")
                End If

                If drProduct("IntegrationCode") IsNot DBNull.Value Then
                    sContent = sContent.Replace("<IntegrationCode>", CStr(drProduct("IntegrationCode")).Trim)
                Else
                    sContent = sContent.Replace("<IntegrationCode>", "")
                End If

                If drProduct("Reference") IsNot DBNull.Value Then
                    sContent = sContent.Replace("<Reference>", CStr(drProduct("Reference")).Trim)
                Else
                    sContent = sContent.Replace("<Reference>", "")
                End If

                If drProduct("InvoiceId") IsNot DBNull.Value AndAlso drProduct("InvoiceId") <> 0 Then
                    sContent = sContent.Replace("<Order>", "Order# " & Format(drProduct("InvoiceId"), "#000000"))
                    sContent = sContent.Replace("<Customer>", CStr(drProduct("Customer")).Trim.ToUpper)
                Else
                    If drProduct("Customer") IsNot DBNull.Value Then
                        sContent = sContent.Replace("<Order>", "")
                        sContent = sContent.Replace("<Customer>", CStr(drProduct("Customer")).Trim.ToUpper)
                    Else
                        ' With no invoice and no customer, the adjacent pair '<Order> <Customer>'
                        ' is replaced first so OPEN INVENTORY prints without the separating space.
                        ' The two single replacements then cover templates that place the tokens
                        ' apart.
                        sContent = sContent.Replace("<Order> <Customer>", "OPEN INVENTORY")
                        sContent = sContent.Replace("<Order>", "")
                        sContent = sContent.Replace("<Customer>", "OPEN INVENTORY")
                    End If
                End If
                sContent = sContent.Replace("<Line>", Format(CInt(Right(CStr(drProduct("POLineId")), 4)), "#0000"))
                ' VendorCertification is inserted exactly as the caller passes it.
                sContent = sContent.Replace("<FlorVerdeCertification>", VendorCertification)
                ' Each box appends one copy of the filled template that differs only in its
                ' ten-digit box id. Three boxes give three concatenated labels, sent in a single
                ' PrintLabels call.
                For Each drInventory In dtBoxesInInventory.Rows
                    sZPL = sZPL & sContent.Replace("<BoxId>", Format(drInventory("BoxId"), "#0000000000"))
                Next
            End If

            Dim Success As Boolean = False
            ' Nothing is sent when no label text exists, and the method then reports False.
            If sZPL <> "" Then
                Success = PrintLabels(sPrinterName, sZPL)
            End If

            Return Success
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Handles boxes and builds label text the same way as PrintHardgoodLabels, but returns the
    ''' text instead of sending it. When ReleaseLabels is False it returns the string True.
    ''' </summary>
    Public Function PrintHardgoodLabelsString(CompanyId As Short, BoxesToReceive As Integer, OrderId As Integer, POId As Integer, drProduct As DataRow, bReprint As Boolean, ZoneId As Integer, ReleaseLabels As Boolean, SelectedPrinted As String, SelectedPrinterModelId As Integer, VendorCertification As String) As String
        Dim dtBoxesInInventory As DataTable
        Dim drInventory As DataRow
        Dim sZPL As String = ""
        If bReprint Then
            dtBoxesInInventory = GetHardgoodBoxIds(CInt(drProduct("POLineId")), CInt(drProduct("BoxesReceived")))
        Else
            Dim Boxes As Integer = BoxesToReceive
            ' The inventory rows inserted here are committed even though this method never prints,
            ' so they remain whether or not the caller uses the returned text.
            LoadBoxesInHardgoodsInventory(CompanyId, CInt(drProduct("POLineId")), Boxes, CInt(drProduct("Pack")), ZoneId, OrderId)
            dtBoxesInInventory = GetHardgoodBoxIds(CInt(drProduct("POLineId")), Boxes)
        End If
        sZPL = ""
        If ReleaseLabels Then
            ' These built-in label blocks are identical to PrintHardgoodLabels and are returned as
            ' they are when the printer model has no template.
            For Each drInventory In dtBoxesInInventory.Rows
                sZPL = sZPL & Chr(2) & "Kf0040"
                sZPL = sZPL & Chr(2) & "L"
                sZPL = sZPL & "D11" & vbCr
                sZPL = sZPL & "1X1100002400001l03900002" & vbCr
                sZPL = sZPL & "1X1100000680001l03900002" & vbCr
                sZPL = sZPL & "1X1100000010267l00020067" & vbCr

                sZPL = sZPL & "1911" & "S" & "000200000200750050" & CStr(drProduct("Name")).Trim.ToUpper & vbCr
                sZPL = sZPL & "1911" & "S" & "000160000200750050" & CStr(drProduct("Type")).Trim.ToUpper & " # " & Format(drProduct("HardgoodId"), "#0000") & vbCr
                If drProduct("InvoiceId") IsNot DBNull.Value AndAlso drProduct("InvoiceId") <> 0 Then
                    sZPL = sZPL & "1911" & "S" & "000080000200700050ORDER# " & Format(drProduct("InvoiceId"), "#000000") & "  " & CStr(drProduct("Customer")).Trim.ToUpper & vbCr
                Else
                    If drProduct("Customer") IsNot DBNull.Value Then
                        sZPL = sZPL & "1911" & "S" & "000080000200700050" & CStr(drProduct("Customer")).Trim.ToUpper & vbCr
                    Else
                        sZPL = sZPL & "1911" & "S" & "000080000200700050OPEN INVENTORY" & vbCr
                    End If
                End If
                sZPL = sZPL & "1911" & "S" & "000250000600900060P.O# " & vbCr
                sZPL = sZPL & "1911" & "S" & "000250007400900120" & Format(POId, "#000000") & vbCr
                sZPL = sZPL & "1D9304600000015" & Format(drInventory("BoxId"), "#0000000000") & vbCr
                sZPL = sZPL & "1911" & "S" & "000029017000500040Box ID#" & vbCr
                sZPL = sZPL & "1911" & "S" & "000008017000500040" & Format(drInventory("BoxId"), "#0000000000") & vbCr
                sZPL = sZPL & "1911" & "S" & "000010028001200120" & Format(CInt(Right(CStr(drProduct("POLineId")), 4)), "#0000") & vbCr
                sZPL = sZPL & "1911" & "S" & "000250027000900075 x " & CStr(drProduct("Pack")) & vbCr
                sZPL = sZPL & "E" & vbCr
            Next

            Dim dataManager = New DataManagerCompanies(Me.ConnectionString)
            Dim sPrinterName As String = ""
            Dim iPrinterModelId As Integer
            Dim dataManagerPrinting As DataManagerPrinting = New DataManagerPrinting(Me.ConnectionString)
            Dim sProductName As String = ""
            Dim sUoM As String = ""
            Dim sVendorCode As String = ""
            Dim sContent As String = ""

            ' Printer resolution matters here only for iPrinterModelId, which selects the
            ' template.
            If SelectedPrinted Is Nothing Then
                dataManager.GetPrinterByPrintingTask(2, sPrinterName, iPrinterModelId, ZoneId)
            Else
                sPrinterName = SelectedPrinted
                iPrinterModelId = SelectedPrinterModelId
            End If


            sContent = dataManagerPrinting.GetInventoryLabelTemplate(iPrinterModelId, 1)

            If sContent <> "" Then
                sZPL = ""

                sProductName = CStr(drProduct("Name")).Trim.ToUpper

                sUoM = sUoM & CStr(drProduct("Type")).Trim.ToUpper & " # " & Format(drProduct("HardgoodId"), "#0000")

                If drProduct("VendorCode") IsNot DBNull.Value Then
                    sVendorCode = CStr(drProduct("VendorCode")).Trim
                End If

                sContent = sContent.Replace("<PONumber>", Format(POId, "#000000"))

                ' As in PrintHardgoodLabels, the first box's DateCreated is the date printed.
                For Each drInventory In dtBoxesInInventory.Rows
                    sContent = sContent.Replace("<DatePrinted>", CDate(drInventory("DateCreated")).ToString("MM/dd/yyyy"))
                Next


                sContent = sContent.Replace("<Product>", sProductName)
                sContent = sContent.Replace("<BoxCode>", "")
                sContent = sContent.Replace("<Pack>", CStr(drProduct("Pack")))
                sContent = sContent.Replace("<Quantity>", "")
                sContent = sContent.Replace("<UoM>", sUoM)
                sContent = sContent.Replace("<VendorCode>", sVendorCode)
                sContent = sContent.Replace("<Vendor>", CStr(drProduct("Vendor")).Trim)

                If drProduct.Table.Columns.Contains("DueDate") Then
                    If drProduct("DueDate") Is DBNull.Value Then
                        sContent = sContent.Replace("<DueDate>", "")
                    Else
                        sContent = sContent.Replace("<DueDate>", CDate(drProduct("DueDate")).ToString("MM/dd/yyyy"))
                    End If
                Else
                    sContent = sContent.Replace("<DueDate>", "")
                End If

                If drProduct("IntegrationCode") IsNot DBNull.Value Then
                    sContent = sContent.Replace("<IntegrationCode>", CStr(drProduct("IntegrationCode")).Trim)
                Else
                    sContent = sContent.Replace("<IntegrationCode>", "")
                End If

                If drProduct("Reference") IsNot DBNull.Value Then
                    sContent = sContent.Replace("<Reference>", CStr(drProduct("Reference")).Trim)
                Else
                    sContent = sContent.Replace("<Reference>", "")
                End If

                If drProduct("InvoiceId") IsNot DBNull.Value AndAlso drProduct("InvoiceId") <> 0 Then
                    sContent = sContent.Replace("<Order>", "Order# " & Format(drProduct("InvoiceId"), "#000000"))
                    sContent = sContent.Replace("<Customer>", CStr(drProduct("Customer")).Trim.ToUpper)
                Else
                    If drProduct("Customer") IsNot DBNull.Value Then
                        sContent = sContent.Replace("<Order>", "")
                        sContent = sContent.Replace("<Customer>", CStr(drProduct("Customer")).Trim.ToUpper)
                    Else
                        ' No combined '<Order> <Customer>' replacement happens here, so a template
                        ' holding that pair keeps the space before OPEN INVENTORY.
                        sContent = sContent.Replace("<Order>", "")
                        sContent = sContent.Replace("<Customer>", "OPEN INVENTORY")
                    End If
                End If
                sContent = sContent.Replace("<Line>", Format(CInt(Right(CStr(drProduct("POLineId")), 4)), "#0000"))
                sContent = sContent.Replace("<FlorVerdeCertification>", VendorCertification)
                For Each drInventory In dtBoxesInInventory.Rows
                    sZPL = sZPL & sContent.Replace("<BoxId>", Format(drInventory("BoxId"), "#0000000000"))
                Next
            End If

            Dim Success As Boolean = False

            ' The label text is empty when there are no box rows and no template.
            Return sZPL
        Else
            Return CStr(True)
        End If
    End Function

    ''' <summary>
    ''' Inserts Boxes inventory rows and updates the order line in one transaction, returning False
    ''' on any failure with the exception swallowed. Box ids come from GetNextID per company rather
    ''' than from the settings counter, and this overload does not recalculate average cost.
    ''' </summary>
    Private Function LoadBoxesInHardgoodsInventory(CompanyId As Short, POLineId As Integer, Boxes As Integer, Pack As Integer, ZoneId As Integer) As Boolean
        Dim sqlCmd As String

        Dim Success As Boolean = False

        Dim objConn As New SqlConnection(Me.ConnectionString)
        Dim objCmd As New SqlCommand
        Dim objTran As SqlTransaction = Nothing

        Try
            objConn.Open()
            ' The inserts and both order-line updates share this transaction, so a failure leaves
            ' neither boxes nor changed counts behind.
            objTran = objConn.BeginTransaction()

            objCmd.Connection = objConn
            objCmd.CommandType = CommandType.Text
            objCmd.Transaction = objTran

            Dim BoxId As Integer
            ' Ids run consecutively from the first one returned: a first id of 800 and 3 boxes
            ' yield 800, 801 and 802.
            BoxId = CInt(GetNextID("tblHardgoodsInventory", "BoxId", "CompanyId", CStr(CInt(CompanyId))))
            For i = 1 To Boxes
                sqlCmd = "INSERT INTO tblHardgoodsInventory "
                sqlCmd = sqlCmd & "(BoxId, CompanyId, POLineId, InPhysicalInventory, Pack, ZoneId) VALUES "
                ' Every new row is flagged InPhysicalInventory = 1, the flag that the average-cost
                ' query filters on.
                sqlCmd = sqlCmd & "(" & BoxId.ToString & "," & CompanyId.ToString & "," & POLineId.ToString & ",1," & Pack.ToString & "," & ZoneId.ToString & ")"
                objCmd.CommandText = sqlCmd
                objCmd.ExecuteNonQuery()
                BoxId = BoxId + 1
            Next

            ' LabelsPrinted counts calls, not boxes, and grows even when Boxes is 0. BoxesReceived
            ' is recounted from every inventory row of the line, so after receipts of 2 and 3
            ' boxes it reads 5.
            sqlCmd = "UPDATE tblHardgoodOrderLines SET "
            sqlCmd = sqlCmd & " LabelsPrinted = LabelsPrinted + 1"
            sqlCmd = sqlCmd & ",BoxesReceived = (SELECT COUNT(*) FROM tblHardgoodsInventory WHERE POLineId = tblHardgoodOrderLines.POLineId)"
            sqlCmd = sqlCmd & " WHERE POLineId = " & POLineId.ToString
            objCmd.CommandText = sqlCmd
            objCmd.ExecuteNonQuery()

            ' The IS NULL filter keeps the first labeling time, and later receipts leave it
            ' unchanged. The time comes from the local clock in invariant format, with seconds
            ' written as 00.
            sqlCmd = "UPDATE tblHardgoodOrderLines SET "
            sqlCmd = sqlCmd & " DateLabelsPrinted = '" & DateTime.Now.ToString("yyyy-MM-ddTHH:mm:00", System.Globalization.CultureInfo.InvariantCulture) & "'"
            sqlCmd = sqlCmd & " WHERE POLineId = " & POLineId.ToString
            sqlCmd = sqlCmd & " AND DateLabelsPrinted IS NULL "
            objCmd.CommandText = sqlCmd
            objCmd.ExecuteNonQuery()

            objTran.Commit()

            Success = True
        Catch ex As Exception
            If (objTran IsNot Nothing) Then
                objTran.Rollback()
            End If
            Success = False
        Finally
            objConn.Close()
            If (objTran IsNot Nothing) Then
                objTran.Dispose()
            End If
            objCmd.Dispose()
            objConn.Dispose()
        End Try

        Return Success
    End Function

    ''' <summary>
    ''' Receives boxes for a purchase-order line. It reserves consecutive ids from the
    ''' HardgoodsInventoryBoxId counter, inserts one inventory row per box, updates the order line's
    ''' counts and first-label date, stores the last id used back in the counter and recalculates
    ''' average cost, then commits everything together. On failure it rolls back and rethrows, so
    ''' callers see the exception rather than False.
    ''' </summary>
    Private Function LoadBoxesInHardgoodsInventory(CompanyId As Short, POLineId As Integer, Boxes As Integer, Pack As Integer, ZoneId As Integer, POId As Integer) As Boolean
        Dim sqlCmd As String

        Dim Success As Boolean = False

        Dim objConn As New SqlConnection(Me.ConnectionString)
        Dim objCmd As New SqlCommand
        Dim objTran As SqlTransaction = Nothing

        Dim drHardgoodsSettings As DataRow
        Dim dsSettings As DataManagerSettings = New DataManagerSettings(Me.ConnectionString)

        Try
            objConn.Open()
            objTran = objConn.BeginTransaction()
            objCmd.Connection = objConn
            objCmd.CommandType = CommandType.Text
            objCmd.Transaction = objTran

            drHardgoodsSettings = DataManagerSettings.GetInventorySettings
            Dim BoxId As Integer
            ' The counter is read inside the transaction with an update lock, so a concurrent
            ' registration waits until this one commits or rolls back.
            objCmd.CommandText = "SELECT HardgoodsInventoryBoxId FROM [Settings.Inventory] WITH (UPDLOCK) WHERE Id = 0"
            BoxId = CInt(objCmd.ExecuteScalar())

            ' The counter holds the last id already issued, so the first new box takes the next
            ' value.
            BoxId = BoxId + 1

            ' With a counter of 500 and 3 boxes, the rows get 501, 502 and 503, and BoxId ends at
            ' 504.
            For i = 1 To Boxes
                sqlCmd = "INSERT INTO tblHardgoodsInventory "
                sqlCmd = sqlCmd & "(BoxId, CompanyId, POLineId, InPhysicalInventory, Pack, ZoneId) VALUES "
                sqlCmd = sqlCmd & "(" & BoxId.ToString & "," & CompanyId.ToString & "," & POLineId.ToString & ",1," & Pack.ToString & "," & ZoneId.ToString & ")"
                objCmd.CommandText = sqlCmd
                objCmd.ExecuteNonQuery()
                BoxId = BoxId + 1
            Next

            ' These are the same order-line updates as in the five-parameter overload:
            ' LabelsPrinted counts calls, and BoxesReceived is recounted from all rows of the
            ' line.
            sqlCmd = "UPDATE tblHardgoodOrderLines SET "
            sqlCmd = sqlCmd & " LabelsPrinted = LabelsPrinted + 1"
            sqlCmd = sqlCmd & ",BoxesReceived = (SELECT COUNT(*) FROM tblHardgoodsInventory WHERE POLineId = tblHardgoodOrderLines.POLineId)"
            sqlCmd = sqlCmd & " WHERE POLineId = " & POLineId.ToString
            objCmd.CommandText = sqlCmd
            objCmd.ExecuteNonQuery()

            sqlCmd = "UPDATE tblHardgoodOrderLines SET "
            sqlCmd = sqlCmd & " DateLabelsPrinted = '" & DateTime.Now.ToString("yyyy-MM-ddTHH:mm:00", System.Globalization.CultureInfo.InvariantCulture) & "'"
            sqlCmd = sqlCmd & " WHERE POLineId = " & POLineId.ToString
            sqlCmd = sqlCmd & " AND DateLabelsPrinted IS NULL "
            objCmd.CommandText = sqlCmd
            objCmd.ExecuteNonQuery()

            ' Stepping back one stores the last id issued, so 504 becomes 503 in the example. With
            ' 0 boxes, BoxId returns to the value read and the counter stays as it was.
            BoxId = BoxId - 1

            sqlCmd = " UPDATE [Settings.Inventory] SET HardgoodsInventoryBoxId = " & BoxId.ToString & " WHERE Id = 0"
            objCmd.CommandText = sqlCmd
            objCmd.ExecuteNonQuery()

            ' Runs on the same command and transaction after the inserts, so the new boxes are
            ' counted in the cost totals. A failure there also rolls back the boxes and the
            ' counter.
            RecalculateAverageCost(POLineId, Boxes, objCmd)

            objTran.Commit()

            Success = True
        Catch ex As Exception
            If (objTran IsNot Nothing) Then
                objTran.Rollback()
            End If
            Success = False
            ' Because of the rethrow after rollback, the Return below is reached only on success.
            Throw ex
        Finally
            objConn.Close()
            If (objTran IsNot Nothing) Then
                objTran.Dispose()
            End If
            objCmd.Dispose()
            objConn.Dispose()
        End Try

        Return Success
    End Function

    ''' <summary>
    ''' Recomputes the weighted average unit cost of the order line's hardgood and writes it to the
    ''' table for its type. It uses the caller's command, so every read and write stays inside the
    ''' caller's transaction.
    ''' </summary>
    Sub RecalculateAverageCost(POLineId As Integer, Boxes As Integer, ByRef Command As SqlCommand)
        Dim dsProcurement As New DataManagerProcurement(Me.ConnectionString)
        Dim drOrderLine As DataRow
        Dim HardgoodType As String
        Dim HardgoodId As Integer
        Dim OldAverageCost As Decimal
        Dim NewAverageCost As Decimal

        ' The order line supplies the hardgood id and the Type, which is trimmed before it selects
        ' a table.
        drOrderLine = dsProcurement.GetHardgoodOrderLinesByPOLineId(POLineId, Command)

        HardgoodType = drOrderLine("Type").ToString.Trim
        HardgoodId = CInt(drOrderLine("HardgoodId"))

        Dim Sql As String = Nothing

        ' The old average must be read before the totals, because the totals query values every
        ' other box at it.
        OldAverageCost = GetAverageCost(HardgoodId, HardgoodType, Command)

        Dim dtInventory = GetTotalCostByHardgood(HardgoodId, HardgoodType, OldAverageCost, POLineId, Command)
        Dim drInventory As DataRow = dtInventory.Rows(0)

        ' Worked example: 100 existing units at an old average of 0.40 add 40.00, and 150 units on
        ' this line at a cost of 0.46 add 69.00, so 109.00 / 250 gives 0.436. Boxes from earlier
        ' receipts of the same line are also valued at the line cost. When no units are in stock,
        ' 0 is stored and no division happens.
        If drInventory("TotalHardgoods") > 0 Then
            NewAverageCost = CDec(drInventory("HardgoodCost") / drInventory("TotalHardgoods"))
        Else
            NewAverageCost = 0
        End If

        ' Types map to six tables, each with its own id column. The cost is written with invariant
        ' formatting, so the decimal separator in the SQL text is a period.
        If HardgoodType = "Sleeve" Then
            Sql = " UPDATE tblSleeves SET AverageCost = " & NewAverageCost.ToString(System.Globalization.CultureInfo.InvariantCulture)
            Sql = Sql & " WHERE SleeveId = " & HardgoodId.ToString
        ElseIf HardgoodType = "Container" Then
            Sql = " UPDATE tblContainers SET AverageCost = " & NewAverageCost.ToString(System.Globalization.CultureInfo.InvariantCulture)
            Sql = Sql & " WHERE ContainerId = " & HardgoodId.ToString
        ElseIf HardgoodType = "Pick" Then
            Sql = " UPDATE tblPicks SET AverageCost = " & NewAverageCost.ToString(System.Globalization.CultureInfo.InvariantCulture)
            Sql = Sql & " WHERE PickId = " & HardgoodId.ToString
        ElseIf HardgoodType = "Candle" Then
            Sql = " UPDATE tblCandles SET AverageCost = " & NewAverageCost.ToString(System.Globalization.CultureInfo.InvariantCulture)
            Sql = Sql & " WHERE CandleId = " & HardgoodId.ToString
        ElseIf HardgoodType = "Cardboard" Then
            Sql = " UPDATE tblCardboards SET AverageCost = " & NewAverageCost.ToString(System.Globalization.CultureInfo.InvariantCulture)
            Sql = Sql & " WHERE CardboardId = " & HardgoodId.ToString
        ElseIf HardgoodType = "Other" Then
            Sql = " UPDATE tblHardgoods SET AverageCost = " & NewAverageCost.ToString(System.Globalization.CultureInfo.InvariantCulture)
            Sql = Sql & " WHERE HardgoodId = " & HardgoodId.ToString
        End If
        Command.CommandText = Sql
        Command.ExecuteNonQuery()
    End Sub

    ''' <summary>
    ''' Reads the stored AverageCost from the table matching HardgoodType on the caller's command. A
    ''' missing row gives 0 through CDec(Nothing), and any exception, such as a NULL cost that CDec
    ''' cannot convert, also returns 0, so a hardgood with no stored cost starts from zero.
    ''' </summary>
    Function GetAverageCost(HardgoodId As Integer, HardgoodType As String, ByRef Command As SqlCommand) As Decimal
        Dim Sql As String = Nothing

        If HardgoodType = "Sleeve" Then
            Sql = "SELECT AverageCost FROM tblSleeves WHERE SleeveId = " & HardgoodId.ToString
        ElseIf HardgoodType = "Container" Then
            Sql = "SELECT AverageCost FROM tblContainers WHERE ContainerId = " & HardgoodId.ToString
        ElseIf HardgoodType = "Pick" Then
            Sql = "SELECT AverageCost FROM tblPicks WHERE PickId = " & HardgoodId.ToString
        ElseIf HardgoodType = "Candle" Then
            Sql = "SELECT AverageCost FROM tblCandles WHERE CandleId = " & HardgoodId.ToString
        ElseIf HardgoodType = "Cardboard" Then
            Sql = "SELECT AverageCost FROM tblCardboards WHERE CardboardId = " & HardgoodId.ToString
        ElseIf HardgoodType = "Other" Then
            Sql = "SELECT AverageCost FROM tblHardgoods Where HardgoodId = " & HardgoodId.ToString
        End If
        Try
            Command.CommandText = Sql
            Return CDec(Command.ExecuteScalar())
        Catch ex As Exception
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' One row with the hardgood's units in physical inventory (TotalHardgoods) and their cost (HardgoodCost):
    ''' the boxes of POLineId at the order line's cost, every other box at OldAverageCost. Runs on the caller's command.
    ''' </summary>
    Function GetTotalCostByHardgood(HardgoodId As Integer, HardgoodType As String, OldAverageCost As Decimal, POLineId As Integer, ByRef Command As SqlCommand) As DataTable
        Dim dt As New DataTable
        ' Because ISNULL turns an empty match into 0 for both columns, the table always holds
        ' exactly one row and the caller's Rows(0) exists. The inner join drops inventory rows
        ' that have no matching order line, only rows flagged InPhysicalInventory = 1 count, and
        ' each box contributes its Pack as units.
        Command.CommandText = "SELECT ISNULL(SUM(tblHardgoodsInventory.Pack), 0) AS TotalHardgoods," &
            " ISNULL(SUM(tblHardgoodsInventory.Pack * CASE WHEN tblHardgoodsInventory.POLineId = @POLineId THEN tblHardgoodOrderLines.Cost ELSE @OldAverageCost END), 0) AS HardgoodCost" &
            " FROM tblHardgoodsInventory INNER JOIN tblHardgoodOrderLines ON tblHardgoodsInventory.POLineId = tblHardgoodOrderLines.POLineId" &
            " WHERE tblHardgoodOrderLines.HardgoodId = @HardgoodId AND tblHardgoodOrderLines.Type = @HardgoodType AND tblHardgoodsInventory.InPhysicalInventory = 1"
        ' Clearing before adding keeps earlier parameters on the shared command from colliding
        ' with these names.
        Command.Parameters.Clear()
        Command.Parameters.AddWithValue("@POLineId", POLineId)
        Command.Parameters.AddWithValue("@OldAverageCost", OldAverageCost)
        Command.Parameters.AddWithValue("@HardgoodId", HardgoodId)
        Command.Parameters.AddWithValue("@HardgoodType", HardgoodType)
        ' The Using block closes the reader before the command runs its next statement on the same
        ' connection.
        Using reader As SqlDataReader = Command.ExecuteReader()
            dt.Load(reader)
        End Using
        ' Clearing afterward leaves the shared command with no parameters for the UPDATE that
        ' RecalculateAverageCost runs next.
        Command.Parameters.Clear()
        Return dt
    End Function

End Class
