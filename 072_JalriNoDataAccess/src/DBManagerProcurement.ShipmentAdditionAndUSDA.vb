' Data access for procurement shipment addition and box labels: it searches flower orders eligible
' for shipment addition, loads product order lines and purchase orders (optionally turning
' products into instances), checks farm line box totals, and rebuilds shipment line adjustments
' inside a caller's transaction or its own. Queries are assembled as SQL text, with apostrophes
' doubled in free-text values and sort columns bracketed by FormatSortClause, then run through the
' inherited GetDataTable or local SqlCommands. GetBoxLabelTypesForUSDA fills a printer label
' template once per row and concatenates the results, drawing substituted values from
' GetProductUSDA, GetVendorStandarCodeName and GetPOLinesReference.
Imports System.Data.SqlClient

Imports JalriNo.Common.BusinessEntities
Imports JalriNo.BusinessEntities
Imports JalriNo.Enums


Partial Public Class DBManagerProcurement
    Inherits Common.DataAccess.DBManagerCommon

    ''' <summary>
    ''' Free-text overload: SearchText is matched as a substring against POId, Vendor, Reference,
    ''' CreatedBy, InvoiceNumber and Carrier, and the other filters are ANDed onto that group.
    ''' </summary>
    Public Function GetFlowerOrdersForShipmentsAddition(ByVal SearchText As String, ByVal ApproveFlowerOrder As Boolean, ByVal DateFrom As String, ByVal DateTo As String, ByVal CityId As Integer, ByVal SortBy As String, ByVal SortMode As String, ByVal DateFilter As String) As DataTable
        ' Doubling apostrophes keeps a typed value such as a name with an apostrophe inside its
        ' quoted literal; the date strings get the same treatment because they are also quoted.
        SearchText = Replace(SearchText, "'", "''")
        DateFrom = Replace(DateFrom, "'", "''")
        DateTo = Replace(DateTo, "'", "''")

        Dim SQL As String = "  SELECT * FROM qryFlowerOrdersForShipmentsAddition WHERE"
        SQL += "("
        ' POId is converted to text so that typing part of an order number matches through LIKE.
        SQL += "CONVERT(nvarchar(20), " & "POId) LIKE '%" & SearchText & "%' OR "
        SQL += "Vendor LIKE '%" & SearchText & "%' OR "
        SQL += "Reference LIKE '%" & SearchText & "%' OR "
        SQL += "CreatedBy LIKE '%" & SearchText & "%' OR "
        SQL += "InvoiceNumber LIKE '%" & SearchText & "%' OR "
        SQL += "Carrier LIKE '%" & SearchText & "%'"
        SQL += ")"

        If ApproveFlowerOrder Then SQL += " AND (VendorStatusId = 1 OR VendorStatusId = 2)"
        ' Only the exact value "ShippingDate" filters on ShippingDate; any other DateFilter,
        ' including Nothing, falls back to DueDate.
        If DateFilter = "ShippingDate" Then
            ' The lower bound is always added and is widened to the start of that day, for example
            ' From X becomes ">= 'X 00:00'"; the upper bound is optional and reaches 23:59 of
            ' DateTo.
            SQL += " AND ShippingDate >= '" & DateFrom & " 00:00'"
            If DateTo <> "" Then SQL += " AND ShippingDate <= '" & DateTo & " 23:59'"
        Else
            SQL += " AND DueDate >= '" & DateFrom & " 00:00'"
            If DateTo <> "" Then SQL += " AND DueDate <= '" & DateTo & " 23:59'"
        End If


        ' A CityId of -1 means all cities.
        If Not CityId = -1 Then SQL += " AND CityId =" + Common.DataAccess.DBManagerCommon.FormatSQLString(CityId)
        ' Sort text never goes straight into the SQL; FormatSortClause brackets the column and
        ' restricts the direction to ASC or DESC.
        SQL += " ORDER BY " & FormatSortClause(SortBy, SortMode)

        Return GetDataTable(SQL)
    End Function

    ''' <summary>
    ''' Builds an ORDER BY fragment: " [Vendor] " with "desc" gives "[Vendor] DESC"; a column "a]b"
    ''' becomes "[a]]b] ASC" because the closing bracket is doubled. Any SortMode other than DESC,
    ''' compared case-insensitively, yields ASC, and a Nothing SortBy gives an empty column name.
    ''' </summary>
    Private Shared Function FormatSortClause(ByVal SortBy As String, ByVal SortMode As String) As String
        Dim column As String = If(SortBy, String.Empty).Trim().TrimStart("["c).TrimEnd("]"c)
        Dim direction As String = If(String.Equals(If(SortMode, String.Empty).Trim(), "DESC", StringComparison.OrdinalIgnoreCase), "DESC", "ASC")
        Return "[" & column.Replace("]", "]]") & "] " & direction
    End Function

    ''' <summary>
    ''' Structured overload: it starts with the date filter as the WHERE clause, then ANDs on PO
    ''' type, vendor, country, approval status, company and city, and finishes with the same sort
    ''' handling as the free-text overload.
    ''' </summary>
    Public Function GetFlowerOrdersForShipmentsAddition(ByVal CompanyId As Integer, ByVal VendorId As Integer, ByVal CountryId As Integer,
                                                        ByVal DateFrom As String, ByVal DateTo As String, ByVal POType As POTypes,
                                                        ByVal ApproveFlowerOrder As Boolean, ByVal CityId As Integer,
                                                        ByVal SortBy As String, ByVal SortMode As String, ByVal DateFilter As String) As DataTable
        DateFrom = Replace(DateFrom, "'", "''")
        DateTo = Replace(DateTo, "'", "''")

        Dim SQL As String = "SELECT * FROM qryFlowerOrdersForShipmentsAddition"
        If DateFilter = "ShippingDate" Then
            SQL += " WHERE ShippingDate >= '" & DateFrom & " 00:00'"
            If DateTo <> "" Then SQL += " AND ShippingDate <= '" & DateTo & " 23:59'"
        Else
            SQL += " WHERE DueDate >= '" & DateFrom & " 00:00'"
            If DateTo <> "" Then SQL += " AND DueDate <= '" & DateTo & " 23:59'"
        End If
        ' Regular maps to POType 0 and Order to 1; any other POTypes value adds no type filter.
        If POType = Enums.POTypes.Regular Then SQL += " AND POType = 0" Else If POType = Enums.POTypes.Order Then SQL += " AND POType = 1"
        ' A VendorId or CountryId of -1 disables that filter, whereas CompanyId is always applied.
        If Not VendorId = -1 Then SQL += " AND VendorId = " + VendorId.ToString()
        If Not CountryId = -1 Then SQL += " AND CountryId = " + CountryId.ToString()
        If ApproveFlowerOrder Then SQL += " AND (VendorStatusId = 1 OR VendorStatusId = 2)"
        SQL += " AND CompanyId = " & CompanyId.ToString()
        If Not CityId = -1 Then SQL += " AND CityId =" + Common.DataAccess.DBManagerCommon.FormatSQLString(CityId)
        SQL += " ORDER BY " & FormatSortClause(SortBy, SortMode)

        Return GetDataTable(SQL)
    End Function

    ''' <summary>
    ''' Returns only POLineId, Boxes, Pack and FlowerOrderId for one flower order. When a command is
    ''' passed, the query runs on that command's connection and transaction, so it can see
    ''' uncommitted changes made by the caller.
    ''' </summary>
    Public Function GetProductOrderLinesForInventoryAdditionDataTable(ByVal FlowerOrderId As Integer, Optional ByRef ContextCommand As SqlCommand = Nothing) As DataTable
        Dim SQL As String
        SQL = "SELECT  POLineId, " &
               "Boxes, " &
               "Pack, " &
               "FlowerOrderId " &
               "FROM tblProductOrderLines " &
               "WHERE FlowerOrderId = " & FlowerOrderId.ToString()

        If ContextCommand Is Nothing Then
            Return GetDataTable(SQL)
        Else
            Return GetDataTable(SQL, ContextCommand)
        End If

    End Function

    ''' <summary>
    ''' Rebuilds the adjustment rows for every line of one shipment: existing adjustments are
    ''' deleted, then the FillAndSaveFlowerOrderShipmentLinesAdjustments procedure regenerates them,
    ''' so calling it again does not stack duplicates. Without ContextCommand it owns a connection
    ''' and transaction and commits or rolls back itself; with ContextCommand the caller owns both
    ''' and must commit.
    ''' </summary>
    Public Sub FillAndSaveFlowerOrderShipmentLinesAdjustments(ByVal FlowerOrderShipmentId As Integer, Optional ByRef ContextCommand As SqlCommand = Nothing)
        Dim SQL As String

        Dim sqlConnect As SqlConnection
        Dim Command As SqlCommand
        Dim transaction As SqlTransaction

        If ContextCommand Is Nothing Then
            sqlConnect = New SqlConnection(ConnString)
            Command = New SqlCommand()
            sqlConnect.Open()
            transaction = sqlConnect.BeginTransaction()

            Command.Connection = sqlConnect
            Command.CommandType = CommandType.Text
            Command.Transaction = transaction
        Else
            Command = ContextCommand
        End If

        Try
            ' The delete runs first on the same command, so it shares the transaction and a
            ' failure in the procedure also rolls back the delete.
            DeleteFlowerOrderShipmentLinesAdjustmentsBYFlowerOrderShipmentId(FlowerOrderShipmentId, Command)

            Command.CommandType = CommandType.StoredProcedure
            Command.CommandText = "FillAndSaveFlowerOrderShipmentLinesAdjustments"
            Command.Parameters.AddWithValue("@FlowerOrderShipmentId", FlowerOrderShipmentId)
            Command.ExecuteNonQuery()
            ' Parameters and text are cleared so a caller-supplied command can be reused without
            ' the @FlowerOrderShipmentId parameter being carried into its next statement.
            Command.Parameters.Clear()
            Command.CommandText = ""
            If ContextCommand Is Nothing Then
                transaction.Commit()
            End If
        Catch ex As Exception
            If ContextCommand Is Nothing Then
                transaction.Rollback()
            End If
            Throw ex
        Finally
            ' Only resources created here are closed; a caller's command and connection are left
            ' open for further work.
            If ContextCommand Is Nothing Then
                sqlConnect.Close()
                transaction.Dispose()
                Command.Dispose()
                sqlConnect.Dispose()
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Collects the shipment's line ids through GetFlowerOrderShipmentLinesDataTable on the
    ''' caller's command and deletes their adjustments in one IN statement, for example ids 5 and 7
    ''' give "IN (5,7)". It overwrites Command.CommandText and relies on the caller's transaction.
    ''' </summary>
    Protected Sub DeleteFlowerOrderShipmentLinesAdjustmentsBYFlowerOrderShipmentId(ByVal FlowerOrderShipmentId As Integer, ByRef Command As SqlCommand)
        Dim SQL As String
        Dim dt As New DataTable()
        Dim ids As String = ""

        dt = GetFlowerOrderShipmentLinesDataTable(FlowerOrderShipmentId, Command)

        For Each dr As DataRow In dt.Rows
            ids = ids & dr("FlowerOrderShipmentLineId").ToString & ","
        Next

        ids = ids.TrimEnd(",")

        ' A shipment without lines produces an empty list, and the delete is skipped because "IN
        ' ()" is not valid SQL.
        If Not ids = "" Then

            SQL = "DELETE FROM tblFlowerOrderShipmentLinesAdjustments WHERE FlowerOrderShipmentLineId IN (" & ids & ")"
            Command.CommandText = SQL
            Command.ExecuteNonQuery()

        End If

    End Sub
    ''' <summary>
    ''' Each returned string packs the item identifier, the POLineId and the poTypeId separated by
    ''' commas, for example "X1,42,1", so callers can split it back into the three values.
    ''' </summary>
    Public Function GetInventoryItemIdentifiers(ByVal PolineId As Integer, ByVal poTypeId As Integer) As List(Of String)
        Dim dt As New DataTable
        Dim InventoryItemIdentifiers As New List(Of String)
        Dim SQL As String

        SQL = "SELECT tblInventoryItems.identifier FROM tblPurchaseOrderInventoryItems  INNER JOIN   tblInventoryItems  ON tblPurchaseOrderInventoryItems.inventoryItemId = tblInventoryItems.inventoryItemId  WHERE tblPurchaseOrderInventoryItems.POLineId =" + Common.DataAccess.DBManagerCommon.FormatSQLString(PolineId) + " AND poTypeId=" + Common.DataAccess.DBManagerCommon.FormatSQLString(poTypeId)

        dt = GetDataTable(SQL)

        For Each dr As DataRow In dt.Rows
            InventoryItemIdentifiers.Add(dr("identifier") + "," + PolineId.ToString + "," + poTypeId.ToString)
        Next

        Return InventoryItemIdentifiers

    End Function
    ''' <summary>
    ''' Returns True when the boxes already assigned to vendors on farm lines for this sale order
    ''' line do not exceed the line's ordered boxes, for example 10 ordered against 8 + 3 assigned
    ''' gives 11 &gt; 10 and False. The ordered boxes are also returned through SaleOrderLineBoxes,
    ''' and the caller's command text is overwritten twice.
    ''' </summary>
    Protected Function ValidateFarmOrderLinesBoxes(ByVal FarmOrderLine As FarmOrderLine, ByRef SaleOrderLineBoxes As Integer, ByRef Command As SqlCommand) As Boolean
        Dim saleOrderBoxes As Integer
        Dim farmOrderLineBoxes As Integer
        Dim SQL As String = ""

        SQL = " SELECT Boxes FROM tblOrderLines WHERE LineId = " & FarmOrderLine.LineId.ToString
        Command.CommandText = SQL

        saleOrderBoxes = CInt(Command.ExecuteScalar())
        SaleOrderLineBoxes = saleOrderBoxes

        SQL = ""
        ' ISNULL turns "no vendor-assigned farm lines" into 0 instead of a null scalar, so CInt
        ' receives a number; farm lines without a vendor are not counted.
        SQL = " SELECT ISNULL(SUM(Boxes), 0) FROM tblFarmLines WHERE LineId = " & FarmOrderLine.LineId.ToString & " AND VendorId IS NOT NULL"
        Command.CommandText = SQL
        farmOrderLineBoxes = CInt(Command.ExecuteScalar())

        'Validate current OrderLine boxes > farm line boxes with vendor 
        If farmOrderLineBoxes > saleOrderBoxes Then
            Return False
        Else
            Return True
        End If

    End Function

    ''' <summary>
    ''' Counts every farm line for the sale line, with or without a vendor, on a connection of its
    ''' own.
    ''' </summary>
    Public Function CountFarmLinesByLineId(ByVal LineId As Integer) As Integer
        Dim sqlConnect As New SqlConnection(ConnString)
        Dim sqlCmd As New SqlCommand
        Dim SQL As String = ""
        Dim CantidadRegistros As Integer = 0

        SQL = " SELECT COUNT(*) FROM tblFarmLines WHERE LineId =  " & LineId.ToString
        Try
            sqlConnect.Open()
            sqlCmd.Connection = sqlConnect
            sqlCmd.CommandText = SQL

            CantidadRegistros = CInt(sqlCmd.ExecuteScalar)

        Catch ex As Exception
            Throw ex
        Finally
            sqlConnect.Close()
            sqlCmd.Dispose()
            sqlConnect.Dispose()
        End Try

        Return CantidadRegistros
    End Function

    ''' <summary>
    ''' Loads product order lines by joining to tblFlowerOrders on POId, so FlowerOrderId is matched
    ''' against POId here. Customer owner, name, account number and the farm sub-line's boxes
    ''' (boxesTo) are added through subqueries, and rows come back ordered by POLineId.
    ''' </summary>
    Public Function GetProductPurchaseOrderLinesWithInstances(ByVal FlowerOrderId As Integer, ByVal isActiveProductModel As Boolean, ByVal UserName As String) As List(Of BusinessEntities.ProductPurchaseOrderLine)
        Dim sqlConnect As New SqlConnection(ConnString)
        Dim sqlCmd As New SqlCommand
        Dim dReader As SqlDataReader
        Dim dbmp As New Products.DataAccess.DBManagerProducts(ConnString)
        Dim sb As New Text.StringBuilder()

        Dim Lines As New List(Of BusinessEntities.ProductPurchaseOrderLine)
        Dim line As BusinessEntities.ProductPurchaseOrderLine

        Dim productModel As Enums.ActiveProductModel
        ' The active product model is read once before the loop and applies to every line of this
        ' call.
        productModel = dbmp.GetActiveProductModel()

        sb.Append("SELECT *, CustomerOwnerId = (SELECT OwnerCompanyId FROM tblCustomers WHERE tblCustomers.CustomerID = tblProductOrderLines.CustomerId), ")
        sb.Append("Customer = (SELECT Name FROM tblCustomers WHERE tblCustomers.CustomerID = tblProductOrderLines.CustomerId), ")
        sb.Append("AccountNumber = (SELECT AccountNumber FROM tblCustomers WHERE tblCustomers.CustomerID = tblProductOrderLines.CustomerId),")
        sb.Append("boxesTo = (SELECT boxes  FROM tblFarmLines WHERE SubLineId  =  tblProductOrderLines.FarmSubLineId) ")
        sb.Append("From tblProductOrderLines ")
        sb.Append("INNER JOIN tblFlowerOrders ON tblProductOrderLines.FlowerOrderId = tblFlowerOrders.FlowerOrderId ")
        sb.Append("WHERE tblFlowerOrders.POId = " & FlowerOrderId.ToString & " ORDER BY tblProductOrderLines.POLineId ASC")

        sqlConnect.Open()
        sqlCmd.Connection = sqlConnect
        sqlCmd.CommandText = sb.ToString
        Try
            dReader = sqlCmd.ExecuteReader

            While dReader.Read
                line = New BusinessEntities.ProductPurchaseOrderLine

                line = LoadProductPOLine(dReader)

                ' In the two-level model each line's product is swapped for a newly created
                ' instance: a product still at Definition is treated as its own parent, the parent
                ' is kept as OriginalRecipeId, and Product.Id becomes the instance id from
                ' CreateProductInstance. Each line therefore creates one instance per call.
                If productModel = Enums.ActiveProductModel.TwoLevelsModel Then
                    If line.Product.LifeCycle = Common.BusinessEntities.ProductLifeCycle.Definition Then
                        line.Product.ParentId = line.Product.Id
                    End If

                    line.OriginalRecipeId = line.Product.ParentId
                    line.Product.ParentIsCombo = True
                    line.Product.Id = dbmp.CreateProductInstance(line.Product.Id, UserName)
                    line.Product.LifeCycle = Common.BusinessEntities.ProductLifeCycle.Instance
                End If

                Lines.Add(line)
            End While
        Catch ex As Exception
            Throw ex
        Finally
            ' The reader may never have been assigned if the command failed, hence the Nothing
            ' check before closing it.
            If Not dReader Is Nothing Then
                If Not dReader.IsClosed Then
                    dReader.Close()
                    dReader.Dispose()
                End If
            End If
            sqlConnect.Close()
            sqlConnect.Dispose()
            sqlCmd.Dispose()
        End Try

        Return Lines
    End Function

    ''' <summary>
    ''' Resolves the purchase order by POId, copies the loaded order into a ProductPurchaseOrder
    ''' through FillFromThinObject, and attaches lines from
    ''' GetProductPurchaseOrderLinesWithInstances. With no matching row an empty
    ''' ProductPurchaseOrder is returned; with several rows each one overwrites the previous.
    ''' </summary>
    Public Function GetProductPurchaseOrderVendorWithInstances(ByVal FlowerOrderId As Integer, ByVal isActiveProductModel As Boolean, ByVal UserName As String) As BusinessEntities.ProductPurchaseOrder

        Dim sqlConnect As New SqlConnection(ConnString)
        Dim sqlCmd As New SqlCommand
        Dim dReader As SqlDataReader
        Dim sb As String
        Dim po As New BusinessEntities.ProductPurchaseOrder


        sb = "SELECT FlowerOrderId AS PurchaseOrderId FROM tblFlowerOrders WHERE tblFlowerOrders.POId = " & FlowerOrderId.ToString

        sqlConnect.Open()
        sqlCmd.Connection = sqlConnect

        sqlCmd.CommandText = sb
        Try
            dReader = sqlCmd.ExecuteReader

            While dReader.Read
                Dim purchaseOrderId As Object
                Dim purchase As BusinessEntities.PurchaseOrder
                purchaseOrderId = Common.DataAccess.DBManagerCommon.Cast(dReader("PurchaseOrderId"), TypeCode.Int32, False)
                ' The order is always loaded as POTypes.Order, whatever type the stored order has.
                purchase = GetPurchaseOrder(CInt(purchaseOrderId), POTypes.Order)

                Common.DataAccess.DBManagerCommon.FillFromThinObject(purchase, po)

                po.Lines = GetProductPurchaseOrderLinesWithInstances(FlowerOrderId, isActiveProductModel, UserName)
            End While
        Catch ex As Exception
            Throw ex
        Finally
            If Not dReader Is Nothing Then
                If Not dReader.IsClosed Then
                    dReader.Close()
                    dReader.Dispose()
                End If
            End If
            sqlConnect.Close()
            sqlConnect.Dispose()
            sqlCmd.Dispose()
        End Try

        Return po
    End Function

    ''' <summary>
    ''' Produces one printer script by filling the template from GetShippingLabelPrinterModelScripts
    ''' once per table row and concatenating the results. Reference values for all rows' POLineIds
    ''' are fetched in a single query up front and looked up per row afterwards.
    ''' </summary>
    Public Function GetBoxLabelTypesForUSDA(ByVal dtFlowerOrderShipmentLabelDocument As DataTable,
                                  ByVal PDFDocumentName As String, ByVal CompanyCode As String, ByVal Printer As Integer) As String
        Dim USDACode As String
        Dim labelScript As Object
        Dim invoiceLabelScript As String
        Dim count As Integer = 1
        Dim vendorStandarCodeName As String
        Dim dbmg As New General.DataAccess.DBManagerGeneral(ConnString)
        Dim IsVendor As Integer
        '--- 0 Generate, 1 Print
        If Printer = 1 Then
            IsVendor = 1
        Else
            If Printer = 2 Then
                IsVendor = 0
            End If
        End If

        labelScript = GetShippingLabelPrinterModelScripts(PDFDocumentName, IsVendor)

        ' The box number counter starts at the table's lowest ConsecutiveNumberByLine. Compute
        ' returns DBNull for a table without rows, and Convert.ToInt32 does not accept DBNull, so
        ' the table must contain rows.
        Dim consecutiveNumberByLine As Object = Convert.ToInt32(dtFlowerOrderShipmentLabelDocument.Compute("min(ConsecutiveNumberByLine)", String.Empty))
        Dim resultIndentifier As String = ""  'Primary key line
        For Each row As DataRow In dtFlowerOrderShipmentLabelDocument.Rows
            resultIndentifier = resultIndentifier & row("PoLineId").ToString & ","
        Next
        resultIndentifier = resultIndentifier.TrimEnd(",")
        Dim dtPoLineReference As New DataTable()
        dtPoLineReference = GetPOLinesReference(resultIndentifier)

        For Each row As DataRow In dtFlowerOrderShipmentLabelDocument.Rows

            ' Each row starts again from the unmodified template, so changes made for one row
            ' never reach the next.
            USDACode = labelScript

            If (row("AWB") <> "") Then

                ' For rows with an AWB, each Remove/Insert pair overwrites three characters at a
                ' fixed distance before a marker in place: both offsets are measured on the
                ' unmodified string and the removed span lies before the marker. The template must
                ' contain "<PurchaseOrder>" and "R:<Rack>", or IndexOf returns -1 and the offsets
                ' become negative.
                USDACode = USDACode.Remove(USDACode.IndexOf("<PurchaseOrder>") - 13, 3).Insert(USDACode.IndexOf("<PurchaseOrder>") - 13, "085")
                USDACode = USDACode.Remove(USDACode.IndexOf("R:<Rack>") - 17, 3).Insert(USDACode.IndexOf("R:<Rack>") - 17, "145")
                USDACode = USDACode.Remove(USDACode.IndexOf("R:<Rack>") - 21, 3).Insert(USDACode.IndexOf("R:<Rack>") - 21, "560")
                USDACode = USDACode.Insert(USDACode.IndexOf("R:<Rack>") - 24, "^FO550,120^GB220,85,85^FS")
                USDACode = USDACode.Insert(USDACode.IndexOf("R:<Rack>") - 3, "^FR")

            End If

            ' When the template is empty nothing is substituted and the counter does not advance,
            ' so the row adds nothing to the output.
            If Not (String.IsNullOrEmpty(USDACode)) Then

                vendorStandarCodeName = GetVendorStandarCodeName(row("VendorId"))
                If Not (String.IsNullOrEmpty(vendorStandarCodeName)) Then
                    ' Vendor names not already starting with "MID" get a "MID:" prefix, so "1234"
                    ' becomes "MID:1234".
                    If vendorStandarCodeName.Substring(0, 3) <> "MID" Then
                        Dim midBuffer As New Text.StringBuilder 'Buffer de String
                        midBuffer.Append("MID:").Append(vendorStandarCodeName)
                        vendorStandarCodeName = midBuffer.ToString
                    End If

                    USDACode = USDACode.Replace("<MID>", vendorStandarCodeName.Trim)
                Else
                    USDACode = USDACode.Replace("<MID>", String.Empty)
                End If

                Dim productName As String
                Dim resultProductName As String
                productName = row("ProductName").ToString

                ' Product names are trimmed and cut to 17 characters, so a 20-character name keeps
                ' only its first 17.
                If productName.Trim.Length > 17 Then
                    resultProductName = productName.Trim.Substring(0, 17)
                Else
                    resultProductName = productName.Trim
                End If
                USDACode = USDACode.Replace("<VendorCode>", row("VendorCode").ToString)
                USDACode = USDACode.Replace("<ProductName>", resultProductName)
                ' Only the first four characters of IntegrationCode are used, both as the key for
                ' GetProductUSDA and as the printed integration code.
                USDACode = USDACode.Replace("<ProductCode>", GetProductUSDA(row("IntegrationCode").ToString.Substring(0, 4)))
                USDACode = USDACode.Replace("<IntegrationCode>", row("IntegrationCode").ToString.Substring(0, 4))
                USDACode = USDACode.Replace("<CustomerCode>", CompanyCode & "-")

                USDACode = USDACode.Replace("<Rack>", row("RackNumber").ToString)
                USDACode = USDACode.Replace("<PurchaseOrder>", row("POId").ToString)

                Dim serialboxshort As String = ""
                ' The box id passes through ConvertToBase with 36, is left-padded with zeros to at
                ' least four characters, and is prefixed with the trimmed vendor code. For
                ' example, a converted "Z" becomes "000Z" and then "AB000Z" for vendor code "AB";
                ' the same text fills both the serial and the barcode placeholders.
                serialboxshort = dbmg.ConvertToBase(Convert.ToInt32(row("PurchaseOrderBoxId")), 36)

                serialboxshort = serialboxshort.PadLeft(4, "0")
                Dim serialBoxBuffer As New Text.StringBuilder
                serialBoxBuffer.Append(row("VendorCode").ToString.Trim).Append(serialboxshort)
                serialboxshort = serialBoxBuffer.ToString()


                USDACode = USDACode.Replace("<SerialBox>", serialboxshort.ToString())
                USDACode = USDACode.Replace("<BarCode>", serialboxshort.ToString())
                USDACode = USDACode.Replace("<BoxSizeCode>", row("BoxCode").ToString)


                USDACode = USDACode.Replace("<RangeSerialNumber>", row("InformationOFConsecutiveNumber").ToString)
                ' An explicit SequenceNumber takes precedence; otherwise the running counter is
                ' printed, zero-padded to four digits.
                If row.Table.Columns.Contains("SequenceNumber") AndAlso row("SequenceNumber") IsNot DBNull.Value Then
                    USDACode = USDACode.Replace("<SerialFullBoxBox>", row("SequenceNumber").ToString.PadLeft(4, "0"))
                Else
                    USDACode = USDACode.Replace("<SerialFullBoxBox>", consecutiveNumberByLine.ToString.PadLeft(4, "0"))

                End If

                USDACode = USDACode.Replace("<HomeAWBNumber>", row("HomeAWBNumbers").ToString)
                USDACode = USDACode.Replace("<HomeAWBNumberTall>", row("ShortHomeAWBNumber").ToString)
                USDACode = USDACode.Replace("<MasterAWBNumber>", row("AWBNumbers").ToString)
                USDACode = USDACode.Replace("<MasterAWBNumberTall>", row("ShortAWBNumber").ToString)

                ' The AAO placeholder receives the AWB when one is present, otherwise "G" followed
                ' by AAO, and otherwise the shipment id.
                If row("AWB") <> "" Then
                    USDACode = USDACode.Replace("<AAO>", row("AWB").ToString)
                Else
                    If row("AAO") <> String.Empty Then
                        USDACode = USDACode.Replace("<AAO>", "G" & row("AAO").ToString)
                    Else
                        USDACode = USDACode.Replace("<AAO>", row("FlowerOrderShipmentId").ToString)
                    End If
                End If
                USDACode = USDACode.Replace("<ExternalSequenceNumber>", String.Empty)


                ' The LocationCode placeholder is filled only when the table has that column;
                ' otherwise the placeholder text stays in the script.
                If row.Table.Columns.Contains("LocationCode") Then
                    USDACode = USDACode.Replace("<LocationCode>", row("LocationCode").ToString)
                End If


                Dim stringBuilderQuery As String = ""
                Dim dr() As DataRow
                ' The reference lookup uses a DataTable.Select filter on POLineId; a missing row
                ' or a null Reference is treated as an empty reference.
                stringBuilderQuery = " POLineId = " & row("POLineId").ToString
                dr = dtPoLineReference.Select(stringBuilderQuery)
                Dim poReference As String = ""
                If dr.Length > 0 Then
                    If dr(0)("Reference") Is DBNull.Value Then
                        poReference = ""
                    Else
                        poReference = dr(0)("Reference").ToString()
                    End If

                Else
                    poReference = ""
                End If


                ' The PO number is limited to six characters, so "ABCDEFGH" prints as "ABCDEF" and
                ' an empty reference clears the placeholder.
                If poReference = "" Then
                    USDACode = USDACode.Replace("<PONumber>", String.Empty)
                ElseIf poReference.Length <= 6 Then

                    USDACode = USDACode.Replace("<PONumber>", poReference)

                ElseIf poReference.Length > 6 Then
                    USDACode = USDACode.Replace("<PONumber>", poReference.Substring(0, 6))

                End If

                ' Only a USDAMark column holding "1" adds the fixed location figure fragment;
                ' otherwise the placeholder is removed.
                If row.Table.Columns.Contains("USDAMark") AndAlso row("USDAMark") = "1" Then

                    USDACode = USDACode.Replace("<LocationFigure>", "^FO720,360^A0N,30,25^^FD^GC 60,60,B,8^FS")
                Else
                    USDACode = USDACode.Replace("<LocationFigure>", "")

                End If
                USDACode = USDACode.Replace("<LocationFigure>", "")

                ' The hexadecimal identifier is derived from the final vendor-prefixed serial, not
                ' from the raw box id.
                Dim hexadecimalBox As String = dbmg.ConvertToHexa(serialboxshort)

                USDACode = USDACode.Replace("<HexaIdentifier>", hexadecimalBox)
                ' The counter advances only for rows that produced a label, so serials stay
                ' consecutive across the rows that were printed.
                consecutiveNumberByLine += 1
                count = count + 1
            End If

            invoiceLabelScript = invoiceLabelScript & USDACode
            USDACode = String.Empty
        Next

        Return invoiceLabelScript

    End Function


    Public Function GetProductUSDA(ByVal Flower As String) As String

        Dim IntegrationCodeResult As String = ""

        Using SqlConnection As SqlConnection = New SqlConnection(ConnString)
            Using SqlCommand As SqlCommand = New SqlCommand("GetUSDACodeForUC", SqlConnection)
                SqlCommand.CommandType = CommandType.StoredProcedure
                SqlCommand.Parameters.AddWithValue("@FlorColor", Flower)
                SqlCommand.Connection.Open()
                IntegrationCodeResult = CType(SqlCommand.ExecuteScalar, String)
            End Using
        End Using

        Return IntegrationCodeResult
    End Function

    Public Function GetPOReference(ByVal FlowerOrderId As String) As String
        Dim dtPOReference As DataTable
        Dim POReference As String = ""
        ' FlowerOrderId arrives as text and is compared as a quoted literal, with apostrophes
        ' doubled.
        Dim SQL As String = "SELECT Reference FROM tblFlowerOrders WHERE FlowerOrderId = '" & Replace(FlowerOrderId, "'", "''") & "'"
        Try
            dtPOReference = GetDataTable(SQL)
            If Not dtPOReference Is Nothing AndAlso dtPOReference.Rows.Count > 0 Then
                POReference = dtPOReference.Rows(0)("Reference").ToString().Trim
            End If
        Catch ex As Exception
            POReference = String.Empty
        End Try
        Return POReference
    End Function

    Public Function GetPOLinesReference(ByVal POLineIds As String) As DataTable
        ' POLineIds is a comma-separated id list that is passed through FormatIdList before being
        ' placed inside IN.
        Dim SQL As String = "SELECT Reference, POLineId FROM tblProductOrderLines WHERE PoLineId IN(" & FormatIdList(POLineIds) & ")"

        Return GetDataTable(SQL)
    End Function

    Public Function GetFarmLinesPendingBoxes(ByVal SubLineIds As String) As List(Of KeyValuePair(Of Integer, Integer))
        Dim ListIdPendingBoxes As New List(Of KeyValuePair(Of Integer, Integer))
        Dim sqlConnect As New SqlClient.SqlConnection(ConnString)
        Dim sqlCmd As New SqlCommand
        Dim dreader As SqlDataReader
        ' Pending boxes are computed in SQL as Boxes minus BoxesInPO, so 10 boxes with 4 already
        ' in a PO give the pair (SubLineId, 6); the result can be negative if BoxesInPO is larger.
        Dim SQL As String = "SELECT SubLineId, (Boxes - BoxesInPO) AS PendingBoxes FROM tblFarmLines WHERE SubLineId IN(" & FormatIdList(SubLineIds) & ")"
        sqlConnect.Open()

        sqlCmd.Connection = sqlConnect
        sqlCmd.CommandType = CommandType.Text
        sqlCmd.CommandText = SQL
        Try
            dreader = sqlCmd.ExecuteReader
            While dreader.Read
                ListIdPendingBoxes.Add(New KeyValuePair(Of Integer, Integer)(CInt(dreader("SubLineId")), CInt(dreader("PendingBoxes"))))
            End While
        Catch ex As Exception
            ' Rethrowing with a bare Throw keeps the original stack trace while Finally still
            ' releases the reader and connection.
            Throw
        Finally
            If Not dreader Is Nothing Then
                If Not dreader.IsClosed Then
                    dreader.Close()
                    dreader.Dispose()
                End If
            End If
            sqlConnect.Close()
            sqlConnect.Dispose()
            sqlCmd.Dispose()
        End Try
        Return ListIdPendingBoxes
    End Function

    Public Function GetApprovedFarmOrderLinesBoxes(ByVal OrderLineIds As String) As DataTable
        Dim SQL As String
        ' Only farm lines whose farm order has no LastUtcDateQueued are returned, each paired with
        ' its sale line and order id.
        SQL = " SELECT LineId, Boxes, OrderId FROM tblFarmLines INNER JOIN tblFarmOrders on tblFarmLines.FarmOrderId = tblFarmOrders.FarmOrderId  WHERE LineId IN(" + FormatIdList(OrderLineIds) + ") AND LastUtcDateQueued IS NULL"

        Return GetDataTable(SQL)
    End Function



    'Funcion Creada para simular un carrito durante el masivo de QUEUE
    Public Function GetSPFlowerOrderShipmentLinesDataTable(ByVal FlowerOrderShipmentIds As String) As DataTable
        Dim sqlConnect As New SqlConnection(ConnString)
        Dim sqlCmd As New SqlCommand
        Dim sqlAdp As New SqlDataAdapter
        Dim dt As New DataTable
        Dim SQL As String


        sqlConnect.Open()
        sqlCmd.Connection = sqlConnect

        sqlCmd.CommandType = CommandType.StoredProcedure
        sqlCmd.CommandText = "GetFlowerOrderShipmentLines"
        ' All shipment ids are sent as one string parameter to the GetFlowerOrderShipmentLines
        ' procedure, which receives the list unchanged.
        sqlCmd.Parameters.AddWithValue("@FlowerOrderShipmentsId", FlowerOrderShipmentIds.ToString)

        Try
            sqlAdp.SelectCommand = sqlCmd
            ' The adapter fills from an already open connection and leaves it open, so the Finally
            ' block is what closes it.
            sqlAdp.Fill(dt)
        Finally
            sqlConnect.Close()
            sqlAdp.Dispose()
            sqlCmd.Dispose()
            sqlConnect.Dispose()
        End Try


        Return dt
    End Function

End Class
