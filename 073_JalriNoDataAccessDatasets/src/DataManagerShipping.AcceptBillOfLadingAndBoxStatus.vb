Imports System.Data
Imports System.Data.SqlClient
Imports JalriNo.Common.BusinessEntities
Imports JalriNo.Common.DataAccess
Imports JalriNo.Enums
Imports JalriNo.BusinessEntities
Partial Public Class DataManagerShipping
    Inherits DataManagerCommon

#Region "Shipping 3.0"

    ''' <summary>
    '''   Accept the Bill of Lading of an order
    ''' </summary>
    Public Function AcceptBillOfLading(ByVal OrderId As Integer, ByVal CustomerId As Integer, ByVal CarrierId As Integer, _
     ByVal PalletsShipped As Integer, ByVal PalletExchange As Boolean, ByVal BoxesVolume As Single, ByVal Comments As String, ByVal AcceptedBy As String) As Boolean

        Dim SQL As String

        ' Looks up the per-customer, per-carrier rate that every freight figure below uses. ISNULL
        ' turns a null rate into 0, and TOP 1 picks a single row if the pair appears more than
        ' once.
        SQL = "SELECT TOP 1 ISNULL(CubicRate, 0) AS Freight FROM tblCustomersAndCarriers"
        SQL &= " WHERE CustomerId = " & CustomerId.ToString
        SQL &= " AND CarrierId = " & CarrierId.ToString

        ' This read goes through GetDataTable before the transaction is opened, so it is not part
        ' of the commit or rollback below.
        Dim dtFreight As DataTable = Me.GetDataTable(SQL)
        Dim FreightPerCubicFeet As Single

        ' If no customer-carrier row exists, Rows(0) throws and the rate falls back to 0. All
        ' freight written by this method then becomes 0 instead of the acceptance failing.
        Try
            FreightPerCubicFeet = CType(dtFreight.Rows(0).Item("Freight"), Single)
        Catch ex As Exception
            FreightPerCubicFeet = 0
        End Try

        Dim cn As New SqlConnection(Me.ConnectionString)
        Dim cmd As New SqlCommand
        Dim trx As SqlTransaction
        ' This is the change-log timestamp. The seconds are written as a literal 00, so a time of
        ' 14:37:52 is logged as 14:37:00. The invariant culture keeps the digits and separators
        ' independent of the machine's locale.
        Dim LogDate As String = DateTime.Now.ToString("yyyy-MM-ddTHH:mm:00", System.Globalization.CultureInfo.InvariantCulture)

        Dim dr As DataRow

        Dim CorrectDocumentNeeded As Boolean = False

        ' From here to the commit, one connection, one command object and one transaction are
        ' shared. The integration number, the order update, the EDI flag, the line freight and the
        ' change-log row are stored together or not at all.
        cn.Open()
        trx = cn.BeginTransaction

        cmd.Connection = cn
        cmd.CommandType = CommandType.Text
        cmd.Transaction = trx

        Try

            Dim dValue As Object = Nothing
            Dim UseIntegrationNumber As Boolean = False
            Dim AccountNumber As String = Nothing

            ' Each customer-group setting is fetched by its own scalar query through the
            ' customer's CustomerGroupId. A customer without a group yields Nothing and is treated
            ' as not using integration numbers.
            SQL = "  SELECT UseOrderIntegrationNumber FROM tblCustomerGroups "
            SQL &= " WHERE GroupId = (SELECT CustomerGroupId FROM tblCustomers WHERE CustomerId = " & CustomerId.ToString & ")"

            cmd.CommandText = SQL
            dValue = cmd.ExecuteScalar

            ' dValue = True is a late-bound comparison on the returned Object. Nothing and DBNull
            ' are ruled out first, so only a stored true value turns integration on.
            If dValue IsNot Nothing AndAlso dValue IsNot DBNull.Value AndAlso dValue = True Then
                UseIntegrationNumber = True

                SQL = "  SELECT UseCustomerGroupAccountNumber FROM tblCustomerGroups "
                SQL &= " WHERE GroupId = (SELECT CustomerGroupId FROM tblCustomers WHERE CustomerId = " & CustomerId.ToString & ")"

                cmd.CommandText = SQL
                dValue = cmd.ExecuteScalar

                ' The account number sent to the integrator comes from the customer group when the
                ' group says so, and otherwise from the customer row. In both cases it is trimmed,
                ' and a missing row makes ToString throw, which rolls everything back.
                If dValue IsNot Nothing AndAlso dValue IsNot DBNull.Value AndAlso dValue = True Then
                    SQL = "  SELECT AccountNumber FROM tblCustomerGroups "
                    SQL &= " WHERE GroupId = (SELECT CustomerGroupId FROM tblCustomers WHERE CustomerId = " & CustomerId.ToString & ")"

                    cmd.CommandText = SQL
                    AccountNumber = cmd.ExecuteScalar.ToString.Trim
                Else
                    SQL = " SELECT AccountNumber FROM tblCustomers WHERE CustomerId = " & CustomerId.ToString

                    cmd.CommandText = SQL
                    AccountNumber = cmd.ExecuteScalar.ToString.Trim
                End If
            Else
                UseIntegrationNumber = False
            End If

            ' A missing order makes ExecuteScalar return Nothing. The ToString call then throws,
            ' and the transaction is rolled back.
            SQL = " SELECT PONumber FROM tblOrders WHERE OrderId = " & OrderId.ToString

            cmd.CommandText = SQL
            Dim PurchaseOrder As String = cmd.ExecuteScalar.ToString.Trim

            ' The provider name selects which integrator the factory builds. The group's
            ' connection string is handed to it as the only element of Params.
            If UseIntegrationNumber Then
                Dim IntegratorProviderName As String = ""
                Dim IntegratorConnectionString As String = ""

                SQL = "  SELECT IntegratorProviderName FROM tblCustomerGroups "
                SQL &= " WHERE GroupId = (SELECT CustomerGroupId FROM tblCustomers WHERE CustomerId = " & CustomerId.ToString & ")"

                cmd.CommandText = SQL
                IntegratorProviderName = cmd.ExecuteScalar.ToString.Trim

                SQL = "  SELECT IntegratorConnectionString FROM tblCustomerGroups "
                SQL &= " WHERE GroupId = (SELECT CustomerGroupId FROM tblCustomers WHERE CustomerId = " & CustomerId.ToString & ")"

                cmd.CommandText = SQL
                IntegratorConnectionString = cmd.ExecuteScalar.ToString.Trim

                Dim Params(0) As Object

                Params(0) = IntegratorConnectionString

                ' The integrator is called while the transaction is still open. If it throws, the
                ' catch below rolls back and nothing from this method is committed.
                Dim Integrator As JalriNo.Integration.Core.ISalesIntegrator = JalriNo.Integration.Core.IntegratorFactory.CreateSalesIntegrator(IntegratorProviderName, Params)

                Dim IntegrationNumber As String = Integrator.GetOrderIntegrationNumber(AccountNumber, PurchaseOrder, JalriNo.Integration.Core.OrderType.Order)

                SQL = "UPDATE tblOrders SET IntegrationOrderNumber = @IntegrationOrderNumber WHERE OrderId = " & OrderId.ToString

                cmd.CommandText = SQL
                ' A Nothing result from the integrator is stored as an empty string. The parameter
                ' is cleared afterwards because the same command object carries every later
                ' statement.
                cmd.Parameters.AddWithValue("@IntegrationOrderNumber", If(IntegrationNumber, ""))
                cmd.ExecuteNonQuery()
                cmd.Parameters.Clear()
            End If

            ' Return DR by OrderId
            dr = Me.GetCustomerGroupByOrderId(OrderId)

            ' Only an order whose customer group has an EDI trading partner can set the EDI flag,
            ' and that partner's AsnRequired value decides it.
            If dr IsNot Nothing Then
                If dr.Item("EDITradingPartnerId") IsNot DBNull.Value Then
                    SQL = " SELECT AsnRequired FROM tblEDITradingPartners WHERE EDITradingPartnerId = " & dr.Item("EDITradingPartnerId").ToString.Trim
                    cmd.CommandText = SQL
                    ' The scalar is turned into text and then implicitly into a Boolean, so a bit
                    ' value reading "True" or "False" works. A null gives an empty string, the
                    ' conversion throws, and the acceptance is rolled back.
                    CorrectDocumentNeeded = cmd.ExecuteScalar.ToString.Trim
                End If
            End If

            ' BillOfLading is incremented rather than set, so each acceptance of the same order
            ' raises it by one. Pallets, comments, freight and pallet exchange are overwritten
            ' with this call's values.
            SQL = "UPDATE tblOrders SET BillOfLading = BillOfLading + 1"
            SQL &= ", PalletsShipped = " & PalletsShipped.ToString
            SQL &= ", ShippingComments = @ShippingComments"

            ' Order freight is the rate times the box volume passed in; for example, a rate of 1.5
            ' and a volume of 10 give 15. The invariant culture keeps the decimal point a period
            ' inside the SQL text.
            SQL &= ", Freight = " & (FreightPerCubicFeet * BoxesVolume).ToString(System.Globalization.CultureInfo.InvariantCulture)

            If PalletExchange Then
                SQL &= ", PalletExchange = 1"
            Else
                SQL &= ", PalletExchange = 0"
            End If
            SQL &= " WHERE OrderId = " & OrderId.ToString

            cmd.CommandText = SQL
            ' Null comments are stored as an empty string.
            cmd.Parameters.AddWithValue("@ShippingComments", If(Comments, ""))
            cmd.ExecuteNonQuery()
            cmd.Parameters.Clear()

            ' Set EDIStatus = 1 (file to be created)
            If CorrectDocumentNeeded Then
                ' The EDIStatus = 0 condition makes the flag one-way. An order whose EDI status
                ' has already moved past 0 is not reset to 1 by a repeated acceptance.
                SQL = " UPDATE tblOrders SET EDIStatus = 1 "
                SQL &= " WHERE OrderId = " & OrderId.ToString & " AND EDIStatus = 0"

                cmd.CommandText = SQL
                cmd.ExecuteNonQuery()
            End If

            ' Each line's freight is its box dimensions from qryShippingOrderLines multiplied
            ' together, divided by 1728 and multiplied by the same rate. A 24 by 12 by 12 box at
            ' 1.5 gives 3456 / 1728 = 2, times 1.5 = 3. A line with no matching row gets NULL, and
            ' more than one matching row makes the update fail.
            SQL = "UPDATE tblOrderLines SET Freight = "
            SQL &= "(SELECT BoxLength * BoxWidth * BoxHeight / 1728 FROM qryShippingOrderLines"
            SQL &= " WHERE qryShippingOrderLines.LineId = tblOrderLines.LineId) * " & FreightPerCubicFeet.ToString(System.Globalization.CultureInfo.InvariantCulture)
            SQL &= " WHERE OrderId = " & OrderId.ToString

            cmd.CommandText = SQL
            cmd.ExecuteNonQuery()

            ' One change-log row records who accepted the bill of lading, with 'N/A' in OldValue
            ' and Product. AcceptedBy.ToString throws when AcceptedBy is Nothing, which rolls the
            ' whole acceptance back.
            SQL = "INSERT INTO tblOrdersAndChanges (OrderId, ChangedBy, "
            SQL &= "FieldName, OldValue, NewValue, Product, LogDate) VALUES ("
            SQL &= OrderId.ToString & ","
            SQL &= "@AcceptedBy,"
            SQL &= "'Bill of Lading',"
            SQL &= "'N/A',"
            SQL &= "'Accepted',"
            SQL &= "'N/A',"
            SQL &= "'" & LogDate & "'"
            SQL &= ")"

            cmd.CommandText = SQL
            cmd.Parameters.AddWithValue("@AcceptedBy", AcceptedBy.ToString)
            cmd.ExecuteNonQuery()
            cmd.Parameters.Clear()

            ' True is assigned only after the commit succeeds.
            trx.Commit()
            AcceptBillOfLading = True

        Catch ex As Exception

            ' A failure in any step above undoes every write made through the transaction, and the
            ' exception is then rethrown to the caller.
            trx.Rollback()
            AcceptBillOfLading = False

            Throw ex

        Finally

            ' This runs on both success and failure. The connection is closed before the
            ' transaction, command and connection objects are disposed.
            cn.Close()
            trx.Dispose()
            cmd.Dispose()
            cn.Dispose()

        End Try

    End Function

#End Region


#Region "New Printing"

    ''' <summary>
    ''' Sends the text to the named printer as one raw document with a single page, using the
    ''' spooler calls. It returns False when the printer cannot be opened or when any call throws.
    ''' </summary>
    Public Function PrintLabels(ByVal PrinterName As String, ByVal Text As String) As Boolean

        Dim hPrinter As IntPtr
        Dim JobId As Integer
        Dim Result As Integer
        Dim Written As Integer

        Try
            ' OpenPrinter returns 0 when the named printer cannot be opened, and nothing is sent
            ' in that case.
            Result = OpenPrinter(PrinterName, hPrinter, 0)
            If Result = 0 Then
                PrintLabels = False
            Else
                Dim MyDocInfo As DOC_INFO_1
                MyDocInfo.pDocName = "MyDoc"
                MyDocInfo.pOutputFile = Nothing
                MyDocInfo.pDatatype = Nothing
                ' Level 1 document info is used, and only the document name is set.
                JobId = StartDocPrinter(hPrinter, 1, MyDocInfo)
                StartPagePrinter(hPrinter)
                WritePrinter(hPrinter, Text, Len(Text), Written)
                EndPagePrinter(hPrinter)
                EndDocPrinter(hPrinter)
                ClosePrinter(hPrinter)
                ' Len(Text) counts characters. True is returned once the calls have run without an
                ' exception; the Written count and the results of the page and document calls do
                ' not affect it.
                PrintLabels = True
            End If
        Catch ex As Exception
            PrintLabels = False
        End Try

    End Function

    ''' <summary>
    ''' Builds the label for a storage zone and prints it, and hands back the exact text sent
    ''' through printText. It returns PrintLabels' result, or False when there is no text to send.
    ''' </summary>
    Public Function PrintStorageZoneLabel(ByVal ZoneId As Integer, ByVal ZoneName As String, ByVal IsPackingZone As Boolean, _
     ByVal PrinterModelId As Integer, ByVal Printer As String, ByRef printText As String) As Boolean

        Dim LabelText As String = ""

        ' The default label is a fixed sequence of printer command lines, each ending in a
        ' carriage return, with the zone name in one text field and the zone id in barcode fields.
        ' It is replaced when the printer model has a stored template.
        LabelText &= Chr(2) & "Kf0040"
        LabelText &= Chr(2) & "L"
        LabelText &= "D11" & vbCr
        LabelText &= "1X1100002400001l03900002" & vbCr
        LabelText &= "1X1100001100001l03900002" & vbCr
        LabelText &= "1911S000250000600900120" & ZoneName & vbCr
        LabelText &= "1911S000200009000700100Start/Finish" & vbCr
        If IsPackingZone Then
            LabelText &= "1911S000072008000700100Close Pallet" & vbCr
        Else
            LabelText &= "1911S000072002000700100Not Packing Zone" & vbCr
        End If
        ' "#00" pads the zone id to at least two digits: zone 7 gives "07" and zone 123 gives
        ' "123". For zone 7 the start/finish line therefore ends in 9999999007, and a packing zone
        ' adds a second line ending in 9999999107.
        LabelText &= "1D840450138012099999990" & Format(ZoneId, "#00") & vbCr
        If IsPackingZone Then LabelText &= "1D840450004012099999991" & Format(ZoneId, "#00") & vbCr
        LabelText &= "E" & vbCr

        Dim Result As Boolean
        Dim dmCompanies As New DataManagerCompanies(Me.ConnectionString)
        Dim dmPrinting As New DataManagerPrinting(Me.ConnectionString)
        Dim Template As String = ""

        Template = dmPrinting.GetPackingZoneLabelTemplate(PrinterModelId)

        ' An empty template means the printer model has none, and the default label is kept.
        ' Otherwise the template fully replaces it, with placeholders filled in from the same
        ' values.
        If Template <> "" Then
            LabelText = ""
            Template = Template.Replace("<Zone>", ZoneName)
            ' The template's barcode values match the default label: "99999990" plus the padded
            ' zone id for start/finish, and "99999991" plus it for closing a pallet. For a
            ' non-packing zone, <ClosePallet> becomes empty.
            Template = Template.Replace("<Start-Finish>", "99999990" & Format(ZoneId, "#00"))
            If IsPackingZone Then
                Template = Template.Replace("<Name2>", "Close Pallet")
                Template = Template.Replace("<ClosePallet>", "99999991" & Format(ZoneId, "#00"))
            Else
                Template = Template.Replace("<Name2>", "Not Packing Zone")
                Template = Template.Replace("<ClosePallet>", "")
            End If
            LabelText = Template
        End If

        Result = False
        ' printText is set only when something is sent. Otherwise the caller's value is left
        ' unchanged.
        If LabelText <> "" Then
            printText = LabelText
            Result = PrintLabels(Printer, LabelText)
        End If

        Return Result

    End Function

#End Region

    ''' <summary>
    ''' Reads one box's tracking row within a company and returns its invoice, its Status as ZoneId,
    ''' and its pallet. The ByRef Object arguments let callers test for Nothing.
    ''' </summary>
    Public Sub GetBoxStatus(ByVal CompanyId As Integer, ByVal BoxId As Long, ByRef InvoiceId As Object, ByRef ZoneId As Object, ByRef PalletId As Object)

        Dim SQL
        Dim dt As New DataTable

        SQL = "SELECT InvoiceId , Status, PalletId FROM qryBoxesTracking WHERE CompanyId = " & CompanyId.ToString
        SQL += " AND BoxId = " & BoxId.ToString

        dt = Me.GetDataTable(SQL)

        ' When no box matches, all three outputs become Nothing. If several rows match, only the
        ' first is used.
        If dt.Rows.Count = 0 Then
            InvoiceId = Nothing
            ZoneId = Nothing
            PalletId = Nothing
        Else
            InvoiceId = CInt(dt.Rows(0).Item("InvoiceId"))
            ZoneId = CInt(dt.Rows(0).Item("Status"))
            ' A PalletId that cannot be converted, such as a database null, becomes Nothing.
            ' InvoiceId and Status have no such guard, so a null in either throws to the caller.
            Try
                PalletId = CInt(dt.Rows(0).Item("PalletId"))
            Catch ex As Exception
                PalletId = Nothing
            End Try
        End If

        dt.Dispose()

    End Sub

    ''' <summary>
    ''' Does the same lookup as the three-output GetBoxStatus, adding the order id and the PO
    ''' number.
    ''' </summary>
    Public Sub GetBoxStatusLocation(ByVal CompanyId As Integer, ByVal BoxId As Long, ByRef OrderId As Object, ByRef InvoiceId As Object, _
     ByRef ZoneId As Object, ByRef PalletId As Object, ByRef PONumber As Object)

        Dim SQL
        Dim dt As New DataTable

        SQL = "SELECT OrderId,InvoiceId , Status, PalletId, PONumber FROM qryBoxesTracking WHERE CompanyId = " & CompanyId.ToString
        SQL += " AND BoxId = " & BoxId.ToString

        dt = Me.GetDataTable(SQL)

        If dt.Rows.Count = 0 Then
            OrderId = Nothing
            InvoiceId = Nothing
            ZoneId = Nothing
            PalletId = Nothing
            PONumber = Nothing
        Else
            OrderId = CInt(dt.Rows(0).Item("OrderId"))
            InvoiceId = CInt(dt.Rows(0).Item("InvoiceId"))
            ZoneId = CInt(dt.Rows(0).Item("Status"))
            Try
                PalletId = CInt(dt.Rows(0).Item("PalletId"))
            Catch ex As Exception
                PalletId = Nothing
            End Try
            Try
                ' Reading the column does not fail on a null, so a null PO number comes back as
                ' DBNull.Value rather than Nothing. A non-null value is returned untrimmed and
                ' unconverted.
                PONumber = dt.Rows(0).Item("PONumber")
            Catch ex As Exception
                PONumber = Nothing
            End Try
        End If

        dt.Dispose()

    End Sub

    ''' <summary>
    ''' This is the fullest box lookup. Besides order, zone and pallet, it returns the product,
    ''' recipe, store, order line, store order, pack data and label text fields, and SQL RTRIM
    ''' right-trims each text field.
    ''' </summary>
    Public Sub GetBoxStatus(ByVal CompanyId As Integer, ByVal BoxId As Long, ByRef OrderId As Object, ByRef ZoneId As Object, ByRef PalletId As Object, _
     ByVal ProductTypeId As Integer, ByRef RecipeId As Integer, ByRef StoreId As Object, ByRef LineId As Object, ByRef StoreOrderId As Integer, _
     ByRef BoxPack As Integer, ByRef BoxPackUnitId As Integer, ByRef BoxCode As String, ByRef ProductName As String, ByRef UPC As String, _
     ByRef Slot As String, ByRef RetailPrice As String, ByRef IsCombo As Boolean, ByRef UPCName As String, ByRef UPCBox As String, _
     ByRef PullDateBox As String, ByRef RetailPriceBox As String)

        Dim SQL
        Dim dt As New DataTable

        SQL = "SELECT OrderId , InvoiceId, Status, PalletId, ProductId, RecipeId, StoreId, OrderLineId, RTRIM(ProductName) AS ProductName,  IsCombo, Pack, PackUnit, RTRIM(BoxCode) AS BoxCode, "
        SQL += " RTRIM(UPC) AS UPC, RTRIM(RetailPrice) AS RetailPrice, RTRIM(Slot) AS Slot, RTRIM(UPCName) AS UPCName, RTRIM(UPCBox) AS UPCBox, RTRIM(PullDateBox) AS PullDateBox, "
        ' StoreOrderId comes from a correlated subquery on tblStoreOrders matching the box's order
        ' and store. It is null when no such row exists, and more than one matching row makes the
        ' query fail.
        SQL += " RTRIM(RetailPriceBox) AS RetailPriceBox, StoreOrderId = (SELECT StoreOrderId FROM tblStoreOrders "
        SQL += " WHERE OrderId = qryBoxesTracking.OrderId AND StoreId = qryBoxesTracking.StoreId)"
        SQL += " FROM qryBoxesTracking WHERE CompanyId = " & CompanyId.ToString
        SQL += " AND BoxId = " & BoxId.ToString

        dt = Me.GetDataTable(SQL)

        ' When no box is found, the numeric outputs get -1 and the strings get Nothing, while
        ' OrderId, ZoneId and PalletId get Nothing. StoreId and LineId get -1 here but Nothing
        ' when a found row holds an unconvertible value. IsCombo keeps whatever value the caller
        ' passed in.
        If dt.Rows.Count = 0 Then
            OrderId = Nothing
            ZoneId = Nothing
            PalletId = Nothing
            StoreOrderId = -1
            ProductTypeId = -1
            RecipeId = -1
            StoreId = -1
            LineId = -1
            BoxPack = -1
            BoxCode = Nothing
            UPC = Nothing
            Slot = Nothing
            RetailPrice = Nothing
            ProductName = Nothing
            UPCBox = Nothing
            UPCName = Nothing
            PullDateBox = Nothing
            RetailPriceBox = Nothing
            BoxPackUnitId = -1
        Else
            ' OrderId, Status, ProductId, RecipeId, Pack, PackUnit and BoxCode are converted
            ' without a guard, so a null in any of them throws to the caller. Every later field
            ' falls back to Nothing, -1 or False when its conversion fails.
            Dim dr As DataRow = dt.Rows(0)
            OrderId = CInt(dr.Item("OrderId"))
            ZoneId = CInt(dr.Item("Status"))
            ProductTypeId = CInt(dr.Item("ProductId"))
            RecipeId = CInt(dr.Item("RecipeId"))
            BoxPack = CInt(dr.Item("Pack"))
            BoxPackUnitId = CInt(dr.Item("PackUnit"))
            BoxCode = CStr(dr.Item("BoxCode"))
            Try
                PalletId = CInt(dr.Item("PalletId"))
            Catch ex As Exception
                PalletId = Nothing
            End Try
            Try
                LineId = CInt(dr.Item("OrderLineId"))
            Catch ex As Exception
                LineId = Nothing
            End Try
            Try
                StoreId = CInt(dr.Item("StoreId"))
            Catch ex As Exception
                StoreId = Nothing
            End Try
            Try
                StoreOrderId = CInt(dr.Item("StoreOrderId"))
            Catch ex As Exception
                StoreOrderId = -1
            End Try
            Try
                UPC = CStr(dr.Item("UPC"))
            Catch ex As Exception
                UPC = Nothing
            End Try
            Try
                Slot = CStr(dr.Item("Slot"))
            Catch ex As Exception
                Slot = Nothing
            End Try
            Try
                RetailPrice = CStr(dr.Item("RetailPrice"))
            Catch ex As Exception
                RetailPrice = Nothing
            End Try
            Try
                IsCombo = CBool(dr.Item("IsCombo"))
            Catch ex As Exception
                IsCombo = False
            End Try
            Try
                ProductName = CStr(dr.Item("ProductName"))
            Catch ex As Exception
                ProductName = Nothing
            End Try
            Try
                UPCBox = CStr(dr.Item("UPCBox"))
            Catch ex As Exception
                UPCBox = Nothing
            End Try
            Try
                UPCName = CStr(dr.Item("UPCName"))
            Catch ex As Exception
                UPCName = Nothing
            End Try
            Try
                RetailPriceBox = CStr(dr.Item("RetailPriceBox"))
            Catch ex As Exception
                RetailPriceBox = Nothing
            End Try
            Try
                PullDateBox = CStr(dr.Item("PullDateBox"))
            Catch ex As Exception
                PullDateBox = Nothing
            End Try
        End If

    End Sub

    ''' <summary>
    ''' A shorter form of the previous overload, without the invoice, pack unit, label text and
    ''' combo fields. The same not-found values and fallbacks apply.
    ''' </summary>
    Public Sub GetBoxStatus(ByVal CompanyId As Integer, ByVal BoxId As Long, ByRef OrderId As Object, ByRef ZoneId As Object, ByRef PalletId As Object, _
     ByVal ProductTypeId As Integer, ByRef RecipeId As Integer, ByRef StoreId As Object, ByRef LineId As Object, ByRef StoreOrderId As Integer, _
     ByRef BoxPack As Integer, ByRef BoxCode As String)

        Dim SQL
        Dim dt As New DataTable

        SQL = "SELECT OrderId , Status, PalletId, ProductId, RecipeId, StoreId, OrderLineId, Pack, BoxCode"
        SQL += ", StoreOrderId = (SELECT StoreOrderId FROM tblStoreOrders "
        SQL += " WHERE OrderId = qryBoxesTracking.OrderId AND StoreId = qryBoxesTracking.StoreId)"
        SQL += " FROM qryBoxesTracking WHERE CompanyId = " & CompanyId.ToString
        SQL += " AND BoxId = " & BoxId.ToString

        dt = Me.GetDataTable(SQL)

        If dt.Rows.Count = 0 Then
            OrderId = Nothing
            ZoneId = Nothing
            PalletId = Nothing
            StoreOrderId = -1
            ProductTypeId = -1
            RecipeId = -1
            StoreId = -1
            LineId = -1
            BoxPack = -1
            BoxCode = Nothing
        Else
            Dim dr As DataRow = dt.Rows(0)
            OrderId = CInt(dr.Item("OrderId"))
            ZoneId = CInt(dr.Item("Status"))
            ProductTypeId = CInt(dr.Item("ProductId"))
            RecipeId = CInt(dr.Item("RecipeId"))
            BoxPack = CInt(dr.Item("Pack"))
            BoxCode = CStr(dr.Item("BoxCode"))
            Try
                PalletId = CInt(dr.Item("PalletId"))
            Catch ex As Exception
                PalletId = Nothing
            End Try
            Try
                LineId = CInt(dr.Item("OrderLineId"))
            Catch ex As Exception
                LineId = Nothing
            End Try
            Try
                StoreId = CInt(dr.Item("StoreId"))
            Catch ex As Exception
                StoreId = Nothing
            End Try
            Try
                StoreOrderId = CInt(dr.Item("StoreOrderId"))
            Catch ex As Exception
                StoreOrderId = -1
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Counts the boxes of one order whose Status equals the given zone. COUNT(*) returns a row
    ''' even when nothing matches, so no match gives 0.
    ''' </summary>
    Public Function GetTotalBoxesInZone(ByVal CompanyId As Integer, ByVal OrderId As Integer, ByVal ZoneId As Integer) As Integer

        Dim SQL As String
        Dim cn As New SqlConnection(Me.ConnectionString)

        SQL = "SELECT COUNT(*) AS Boxes FROM qryBoxesTracking WHERE CompanyId = " & CompanyId.ToString
        SQL &= " AND OrderId = " & OrderId.ToString
        SQL &= " AND Status = " & ZoneId.ToString

        Dim cmd As SqlCommand = Nothing
        Dim reader As SqlDataReader = Nothing
        Dim TotalBoxes As Integer

        Try
            cn.Open()
            cmd = New SqlCommand(SQL, cn)
            reader = cmd.ExecuteReader
            ' If Read finds no row, TotalBoxes stays at its default of 0.
            If reader.Read Then TotalBoxes = CInt(reader.Item("Boxes"))
        Catch ex As Exception
            Throw ex
        Finally
            ' The reader is closed before the connection. The command is disposed only if it was
            ' created, since Open can throw before it exists.
            If reader IsNot Nothing AndAlso Not reader.IsClosed Then reader.Close()
            cn.Close()
            If cmd IsNot Nothing Then cmd.Dispose()
            cn.Dispose()
        End Try

        Return TotalBoxes

    End Function

    ''' <summary>
    ''' Gives the same count as GetTotalBoxesInZone, but filters on the LineId column of
    ''' qryBoxesTracking instead of the order.
    ''' </summary>
    Public Function GetTotalBoxesInZoneByLineId(ByVal CompanyId As Integer, ByVal LineId As Integer, ByVal ZoneId As Integer) As Integer

        Dim SQL As String
        Dim cn As New SqlConnection(Me.ConnectionString)

        SQL = "SELECT COUNT(*) AS Boxes FROM qryBoxesTracking WHERE CompanyId = " & CompanyId.ToString
        SQL &= " AND LineId = " & LineId.ToString
        SQL &= " AND Status = " & ZoneId.ToString

        Dim cmd As SqlCommand = Nothing
        Dim reader As SqlDataReader = Nothing
        Dim TotalBoxes As Integer

        Try
            cn.Open()
            cmd = New SqlCommand(SQL, cn)
            reader = cmd.ExecuteReader
            If reader.Read Then TotalBoxes = CInt(reader.Item("Boxes"))
        Catch ex As Exception
            Throw ex
        Finally
            If reader IsNot Nothing AndAlso Not reader.IsClosed Then reader.Close()
            cn.Close()
            If cmd IsNot Nothing Then cmd.Dispose()
            cn.Dispose()
        End Try

        Return TotalBoxes

    End Function

    ''' <summary>
    ''' Runs the GetShippingOrders stored procedure with the filters and sort settings passed
    ''' through unchanged, and returns its result set in a DataTable. The due dates and sort values
    ''' go in as strings, so their format is whatever the procedure expects.
    ''' </summary>
    Public Function GetShippingOrders(ByVal CompanyId As Integer, ByVal Customers As String, ByVal SalesPersonId As Integer, ByVal Status As Integer, _
     ByVal OrderStructureType As DataManagerSales.OrderStructureType, ByVal DueDateFrom As String, ByVal DueDateTo As String, _
     ByVal SortBy As String, ByVal SortMode As String) As DataTable

        Dim dt As New DataTable
        Dim cmd As New SqlCommand
        Dim da As New SqlDataAdapter
        Dim cn As New SqlConnection(Me.ConnectionString)

        cn.Open()
        cmd.Connection = cn

        Try
            cmd.CommandType = CommandType.StoredProcedure
            cmd.CommandText = "GetShippingOrders"
            cmd.Parameters.AddWithValue("@CompanyId", CompanyId)
            cmd.Parameters.AddWithValue("@Customers", Customers)
            cmd.Parameters.AddWithValue("@SalesPersonId", SalesPersonId)
            cmd.Parameters.AddWithValue("@Status", Status)
            ' The enum is passed as its underlying integer.
            cmd.Parameters.AddWithValue("@OrderStructureType", CInt(OrderStructureType))
            cmd.Parameters.AddWithValue("@DueDateFrom", DueDateFrom)
            cmd.Parameters.AddWithValue("@DueDateTo", DueDateTo)
            cmd.Parameters.AddWithValue("@SortBy", SortBy)
            cmd.Parameters.AddWithValue("@SortMode", SortMode)
            da.SelectCommand = cmd
            da.Fill(dt)
        Catch ex As Exception
            Throw ex
        Finally
            ' The filled table does not depend on the connection, so it can be returned after the
            ' connection is closed and disposed.
            cn.Close()
            cn.Dispose()
            cmd.Dispose()
        End Try

        Return dt

    End Function

End Class
