Partial Public Class DataManagerProcurement
    Inherits DataManagerCommon

#Region "Customer Service"
    ''' <summary>
    ''' Builds one SELECT over tblInvoicedPOLines from caller-supplied column, grouping and sorting
    ''' text, then runs it through the base GetDataTable with 900 as the extra argument. The date
    ''' branch always writes a WHERE, so every later list filter can safely start with AND. Each
    ''' list argument is a comma-separated fragment placed straight inside IN (...). "-1" means no
    ''' filter for that column, and a trailing ",NULL" token also matches rows where the column is
    ''' NULL.
    ''' </summary>
    Public Function GetCSFIInvoicedPOLines(ByVal Columns As String, ByVal GroupByColumns As String, ByVal CustomerAccounts As String, ByVal FlowerColorCCODs As String, ByVal AWBs As String, ByVal BoxSizes As String, ByVal DateFrom As String,
                                            ByVal DateTo As String, bBoxesOnHand As Boolean, ByVal SortBy As String, ByVal SortMode As String) As DataTable

        Dim sSql As String
        Dim hasCustomerAccountNull As Boolean = False
        Dim hasColorCCODNull As Boolean = False
        Dim hasAWBNull As Boolean = False
        Dim hasBoxSizeNull As Boolean = False

        sSql = " SELECT " & Columns
        sSql &= " FROM tblInvoicedPOLines "

        ' When on-hand boxes are not requested, only the invoice date range applies and DateFrom
        ' is always used. A DateFrom value X becomes InvDate >= 'X 00:00'. An empty DateTo leaves
        ' the range open at the top; otherwise the end is 23:59 of that day, so the whole day is
        ' included. Quotes inside the dates are doubled so they stay inside the SQL literal.
        If bBoxesOnHand = False Then
            sSql &= " WHERE InvDate >= '" & Replace(DateFrom, "'", "''") & " 00:00'"
            If DateTo <> "" Then sSql &= " AND InvDate <= '" & Replace(DateTo, "'", "''") & " 23:59'"

            bBoxesOnHand = True
        Else
            ' For on-hand boxes, the date range is applied only when both dates are given; if
            ' either is empty, only the on-hand test remains. A line is on hand while Boxes -
            ' BoxesPicked is positive: Boxes 10 with BoxesPicked 7 is kept, and 10 with 10 is
            ' dropped.
            If DateFrom = "" Or DateTo = "" Then
                sSql &= "WHERE (Boxes - BoxesPicked) > 0 "
            Else
                sSql &= " WHERE InvDate >= '" & Replace(DateFrom, "'", "''") & " 00:00'"
                If DateTo <> "" Then sSql &= " AND InvDate <= '" & Replace(DateTo, "'", "''") & " 23:59'"

                sSql &= " AND (Boxes - BoxesPicked) > 0 "
            End If
        End If

        ' A NULL inside IN never matches, so the ",NULL" marker is removed from the list and
        ' turned into a separate IS NULL test. For "5,7,NULL" the result is AND ( CustomerAccount
        ' IN (5,7) OR CustomerAccount IS NULL ). The parentheses keep the OR from escaping the
        ' earlier AND conditions. The marker is found only with its leading comma. "-1,NULL"
        ' reduces to "-1", so no filter is applied at all.
        If CustomerAccounts.IndexOf(",NULL") >= 0 Then
            CustomerAccounts = CustomerAccounts.Replace(",NULL", "")
            hasCustomerAccountNull = True
        End If

        If CustomerAccounts <> "-1" Then
            If CustomerAccounts.Length > 0 Then
                sSql &= " AND ( CustomerAccount IN (" & CustomerAccounts & ")"
                If hasCustomerAccountNull Then sSql &= " OR CustomerAccount IS NULL"
                sSql &= ")"
            Else
                If hasCustomerAccountNull Then sSql &= " AND CustomerAccount IS NULL"
            End If
        End If

        hasCustomerAccountNull = False

        ' Flower color codes follow the same rule as customer accounts: "-1" for no filter, a raw
        ' IN list, and ",NULL" to include rows with no color code.
        If FlowerColorCCODs.IndexOf(",NULL") >= 0 Then
            FlowerColorCCODs = FlowerColorCCODs.Replace(",NULL", "")
            hasColorCCODNull = True
        End If

        If FlowerColorCCODs <> "-1" Then
            If FlowerColorCCODs.Length > 0 Then
                sSql &= " AND ( FlowerColorCCOD IN (" & FlowerColorCCODs & ")"
                If hasColorCCODNull Then sSql &= " OR FlowerColorCCOD IS NULL"
                sSql &= ")"
            Else
                If hasColorCCODNull Then sSql &= " AND FlowerColorCCOD IS NULL"
            End If
        End If

        hasColorCCODNull = False

        ' AWB numbers use the same list and NULL-marker handling. Text values must already carry
        ' their own quotes, because the list is inserted unchanged.
        If AWBs.IndexOf(",NULL") >= 0 Then
            AWBs = AWBs.Replace(",NULL", "")
            hasAWBNull = True
        End If

        If AWBs <> "-1" Then
            If AWBs.Length > 0 Then
                sSql &= " AND ( AWB IN (" & AWBs & ")"
                If hasAWBNull Then sSql &= " OR AWB IS NULL"
                sSql &= ")"
            Else
                If hasAWBNull Then sSql &= " AND AWB IS NULL"
            End If
        End If

        hasAWBNull = False

        ' Box sizes use the same list and NULL-marker handling as the other three filters.
        If BoxSizes.IndexOf(",NULL") >= 0 Then
            BoxSizes = BoxSizes.Replace(",NULL", "")
            hasBoxSizeNull = True
        End If

        If BoxSizes <> "-1" Then
            If BoxSizes.Length > 0 Then
                sSql &= " AND ( BoxSize IN (" & BoxSizes & ")"
                If hasBoxSizeNull Then sSql &= " OR BoxSize IS NULL"
                sSql &= ")"
            Else
                If hasBoxSizeNull Then sSql &= " AND BoxSize IS NULL"
            End If
        End If

        ' When GroupByColumns is given, every entry in Columns must be either grouped or
        ' aggregated for the SQL to be valid.
        If GroupByColumns <> "" Then sSql &= " GROUP BY " & GroupByColumns

        ' ORDER BY is always written, so SortBy must not be empty. SortMode is appended as given,
        ' for example ASC or DESC.
        sSql &= " ORDER BY " & SortBy & " " & SortMode

        Return MyBase.GetDataTable(sSql, 900)

    End Function

    ''' <summary>
    ''' Builds an empty, typed DataTable with the adjustment column layout and no rows, without
    ''' touching the database. Value is Double, the names are strings and the ids are Int32, so
    ''' callers can add adjustment rows locally before saving them.
    ''' </summary>
    Public Function GetAdjustmentDataTable() As DataTable
        Dim oDT As New DataTable

        oDT.Columns.Add("PurchaseOrderAdjustmentId", Type.GetType("System.Int32"))
        oDT.Columns.Add("PurchaseOrderId", Type.GetType("System.Int32"))
        oDT.Columns.Add("AdjustmentTypeId", Type.GetType("System.Int32"))
        oDT.Columns.Add("Name", Type.GetType("System.String"))
        oDT.Columns.Add("AdjustmentApplicationModeId", Type.GetType("System.Int32"))
        oDT.Columns.Add("Value", GetType(Double))
        oDT.Columns.Add("NameAdjustmentType", Type.GetType("System.String"))
        oDT.Columns.Add("NameApplicationMode", Type.GetType("System.String"))

        Return oDT
    End Function

    Public Function GetAdjustment() As DataTable

        Dim sSql As String

        ' Returns every row and column of qryAdjustments, with no filter and no order.
        sSql = "SELECT * FROM qryAdjustments"
        Return MyBase.GetDataTable(sSql)

    End Function

    Public Function GetAdjustmentApplicationModes() As DataTable

        Dim sSql As String

        ' Returns the full list of adjustment application modes, with no filter and no order.
        sSql = "SELECT * FROM tblAdjustmentApplicationModes"
        Return MyBase.GetDataTable(sSql)

    End Function

    ''' <summary>
    ''' Both keys are integers turned into text, so only numeric values reach the SQL. The POType
    ''' filter keeps adjustments for different order types that share a PurchaseOrderId apart.
    ''' </summary>
    Public Function GetPurchaseOrderAdjustments(ByVal PurchaseOrderId As Integer, ByVal POType As Integer) As DataTable
        '// Local vars
        Dim sSql As String

        sSql = "SELECT * FROM qryOrderAdjustments WHERE "
        sSql &= "PurchaseOrderId = " & PurchaseOrderId.ToString
        sSql &= " AND POType = " & POType.ToString

        Return Me.GetDataTable(sSql)
    End Function

    ''' <summary>
    ''' Works out one extra cost per received unit for a hardgood order and writes it to all of that
    ''' order's lines. Everything runs on the caller's command, so it uses whatever connection and
    ''' transaction that command already carries. Example: one line with Pack 10, GrossCost 2 and
    ''' BoxesReceived 5 gives a total of 100 and 50 units. VariableCharges 5 adds 5 and FixedCharges
    ''' 20 adds 20, for 25 in all, so AdjustmentCostToPay is 25 / 50 = 0.5.
    ''' </summary>
    Private Sub SaveCostToPay(ByVal HardgoodOrderId As Integer, ByRef objCommand As SqlClient.SqlCommand)
        Dim sSql As String
        Dim obDataReader As SqlClient.SqlDataReader
        Dim dFixedCharges As Double
        Dim dVariableCharges As Double
        Dim totalAmountTopay As Double
        Dim totalUnitsReceived As Double
        Dim chargesAmount As Double
        Dim totalChargesAmount As Double
        Dim costToPay As Double

        sSql = "SELECT FixedCharges,VariableCharges FROM tblHardgoodOrders "
        sSql &= " WHERE HardgoodOrderId = " & HardgoodOrderId.ToString
        objCommand.CommandText = sSql
        ' Each reader is closed before CommandText is changed and the same command runs again. If
        ' the order row is missing, both charges stay 0.
        obDataReader = objCommand.ExecuteReader

        If obDataReader.Read Then
            dFixedCharges = obDataReader.Item("FixedCharges")
            dVariableCharges = obDataReader.Item("VariableCharges")
        End If

        obDataReader.Close()

        ' ISNULL turns an order with no lines, or no received boxes, into zeros instead of NULL.
        ' That leads to the zero-units branch below.
        sSql = "SELECT totalAmountTopay = ISNULL(sum(Pack * GrossCost * BoxesReceived),0),"
        sSql &= " totalUnitsReceived = ISNULL(sum(Pack * BoxesReceived),0) FROM tblHardgoodOrderLines "
        sSql &= " WHERE HardgoodOrderId = " & HardgoodOrderId.ToString
        objCommand.CommandText = sSql
        obDataReader = objCommand.ExecuteReader

        If obDataReader.Read Then
            totalAmountTopay = obDataReader.Item("totalAmountTopay")
            totalUnitsReceived = obDataReader.Item("totalUnitsReceived")
        End If

        ' VariableCharges is a percentage of the gross amount received; FixedCharges is a flat
        ' amount added on top.
        chargesAmount = totalAmountTopay * dVariableCharges / 100
        totalChargesAmount = chargesAmount + dFixedCharges

        costToPay = 0

        ' With no units received the cost stays 0, which avoids dividing by zero.
        If totalUnitsReceived <> 0 Then
            costToPay = totalChargesAmount / totalUnitsReceived
        End If

        obDataReader.Close()

        sSql = "UPDATE tblHardgoodOrderLines SET "
        ' The invariant culture writes the number with a decimal point whatever the machine's
        ' regional settings are, so SQL Server reads it as one numeric literal.
        sSql &= " AdjustmentCostToPay = " & costToPay.ToString(System.Globalization.CultureInfo.InvariantCulture)
        sSql &= " WHERE HardgoodOrderId = " & HardgoodOrderId.ToString
        objCommand.CommandText = sSql

        objCommand.ExecuteNonQuery()
    End Sub
    ''' <summary>
    ''' Returns the lines of one shipment, ordered by purchase order id within that shipment.
    ''' </summary>
    Public Function GetFlowerOrderShipmentLines(ByVal FlowerOrderShipmentId As Integer) As DataTable
        Dim sSql As String

        sSql = " SELECT * "
        sSql &= " FROM qryFlowerOrderShipmentLines "
        sSql &= " WHERE FlowerOrderShipmentId = " & FlowerOrderShipmentId.ToString
        sSql &= " ORDER BY FlowerOrderShipmentId, POId ASC "

        Return Me.GetDataTable(sSql)
    End Function
    ''' <summary>
    ''' Returns the distinct, non-null sequence numbers a vendor's farm lines already hold for any
    ''' line of the given order. It opens and fully closes its own connection, so it does not run
    ''' inside a caller's transaction. No ORDER BY is used, so the list order is not fixed.
    ''' </summary>
    Public Function GetFarmSequenceNumbers(ByVal OrderId As Integer, ByVal VendorId As Integer) As List(Of Integer)
        Dim oResponse As New List(Of Integer)
        Dim sSql As String
        Dim oDR As SqlClient.SqlDataReader
        Dim oCmd As New SqlClient.SqlCommand

        oCmd.Connection = New SqlClient.SqlConnection(Me.ConnectionString)
        oCmd.Connection.Open()

        sSql = " SELECT DISTINCT SequenceNumber FROM tblFarmLines "
        sSql &= " WHERE SequenceNumber IS NOT NULL AND VendorId = " & VendorId.ToString & " AND LineId IN " & _
                " (SELECT LineId FROM tblOrderLines WHERE OrderId = " & OrderId.ToString & ")"
        oCmd.CommandText = sSql

        Try
            oDR = oCmd.ExecuteReader()
            While oDR.Read
                ' Integer.Parse works on the field's text form, so each SequenceNumber must read
                ' as a whole number.
                oResponse.Add(Integer.Parse(oDR("SequenceNumber")))
            End While
        Catch ex As Exception
            Throw ex
        Finally
            If Not (oDR Is Nothing) Then
                If Not (oDR.IsClosed) Then
                    oDR.Close()
                End If
            End If
            oCmd.Connection.Close()
            oCmd.Connection.Dispose()
            oCmd.Dispose()
        End Try

        Return oResponse
    End Function
    ''' <summary>
    ''' Sets the sequence number on every tblFarmLines row with the given SubLineId, using its own
    ''' short-lived connection. If no row matches, nothing changes and no error is raised. The
    ''' ExecuteScalar result is not used.
    ''' </summary>
    Public Sub SetFarmSequenceNumber(ByVal SubLineId As Integer, ByVal SequenceNumber As Integer)
        Dim sSql As String
        Dim oCmd As New SqlClient.SqlCommand

        oCmd.Connection = New SqlClient.SqlConnection(Me.ConnectionString)
        oCmd.Connection.Open()

        sSql = " UPDATE tblFarmLines "
        sSql &= " SET SequenceNumber = " & SequenceNumber.ToString
        sSql &= " WHERE SubLineId = " & SubLineId.ToString
        oCmd.CommandText = sSql

        Try
            oCmd.ExecuteScalar()
        Catch ex As Exception
            Throw ex
        Finally
            oCmd.Connection.Close()
            oCmd.Connection.Dispose()
            oCmd.Dispose()
        End Try

    End Sub
    ''' <summary>
    ''' Returns flower order lines due on one day, adding TotalStems as BoxesPending * Pack * Stems;
    ''' 3 pending boxes of Pack 10 with 25 stems gives 750. FlowerSpecificationCondition is raw SQL
    ''' that must be a complete boolean expression. It is wrapped in parentheses so an OR inside it
    ''' cannot widen the date filter.
    ''' </summary>
    Public Function GetInTransitFlowers(ByVal DueDate As String, ByVal FlowerSpecificationCondition As String) As DataTable
        Dim sSql As String

        sSql = " SELECT *, (BoxesPending * Pack * Stems) AS TotalStems "
        sSql &= " FROM qryFlowerOrderLines "
        sSql &= " WHERE DueDate >='" & Replace(DueDate, "'", "''") & " 00:00' AND DueDate <='" & Replace(DueDate, "'", "''") & " 23:59' AND (" & FlowerSpecificationCondition & ")"

        Return Me.GetDataTable(sSql)
    End Function

    ''' <summary>
    ''' Sums BunchesInTransit for one recipe's products due on one day. Rows that share a vendor,
    ''' PO, reference, parent combo, product, name, pack and box code collapse into one total.
    ''' </summary>
    Public Function GetInTransitProducts(ByVal DueDate As String, ByVal RecipeId As Integer) As DataTable
        Dim sSql As String

        sSql = " SELECT Vendor, POId, Reference, ParentComboId, ProductId, RecipeId, Name, Pack, BoxCode, SUM(BunchesInTransit) AS BunchesInTransit "
        sSql &= " FROM qrySingleProductsPurchased "
        sSql &= " WHERE DueDate >='" & Replace(DueDate, "'", "''") & " 00:00' AND DueDate <='" & Replace(DueDate, "'", "''") & " 23:59' "
        sSql &= " AND RecipeId = " & RecipeId.ToString
        sSql &= " GROUP BY Vendor, POId, Reference, ParentComboId, ProductId, RecipeId, Name, Pack, BoxCode "
        Return Me.GetDataTable(sSql)
    End Function
    ''' <summary>
    ''' Picks the flower or product order-line view by POType and filters it by a raw
    ''' comma-separated list of POLineIds. Only the Flowers and Products types choose a view.
    ''' </summary>
    Public Function GetPurchaseOrderLinesByPOLineIds(ByVal POLineIds As String, ByVal POType As JalriNo.Enums.POTypes) As DataTable

        Dim sSql As String

        If POType = JalriNo.Enums.POTypes.Flowers Then
            sSql = "SELECT * FROM qryFlowerOrderLines WHERE POLineId IN(" & POLineIds & ")"
        ElseIf POType = JalriNo.Enums.POTypes.Products Then
            sSql = "SELECT * FROM qryProductOrderLines WHERE POLineId IN(" & POLineIds & ")"
        End If

        Return MyBase.GetDataTable(sSql, 300)
    End Function

    ''' <summary>
    ''' Totals BoxesReceived * Pack * Cost for flower orders received in the given period from
    ''' vendors whose IsPartner flag is 0. BETWEEN includes both ends, down to the second given. The
    ''' yyyyMMdd HH:mm:ss text with the invariant culture is a form SQL Server reads the same under
    ''' any language setting.
    ''' </summary>
    Public Function GetThirdPartyPurchasesAmount(ByVal InitialDateReceived As Date, ByVal FinalDateReceived As Date) As Decimal
        Dim oResponse As Decimal
        Dim sSql As String
        Dim oConn As New SqlClient.SqlConnection(Me.ConnectionString)
        Dim oCmd As New SqlClient.SqlCommand

        oConn.Open()

        Try
            oCmd.Connection = oConn
            oCmd.CommandType = CommandType.Text

            ' ISNULL makes an empty period return 0 instead of NULL, so the scalar can always be
            ' stored in the Decimal result.
            sSql = "  SELECT ISNULL(SUM(tblFlowerOrderLines.BoxesReceived * tblFlowerOrderLines.Pack * tblFlowerOrderLines.Cost),0) AS ThirdPartyPurchasesAmount "
            sSql &= " FROM tblFlowerOrders INNER JOIN tblFlowerOrderLines "
            sSql &= "  ON tblFlowerOrders.FlowerOrderId = tblFlowerOrderLines.FlowerOrderId "
            sSql &= "  INNER JOIN tblVendors "
            sSql &= "  ON tblFlowerOrders.VendorId = tblVendors.VendorId "
            sSql &= " WHERE tblFlowerOrders.DateReceived BETWEEN '" & InitialDateReceived.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "' AND '" & FinalDateReceived.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "'"
            sSql &= " AND tblVendors.IsPartner = 0 "

            oCmd.CommandText = sSql
            oResponse = oCmd.ExecuteScalar()
        Catch ex As Exception
            Throw ex
        Finally
            oConn.Close()
            oCmd.Dispose()
            oConn.Dispose()
        End Try

        Return oResponse
    End Function

    ''' <summary>
    ''' Returns all hardgood lines of one PO, ordered by line id.
    ''' </summary>
    Public Function GetHardgoodOrderLinesByPO(ByVal PO As Integer) As DataTable
        Dim sSql As String

        sSql = "SELECT * FROM qryHardgoodOrderLines WHERE POId=" & PO.ToString
        sSql &= " ORDER BY POLineId"

        Return Me.GetDataTable(sSql)
    End Function
    ''' <summary>
    ''' Reads through the caller's command, so the lookup can see changes not yet committed in that
    ''' command's transaction. Returns the first matching row, or Nothing when the line does not
    ''' exist.
    ''' </summary>
    Public Function GetHardgoodOrderLinesByPOLineId(ByVal POLineId As Integer, ByRef Command As SqlClient.SqlCommand) As DataRow
        Dim oDT As DataTable
        Dim sSql As String

        sSql = "SELECT * FROM tblHardgoodOrderLines WHERE POLineId =" & POLineId.ToString
        oDT = Me.GetDataTable(sSql, Command)

        If oDT.Rows.Count > 0 Then
            Return oDT.Rows(0)
        Else
            Return Nothing
        End If

    End Function
    ''' <summary>
    ''' Counts boxes received for a raw comma-separated list of POIds. There is one count per line,
    ''' zone, integration code, label-print date, cost and tax, ordered by the label-print date.
    ''' </summary>
    Public Function GetHardgoodsInventoryByPoId(ByVal POIds As String) As DataTable

        Dim sSql As String
        sSql = " SELECT "
        sSql &= " POId, POLineId,DateLabelsPrinted,IntegrationCode ,COUNT(boxid) TotalBox,ZoneId,Cost,TaxId "
        sSql &= " FROM qryHardgoodsInventoryReceived "
        sSql &= " WHERE POId IN (" & POIds & ") "
        sSql &= " GROUP BY POId, POLineId,ZoneId,IntegrationCode,DateLabelsPrinted,Cost,TaxId ORDER BY DateLabelsPrinted ASC  "

        Return Me.GetDataTable(sSql)

    End Function
    ''' <summary>
    ''' Sums units taken out per day, integration code and zone between two whole days. A value of
    ''' -1 for Customers or DumpingReasons skips that filter; any other value is used as a raw IN
    ''' list.
    ''' </summary>
    Public Function GetHardgoodUnitsTrackingByDateOut(ByVal Customers As String, ByVal DumpingReasons As String, ByVal DateFrom As String, ByVal DateTo As String) As DataTable
        Dim sSql As String
        sSql = "SELECT  dateout,IntegrationCode,sum(units) as TotalUnits, ZoneId "
        sSql &= " FROM qryHardgoodUnitsTracking "
        sSql &= " WHERE dateout>='" & Replace(DateFrom.ToString(), "'", "''") & " 00:00' AND dateout<='" & Replace(DateTo.ToString(), "'", "''") & " 23:59' "

        If Customers <> -1 Then
            sSql &= " AND CustomerId IN (" & Customers & ")"
        End If

        If DumpingReasons <> -1 Then
            sSql &= " AND DumpingReasonId IN (" & DumpingReasons & ")"
        End If
        sSql &= " GROUP BY dateout,IntegrationCode,ZoneId ORDER BY dateout ASC  "

        Return Me.GetDataTable(sSql)

    End Function
    ''' <summary>
    ''' Lists single tracking rows, with DateOut as text in SQL Server style 101. Only dumping
    ''' reasons 0 and -2 are included, and a row with no reason name is labelled 'Inv. Return'. The
    ''' join only looks for 'PO' entries in tblExternalApplicationTransaction. Requiring EntityType
    ''' IS NULL afterwards keeps only rows that have no such entry; entries of other types do not
    ''' exclude a row.
    ''' </summary>
    Public Function GetHardgoodUnitsTrackingByDateOutiId(ByVal Customers As String, ByVal DateFrom As String, ByVal DateTo As String) As DataTable
        Dim sSql As String

        sSql = "SELECT  dbo.tblHardgoodUnitsTracking.Id, "
        sSql &= " CONVERT(VARCHAR, dbo.tblHardgoodUnitsTracking.DateOut, 101) AS DateOut, dbo.tblHardgoodUnitsTracking.DumpingReasonId, "
        sSql &= " dbo.qryHardgoodOrderLines.POLineId, dbo.tblHardgoodUnitsTracking.Units, "
        sSql &= " ISNULL(dbo.tblHardgoodDumpingReasons.Name, 'Inv. Return') AS DumpingReason, dbo.qryHardgoodOrderLines.IntegrationCode, dbo.tblExternalApplicationTransaction.EntityType "
        sSql &= " FROM  dbo.tblHardgoodUnitsTracking INNER JOIN"
        sSql &= " dbo.tblHardgoodsInventory ON dbo.tblHardgoodUnitsTracking.BoxId = dbo.tblHardgoodsInventory.BoxId AND "
        sSql &= " dbo.tblHardgoodUnitsTracking.CompanyId = dbo.tblHardgoodsInventory.CompanyId INNER JOIN "
        sSql &= " dbo.qryHardgoodOrderLines ON dbo.tblHardgoodsInventory.POLineId = dbo.qryHardgoodOrderLines.POLineId LEFT OUTER JOIN"
        sSql &= " dbo.qryCustomers ON dbo.qryHardgoodOrderLines.CustomerId = dbo.qryCustomers.CustomerId LEFT OUTER JOIN"
        sSql &= " dbo.tblCustomerGroups ON dbo.tblHardgoodUnitsTracking.CustomerGroupId = dbo.tblCustomerGroups.GroupId LEFT OUTER JOIN"
        sSql &= " dbo.tblHardgoodDumpingReasons ON dbo.tblHardgoodUnitsTracking.DumpingReasonId = dbo.tblHardgoodDumpingReasons.DumpingReasonId LEFT OUTER JOIN"
        sSql &= " dbo.tblExternalApplicationTransaction ON dbo.tblExternalApplicationTransaction.EntityId = dbo.tblHardgoodUnitsTracking.Id AND dbo.tblExternalApplicationTransaction.EntityType = 'PO' "

        sSql &= " WHERE dateout>='" & Replace(DateFrom.ToString(), "'", "''") & " 00:00' AND dateout<='" & Replace(DateTo.ToString(), "'", "''") & " 23:59' AND (dbo.tblHardgoodUnitsTracking.DumpingReasonId = 0 OR dbo.tblHardgoodUnitsTracking.DumpingReasonId = -2) AND dbo.tblExternalApplicationTransaction.EntityType IS NULL"

        ' -1 skips the customer filter; otherwise the customer ids come from the order line, not
        ' from the tracking row.
        If Customers <> -1 Then
            sSql &= " AND dbo.qryHardgoodOrderLines.CustomerId IN (" & Customers & ")"
        End If


        Return Me.GetDataTable(sSql)

    End Function
    ''' <summary>
    ''' Builds a receiving report over boxes received between two whole days. Each of the four lists
    ''' is a raw IN fragment, and "-1" skips it. Grouping always starts with POLineId, so
    ''' QueryColumns may only hold POLineId, the extra group columns or aggregates.
    ''' </summary>
    Public Function GetPurchaseOrdersReceivingProcessReport(ByVal Vendors As String, ByVal Flowers As String, ByVal Colors As String, ByVal Boxes As String, ByVal DateFrom As String, ByVal DateTo As String, ByVal IsPartner As Boolean, ByVal QueryColumns As String, ByVal GroupByColumns As String, ByVal SortBy As String, ByVal SortMode As String) As DataTable
        Dim sSql As String

        sSql = "SELECT " & QueryColumns
        sSql &= " FROM qryFlowerOrderLinesBoxes  "
        sSql &= " WHERE qryFlowerOrderLinesBoxes.BoxDateReceived >= '" & Replace(DateFrom.ToString(), "'", "''") & " 00:00' AND qryFlowerOrderLinesBoxes.BoxDateReceived <= '" & Replace(DateTo.ToString(), "'", "''") & " 23:59' "
        If Vendors <> "-1" Then
            sSql &= " AND  qryFlowerOrderLinesBoxes.VendorId IN (" & Vendors & ")"
        End If
        If Flowers <> "-1" Then
            sSql &= " AND  qryFlowerOrderLinesBoxes.VarietyId IN (" & Flowers & ")"
        End If
        If Colors <> "-1" Then
            sSql &= " AND  qryFlowerOrderLinesBoxes.ColorId IN (" & Colors & ")"
        End If
        If Boxes <> "-1" Then
            sSql &= " AND  qryFlowerOrderLinesBoxes.BoxCode IN (" & Boxes & ")"
        End If
        ' In VB, CInt(True) is -1, and Math.Abs turns it into 1 to match the flag. When IsPartner
        ' is False no condition is added, so partner and non-partner rows both appear.
        If IsPartner Then
            sSql &= " AND qryFlowerOrderLinesBoxes.IsPartner = " & Math.Abs(CInt(IsPartner)).ToString
        End If

        If Not String.IsNullOrEmpty(GroupByColumns) Then
            sSql &= " GROUP BY POLineId, " & GroupByColumns
        Else
            sSql &= " GROUP BY POLineId"
        End If

        ' An empty SortBy leaves the result without an ORDER BY.
        If SortBy <> "" Then
            sSql &= " ORDER BY " & SortBy & " " & SortMode
        End If
        Return Me.GetDataTable(sSql)
    End Function

    ''' <summary>
    ''' Same report as the date-based overload but limited to one PO, with the same partner,
    ''' grouping and sort rules.
    ''' </summary>
    Public Function GetPurchaseOrdersReceivingProcessReport(ByVal PoId As Integer, ByVal IsPartner As Boolean, ByVal QueryColumns As String, ByVal GroupByColumns As String, ByVal SortBy As String, ByVal SortMode As String) As DataTable
        Dim sSql As String

        sSql = "SELECT " & QueryColumns
        sSql &= " FROM qryFlowerOrderLinesBoxes  "
        sSql &= " WHERE qryFlowerOrderLinesBoxes.POId = " & PoId.ToString

        If IsPartner Then
            sSql &= " AND qryFlowerOrderLinesBoxes.IsPartner = " & Math.Abs(CInt(IsPartner)).ToString
        End If

        If Not String.IsNullOrEmpty(GroupByColumns) Then
            sSql &= " GROUP BY POLineId, " & GroupByColumns
        Else
            sSql &= " GROUP BY POLineId"
        End If

        If SortBy <> "" Then
            sSql &= " ORDER BY " & SortBy & " " & SortMode
        End If

        Return Me.GetDataTable(sSql)
    End Function

    ''' <summary>
    ''' Writes a new reference to a flower order and, when it changed, logs the change, both in one
    ''' transaction so the log never exists without the update. Any failure rolls back both
    ''' statements and is not passed on to the caller. obTran stays Nothing if Open fails, which is
    ''' why Rollback and Dispose are guarded.
    ''' </summary>
    Public Sub UpdateReferenceNumber(ByVal OrderId As Integer, ByVal ReferenceNumber As String, ByVal OldReferenceNumber As String, ByVal UserName As String)

        Dim sSql As String
        Dim obConn As New SqlClient.SqlConnection(Me.ConnectionString)
        Dim obCmd As New SqlClient.SqlCommand
        Dim obTran As SqlClient.SqlTransaction

        Try
            obConn.Open()

            obTran = obConn.BeginTransaction()

            obCmd.Connection = obConn
            obCmd.CommandType = CommandType.Text
            obCmd.Transaction = obTran

            '//Update tblFlowerOrders
            sSql = "UPDATE tblFlowerOrders SET Reference = " & DataManagerCommon.FormatSQLString(ReferenceNumber)
            sSql &= " WHERE FlowerOrderId = " & OrderId.ToString

            obCmd.CommandText = sSql
            obCmd.ExecuteNonQuery()

            ' The values are compared after trimming, so a change in surrounding spaces only is
            ' written to the order but not logged.
            If OldReferenceNumber.ToString.Trim <> ReferenceNumber.ToString.Trim Then

                '//Add change
                sSql = "INSERT INTO tblFlowerOrdersAndChanges (FlowerOrderId, ChangedBy, "
                sSql &= "FieldName, OldValue, NewValue, Product, LogDate) VALUES ("
                sSql &= OrderId.ToString & ","
                ' Quotes in the user name are doubled. Product is left NULL and LogDate takes the
                ' server's current time.
                sSql &= "'" & Replace(UserName.ToString, "'", "''") & "',"
                sSql &= "'Reference Number',"
                sSql &= DataManagerCommon.FormatSQLString(OldReferenceNumber) & ","
                sSql &= DataManagerCommon.FormatSQLString(ReferenceNumber) & ","
                sSql &= "NULL,"
                sSql &= "GETDATE()"
                sSql &= ")"

                obCmd.CommandText = sSql
                obCmd.ExecuteNonQuery()
            End If

            obTran.Commit()

        Catch
            If obTran IsNot Nothing Then obTran.Rollback()
        Finally

            obConn.Close()
            If obTran IsNot Nothing Then obTran.Dispose()
            obCmd.Dispose()
            obConn.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Carrier and reference are updated by the named stored procedure. The Using blocks close the
    ''' connection and command even when the procedure fails, and its errors reach the caller.
    ''' </summary>
    Public Sub UpdateProductPurchaseOrdersCarrierAndReference(ByVal OrderId As Integer, ByVal ReferenceNumber As String, ByVal CarrierId As Integer, ByVal UserName As String)

        Using oConn As New SqlClient.SqlConnection(Me.ConnectionString)
            Using oCmd As New SqlClient.SqlCommand("UpdateProductPurchaseOrdersCarrierAndReference", oConn)
                oCmd.CommandType = CommandType.StoredProcedure
                oCmd.Parameters.AddWithValue("@OrderId", OrderId)
                oCmd.Parameters.AddWithValue("@ReferenceNumber", ReferenceNumber)
                ' -1 means no carrier and is sent as Nothing rather than as an id. IIf returns
                ' Object, so both branches fit one parameter.
                oCmd.Parameters.AddWithValue("@CarrierId", IIf(CarrierId = -1, Nothing, CarrierId))
                oCmd.Parameters.AddWithValue("@UserName", UserName)

                oCmd.Connection.Open()

                oCmd.ExecuteNonQuery()
            End Using
        End Using

    End Sub

    ''' <summary>
    ''' Receiving details go to the UpdateProductPurchaseOrders procedure. It follows the same -1
    ''' carrier rule and the same disposal pattern as the method above.
    ''' </summary>
    Public Sub UpdateReceivePurchaseOrder(ByVal OrderId As Integer, ByVal ReferenceNumber As String,
                                          ByVal Temperature As String, ByVal FlowerFarmId As Integer,
                                          ByVal CarrierId As Integer, ByVal UserName As String)
        Using oConn As New SqlClient.SqlConnection(Me.ConnectionString)
            Using oCmd As New SqlClient.SqlCommand("UpdateProductPurchaseOrders", oConn)
                oCmd.CommandType = CommandType.StoredProcedure
                oCmd.Parameters.AddWithValue("@OrderId", OrderId)
                oCmd.Parameters.AddWithValue("@ReferenceNumber", ReferenceNumber)
                oCmd.Parameters.AddWithValue("@Temperature", Temperature)
                oCmd.Parameters.AddWithValue("@FlowerFarmId", FlowerFarmId)
                oCmd.Parameters.AddWithValue("@CarrierId", IIf(CarrierId = -1, Nothing, CarrierId))
                oCmd.Parameters.AddWithValue("@UserName", UserName)

                oCmd.Connection.Open()

                oCmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Sums TotalStems over a date range, filtered by date type and three optional id lists,
    ''' grouping by the same QryColumns it selects. QryColumns must therefore list plain columns
    ''' only.
    ''' </summary>
    Public Function GetGuesstimatesFlowerNeeds(ByVal QryColumns As String, ByVal CustomerGroups As String,
                                        ByVal Customers As String, ByVal FinalCustomers As String,
                                        ByVal SearchByDate As String, ByVal DateFrom As Date, ByVal DateTo As Date,
                                        ByVal SortBy As String, ByVal SortMode As String) As DataTable

        Dim sSql As String
        Dim SearchBy As String


        ' SearchByDate is compared as a number: 0 filters by DueDate, and any other value filters
        ' by ShippingDate.
        If SearchByDate = 0 Then
            SearchBy = "DueDate"
        Else
            SearchBy = "ShippingDate"
        End If

        sSql = " SELECT SUM(TotalStems) As TotalStems," & QryColumns & " FROM qryGuesstimatesFlowerNeedsReport "
        ' Only the date part is formatted, as yyyyMMdd, and 00:00 to 23:59 is added so both end
        ' days are fully included.
        sSql &= " WHERE " & SearchBy & " BETWEEN '" & DateFrom.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 00:00' AND '" & DateTo.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 23:59' "
        ' Each list is a raw IN fragment, and "-1" leaves that filter out.
        sSql &= IIf(CustomerGroups <> "-1", " AND CustomerGroupId IN (" & CustomerGroups & ") ", "")
        sSql &= IIf(Customers <> "-1", " AND CustomerId IN (" & Customers & ") ", "")
        sSql &= IIf(FinalCustomers <> "-1", " AND FinalCustomerId IN (" & FinalCustomers & ") ", "")

        sSql &= " GROUP BY " & QryColumns

        sSql &= " ORDER BY " & SortBy & " " & SortMode

        Return Me.GetDataTable(sSql, 900)
    End Function

    ''' <summary>
    ''' Works like GetGuesstimatesFlowerNeeds but does not add SUM itself. QryColumns is taken as
    ''' given, and grouping applies only when GroupByColumns is not empty.
    ''' </summary>
    Public Function GetSaleEstimatesFlowerNeeds(ByVal QryColumns As String, ByVal GroupByColumns As String, ByVal CustomerGroups As String,
                                        ByVal Customers As String, ByVal FinalCustomers As String,
                                        ByVal SearchByDate As String, ByVal DateFrom As Date, ByVal DateTo As Date,
                                        ByVal SortBy As String, ByVal SortMode As String) As DataTable

        Dim sSql As String
        Dim SearchBy As String


        If SearchByDate = 0 Then
            SearchBy = "DueDate"
        Else
            SearchBy = "ShippingDate"
        End If

        sSql = " SELECT " & QryColumns & " FROM qrySaleEstimatesFlowerNeeds "
        sSql &= " WHERE " & SearchBy & " BETWEEN '" & DateFrom.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 00:00' AND '" & DateTo.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture) & " 23:59' "
        sSql &= IIf(CustomerGroups <> "-1", " AND CustomerGroupId IN (" & CustomerGroups & ") ", "")
        sSql &= IIf(Customers <> "-1", " AND CustomerId IN (" & Customers & ") ", "")
        sSql &= IIf(FinalCustomers <> "-1", " AND FinalCustomerId IN (" & FinalCustomers & ") ", "")

        ' With grouping, QryColumns must aggregate every column not in GroupByColumns. Without
        ' grouping, detail rows are returned.
        If GroupByColumns.Length > 0 Then
            sSql &= " GROUP BY " & GroupByColumns
        End If

        sSql &= " ORDER BY " & SortBy & " " & SortMode

        Return Me.GetDataTable(sSql, 900)
    End Function

#End Region

End Class
