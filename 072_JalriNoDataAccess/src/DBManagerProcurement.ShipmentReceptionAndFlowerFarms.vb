' Reads, updates and formats procurement data for flower order shipments and for product order
' lines, building every SQL statement as literal text and running it over a new SqlConnection per
' call. Shipments are closed, reopened and received by stamping or clearing their date and user
' columns. GetFlowerOrderShipmentLabelDocument turns the box rows from
' GetFlowerOrderShipmentLinesBoxesByPO into one all-string label row per box, using
' GetStringFormat for fixed-width fields and GetCSFIDueDate for a month-letter date code. Flower
' farm and delivery location allocations are read for a comma-separated POLineId list, which
' FormatIdList normalises. They are saved row by row inside a single transaction, inserting rows
' keyed -1 and updating the rest.
Imports System.Text
Imports System.Collections.Generic
Imports System.Globalization
Imports System.Security.Cryptography

Imports System.Data.Sql
Imports System.Data.SqlClient
Imports System.Data.SqlTypes

Imports JalriNo.Tools
Imports JalriNo.BusinessEntities
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Common.DataAccess
Imports JalriNo.Enums
Imports JalriNo.Companies.BusinessEntities

Partial Public Class DBManagerProcurement
    Inherits DBManagerCommon

#Region "Flower Order Shipment"

    ''' <summary>
    ''' Marks a shipment closed by stamping DateClosed with the database server's clock (GETDATE)
    ''' and recording CloseBy; OpenFlowerOrderShipment reverses exactly these two columns.
    ''' </summary>
    Public Sub CloseFlowerOrderShipment(ByVal FlowerOrderShipmentId As Integer, ByVal CloseBy As String)
        Dim Conn As SqlConnection = New SqlConnection(ConnString)
        Dim Command As SqlCommand = New SqlCommand()
        ' The connection opens before the Try, so a failure to open propagates straight to the
        ' caller and the Finally block does not run.
        Conn.Open()
        Command.Connection = Conn
        Try
            Dim SQLQuery As String = " UPDATE tblFlowerOrderShipments SET "
            SQLQuery += " DateClosed = GETDATE(),"
            SQLQuery += " ClosedBy = " + FormatSQLString(CloseBy)
            SQLQuery += " WHERE FlowerOrderShipmentId = " & FlowerOrderShipmentId.ToString
            Command.CommandText = SQLQuery
            Command.ExecuteNonQuery()

        Catch ex As Exception
            Throw ex
        Finally
            Conn.Close()
            Conn.Dispose()
            Command.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Reopens a shipment by setting both DateClosed and ClosedBy back to NULL, leaving every other
    ''' column untouched.
    ''' </summary>
    Public Sub OpenFlowerOrderShipment(ByVal FlowerOrderShipmentId As Integer)
        Dim Conn As SqlConnection = New SqlConnection(ConnString)
        Dim Command As SqlCommand = New SqlCommand()
        Conn.Open()
        Command.Connection = Conn
        Try
            Dim SQLQuery As String = " UPDATE tblFlowerOrderShipments SET "
            SQLQuery += " DateClosed = NULL,"
            SQLQuery += " ClosedBy = NULL"
            SQLQuery += " WHERE FlowerOrderShipmentId = " & FlowerOrderShipmentId.ToString
            Command.CommandText = SQLQuery
            Command.ExecuteNonQuery()

        Catch ex As Exception
            Throw ex
        Finally
            Conn.Close()
            Conn.Dispose()
            Command.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Builds one output row per box row returned by GetFlowerOrderShipmentLinesBoxesByPO, in the
    ''' order given by SortBy and SortMode, and returns a table whose columns are all strings.
    ''' </summary>
    Public Function GetFlowerOrderShipmentLabelDocument(ByVal FlowerOrderShipmentId As Integer, ByVal PurchaseOrderId As Integer, ByVal SortBy As String, ByVal SortMode As String) As DataTable

        Dim dtDocumentContent As New DataTable
        Dim dt As New DataTable
        Dim drDocumentRow As DataRow
        Dim dbManagerSales As New DBManagerSales(ConnString)
        Dim dbManagerSettings As New DBManagerSettings(ConnString)
        Dim tmp As Object
        Dim tmpAmount As Object

        Dim tmpStartSequence As Integer
        Dim tmpEndSequence As Integer
        Dim tempEqualValue As String
        Dim tmpHeader As String
        Dim temInfoConsecutiveOFLine As String
        Dim tmpRack As Integer = 1
        Dim tmpFooterDescription As String
        Dim dueDateCSFI As String
        Dim tempInvoice As String = ""
        Dim tmpProductGeneralInformation As String
        Dim tempAwb As String
        Dim tempAwbShort As String
        Dim temPOLineReference As String
        Dim PurchaseOrderBoxId As Integer
        Dim tmpInvoice As Integer
        Dim customerCode As String = ""
        Dim shortProductname As String
        Dim DueDate As String
        Dim salesSettings As DataRow
        Dim orderCustomerCodeDefaultValue As Integer = 0

        Dim VendorStandarCodeName As String = String.Empty
        Dim Pack As Integer = 0

        ' The sales setting is read once, before the loop; a value of 0 makes every invoiced
        ' footer use the padded invoice number, while any other value tries the customer code
        ' first.
        salesSettings = dbManagerSettings.GetSalesSettings()
        orderCustomerCodeDefaultValue = CInt(salesSettings("OrderCustomerCodeDefaultValue"))

        dt = GetFlowerOrderShipmentLinesBoxesByPO(FlowerOrderShipmentId, PurchaseOrderId, SortBy, SortMode)

        ' All columns are typed as String, so numeric fields keep their zero padding when they
        ' reach the label layout.
        dtDocumentContent.Columns.Add("Header", Type.GetType("System.String"))
        dtDocumentContent.Columns.Add("InformationOFConsecutiveNumber", Type.GetType("System.String"))
        dtDocumentContent.Columns.Add("PurchaseOrderBoxId", Type.GetType("System.String"))
        dtDocumentContent.Columns.Add("RackNumber", Type.GetType("System.String"))
        dtDocumentContent.Columns.Add("GeneralInformation", Type.GetType("System.String"))
        dtDocumentContent.Columns.Add("AWBNumber", Type.GetType("System.String"))
        dtDocumentContent.Columns.Add("ShortAWBNumber", Type.GetType("System.String"))
        dtDocumentContent.Columns.Add("ProductName", Type.GetType("System.String"))
        dtDocumentContent.Columns.Add("Footer", Type.GetType("System.String"))
        dtDocumentContent.Columns.Add("FlowerOrderShipmentId", Type.GetType("System.String"))
        dtDocumentContent.Columns.Add("TotalConsecutiveNumberByLine", Type.GetType("System.String"))
        dtDocumentContent.Columns.Add("VendorCode", Type.GetType("System.String"))
        dtDocumentContent.Columns.Add("IntegrationCode", Type.GetType("System.String"))
        dtDocumentContent.Columns.Add("BoxCode", Type.GetType("System.String"))
        dtDocumentContent.Columns.Add("ConsecutiveNumberByLine", Type.GetType("System.String"))
        dtDocumentContent.Columns.Add("POId", Type.GetType("System.String"))
        dtDocumentContent.Columns.Add("VendorId", Type.GetType("System.String"))
        dtDocumentContent.Columns.Add("HomeAWB", Type.GetType("System.String"))
        dtDocumentContent.Columns.Add("VendorStandarCodeName", Type.GetType("System.String"))
        dtDocumentContent.Columns.Add("Pack", Type.GetType("System.String"))

        ' With no source rows the table comes back with its columns but no rows.
        If dt.Rows.Count > 0 Then
            For Each dr As DataRow In dt.Rows

                drDocumentRow = dtDocumentContent.NewRow

                'For first row Vendor Code / Integration Code Box Code
                drDocumentRow("VendorId") = dr("VendorId").ToString.Trim
                ' The shipment id is padded to three digits: 12 becomes "012", and an id longer
                ' than three digits keeps only its last three.
                tmp = dr("FlowerOrderShipmentId")
                tmpAmount = GetStringFormat(tmp, 3, "#000")
                tmpHeader = tmpAmount.ToString
                drDocumentRow("FlowerOrderShipmentId") = tmpAmount.ToString
                tmpStartSequence = dr("StartSequenceNumber")
                tmp = tmpStartSequence
                tmpAmount = GetStringFormat(tmp, 4, "#0000")

                'For second row infoconsecutivenumber
                tempEqualValue = tmpHeader & "-" & tmpAmount.ToString
                ' With shipment 12 and start sequence 7 the header reads "012-0007".
                drDocumentRow("Header") = tempEqualValue.ToString

                tmp = dr("StartSequenceNumber")
                tmpAmount = GetStringFormat(tmp, 4, "#0000")
                drDocumentRow("ConsecutiveNumberByLine") = tmpAmount.ToString

                ' With start 7 and end 20 the consecutive information reads "0007/0020".
                tmpEndSequence = dr("EndSequenceNumber")
                tmp = tmpEndSequence
                tmpAmount = GetStringFormat(tmp, 4, "#0000")
                drDocumentRow("TotalConsecutiveNumberByLine") = tmpAmount.ToString

                temInfoConsecutiveOFLine = drDocumentRow("ConsecutiveNumberByLine").ToString & "/" & drDocumentRow("TotalConsecutiveNumberByLine").ToString
                drDocumentRow("InformationOFConsecutiveNumber") = temInfoConsecutiveOFLine.ToString

                'For third row PurchaseOrderBoxId
                drDocumentRow("PurchaseOrderBoxId") = dr("Identifier").ToString

                ' For AWB "12345678" the short form is "5678", because GetStringFormat keeps the
                ' rightmost four characters of longer values.
                tmp = dr("AWBNumber")
                tmpAmount = GetStringFormat(tmp, 4, "#0000")
                drDocumentRow("ShortAWBNumber") = tmpAmount.ToString

                ' The full AWB field drops those same last four characters, so "12345678" becomes
                ' "AWB: 1234"; this relies on the AWB having at least four characters.
                tempAwb = CStr(dr("AWBNumber"))
                tempAwb = tempAwb.Substring(0, tempAwb.Length - 4)
                drDocumentRow("AWBNumber") = "AWB: " & tempAwb.ToString
                If dr("HomeAWB") IsNot DBNull.Value Then
                    drDocumentRow("HomeAWB") = dr("HomeAWB")
                Else
                    drDocumentRow("HomeAWB") = ""
                End If

                'For fourth row VendorCode
                If dr("VendorCode") IsNot DBNull.Value Then
                    tmp = dr("VendorCode")
                    tmpAmount = GetStringFormat(tmp, 2, "")
                    drDocumentRow("VendorCode") = tmpAmount.ToString
                Else
                    drDocumentRow("VendorCode") = ""
                End If

                ' When there is no integration code the column stays DBNull, and the branch at the
                ' general information step leaves it out.
                If dr("ProductIntegrationCode") IsNot DBNull.Value Then
                    drDocumentRow("IntegrationCode") = dr("ProductIntegrationCode")
                End If

                drDocumentRow("BoxCode") = dr("BoxCode").ToString.Trim

                tmp = dr("POId")
                tmpAmount = GetStringFormat(tmp, 7, "#0000000")
                drDocumentRow("POId") = tmpAmount.ToString

                ' With vendor "AB", integration "X12", box "BX" and PO 1234 this gives "AB - X12
                ' BX  0001234"; without an integration code it gives "AB - BX  0001234". Note the
                ' two spaces before the PO id.
                If dr("ProductIntegrationCode") IsNot DBNull.Value Then
                    tmpProductGeneralInformation = drDocumentRow("VendorCode").ToString + " - " + drDocumentRow("IntegrationCode").ToString + " " + drDocumentRow("BoxCode").ToString + "  " + drDocumentRow("POId").ToString
                    drDocumentRow("GeneralInformation") = tmpProductGeneralInformation.ToString
                Else
                    tmpProductGeneralInformation = drDocumentRow("VendorCode").ToString + " - " + drDocumentRow("BoxCode").ToString + "  " + drDocumentRow("POId").ToString
                    drDocumentRow("GeneralInformation") = tmpProductGeneralInformation.ToString
                End If

                drDocumentRow("ProductName") = dr("ProductName").ToString.Trim

                ' The rack number is padded to two digits, so 3 becomes "03".
                tmpRack = dr("Rack")
                tmp = tmpRack
                tmpAmount = GetStringFormat(tmp, 2, "#00")
                drDocumentRow("RackNumber") = tmpAmount.ToString

                ' tempInvoice and tmpInvoice keep their values from earlier rows, but they are
                ' only read inside the invoiced branch below, where this block has just refreshed
                ' them.
                If dr("InvoiceId") IsNot DBNull.Value Then
                    tmpInvoice = dr("InvoiceId")
                    tmp = dr("InvoiceId")
                    tmpAmount = GetStringFormat(tmp, 7, "#0000000")
                    tempInvoice = tmpAmount.ToString
                End If

                shortProductname = dr("ProductName").ToString.Trim
                ' Invoiced rows get a footer of "P", an invoice or customer code, the month-letter
                ' due date and the product name. Other rows use the PO line reference or the
                ' product name alone.
                If dr("InvoiceId") IsNot DBNull.Value Then
                    DueDate = dr("OrderDuedate").ToString
                    ' The due date passes through its string form, so the code produced depends on
                    ' how OrderDuedate renders as text.
                    dueDateCSFI = GetCSFIDueDate(DueDate)
                    tmp = shortProductname.ToString
                    ' The product name is cut to its last 28 characters rather than its first,
                    ' because GetStringFormat keeps the tail of long values.
                    tmpAmount = GetStringFormat(tmp, 28, "")
                    shortProductname = tmpAmount.ToString
                    If orderCustomerCodeDefaultValue = 0 Then
                        tmpFooterDescription = "P" + tempInvoice.ToString + " " + dueDateCSFI.ToString + " " + shortProductname.ToString
                    Else
                        ' With the setting enabled, each invoiced row makes one customer code
                        ' lookup, and an empty result falls back to the invoice number.
                        customerCode = dbManagerSales.GetSalesCustomerCode(tmpInvoice)
                        If customerCode <> "" Then
                            ' Replace removes every "SL" in the code, not just a leading one.
                            customerCode = customerCode.Replace("SL", "")
                            tmpFooterDescription = "P" + customerCode.ToString + " " + dueDateCSFI.ToString + " " + shortProductname.ToString
                        Else
                            tmpFooterDescription = "P" + tempInvoice.ToString + " " + dueDateCSFI.ToString + " " + shortProductname.ToString
                        End If
                    End If

                Else
                    ' With a PO line reference the product name is used untrimmed; without one, it
                    ' is cut to its last 39 characters.
                    If dr("POLineReference") IsNot DBNull.Value Then
                        temPOLineReference = dr("POLineReference")
                        tmpFooterDescription = temPOLineReference + " " + shortProductname
                    Else
                        tmp = shortProductname.ToString
                        tmpAmount = GetStringFormat(tmp, 39, "")
                        shortProductname = tmpAmount.ToString
                        tmpFooterDescription = shortProductname.ToString
                    End If
                End If

                drDocumentRow("Footer") = tmpFooterDescription.ToString

                ' The vendor code name is looked up once per row, with the VendorId text converted
                ' to an integer first.
                VendorStandarCodeName = GetVendorStandarCodeName(CInt(dr("VendorId").ToString.Trim))
                drDocumentRow("VendorStandarCodeName") = VendorStandarCodeName.ToString

                Pack = dr("Pack").ToString
                drDocumentRow("Pack") = Pack.ToString

                dtDocumentContent.Rows.Add(drDocumentRow)

            Next
        End If

        Return dtDocumentContent

    End Function

    ''' <summary>
    ''' Builds a short date code from a slash-separated string: the first segment, read as a month
    ''' number, becomes a letter (1 is "A" through 12 is "L"), and the trimmed second segment is
    ''' appended. For example, "03/15/2024" gives "C15".
    ''' </summary>
    Public Function GetCSFIDueDate(ByVal DueDate As String) As String
        Dim tmpCSFI As String = ""
        ' Segments after the second are ignored; a string with no slash fails on arrDueDate(1),
        ' and a non-numeric first segment fails in CInt.
        Dim arrDueDate As String() = DueDate.Split("/")
        Dim tmpMonth As Integer
        Dim tmpYear As String
        Dim tmpMonthCSFI As String = ""

        tmpMonth = CInt(arrDueDate(0).ToString)
        tmpYear = arrDueDate(1).Trim

        ' A month outside 1 to 12 leaves the letter empty, so the result is just the second
        ' segment.
        If tmpMonth = 1 Then
            tmpMonthCSFI = "A"
        ElseIf tmpMonth = 2 Then
            tmpMonthCSFI = "B"
        ElseIf tmpMonth = 3 Then
            tmpMonthCSFI = "C"
        ElseIf tmpMonth = 4 Then
            tmpMonthCSFI = "D"
        ElseIf tmpMonth = 5 Then
            tmpMonthCSFI = "E"
        ElseIf tmpMonth = 6 Then
            tmpMonthCSFI = "F"
        ElseIf tmpMonth = 7 Then
            tmpMonthCSFI = "G"
        ElseIf tmpMonth = 8 Then
            tmpMonthCSFI = "H"
        ElseIf tmpMonth = 9 Then
            tmpMonthCSFI = "I"
        ElseIf tmpMonth = 10 Then
            tmpMonthCSFI = "J"
        ElseIf tmpMonth = 11 Then
            tmpMonthCSFI = "K"
        ElseIf tmpMonth = 12 Then
            tmpMonthCSFI = "L"
        End If

        tmpCSFI = tmpMonthCSFI & tmpYear

        Return tmpCSFI

    End Function

    ''' <summary>
    ''' Fits a value to MaxLength using the length of its ToString text. Values that fit are passed
    ''' through Format, with backticks turned into apostrophes and then trimmed. Longer values are
    ''' not formatted and keep only their rightmost MaxLength characters.
    ''' </summary>
    Public Function GetStringFormat(ByVal Value As Object, ByVal MaxLength As Integer, ByVal FormatString As String) As String

        Dim tmpStr As Object = ""
        Dim StrLength As Integer = Value.ToString.Length
        If StrLength <= MaxLength Then
            ' For example, 5 with "#000" gives "005", and a value with an empty format string
            ' comes back in its general form.
            tmpStr = Format(Value, FormatString).Replace("`", "'").Trim
        ElseIf StrLength > MaxLength Then
            Dim diff As Integer = StrLength - MaxLength
            ' For example, "ABCDEF" with MaxLength 4 gives diff 2, and Mid from position 3 returns
            ' "CDEF".
            tmpStr = Mid(CStr(Value), diff + 1)
        End If
        Return tmpStr
    End Function

    ''' <summary>
    ''' Returns True when at least one shipment line references the PO line.
    ''' </summary>
    Public Function ValidatePOLineInFlowerOrderShipment(ByVal POLineId? As Integer) As Boolean
        Dim Conn As SqlConnection = New SqlConnection(ConnString)
        Dim Command As SqlCommand = New SqlCommand()
        Dim SQLQuery As String
        Dim ResultSQL As Integer
        Conn.Open()
        Try
            Command.Connection = Conn
            Command.CommandType = CommandType.Text
            SQLQuery = "  SELECT COUNT(*) FROM tblFlowerOrderShipmentLines WHERE POLineId = " & POLineId.ToString
            Command.CommandText = SQLQuery
            ResultSQL = Command.ExecuteScalar()
        Catch ex As Exception
            ' Any query error counts as zero, so the method reports False rather than throwing;
            ' only a failure to open the connection propagates.
            ResultSQL = 0
        Finally
            Conn.Close()
            Command.Dispose()
            Conn.Dispose()
        End Try

        If ResultSQL = 0 Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Flower and product orders read tblFlowerOrders and hardgood orders read tblHardgoodOrders;
    ''' any other POType leaves the query unset.
    ''' </summary>
    Public Function GetInvoiceNumber(ByVal POId As Integer, ByVal POType As Integer) As String
        Dim Conn As SqlConnection = New SqlConnection(ConnString)
        Dim Command As SqlCommand = New SqlCommand()
        Dim SQLQuery As String
        Dim ResultSQL As String
        Conn.Open()
        Try
            Command.Connection = Conn
            Command.CommandType = CommandType.Text
            If (POType = POTypes.Flowers) Or (POType = POTypes.Products) Then
                SQLQuery = "  SELECT InvoiceNumber FROM tblFlowerOrders WHERE POId = " & POId.ToString
            ElseIf (POType = POTypes.Hardgoods) Then
                SQLQuery = "  SELECT InvoiceNumber FROM tblHardgoodOrders WHERE POId = " & POId.ToString
            End If
            Command.CommandText = SQLQuery
            ' A missing row, an unset query or any other error ends in the Catch, so the caller
            ' receives an empty string instead of an exception.
            ResultSQL = Command.ExecuteScalar().ToString

        Catch ex As Exception
            ResultSQL = ""
        Finally
            Conn.Close()
            Command.Dispose()
            Conn.Dispose()
        End Try

        Return ResultSQL
    End Function

    ''' <summary>
    ''' Runs on the caller's command, so the caller owns the connection, any transaction and
    ''' disposal; this lets receiving be part of a larger unit of work.
    ''' </summary>
    Public Overloads Sub ReceiveFlowerOrderShipment(ByVal FlowerOrderShipmentId As Integer, ByVal ReceivedBy As String, ByRef Command As SqlCommand)
        Try
            Dim SQLQuery As String = " UPDATE tblFlowerOrderShipments SET "
            SQLQuery += " ReceivedBy = " + FormatSQLString(ReceivedBy) + ","
            SQLQuery += " DateReceived = GETDATE()"
            SQLQuery += " WHERE FlowerOrderShipmentId = " & FlowerOrderShipmentId.ToString
            Command.CommandText = SQLQuery
            Command.ExecuteNonQuery()
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Always reads tblFlowerOrders for the given POId; errors are rethrown after the connection is
    ''' closed.
    ''' </summary>
    Public Function GetProductPurchaseOrderDueDate(ByVal PurchaseOrderId As Integer) As Date
        Dim Conn As SqlConnection = New SqlConnection(ConnString)
        Dim Command As SqlCommand = New SqlCommand()
        Dim SQLQuery As String
        Dim ResultSQL As Date

        Conn.Open()
        Try
            Command.Connection = Conn
            Command.CommandType = CommandType.Text
            SQLQuery = "  SELECT DueDate FROM tblFlowerOrders WHERE POId = " & PurchaseOrderId.ToString
            Command.CommandText = SQLQuery
            ResultSQL = Command.ExecuteScalar

        Catch ex As Exception
            Throw ex
        Finally
            Conn.Close()
            Command.Dispose()
            Conn.Dispose()
        End Try

        Return ResultSQL
    End Function


#End Region

#Region "Product Order Lines Flower Farms"

    ''' <summary>
    ''' Returns the farm allocations for the listed PO lines together with each farm's Code and
    ''' Name, ordered by POLineId.
    ''' </summary>
    Public Function GetProductOrderLinesFlowerFarms(ByVal POLineIds As String) As DataTable

        Dim SQLQuery As StringBuilder = New StringBuilder
        Dim dt As DataTable = New DataTable

        SQLQuery.Append("SELECT tblProductOrderLinesFlowerFarms.*, tblFlowerFarms.Code, tblFlowerFarms.Name ")
        SQLQuery.Append("FROM tblProductOrderLinesFlowerFarms INNER JOIN ")
        SQLQuery.Append("tblFlowerFarms ON tblProductOrderLinesFlowerFarms.FlowerFarmId = tblFlowerFarms.FlowerFarmId ")
        ' The id list must contain at least one id, since an empty list produces an empty IN
        ' clause.
        SQLQuery.Append("WHERE POLineId IN (").Append(FormatIdList(POLineIds)).Append(") ")
        SQLQuery.Append("ORDER BY POLineId ASC")

        Dim SQL As String = SQLQuery.ToString

        dt = GetDataTable(SQL)

        Return dt

    End Function

    ''' <summary>
    ''' Returns the delivery location allocations for the listed PO lines with each location's Name,
    ''' ordered by POLineId, using the same id normalisation as the farm query.
    ''' </summary>
    Public Function GetProductOrderLinesDeliveryLocations(ByVal POLineIds As String) As DataTable

        Dim SQLQuery As StringBuilder = New StringBuilder
        Dim dt As DataTable = New DataTable

        SQLQuery.Append("SELECT tblProductOrderLinesDeliveryLocations.*, tblSupplyChainLocations.Name ")
        SQLQuery.Append("FROM  tblProductOrderLinesDeliveryLocations INNER JOIN ")
        SQLQuery.Append("tblSupplyChainLocations ON ")
        SQLQuery.Append("tblProductOrderLinesDeliveryLocations.SupplyChainLocationId = tblSupplyChainLocations.SupplyChainLocationId ")
        SQLQuery.Append("WHERE POLineId IN (").Append(FormatIdList(POLineIds)).Append(") ")
        SQLQuery.Append("ORDER BY POLineId ASC")

        dt = GetDataTable(SQLQuery.ToString)

        Return dt

    End Function

    ''' <summary>
    ''' Splits on commas, trims each part, skips empty parts and re-emits each as an
    ''' invariant-culture Long, so " 12, ,+5,-3 " becomes "12,5,-3". Nothing yields an empty string;
    ''' a non-numeric token throws FormatException and an out-of-range one throws OverflowException.
    ''' </summary>
    Private Shared Function FormatIdList(ByVal Ids As String) As String
        Dim parts As New List(Of String)
        If Ids IsNot Nothing Then
            For Each part As String In Ids.Split(","c)
                Dim token As String = part.Trim()
                If token.Length > 0 Then
                    parts.Add(Long.Parse(token, NumberStyles.AllowLeadingSign, CultureInfo.InvariantCulture).ToString(CultureInfo.InvariantCulture))
                End If
            Next
        End If
        Return String.Join(",", parts)
    End Function

    ''' <summary>
    ''' Saves every row in one transaction. Rows keyed -1 are inserted and receive their new
    ''' identity, while all other rows only have Boxes updated. The same table is returned.
    ''' </summary>
    Public Function SaveProductOrderLinesFlowerFarms(ByVal dtProductOrderLinesFlowerFarms As DataTable) As DataTable

        Dim Conn As New SqlConnection(ConnString)
        Dim Command As New SqlCommand()
        Dim Transaction As SqlTransaction = Nothing
        Dim SQLQuery As String
        Dim tempID As Integer
        Dim insertedRows As New List(Of DataRow)

        Try
            Conn.Open()
            Transaction = Conn.BeginTransaction
            Command.Connection = Conn
            Command.CommandType = CommandType.Text
            Command.Transaction = Transaction
            For Each drProductOrderLinesFlowerFarms As DataRow In dtProductOrderLinesFlowerFarms.Rows
                ' -1 marks a row not yet in the database; any other key is treated as an existing
                ' record.
                If drProductOrderLinesFlowerFarms("ProductOrderLineFlowerFarmId") = -1 Then
                    SQLQuery = "INSERT INTO tblProductOrderLinesFlowerFarms (POLineId, FlowerFarmId, Boxes"
                    SQLQuery += ") VALUES ("
                    SQLQuery = SQLQuery & drProductOrderLinesFlowerFarms("POLineId").ToString & ","
                    SQLQuery = SQLQuery & drProductOrderLinesFlowerFarms("FlowerFarmId").ToString & ","
                    SQLQuery = SQLQuery & drProductOrderLinesFlowerFarms("Boxes").ToString & ")"
                    Command.CommandText = SQLQuery
                    Command.ExecuteNonQuery()
                    ' @@IDENTITY is read on the same connection and transaction right after the
                    ' insert. For example, a new row (POLineId 10, farm 3, 5 boxes) that gets
                    ' identity 842 has 842 written back as its key.
                    SQLQuery = "SELECT  @@IDENTITY "
                    Command.CommandText = SQLQuery
                    tempID = Command.ExecuteScalar
                    drProductOrderLinesFlowerFarms("ProductOrderLineFlowerFarmId") = tempID
                    insertedRows.Add(drProductOrderLinesFlowerFarms)

                    ' AcceptChanges runs on the whole table after each insert, so the key written
                    ' back and every earlier edit are no longer flagged as changes.
                    dtProductOrderLinesFlowerFarms.AcceptChanges()
                Else
                    ' Only Boxes changes for existing rows; POLineId and FlowerFarmId stay as
                    ' stored.
                    SQLQuery = " UPDATE tblProductOrderLinesFlowerFarms SET BOXES = " & drProductOrderLinesFlowerFarms("Boxes").ToString
                    SQLQuery += " WHERE ProductOrderLineFlowerFarmId = " & drProductOrderLinesFlowerFarms("ProductOrderLineFlowerFarmId").ToString

                    Command.CommandText = SQLQuery
                    Command.ExecuteNonQuery()
                End If
            Next
            ' All rows commit together and any failure rolls back every insert and update. Keys
            ' written back for rolled-back inserts are reset to -1.
            Transaction.Commit()
        Catch ex As Exception
            ' Transaction is still Nothing if opening the connection failed, so no rollback is
            ' attempted in that case.
            If Transaction IsNot Nothing Then Transaction.Rollback()
            For Each drInserted As DataRow In insertedRows
                drInserted("ProductOrderLineFlowerFarmId") = -1
            Next
            Throw ex
        Finally
            Conn.Close()
            Conn.Dispose()
            Command.Dispose()
            If Transaction IsNot Nothing Then Transaction.Dispose()
        End Try

        Return dtProductOrderLinesFlowerFarms

    End Function

    ''' <summary>
    ''' Follows the same insert-or-update pattern as the flower farm save, keyed on
    ''' ProductOrderLineDeliveryLocationId, with all rows in one transaction.
    ''' </summary>
    Public Function SaveProductOrderLinesDeliveryLocations(ByVal dtProductOrderLinesDeliveryLocations As DataTable) As DataTable

        Dim Conn As New SqlConnection(ConnString)
        Dim Command As New SqlCommand()
        Dim Transaction As SqlTransaction = Nothing
        Dim SQLQuery As New StringBuilder
        Dim tempID As Integer
        Dim insertedRows As New List(Of DataRow)

        Try
            Conn.Open()
            Transaction = Conn.BeginTransaction
            Command.Connection = Conn
            Command.CommandType = CommandType.Text
            Command.Transaction = Transaction

            For Each drProductOrderLinesDeliveryLocations As DataRow In dtProductOrderLinesDeliveryLocations.Rows
                ' The builder is shared across rows, so it is cleared at the start of each row and
                ' again before the identity query.
                SQLQuery.Clear()
                If drProductOrderLinesDeliveryLocations("ProductOrderLineDeliveryLocationId") = -1 Then
                    SQLQuery.Append("INSERT INTO tblProductOrderLinesDeliveryLocations (POLineId, SupplyChainLocationId, Boxes) VALUES (")
                    ' StringBuilder.Append(Object) writes each value's ToString text directly into
                    ' the statement.
                    SQLQuery.Append(drProductOrderLinesDeliveryLocations("POLineId")).Append(",")
                    SQLQuery.Append(drProductOrderLinesDeliveryLocations("SupplyChainLocationId")).Append(",")
                    SQLQuery.Append(drProductOrderLinesDeliveryLocations("Boxes")).Append(")")

                    Command.CommandText = SQLQuery.ToString
                    Command.ExecuteNonQuery()

                    SQLQuery.Clear()
                    SQLQuery.Append("SELECT @@IDENTITY")
                    Command.CommandText = SQLQuery.ToString
                    tempID = Command.ExecuteScalar()

                    drProductOrderLinesDeliveryLocations("ProductOrderLineDeliveryLocationId") = tempID
                    insertedRows.Add(drProductOrderLinesDeliveryLocations)

                    ' As in the farm save, accepting changes on the whole table after each insert
                    ' clears the change flags of all rows processed so far.
                    dtProductOrderLinesDeliveryLocations.AcceptChanges()
                Else
                    SQLQuery.Append("UPDATE tblProductOrderLinesDeliveryLocations SET Boxes = ")
                    SQLQuery.Append(drProductOrderLinesDeliveryLocations("Boxes"))
                    SQLQuery.Append(" WHERE ProductOrderLineDeliveryLocationId = ")
                    SQLQuery.Append(drProductOrderLinesDeliveryLocations("ProductOrderLineDeliveryLocationId"))

                    Command.CommandText = SQLQuery.ToString
                    Command.ExecuteNonQuery()
                End If
            Next
            ' Committed as one unit; after a rollback rows from inserts that were undone get -1
            ' back as their key.
            Transaction.Commit()
        Catch ex As Exception
            ' Opening the connection happens inside the Try here, so an open failure also reaches
            ' this Catch with no transaction to roll back.
            If Transaction IsNot Nothing Then Transaction.Rollback()
            For Each drInserted As DataRow In insertedRows
                drInserted("ProductOrderLineDeliveryLocationId") = -1
            Next
            Throw ex
        Finally
            Conn.Close()
            Conn.Dispose()
            Command.Dispose()
            If Transaction IsNot Nothing Then Transaction.Dispose()
        End Try

        Return dtProductOrderLinesDeliveryLocations

    End Function

#End Region

End Class
